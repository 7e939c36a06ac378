Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Public Class ucPrinterSettings

    ''' <summary>
    ''' Holds the object the host assigns; the handlers write every change straight into it, and no
    ''' copy is kept.
    ''' </summary>
    Private m_PrinterSettings As PrinterSettings

    Public Event PrinterSettingsChanged As EventHandler
    ''' <summary>
    ''' Setting a value fills the lists first and then selects from them. Setting Nothing stores it
    ''' but leaves the controls as they were.
    ''' </summary>
    Public Property PrinterSettings As PrinterSettings
        Get
            Return m_PrinterSettings
        End Get
        Set(ByVal value As PrinterSettings)
            m_PrinterSettings = value
            If Not value Is Nothing Then
                SetCurrentPrinter()
                ' Must follow SetCurrentPrinter, because it searches the paper list that
                ' SetCurrentPrinter builds.
                LoadSettingsFromSettings()
            End If
        End Set
    End Property

    ''' <summary>
    ''' While True, the change handlers ignore events raised by the code itself filling or selecting
    ''' controls, so loading does not write values back into the settings.
    ''' </summary>
    Private m_RejectEvents As Boolean = False

#Region "API"

    Private Const DM_DUPLEX As Integer = &H1000
    Private Const DM_IN_BUFFER As Integer = 8
    Private Const DM_OUT_BUFFER As Integer = 2
    Private Const PRINTER_ACCESS_ADMINISTER As Integer = &H4
    ''' <summary>
    ''' 14 is DM_IN_BUFFER (8), DM_IN_PROMPT (4) and DM_OUT_BUFFER (2): merge the given DEVMODE,
    ''' show the driver dialog, then write the result.
    ''' </summary>
    Private Const DM_OUT_BUFFER_ALL As Integer = 14
    Private Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000
    ''' <summary>
    ''' Adds up to &amp;HF000C.
    ''' </summary>
    Private Const PRINTER_ALL_ACCESS As Integer = STANDARD_RIGHTS_REQUIRED Or PRINTER_ACCESS_ADMINISTER Or PRINTER_ACCESS_USE
    Private Const PRINTER_ACCESS_USE As Integer = &H8
    Private Const CCDEVICENAME As Short = 32
    Private Const CCFORMNAME As Short = 32

    <DllImport("kernel32.dll", EntryPoint:="GlobalLock")>
    Private Shared Function GlobalLock(ByVal hMem As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalUnlock")>
    Private Shared Function GlobalUnlock(ByVal hMem As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalFree")>
    Private Shared Function GlobalFree(ByVal hMem As IntPtr) As Boolean
    End Function

    <DllImport("winspool.Drv", EntryPoint:="OpenPrinterW", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function OpenPrinter(<MarshalAs(UnmanagedType.LPWStr)> ByVal szPrinter As String, ByRef hPrinter As IntPtr, ByRef pd As PRINTER_DEFAULTS) As Boolean
    End Function

    <DllImport("winspool.Drv", EntryPoint:="ClosePrinter", ExactSpelling:=True, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function ClosePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.Drv", EntryPoint:="DocumentPropertiesW", ExactSpelling:=True, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function DocumentProperties(ByVal hwnd As IntPtr, ByVal hPrinter As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal pDeviceName As String, ByVal pDevModeOutput As IntPtr, ByVal pDevModeInput As IntPtr, ByVal fMode As Integer) As Integer
    End Function

    <DllImport("winspool.Drv", EntryPoint:="AdvancedDocumentPropertiesW", ExactSpelling:=True, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function AdvancedDocumentProperties(ByVal hwnd As IntPtr, ByVal hPrinter As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal pDeviceName As String, ByVal pDevModeOutput As IntPtr, ByVal pDevModeInput As IntPtr) As Integer
    End Function

    Public Structure PRINTER_DEFAULTS
        Public pDatatype As IntPtr
        Public pDevMode As IntPtr
        Public DesiredAccess As Integer
    End Structure

#End Region

#Region "Load / Unload"

    Private Sub ucPrinterSettings_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Keeps the designer from listing the machine's printers.
        If Not Me.DesignMode Then
            LoadInstalledPrinters()
        End If
    End Sub

    ''' <summary>
    ''' Alle installierten Drucker laden.
    ''' </summary>
    Private Sub LoadInstalledPrinters()
        Try
            For Each Printer As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                cmbPrinter.Items.Add(Printer)
            Next
            ' Load may run after the property was set. Selecting by name only works once the names
            ' are in the list, so the selection is repeated here, and the stored settings are
            ' selected again in the rebuilt lists.
            SetCurrentPrinter()
            If Not m_PrinterSettings Is Nothing Then LoadSettingsFromSettings()
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucPrinterSettings), "Fehler bei der Druckerauswahl!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Aktuellen Drucker und dessen Einstellungen laden.
    ''' </summary>
    Private Sub SetCurrentPrinter()
        Try
            If Not m_PrinterSettings Is Nothing Then
                m_RejectEvents = True
                cmbPrinter.SelectedItem = m_PrinterSettings.PrinterName
                ' Margins are in hundredths of an inch, and 0.254 turns them into millimetres. For
                ' example, 100 gives 25.4 mm.
                Dim dLeft As Double = m_PrinterSettings.DefaultPageSettings.Margins.Left * 0.254
                Dim dTop As Double = m_PrinterSettings.DefaultPageSettings.Margins.Top * 0.254
                Dim dRight As Double = m_PrinterSettings.DefaultPageSettings.Margins.Right * 0.254
                Dim dBottom As Double = m_PrinterSettings.DefaultPageSettings.Margins.Bottom * 0.254
                ' Clamps to the control's range; assigning a Value outside Minimum and Maximum
                ' throws. With the default range 0 to 100, a margin of 500 (127 mm) shows as 100.
                numLeft.Value = If(dLeft > numLeft.Maximum, numLeft.Maximum, If(dLeft < numLeft.Minimum, numLeft.Minimum, dLeft))
                numTop.Value = If(dTop > numTop.Maximum, numTop.Maximum, If(dTop < numTop.Minimum, numTop.Minimum, dTop))
                numRight.Value = If(dRight > numRight.Maximum, numRight.Maximum, If(dRight < numRight.Minimum, numRight.Minimum, dRight))
                numBottom.Value = If(dBottom > numBottom.Maximum, numBottom.Maximum, If(dBottom < numBottom.Minimum, numBottom.Minimum, dBottom))
                ' The list is rebuilt for each printer and sorted by name.
                cmbPaper.DataSource = (From papersize As PaperSize In m_PrinterSettings.PaperSizes.Cast(Of Object)()
                                       Select papersize
                                       Order By papersize.PaperName).ToArray()
                cmbPaper.DisplayMember = "PaperName"
                ' Each item is an anonymous object that keeps the original PrinterResolution in
                ' its quality field. The quality handler depends on that field name.
                cmbQuality.DataSource = (From quality As PrinterResolution In m_PrinterSettings.PrinterResolutions.Cast(Of Object)()
                                         Select dpiX = quality.X, dpiY = quality.Y, kind = quality.Kind,
                                                kindName = quality.Kind.ToString() & If(quality.X > 0, " (" & quality.X & " dpi)", ""),
                                                quality
                                         Order By dpiX).ToArray()
                cmbQuality.DisplayMember = "kindName"
                ' Monochrome printers cannot be switched to colour.
                optColor.Enabled = m_PrinterSettings.SupportsColor
                m_RejectEvents = False
            End If
        Catch ex As Exception
            ' The lists stay as far as they were filled; the user's changes count again.
            m_RejectEvents = False
            LogHandler.ShowError(GetType(ucPrinterSettings), "Fehler beim Auswählen des Druckers!", ex)
        End Try
    End Sub

#End Region

#Region "Load / Save Settings"
    ''' <summary>
    ''' Aktuelle Druckereinstellungen vom Drucker laden.
    ''' </summary>
    Private Sub LoadSettingsFromPrinter()
    End Sub

    ''' <summary>
    ''' Aktuelle Druckereinstellungen von den Settings laden.
    ''' </summary>
    Private Sub LoadSettingsFromSettings()
        Try
            m_RejectEvents = True
            For Each objPageSize As PaperSize In cmbPaper.Items
                ' Matched by Kind, not by reference, because the page settings hold their own
                ' PaperSize instance. Custom sizes share one Kind, so the first one in name order
                ' is taken.
                If objPageSize.Kind = m_PrinterSettings.DefaultPageSettings.PaperSize.Kind Then
                    cmbPaper.SelectedItem = objPageSize
                    Exit For
                End If
            Next
            Dim res As PrinterResolution = m_PrinterSettings.DefaultPageSettings.PrinterResolution
            cmbQuality.SelectedItem = cmbQuality.Items.Cast(Of Object)().FirstOrDefault(Function(q) q.kind = res.Kind AndAlso q.dpiX = res.X AndAlso q.dpiY = res.Y)
            ' The radio buttons follow what the printer supports, not the Color value of the page
            ' settings.
            optMono.Checked = Not m_PrinterSettings.SupportsColor
            optColor.Checked = m_PrinterSettings.SupportsColor
            ' These strings must match the designer's items exactly, or no entry is selected.
            cmbOrientation.SelectedItem = If(m_PrinterSettings.DefaultPageSettings.Landscape, "Querformat", "Hochformat")
            m_RejectEvents = False
        Catch ex As Exception
            m_RejectEvents = False
            LogHandler.ShowError(GetType(ucPrinterSettings), "Fehler beim Laden der Druckereinstellungen!", ex)
        End Try
    End Sub

#End Region

#Region "ComboBox / Option Changed"

    ''' <summary>
    ''' Event wenn Drucker geändert-
    ''' </summary>
    Private Sub cmbPrinter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPrinter.SelectedIndexChanged
        If Not m_RejectEvents Then
            m_RejectEvents = True
            ' This must run before SetCurrentPrinter, which reads the paper sizes and resolutions
            ' of the newly named printer.
            m_PrinterSettings.PrinterName = CStr(cmbPrinter.SelectedItem)
            SetCurrentPrinter()
            LoadSettingsFromSettings()
            ' SetCurrentPrinter and LoadSettingsFromSettings both end by clearing the flag, so
            ' this call does write the margins.
            MarginsChanged()
            RaiseEvent PrinterSettingsChanged(Me, EventArgs.Empty)
            m_RejectEvents = False
        End If
    End Sub

    ''' <summary>
    ''' Event wenn Papierart geändert.
    ''' </summary>
    Private Sub cmbPaper_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbPaper.SelectedValueChanged
        If Not m_RejectEvents Then
            ' With the flag set, MarginsChanged returns at once here, and only the event below is
            ' raised.
            m_RejectEvents = True
            m_PrinterSettings.DefaultPageSettings.PaperSize = CType(cmbPaper.SelectedItem, PaperSize)
            ' Also stores the chosen PaperSize under a shared property key.
            PropertyService.Set(Of Object)("RKVView.Printing.Printer.PageKind", cmbPaper.SelectedItem)
            MarginsChanged()
            RaiseEvent PrinterSettingsChanged(Me, EventArgs.Empty)
            m_RejectEvents = False
        End If
    End Sub

    ''' <summary>
    ''' Event wenn Orientation geändert.
    ''' </summary>
    Private Sub cmbOrientation_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrientation.SelectedIndexChanged
        If Not m_RejectEvents Then
            ' Compares against the designer text "Querformat".
            m_PrinterSettings.DefaultPageSettings.Landscape = (cmbOrientation.SelectedItem = "Querformat")
            RaiseEvent PrinterSettingsChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Event wenn Druckqualität geändert.
    ''' </summary>
    Private Sub cmbQuality_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbQuality.SelectedValueChanged
        If Not m_RejectEvents Then
            ' With no ValueMember, SelectedValue is the whole anonymous item. Its quality field is
            ' read late-bound, so renaming it in the query fails only at run time.
            m_PrinterSettings.DefaultPageSettings.PrinterResolution = CType(cmbQuality.SelectedValue.quality, PrinterResolution)
            RaiseEvent PrinterSettingsChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Event wenn Farbe geändert.
    ''' </summary>
    Private Sub optMono_CheckedChanged(sender As Object, e As EventArgs) Handles optColor.CheckedChanged, optMono.CheckedChanged
        ' Both buttons fire on one switch and write the same value. No PrinterSettingsChanged
        ' event is raised here.
        If Not m_RejectEvents AndAlso Not m_PrinterSettings Is Nothing Then m_PrinterSettings.DefaultPageSettings.Color = optColor.Checked
    End Sub

    ''' <summary>
    ''' Event wenn Seitenränder geändert.
    ''' </summary>
    Private Sub numLeft_ValueChanged(sender As Object, e As EventArgs) Handles numTop.ValueChanged, numLeft.ValueChanged, numRight.ValueChanged, numBottom.ValueChanged
        MarginsChanged()
    End Sub

    ''' <summary>
    ''' Event wenn Seitenränder geändert.
    ''' </summary>
    Private Sub numLeft_KeyUp(sender As Object, e As KeyEventArgs) Handles numLeft.KeyUp, numTop.KeyUp, numRight.KeyUp, numBottom.KeyUp
        MarginsChanged()
    End Sub

    ''' <summary>
    ''' Seitenränder neu setzen.
    ''' </summary>
    Private Sub MarginsChanged()
        If Not m_RejectEvents AndAlso Not m_PrinterSettings Is Nothing Then
            Dim margins As New Margins()
            ' Millimetres times 10 gives tenths of a millimetre. These convert to thousandths of
            ' an inch, and dividing by 10 gives the hundredths that Margins expects. For example,
            ' 20 mm becomes 200, then 787.4, then 78.74, and CInt makes it 79. Reading it back
            ' gives 79 × 0.254 = 20.066 mm.
            margins.Left = CInt(PrinterUnitConvert.Convert(CDbl(numLeft.Value * 10D), PrinterUnit.TenthsOfAMillimeter, PrinterUnit.ThousandthsOfAnInch) / 10)
            margins.Right = CInt(PrinterUnitConvert.Convert(CDbl(numRight.Value * 10D), PrinterUnit.TenthsOfAMillimeter, PrinterUnit.ThousandthsOfAnInch) / 10)
            margins.Top = CInt(PrinterUnitConvert.Convert(CDbl(numTop.Value * 10D), PrinterUnit.TenthsOfAMillimeter, PrinterUnit.ThousandthsOfAnInch) / 10)
            margins.Bottom = CInt(PrinterUnitConvert.Convert(CDbl(numBottom.Value * 10D), PrinterUnit.TenthsOfAMillimeter, PrinterUnit.ThousandthsOfAnInch) / 10)
            m_PrinterSettings.DefaultPageSettings.Margins = margins
            RaiseEvent PrinterSettingsChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Event wenn Einstellungen geändert
    ''' </summary>
    Public Sub OnPrinterSettingsChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Lets the host raise the event with a sender of its own.
        RaiseEvent PrinterSettingsChanged(sender, e)
    End Sub

