' The host's report and document windows (TORTERIO.BLL.DRARALIO FReports/FDoc, TORTERIO.BLL.Report
' ListSelection/Word/Functions). Missing from the code base; written from Begehung.Core's
' callers. Word output is a real file (the .dotx copied and filled); Excel goes through 011's Excel.WriteExcel.
Imports System.Data.Common
Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Forms
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL.DRARALIO
    Public Enum ReportWindowStyle
        Normal
        Form
        BGFull_FormFull
    End Enum

    Public Enum EnumReportAusgabe
        NonModal
        StandardReport
        Bildschirm
    End Enum

    ''' <summary>Report window: finds the report SelectedReport in the reports folder. Word/Excel
    ''' templates (.dotx/.xltx) go to UpdateReportDataSetEvent, RDLC reports run their query with
    ''' the SQL parameters (text values put in place) into the viewer.</summary>
    Public Class FReports
        Inherits Form
        Public Enum FilterScope
            Element
            BegehungRundgang
            BGH
            Custom
        End Enum

        Public Class ReportControlPart
            Public Property ReportViewer As New Microsoft.Reporting.WinForms.ReportViewer With {.Dock = DockStyle.Fill}
        End Class

        Public Event UpdateReportDataSetEvent(sender As Object, e As LROOE.UpdateReportDataSetEventArgs)
        Private ReadOnly m_Path As String
        Private ReadOnly m_Connection As DbConnection
        Public Property Filter As FilterScope
        Public ReadOnly Property SQLParameters As New Dictionary(Of String, String)
        Public ReadOnly Property ReportParameters As New List(Of Microsoft.Reporting.WinForms.ReportParameter)
        Public ReadOnly Property ReportControl As New ReportControlPart
        Public Property SelectedReport As String
        Public Property SelectReportEnabled As Boolean = True
        Public Property SelElemEnabled As Boolean = True
        Public Property SelGesEnabled As Boolean = True
        Public Property SelLiegEnabled As Boolean = True
        Public Property SelObjEnabled As Boolean = True

        Public Sub New(path As String, area As String, users As String(), connection As DbConnection, searchText As String, user As String, style As ReportWindowStyle, ausgabe As Object)
            m_Path = path
            m_Connection = connection
            Width = 900
            Height = 700
            Controls.Add(ReportControl.ReportViewer)
        End Sub

        Public Sub RunReport()
            Dim file = If(Directory.Exists(m_Path), Directory.GetFiles(m_Path, SelectedReport & ".*").FirstOrDefault(), Nothing)
            If file Is Nothing Then Throw New FileNotFoundException("Bericht nicht gefunden: " & SelectedReport, SelectedReport)
            Dim ext = IO.Path.GetExtension(file)
            If ext.ToLower() <> ".rdlc" Then
                RaiseEvent UpdateReportDataSetEvent(Me, New LROOE.UpdateReportDataSetEventArgs With {.ReportExtension = ext, .ReportName = SelectedReport, .ReportPath = file})
                Return
            End If
            Dim lr = ReportControl.ReportViewer.LocalReport
            lr.ReportPath = file
            lr.SetParameters(ReportParameters)
            Dim rdl = XDocument.Load(file)
            For Each q In rdl.Descendants().Where(Function(x) x.Name.LocalName = "Query")
                Dim sql = q.Elements().First(Function(x) x.Name.LocalName = "CommandText").Value
                For Each p In SQLParameters
                    sql = sql.Replace(p.Key, p.Value)
                Next
                Dim cmd = m_Connection.CreateCommand()
                cmd.CommandText = sql
                If m_Connection.State <> ConnectionState.Open Then m_Connection.Open()
                Dim t As New DataTable(CType(q.Parent.Attribute("Name"), String))
                Using r = cmd.ExecuteReader()
                    t.Load(r)
                End Using
                lr.DataSources(t.TableName) = t
            Next
            ReportControl.ReportViewer.RefreshReport()
        End Sub
    End Class

    ''' <summary>Documents of a reference key: the files in the document folder
    ''' (DocServerPath\category\refKey); with write rights files can be added.</summary>
    Public Class FDoc
        Inherits Form
        Private ReadOnly m_Lst As New ListBox With {.Dock = DockStyle.Fill}
        Private ReadOnly m_Category As Integer
        Private ReadOnly m_RefKey As String
        Public Property DocServerPath As String
        Public Property DocServerVerifyPath As String
        Public Property DocServerTimeOut As Integer
        Public Property DocServerUse As Boolean

        Public Sub New(ds As TORTERIODataSource, manager As Object, title As String, category As Integer, art As Integer, refKey As String, allowWrite As Boolean)
            Text = title
            m_Category = category
            m_RefKey = refKey
            Controls.Add(m_Lst)
            Dim add As New Button With {.Text = "Hinzufügen", .Dock = DockStyle.Bottom, .Enabled = allowWrite}
            AddHandler add.Click, Sub()
                                      Using dlg As New OpenFileDialog
                                          If dlg.ShowDialog(Me) = DialogResult.OK Then
                                              Report.Functions.CopyToDocuments(dlg.FileName, Folder)
                                              LoadFiles()
                                          End If
                                      End Using
                                  End Sub
            AddHandler m_Lst.DoubleClick, Sub() If m_Lst.SelectedItem IsNot Nothing Then Process.Start(Path.Combine(Folder, m_Lst.SelectedItem.ToString()))
            Controls.Add(add)
            AddHandler Load, Sub() LoadFiles()
        End Sub

        Public ReadOnly Property Folder As String
            Get
                Return Report.Functions.DocumentFolder(DocServerPath, m_Category.ToString(), m_RefKey)
            End Get
        End Property

        Private Sub LoadFiles()
            m_Lst.Items.Clear()
            If Directory.Exists(Folder) Then m_Lst.Items.AddRange(Directory.GetFiles(Folder).Select(Function(f) Path.GetFileName(f)).ToArray())
        End Sub
    End Class
End Namespace

Namespace Global.TORTERIO.BLL.Report
    ''' <summary>Pick rows of a table by ticking the column "Selected".</summary>
    Public Class ListSelection
        Inherits Form
        Private ReadOnly m_Table As DataTable
        Private ReadOnly m_Col As String

        Public Sub New(dt As DataTable, mode As Integer, selectColumn As String, preselect As Boolean, title As String, hiddenColumns As List(Of String))
            m_Table = dt
            m_Col = selectColumn
            Text = title
            Width = 600
            Height = 450
            If Not dt.Columns.Contains(selectColumn) Then dt.Columns.Add(selectColumn, GetType(Boolean)).DefaultValue = preselect
            For Each r As DataRow In dt.Rows
                If IsDBNull(r(selectColumn)) Then r(selectColumn) = preselect
            Next
            Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .DataSource = dt, .AllowUserToAddRows = False}
            AddHandler grid.DataBindingComplete, Sub()
                                                     For Each c As DataGridViewColumn In grid.Columns
                                                         c.Visible = Not hiddenColumns.Contains(c.DataPropertyName.ToLower())
                                                     Next
                                                 End Sub
            Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
            Controls.Add(grid)
            Controls.Add(ok)
            AcceptButton = ok
        End Sub

        Public Function GetSelectedRows() As DataRow()
            Return m_Table.Select("[" & m_Col & "] = True")
        End Function
    End Class

    ''' <summary>A Word document from a .dotx template: the template's copy as .docx with each
    ''' «COLUMN» / {COLUMN} of the text replaced by the first row's value.</summary>
    Public Class Word
        Public Shared Sub NewWordFromTemplate(ds As TORTERIODataSource, template As String, target As String, dt As DataTable)
            File.Copy(template, target, True)
            Using zip = ZipFile.Open(target, ZipArchiveMode.Update)
                Dim ct = zip.GetEntry("[Content_Types].xml")
                If ct IsNot Nothing Then Rewrite(ct, Function(x) x.Replace("wordprocessingml.template.main+xml", "wordprocessingml.document.main+xml"))
                Dim doc = zip.GetEntry("word/document.xml")
                If doc IsNot Nothing AndAlso dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Rewrite(doc, Function(x)
                                     For Each c As DataColumn In dt.Columns
                                         Dim v = Security.SecurityElement.Escape(dt.Rows(0)(c).ToString())
                                         x = x.Replace("«" & c.ColumnName & "»", v).Replace("{" & c.ColumnName & "}", v)
                                     Next
                                     Return x
                                 End Function)
                End If
            End Using
        End Sub

        Private Shared Sub Rewrite(e As ZipArchiveEntry, f As Func(Of String, String))
            Dim text As String
            Using r As New StreamReader(e.Open())
                text = r.ReadToEnd()
            End Using
            Using s = e.Open()
                s.SetLength(0)
                Using w As New StreamWriter(s, New Text.UTF8Encoding(False))
                    w.Write(f(text))
                End Using
            End Using
        End Sub
    End Class

    Public Class Functions
        Friend Shared Function DocumentFolder(docServerPath As String, category As String, refKey As String) As String
            Dim root = If(String.IsNullOrEmpty(docServerPath), Path.Combine(Path.GetTempPath(), "TORTERIO_DOCS"), docServerPath)
            Return Path.Combine(root, category, refKey)
        End Function

        Friend Shared Sub CopyToDocuments(file As String, folder As String)
            Directory.CreateDirectory(folder)
            IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)), True)
        End Sub

        ''' <summary>Files a produced report among the documents of refId.</summary>
        Public Shared Sub AddReportToDocuments(file As String, ds As TORTERIODataSource, category As String, art As String, refId As String)
            CopyToDocuments(file, DocumentFolder(Global.DocServerLib.DocServer.SettingDocServerPath, category, refId))
        End Sub
    End Class
End Namespace
