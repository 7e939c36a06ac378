Imports System.Reflection
Imports System.Windows.Forms
Imports Spendenverwaltung
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts FMain the way the program does, in a fresh working folder, and answers the message
''' boxes and dialogs the form opens.
''' </summary>
Public MustInherit Class FormTest
    Implements IDisposable

    Protected ReadOnly Form As FMain
    Protected ReadOnly Folder As String
    Protected ReadOnly Messages As New List(Of String)
    Friend Shared ReadOnly Settings As Global.Spendenverwaltung.My.MySettings = Global.Spendenverwaltung.My.MySettings.Default

    Protected Sub New()
        Folder = IO.Path.Combine(IO.Path.GetTempPath(), "spenden-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        IO.Directory.SetCurrentDirectory(Folder)
        Settings.IsTestvbBK = False
        Settings.IsTestFreigabe = False
        Form = New FMain()
        Run(Sub() Form.Show())
    End Sub

    ''' <summary>
    ''' Runs an action of the form; every message box is answered with answer and its text kept;
    ''' a dialog form is handed to onDialog.
    ''' </summary>
    Protected Sub Run(action As Action, Optional answer As DialogResult = DialogResult.Yes, Optional onDialog As Action(Of Form) = Nothing)
        Dim t As New Timer With {.Interval = 30}
        Dim busy As Boolean = False
        AddHandler t.Tick, Sub()
                               If busy Then Return
                               busy = True
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                                   If f.GetType.Name = "MessageBoxForm" AndAlso f.Visible Then
                                       Messages.Add(CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                       f.DialogResult = answer
                                   ElseIf onDialog IsNot Nothing AndAlso f IsNot Form AndAlso f.Modal AndAlso f.Visible Then
                                       onDialog(f)
                                   End If
                               Next
                               busy = False
                           End Sub
        t.Start()
        Try
            action()
            For i As Integer = 1 To 5
                Application.DoEvents()
            Next
        Finally
            t.Stop()
            t.Dispose()
        End Try
    End Sub

    Protected Function Query(sql As String) As DataTable
        Return DBLayer.RunQuery(DBLayer.DataSource, sql)
    End Function

    Protected Function AddDonation(vorname As String, nachname As String, geb As Date, spende As Double, jahr As Integer, Optional plz As String = "") As Guid
        Dim uid As Guid = Guid.Empty
        DBLayer.InsertUpdateSpenden(DBLayer.DataSource, uid, "", vorname, nachname, geb, "", "", "", "", "", plz, "", "", "", spende, jahr, "", "")
        Return uid
    End Function

    ''' <summary>
    ''' Grid row of a donation, found by its UID.
    ''' </summary>
    Protected Function GridRow(uid As Guid) As DataGridViewRow
        Return Form.dgvSpenden.Rows.Cast(Of DataGridViewRow).First(Function(r) Not r.IsNewRow AndAlso CType(r.Cells("colUID").Value, Guid) = uid)
    End Function

    ''' <summary>
    ''' Raises a grid cell event the way a mouse click does.
    ''' </summary>
    Protected Sub ClickCell(eventName As String, column As DataGridViewColumn, row As DataGridViewRow)
        GetType(DataGridView).GetMethod("On" & eventName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form.dgvSpenden, {New DataGridViewCellEventArgs(column.Index, row.Index)})
    End Sub

    ''' <summary>
    ''' Double-clicks a grid cell as the mouse does: the pointer to the cell's middle, then the grid's
    ''' window messages of a double-click (button down, up, double-click, up).
    ''' </summary>
    Protected Sub DoubleClickCell(column As DataGridViewColumn, row As DataGridViewRow)
        Dim r = Form.dgvSpenden.GetCellDisplayRectangle(column.Index, row.Index, False)
        Dim p As New Drawing.Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
        Cursor.Position = Form.dgvSpenden.PointToScreen(p)
        For Each msg In {&H201, &H202, &H203, &H202}
            GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form.dgvSpenden, {Message.Create(Form.dgvSpenden.Handle, msg, New IntPtr(If(msg = &H202, 0, 1)), New IntPtr(p.Y << 16 Or p.X))})
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
        Form.Dispose()
        DBLayer.DataSource.Close()
    End Sub
End Class
