' A form lists employees and months in two grids, then builds SQL clause fragments from the
' selected tab and the checked rows and passes them to a report manager that shows and runs one
' fixed report. Load fills m_ds and m_Mitarbeiter, which the click handler reads, so Load must run
' before a report is started. HID is shared across instances and limits the workplace tab to one
' workplace when "all" is unchecked.
Imports TORTERIO.XMLStructure, TORTERIO.PlugInLib, TORTERIO.BLL.LROOE
Imports Microsoft.Reporting.WinForms

Public Class ReportSOLVALIX
    Private m_ds As TORTERIODataSource
    Private m_Mitarbeiter As DataTable
    Private m_Monat As DataTable
    ''' <summary>
    ''' Shared field, so setting HID on any instance changes it for every ReportSOLVALIX.
    ''' </summary>
    Public Shared m_SelectedHID As String
    ''' <summary>
    ''' Read only in Load, so it must be set before the form loads to affect which employees are
    ''' listed.
    ''' </summary>
    Private _AstJahr As Integer

    Property HID As String
        Get
            Return m_SelectedHID
        End Get
        Set(ByVal value As String)
            m_SelectedHID = value
        End Set
    End Property

    Property AstJahr As Integer
        Get
            Return _AstJahr
        End Get
        Set(ByVal value As Integer)
            _AstJahr = value
        End Set
    End Property

    Private Sub Report_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Turned off so the grids show only their designer-defined columns, including the Checked
        ' column that the filters read.
        dgMitarbeiter.AutoGenerateColumns = False
        dgMonat.AutoGenerateColumns = False

        ' The click handler reuses this data source for the report's connection.
        m_ds = XMLProject.ActiveProject.DefaultDataSource

        m_Mitarbeiter = DBLayer.GetMitarbeiter(m_ds, AstJahr)

        m_Monat = DBLayer.GetMonth(m_ds)


        dgMitarbeiter.DataSource = m_Mitarbeiter
        dgMonat.DataSource = m_Monat

        dgMitarbeiter.AllowUserToAddRows = False
    End Sub

    Private Sub btnRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRun.Click
        Try
            Dim mitarbeiter As String = ""
            Dim ast As String = ""
            Dim monat As String = ""
            Dim order As String = ""
            Dim filter_ast As String = ""

            Dim hids As String() = New String() {"000000-000-000"}
            Dim rptManager As New FReports(PlugInManager.ReportsPath, "BGH", hids, m_ds.Connection, "", "", ReportWindowStyle.Normal, EnumReportAusgabe.Bildschirm)

            rptManager.Filter = FReports.FilterScope.BGH

            ' The employee clause is built whatever tab is selected; the workplace and month
            ' tabs clear it again below.
            Dim checkedRows As DataRow() = m_Mitarbeiter.Select("Checked  = 1")
            ' Each checked CRUID is quoted with single quotes doubled, and TrimEnd drops the last
            ' comma, so the IDs a and O'B give "and ixu.Id IN ('a','O''B')".
            If checkedRows IsNot Nothing AndAlso checkedRows.Count > 0 Then
                mitarbeiter = "and ixu.Id IN ("
                For Each dr As DataRow In checkedRows
                    mitarbeiter &= "'" & Replace(dr("CRUID").ToString(), "'", "''") & "',"
                Next
                mitarbeiter = mitarbeiter.TrimEnd(",")
                mitarbeiter &= ")"
            End If
            ' The tab in front decides which fragments stay filled. Fragments that are unused stay
            ' empty strings, and filter_ast becomes the report's FilterArt text.
            Select Case tabconReport.SelectedTab.Name
                Case tabAst.Name
                    mitarbeiter = ""

                    filter_ast = "Alle Arbeitsstätten"
                    If cbAll.CheckState = CheckState.Unchecked Then
                        ast = "and EL_ID = '" + Replace(HID, "'", "''") + "'"
                        filter_ast = "je Arbeitsstätte"
                    End If
                    order = "order by rgs.NAME, convert(nvarchar(20),BEGINN_DT,102) desc, rgs.ErstellerName, convert(nvarchar(200), rgs.BESCHREIBUNG)"

                ' If no employee is checked, mitarbeiter stays empty and filter_ast and order are
                ' also left empty.
                Case tabMitarbeiter.Name
                    checkedRows = m_Mitarbeiter.Select("Checked  = 1")
                    If checkedRows IsNot Nothing AndAlso checkedRows.Count > 0 Then
                        mitarbeiter = "and ixu.Id IN ("
                        For Each dr As DataRow In checkedRows
                            mitarbeiter &= "'" & Replace(dr("CRUID").ToString(), "'", "''") & "',"
                        Next
                        mitarbeiter = mitarbeiter.TrimEnd(",")
                        mitarbeiter &= ")"

                        filter_ast = "je Mitarbeiter"
                        order = "order by rgs.ErstellerName, convert(nvarchar(20),BEGINN_DT,102) desc, rgs.NAME,convert(nvarchar(200), rgs.BESCHREIBUNG)"

                    End If
                Case tabMonat.Name
                    mitarbeiter = ""

                    ' Filterung nach Monat
                    checkedRows = m_Monat.Select("Checked = 1")
                    ' If no month is checked, monat, filter_ast and order all stay empty.
                    If checkedRows IsNot Nothing AndAlso checkedRows.Count > 0 Then
                        monat = "and ("
                        For Each dr As DataRow In checkedRows
                            ' The first pair gets no " or " prefix. Two checked rows give "and (
                            ' (…) or  (…))", with each pair matching one month number and year.
                            If monat <> "and (" Then
                                monat &= " or "
                            End If
                            monat &= " ("
                            monat &= "Month(BEGINN_DT) = '" & dr("month") & "' and year(BEGINN_DT) = '" & dr("year") & "')"
                        Next
                        monat &= ")"
                        filter_ast = "je Monat"
                        ' Style 102 formats the date as yyyy.mm.dd, so its first seven characters
                        ' group rows by year and month, newest first.
                        order = "order by left(convert(nvarchar(20),BEGINN_DT,102),7) desc,rgs.NAME, convert(nvarchar(20),BEGINN_DT,102) desc , rgs.ErstellerName, convert(nvarchar(200), rgs.BESCHREIBUNG)"

                    End If
            End Select

            ' These name/value pairs carry the raw clause text to the report manager.
            rptManager.SQLParameters.Add("@ast", ast)
            rptManager.SQLParameters.Add("@mitarbeiter", mitarbeiter)
            rptManager.SQLParameters.Add("@monat", monat)
            rptManager.SQLParameters.Add("@order", order)

            rptManager.SelectedReport = "RG_SOLVALIX"
            ' The report is fixed to RG_SOLVALIX, and the user cannot pick another one.
            rptManager.SelectReportEnabled = False

            rptManager.ReportParameters.Add(New ReportParameter("FilterArt", filter_ast))

            ' The report window is shown before the report runs.
            rptManager.Show()

            rptManager.RunReport()

        Catch ex As Exception
            ' Any failure while building or running the report is caught here and shown with its
            ' message. It is not rethrown.
            TORTERIO.LogHandler.ShowError(GetType(ReportSOLVALIX), "Fehler beim Ausführen des Berichts " & vbCrLf & ex.Message, ex)
        End Try
    End Sub


End Class
