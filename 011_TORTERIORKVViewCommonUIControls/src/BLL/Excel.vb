Imports MiniExcelLibs

Namespace Global.TORTERIO.BLL.Report

    ''' <summary>
    ''' Name and target of an Excel report: OutPutPath is the .xlsx file, in the temp folder for a grid export, and
    ''' in My Documents (name_yyyyMMddHHmmss.xlsx) for a report made from a template.
    ''' </summary>
    Public Class ExcelReportConfig
        Public Property ReportName As String
        Public Property TemplatePath As String
        Public Property OutPutPath As String
        Public Property WriteHeaders As Boolean = True

        Public Sub New(reportName As String)
            Me.ReportName = reportName
            OutPutPath = IO.Path.Combine(IO.Path.GetTempPath(), reportName & ".xlsx")
        End Sub

        Public Sub New(reportName As String, templatePath As String)
            Me.ReportName = reportName
            Me.TemplatePath = templatePath
            OutPutPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), reportName & "_" & Now.ToString("yyyyMMddHHmmss") & ".xlsx")
        End Sub
    End Class

    Public Class Excel
        ''' <summary>
        ''' Writes each table of the data set as a sheet of its name to config.OutPutPath.
        ''' </summary>
        Public Shared Sub WriteExcel(ds As TORTERIO.XMLStructure.TORTERIODataSource, data As DataSet, config As ExcelReportConfig, overwrite As Boolean)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(config.OutPutPath))
            MiniExcel.SaveAs(config.OutPutPath, data, config.WriteHeaders, overwriteFile:=overwrite)
        End Sub
    End Class

End Namespace
