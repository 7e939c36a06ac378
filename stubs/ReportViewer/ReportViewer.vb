' Stand-in for the RDLC report viewer (Microsoft.ReportViewer.WinForms, not served by any
' registry). Only what Begehung.Core calls: a viewer control whose LocalReport holds the report
' file, its parameters and data; RefreshReport shows the data rows as a plain grid.
Imports System.Windows.Forms

Namespace Microsoft.Reporting.WinForms
    Public Class ReportParameter
        Public Property Name As String
        Public Property Values As New List(Of String)
        Public Sub New(name As String, value As String)
            Me.Name = name
            Values.Add(value)
        End Sub
    End Class

    Public Class LocalReport
        Public Property DisplayName As String
        Public Property ReportPath As String
        Public ReadOnly Property Parameters As New List(Of ReportParameter)
        Public ReadOnly Property DataSources As New Dictionary(Of String, DataTable)
        Public Sub SetParameters(p As IEnumerable(Of ReportParameter))
            Parameters.AddRange(p)
        End Sub
    End Class

    Public Class ReportViewer
        Inherits UserControl
        Private ReadOnly m_Grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True}
        Public ReadOnly Property LocalReport As New LocalReport

        Public Sub New()
            Controls.Add(m_Grid)
        End Sub

        Public Sub RefreshReport()
            m_Grid.DataSource = LocalReport.DataSources.Values.FirstOrDefault()
        End Sub
    End Class
End Namespace
