Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows.Forms
Imports TORTERIO
Imports Xunit

''' <summary>
''' The library's WinForms jobs (T12-T21), controls created and driven under Xvfb as the parts use them.
''' </summary>
Public Class UiTests

    Public Sub New()
        ' Errors the controls report go to the log only; a modal box would stop the run.
        LogHandler.DisableMessageBoxes = True
    End Sub

    ''' <summary>Pumps messages until the condition holds (timers, BeginInvoke, BackgroundWorker).</summary>
    Private Shared Function Pump(condition As Func(Of Boolean), Optional timeoutMs As Integer = 5000) As Boolean
        Dim sw = Stopwatch.StartNew()
        While Not condition() AndAlso sw.ElapsedMilliseconds < timeoutMs
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return condition()
    End Function

    Private Shared Function Find(Of T As Control)(parent As Control, name As String) As T
        Return DirectCast(parent.Controls.Find(name, True).Single(), T)
    End Function

    ' T12: themed controls take the current theme; the tab control's icon comes from My.Resources.
    <Fact>
    Public Sub T12_ThemedControls()
        Dim grid As New TORTERIO_DataGridView()
        Assert.Same(TORTERIO_Theming.Theming.CurrentTheme, grid.Theme)
        ' A theme of its own reaches the grid's cell styles.
        grid.Theme = New TORTERIO_Theming.Themes.DefaultTheme With {.BackColorLightADGV = Drawing.Color.Orange, .AccentColorDGV = Drawing.Color.Olive}
        Assert.Equal(Drawing.Color.Orange, grid.DefaultCellStyle.BackColor)
        Assert.Equal(Drawing.Color.Olive, grid.ColumnHeadersDefaultCellStyle.BackColor)
        Using tab As New TORTERIO_TabControl()
            Assert.True(tab.ImageList.Images.ContainsKey("AI_Content_Changed"))
        End Using
    End Sub

    ' T13
    <Fact>
    Public Sub T13_JaNeinConverter()
        Dim conv As New TypeConverters.BooleanConverter()
        Assert.Equal("Ja", conv.ConvertTo(Nothing, Nothing, True, GetType(String)))
        Assert.Equal(False, conv.ConvertFrom(Nothing, Nothing, "Nein"))
        Assert.ThrowsAny(Of Exception)(Function() conv.ConvertFrom(Nothing, Nothing, "Vielleicht"))
    End Sub

    ' T14: free text filters the view; the ADGV header check list adds its filter on top.
    <Fact>
    Public Sub T14_FilterBoxWithAdvancedGrid()
        Dim table As New DataTable()
        table.Columns.Add("Ort", GetType(String))
        table.Columns.Add("Nr", GetType(Integer))
        table.Columns.Add("Betrag", GetType(Double))
        table.Rows.Add("Wien", 1, 10.5) : table.Rows.Add("Linz", 2, 7.0) : table.Rows.Add("Wiener Neustadt", 3, 2.0)
        Using form As New Form()
            Dim grid As New ADGV.AdvancedDataGridView() With {.Dock = DockStyle.Fill}
            Dim box As New DataGridFilterBox() With {.Dock = DockStyle.Top}
            Dim label As New Label()
            form.Controls.AddRange(New Control() {grid, box, label})
            box.FilterLabel = label
            box.Datagrid = grid
            grid.DataSource = table
            form.Show()
            Dim done = False
            AddHandler box.FilterCompleted, Sub() done = True
            ' A whole number finds the Integer column as text and the Double column by value.
            box.SetFiltertext = "2"
            Assert.True(Pump(Function() done))
            Assert.Equal(2, table.DefaultView.Count)
            done = False
            box.SetFiltertext = "Wien"
            Assert.True(Pump(Function() done))
            Assert.Equal(2, table.DefaultView.Count)

            Dim header = DirectCast(grid.Columns("Nr").HeaderCell, ADGV.ADGVColumnHeaderCell)
            header.FilterMenu.Show(grid, grid.Columns("Nr"), Drawing.Point.Empty)
            header.FilterMenu.FilterUnCheckNode("1")
            header.FilterMenu.FilterCommit()
            Assert.Equal("([Nr] = 3)", grid.FilterString)
            Assert.Equal(1, table.DefaultView.Count)
            Assert.Equal("Anzahl: 1", label.Text)
            header.SetSorting(ADGV.ADGVSortType.DESC)
            Assert.Equal("[Nr] DESC", grid.SortString)
        End Using
    End Sub

    ' T15: margins in mm become the page settings' hundredths of an inch, from every margin box.
    <Fact>
    Public Sub T15_PrinterSettingsMargins()
        Using uc As New ucPrinterSettings()
            uc.PrinterSettings = New PrinterSettings()
            Dim changes = 0
            AddHandler uc.PrinterSettingsChanged, Sub() changes += 1
            Dim numTop = Find(Of NumericUpDown)(uc, "numTop")
            numTop.Value = 20
            Assert.Equal(79, uc.PrinterSettings.DefaultPageSettings.Margins.Top)
            Dim before = changes
            GetType(Control).GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(numTop, {New KeyEventArgs(Keys.D5)})
            Assert.Equal(before + 1, changes)
        End Using
    End Sub

    ' T15: the quality box shows the page settings' resolution (the stand-in printer has 300 and 600 dpi).
    <Fact>
    Public Sub T15_PrinterSettingsQuality()
        Using form As New Form()
            Dim uc As New ucPrinterSettings()
            form.Controls.Add(uc)
            form.Show()
            Dim ps As New PrinterSettings()
            ps.DefaultPageSettings.PrinterResolution = ps.PrinterResolutions.Cast(Of PrinterResolution)().First(Function(r) r.X = 600)
            uc.PrinterSettings = ps
            Assert.Equal("Custom (600 dpi)", Find(Of ComboBox)(uc, "cmbQuality").Text)
        End Using
        ' Settings given before the control's Load keep their paper and quality once it loads.
        Using form As New Form()
            Dim uc As New ucPrinterSettings()
            form.Controls.Add(uc)
            Dim ps As New PrinterSettings()
            ps.DefaultPageSettings.PaperSize = ps.PaperSizes.Cast(Of PaperSize)().First(Function(p) p.PaperName = "Letter")
            ps.DefaultPageSettings.PrinterResolution = ps.PrinterResolutions.Cast(Of PrinterResolution)().First(Function(r) r.X = 600)
            uc.PrinterSettings = ps
            form.Show()
            Assert.Equal("Letter", Find(Of ComboBox)(uc, "cmbPaper").Text)
            Assert.Equal("Custom (600 dpi)", Find(Of ComboBox)(uc, "cmbQuality").Text)
        End Using
    End Sub

    ' T16: the copy dialog checks the structure, copies it and closes with OK.
    <Fact>
    Public Sub T16_ExtendedFileCopyDialog()
        Dim src = Path.Combine(Path.GetTempPath(), "efc_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(src, "sub"))
        File.WriteAllText(Path.Combine(src, "sub", "a.txt"), "Inhalt")
        Dim dst = src & "_kopie"
        Using dlg As New FExtendedFileCopy()
            dlg.Show()
            dlg.ExtendedFileCopy.QuellOrdner = src
            dlg.ExtendedFileCopy.ZielOrdner = dst
            Find(Of Button)(dlg, "cmdCheck").PerformClick()
            Find(Of Button)(dlg, "cmdCopy").PerformClick()
            Assert.True(Pump(Function() dlg.DialogResult = DialogResult.OK))
        End Using
        Assert.Equal("Inhalt", File.ReadAllText(Path.Combine(dst, "sub", "a.txt")))
    End Sub

    ' T17: the camera control shows frames of the (stand-in) device and takes a photo.
    <Fact>
    Public Sub T17_CameraTakesPhoto()
        Using form As New Form()
            Dim cam As New Multimedia.Camera.Camera()
            form.Controls.Add(cam)
            Dim taken = False
            AddHandler cam.PhotoTaken, Sub() taken = True
            form.Show()
            Assert.True(Pump(Function() cam.Photo IsNot Nothing))
            Find(Of Button)(cam, "cmdTakePhoto").PerformClick()
            Assert.True(taken)
        End Using
    End Sub

    ' T18: the Python console window runs typed commands, blocks included.
    <Fact>
    Public Sub T18_PythonConsole()
        Using win As New UIIronTextBox.FIpyIW()
            win.Show()
            Assert.Equal("42" & vbLf, win.IpyConsole.DoCommand("6 * 7"))
            win.IpyConsole.DoCommand("def f(x):")
            win.IpyConsole.DoCommand("    return x + 1")
            win.IpyConsole.DoCommand("")
            Assert.Equal("3" & vbLf, win.IpyConsole.DoCommand("print(f(2))"))
        End Using
    End Sub

    ' T19: the folder tree reads folders in the background; file details come from the shell.
    <Fact>
    Public Sub T19_AsyncTreeView()
        Dim dir = Path.Combine(Path.GetTempPath(), "atv_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "Unterordner"))
        File.WriteAllText(Path.Combine(dir, "plan.dwg"), "x")
        File.WriteAllText(Path.Combine(dir, "notiz.tmp"), "x")
        Using form As New Form()
            Dim tree As New AsyncTreeView() With {.ImageList = New ImageList(), .FilesExclude = "*.tmp"}
            form.Controls.Add(tree)
            form.Show()
            tree.BaseDir = dir
            Assert.True(Pump(Function() tree.Nodes(0).Nodes.Count > 0))
            Assert.Equal({"Unterordner", "plan.dwg"}, tree.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray())
            Assert.Equal(";;;;;;;", tree.GetFileInfo(Path.Combine(dir, "plan.dwg")))
        End Using
    End Sub

    ' T20: the named property grid: found by its name; an edit in the grid goes to the external listeners first,
    ' which can keep it from the grid's own listeners.
    <Fact>
    Public Sub T20_NamedPropertyGrid()
        Using form As New Form()
            Dim grid As New TORTERIOPropertyGrid("T20"), target As New Label With {.Text = "alt"}
            form.Controls.Add(grid)
            form.Show()
            Assert.Same(grid, TORTERIOPropertyGrid.Instance("T20"))
            grid.SelectedObject = target
            Dim items As New List(Of GridItem) From {grid.PropertyGrid.SelectedGridItem}
            While items(0).Parent IsNot Nothing : items(0) = items(0).Parent : End While
            Dim i = 0
            While i < items.Count
                items.AddRange(items(i).GridItems.Cast(Of GridItem))
                i += 1
            End While
            Dim text = items.First(Function(x) x.PropertyDescriptor?.Name = "Text")
            Dim seen As New List(Of String)
            AddHandler grid.PropertyValueChangedExternal, Sub(sender, e)
                                                              seen.Add("extern " & e.PropertyName & "=" & CStr(e.NewValue))
                                                              e.Handled = CStr(e.NewValue) = "stop"
                                                          End Sub
            AddHandler grid.PropertyValueChanged, Sub(sender, e) seen.Add("intern " & e.PropertyName)
            For Each value In {"neu", "stop"}
                text.PropertyDescriptor.SetValue(target, value)
                GetType(PropertyGrid).GetMethod("OnPropertyValueChanged", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                    Invoke(grid.PropertyGrid, {New PropertyValueChangedEventArgs(text, "alt")})
            Next
            Assert.Equal({"extern Text=neu", "intern Text", "extern Text=stop"}, seen)
        End Using
    End Sub

    ' T21
    <Fact>
    Public Sub T21_ChangeMarker()
        Using form As New Form()
            Dim txt As New TextBox()
            form.Controls.Add(txt)
            Dim marker As New ControlContentChangedProvider(txt)
            marker.SetNotification(txt, "geändert")
            Assert.Equal("geändert", marker.GetError(txt))
            Assert.NotNull(marker.Icon)
            marker.ClearNotification(txt)
            Assert.Equal("", marker.GetError(txt))
        End Using
    End Sub

    ' T25: WPF does not run under Mono (the drag-drop wrapper's WPF field already fails to load);
    ' the calendar and loading overlay pages are compiled into the library.
    <Fact>
    Public Sub T25_WpfPagesCompiled()
        Dim asm = GetType(LogHandler).Assembly
        Using r As New Resources.ResourceReader(asm.GetManifestResourceStream("TORTERIO.g.resources"))
            Dim names = r.Cast(Of DictionaryEntry).Select(Function(e) CStr(e.Key)).ToList()
            Assert.Contains("calendar/calendar.baml", names)
            Assert.Contains("loadinggrid.baml", names)
        End Using
    End Sub

    ' T22: HighDPIInfo's screen calls and ClipboardWatcher's viewer (answered under Mono by the stand-in library
    ' from the X display).
    <Fact>
    Public Sub T22_WindowsHelpers()
        Dim dpi = Tools.HighDPIInfo.GetScreenDPI()
        Assert.InRange(dpi.X, 50.0F, 400.0F)
        Dim grid As New DataGridView()
        grid.RowTemplate.Height = 20
        Tools.HighDPIInfo.CorrectDPIScaleForControl(grid)
        Assert.Equal(CInt(20 * dpi.X / 96), grid.RowTemplate.Height)

        Dim watcher = ClipboardWatcher.Singleton, texts As New List(Of String)
        AddHandler watcher.TextChanged, Sub(sender, text) texts.Add(text)
        watcher.RaiseChangeEvent = False
        Clipboard.SetText("T22 muted")
        Pump(Function() False, 500)
        Assert.Empty(texts)
        watcher.RaiseChangeEvent = True
        Clipboard.SetText("T22 copied")
        Assert.True(Pump(Function() texts.Contains("T22 copied")))
        ' One change of the clipboard raises the event once, as on Windows.
        Pump(Function() False, 500)
        Assert.Equal({"T22 copied"}, texts)
    End Sub
End Class
