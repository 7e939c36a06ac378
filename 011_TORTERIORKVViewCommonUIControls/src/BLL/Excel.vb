Imports MiniExcelLibs

Namespace Global.TORTERIO.BLL.Report

    ''' <summary>
    ''' Name and target of an Excel report: OutPutPath is the .xlsx file, by default in the temp folder.
    ''' </summary>
    Public Class ExcelReportConfig
        Public Property ReportName As String
        Public Property OutPutPath As String
        Public Property WriteHeaders As Boolean = True

        Public Sub New(reportName As String)
            Me.New(reportName, IO.Path.GetTempPath())
        End Sub

        Public Sub New(reportName As String, reportPath As String)
            Me.ReportName = reportName
            OutPutPath = IO.Path.Combine(reportPath, reportName & ".xlsx")
        End Sub
    End Class

    Public Class Excel
        ''' <summary>
        ''' Writes each table of the data set as a sheet of its name to config.OutPutPath.
        ''' </summary>
        Public Shared Sub WriteExcel(ds As TORTERIO.XMLStructure.TORTERIODataSource, data As DataSet, config As ExcelReportConfig, overwrite As Boolean)
            MiniExcel.SaveAs(config.OutPutPath, data, config.WriteHeaders, overwriteFile:=overwrite)
        End Sub
    End Class

End Namespace
