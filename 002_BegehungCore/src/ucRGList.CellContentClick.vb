' Handles clicks on the document and default-report cells of dgRGList. The document column opens a
' modal document dialog for the clicked row. The report column opens a non-modal report window for
' the row's RG_ID. Errors in the report branch are reported by its own handler, and all other
' errors fall through to the outer one.
Imports TORTERIO.ADGV
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure
Imports dalreto.ws.tools._Local.Logger15.BaseClasses
Imports System.ComponentModel
Imports Begehung.Core.FilterHelper
Imports TORTERIO.BLL.DRARALIO
Imports TORTERIO.SS.Core
Imports TORTERIO.BLL
Imports System.IO
Imports DocServerLib
Imports System.Resources
Imports System.Windows

Partial Public Class ucRGList
    Inherits System.Windows.Forms.UserControl

    Private Sub dgRGList_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgRGList.CellContentClick
        Try
            ' Clicks on headers give an index of -1, so they are ignored before any row or column
            ' lookup.
            If e.RowIndex > -1 AndAlso e.ColumnIndex > -1 Then
                Dim drv As DataRowView = dgRGList.Rows(e.RowIndex).DataBoundItem

                ''Dokument
                If dgRGList.Columns(e.ColumnIndex).Name = colDocuments.Name Then

                    ' The category "3000" and word 1 are created up front because the dialog below
                    ' uses the same 3000 and 1. Neither result is checked, so the dialog opens
                    ' either way.
                    Dim success = TORTERIO.BLL.FMDocuments.CreateCategory(_dataSource, "3000", ProvidedName, "BEGEHUNG", ProvidedName)
                    success = TORTERIO.BLL.FMDocuments.CreateWord(_dataSource, 3000, 1, "Rundgang")

                    ' The dialog opens only when exactly one row is selected; a click with no
                    ' selection or several selected rows does nothing.
                    If dgRGList.SelectedRows.Count = 1 Then
                        Dim createdDate = CType(drv("CRDAT"), Date)
                        ' The title is the RundgangArt name for RG_TYP_ID, then "_", then
                        ' ToX14Date of CRDAT. If no member matches, GetName returns Nothing and
                        ' the title starts with "_".
                        Dim metaTitle As String = System.Enum.GetName(GetType(TORTERIO.BLL.FMBegehung.RundgangArt), drv("RG_TYP_ID")) & "_" & TORTERIO.BLL.FMCommon.ToX14Date(createdDate)
                        Dim doc As TORTERIO.BLL.DRARALIO.FDoc
                        If Me.cmbListType.SelectedValue = ListTypes.Liegenschaftsliste Then
                            ' In Liegenschaftsliste mode the key is the selected dgLiegObjList
                            ' row's RKVID, then "-", then RG_ID. If that grid has no selected row,
                            ' SelectedRows(0) throws and the outer handler reports it.
                            doc = New TORTERIO.BLL.DRARALIO.FDoc(_dataSource, PlugInManager.Instance, metaTitle, 3000, 1, CType(Me.dgLiegObjList.SelectedRows(0).DataBoundItem, DataRowView)("RKVID").ToString & "-" & drv("RG_ID").ToString, m_Pol.AllowWrite)
                        Else
                            doc = New TORTERIO.BLL.DRARALIO.FDoc(_dataSource, PlugInManager.Instance, metaTitle, 3000, 1, drv("RG_ID").ToString, m_Pol.AllowWrite)
                        End If
                        doc.DocServerPath = DocServer.SettingDocServerPath
                        doc.DocServerVerifyPath = DocServer.SettingDocServerVerifyPath
                        doc.DocServerTimeOut = DocServer.SettingDocServerTimeOut
                        doc.DocServerUse = DocServer.SettingUseDocServer
                        doc.ShowDialog()
                        ' ShowDialog is modal, so the dialog is disposed only after the user
                        ' closes it.
                        doc.Dispose()
                        doc = Nothing
                    End If

                    ''Report
                ElseIf dgRGList.Columns(e.ColumnIndex).Name = colDefaultReport.Name Then
                    Try
                        ' Both the DBNull check and the empty-string check must pass before a
                        ' report is opened.
                        If Not IsDBNull(drv("DEFAULT_REPORT")) Then

                            If drv("DEFAULT_REPORT").ToString <> String.Empty Then

                                ' RG_ID is wrapped in single quotes (42 becomes '42'). The loop
                                ' below compares rows in this same form, and it is passed as
                                ' @rgids.
                                Dim Filters As String = "'" & drv("RG_ID").ToString & "'"
                                Dim param() As String = {"000000-000-000"}
                                Dim searchText As String = ""
                                Dim ReportDir As String = PlugInManager.ReportsPath
                                Dim r As New TORTERIO.BLL.DRARALIO.FReports(ReportDir, "BGH", param, _dataSource.Connection, searchText, TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.Name, ReportWindowStyle.Normal, EnumReportAusgabe.NonModal)
                                r.Filter = DRARALIO.FReports.FilterScope.BegehungRundgang
                                AddHandler r.UpdateReportDataSetEvent, AddressOf UpdateReportDataSet

                                ' Only the clicked RG_ID is marked IS_CHECKED in m_RgTable, and
                                ' every other row is cleared.
                                For Each dr As DataRow In m_RgTable.Rows
                                    If "'" & dr("RG_ID").ToString & "'" = Filters Then
                                        dr("IS_CHECKED") = True
                                    Else
                                        dr("IS_CHECKED") = False
                                    End If
                                Next

                                r.SQLParameters.Add("@rgids", Filters)

                                Dim Caption = drv("BESCHREIBUNG").ToString
                                r.Text = Caption
                                ' Only the display name is sanitized, for example "A/B" becomes
                                ' "A_B". The window text set above keeps the original description.
                                For Each c As Char In IO.Path.GetInvalidFileNameChars()
                                    Caption = Caption.Replace(c, "_"c)
                                Next

                                r.StartPosition = FormStartPosition.CenterScreen
                                r.Show()
                                ' The report is selected after Show and run immediately
                                ' afterwards.
                                r.SelectedReport = CStr(drv("DEFAULT_REPORT"))
                                r.RunReport()

                                ' The sanitized caption becomes the LocalReport display name,
                                ' which the viewer uses as the default export file name.
                                r.ReportControl.ReportViewer.LocalReport.DisplayName = Caption

                            End If
                        End If
                    Catch ex As Exception
                        TORTERIO.LogHandler.ShowError(GetType(ucRGList), "Fehler beim Öffnen des Berichts.", ex)
                    End Try

                End If
            End If
        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(ucRGList), "Fehler beim Öffnen der Dokumente.", ex)
        End Try
    End Sub
End Class