#End Region

#Region "OpenPrinterPropertiesDialog"

    Private Sub cmdPrinterSettingsDlg_Click(sender As Object, e As EventArgs) Handles cmdPrinterSettingsDlg.Click
        Try
            ' ParentForm is Nothing when the control sits on no form; the resulting exception is
            ' caught and logged below.
            OpenPrinterPropertiesDialog(m_PrinterSettings, Me.ParentForm.Handle)
            m_RejectEvents = True
            ' This clears the flag again, so the MarginsChanged call below takes effect.
            LoadSettingsFromSettings()
            MarginsChanged()
            RaiseEvent PrinterSettingsChanged(Me, EventArgs.Empty)
            m_RejectEvents = False
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucPrinterSettings), "Fehler beim öffnen der Druckereigenschaften.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Backup der Funktionen.
    ''' </summary>
    ''' <param name="printerSettings">Druckereinstellungen</param>
    ''' <param name="pHandle">Handle des übergeordneten Fensters</param>
    Public Sub OpenPrinterPropertiesDialog(printerSettings As PrinterSettings, pHandle As IntPtr)
        Dim pPrinterName As String = printerSettings.PrinterName
        Dim hPrinter As System.IntPtr
        ' Open Printer handle
        Dim pDefault As New PRINTER_DEFAULTS
        ' If the printer cannot be opened, nothing happens and no error is shown.
        If OpenPrinter(pPrinterName, hPrinter, pDefault) Then
            ' Obtain PrinterSettings struct pointer
            Dim hDevMode As IntPtr = printerSettings.GetHdevmode(printerSettings.DefaultPageSettings)
            ' DocumentProperties needs a pointer, not the global handle.
            Dim pDevMode As IntPtr = GlobalLock(hDevMode)
            ' Get required buffer size
            Dim iDevModeSize As Integer = DocumentProperties(pHandle, hPrinter, printerSettings.PrinterName, IntPtr.Zero, IntPtr.Zero, 0)
            ' Allocate buffer space
            Dim hDevModeNew As IntPtr = Marshal.AllocHGlobal(iDevModeSize + 100)
            ' Get printer properties
            Dim r As Integer = DocumentProperties(pHandle, hPrinter, printerSettings.PrinterName, hDevModeNew, pDevMode, DM_OUT_BUFFER_ALL)
            ' Free PrinterSettings pointer
            GlobalUnlock(hDevMode)
            ' Settings are only applied when the user confirms with OK.
            If r = 1 Then
                ' Set PrinterSettings to new devmode
                printerSettings.SetHdevmode(hDevModeNew)
                ' The page settings are set separately; otherwise they keep the previous paper and
                ' orientation. Both calls must come before the buffer is freed.
                printerSettings.DefaultPageSettings.SetHdevmode(hDevModeNew)
                Dim devMode As PrinterSettingsHelper.DEVMODE = CType(Marshal.PtrToStructure(hDevMode, GetType(PrinterSettingsHelper.DEVMODE)), PrinterSettingsHelper.DEVMODE)
            End If
            ' Free Printer Properties
            Marshal.FreeHGlobal(hDevModeNew)
            ' Close Printer handle
            ClosePrinter(hPrinter)
        End If
    End Sub

    ''' <summary>
    ''' Backup der Anzeige der Druckereigenschaften
    ''' </summary>
    ''' <param name="printerSettings">Druckereinstellungen</param>
    ''' <param name="pHandle">Handle des übergeordneten Fensters</param>
    Public Sub OpenPrinterPropertiesDialog2(printerSettings As PrinterSettings, pHandle As IntPtr)
        Dim hPrinter As IntPtr
        Dim dwNeeded As Integer
        Dim pc As IntPtr
        Dim dwReturned As Integer
        Try
            ' Step 4:
            ' Allocate a global memory block for the DEVMODE structure to
            ' receive the printer setup information and copy the default
            ' printer DEVMODE structure into the new buffer.
            Dim hDevMode As IntPtr = printerSettings.GetHdevmode(printerSettings.DefaultPageSettings)
            pc = GlobalLock(hDevMode)

            Dim pPrinterName As String = printerSettings.PrinterName
            ' Step 2:
            ' Start by opening the printer.
            Dim pDefault As New PRINTER_DEFAULTS
            Call OpenPrinter(pPrinterName, hPrinter, pDefault)

            ' Step 3:
            ' Retrieve the required size of the buffer.
            ' (a) Set the mode (dwReturned) to zero. This causes the
            ' return value to be the number of bytes needed.
            dwReturned = 0

            ' (b) Do not pass an output buffer. DocumentProperties calculates
            ' the correct size and returns this value in dwNeeded.
            dwNeeded = DocumentProperties(pHandle, hPrinter, printerSettings.PrinterName, IntPtr.Zero, IntPtr.Zero, dwReturned)
            ' Step 5:
            ' (a) Check value in dwNeeded. If this value is less than zero,
            '    DocumentProperties failed, and no dialog is displayed.
            If (dwNeeded < 0) Then
                ' With no arguments, the exception takes the last Win32 error code.
                Throw New Win32Exception()
            Else
                ' Other errors may occur.
                Marshal.GetLastWin32Error()
            End If

            Dim newDevMode As IntPtr = IntPtr.Zero
            ' Step 6:
            ' Allocate a buffer of dwNeeded bytes and display the printer
            ' dialog box; the settings are retrieved from the printer driver.
            Dim result As Integer = 2
            If (dwNeeded > 0) Then
                newDevMode = Marshal.AllocHGlobal(dwNeeded)
                dwReturned = DM_OUT_BUFFER_ALL
                result = DocumentProperties(pHandle, IntPtr.Zero, printerSettings.PrinterName, newDevMode, pc, dwReturned)
            Else
                ' Other errors may occur.
                Marshal.GetLastWin32Error()
            End If

            GlobalUnlock(hDevMode)

            ' Step 8:
            ' If the result is IDOK (1), the new settings are in newDevMode.
            If Not (newDevMode = IntPtr.Zero) AndAlso (result = 1) Then
                ' Set PrinterSettings to new devmode
                printerSettings.SetHdevmode(newDevMode)
                printerSettings.DefaultPageSettings.SetHdevmode(newDevMode)
                ' Free newDevMode
                Marshal.FreeHGlobal(newDevMode)
            End If

            ' Free PrinterSettings pointer
            GlobalFree(hDevMode)
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucPrinterSettings), "Fehler beim öffnen der Druckereigenschaften.", ex)
        End Try
    End Sub

#End Region

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' 500 × 500 hundredths of an inch is 5 × 5 inches, or 127 mm square.
        Dim psCustom As New PaperSize("Custom", 500, 500)
        Me.PrinterSettings.DefaultPageSettings.PaperSize = psCustom
    End Sub
End Class
