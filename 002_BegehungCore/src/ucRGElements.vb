' Shows a grid of element-history rows for one RG id, each with a type display name, the element
' id and an info string built from its matching data-history rows. The constructor stores both
' ids. Load then takes the active project's default data source and builds the grid. The
' apply-filter button runs the filter and room-data fill through DBLayer and then rebuilds the
' grid.
Imports TORTERIO
Imports TORTERIO.XMLStructure

Public Class ucRGElements

    Private m_RGId As Guid
    Private m_RgAbschnId As Guid

    Private m_ds As TORTERIODataSource


    Public Sub New(ByVal rgId As Guid, ByVal rgAbschnId As Guid)

        InitializeComponent()
        m_RGId = rgId
        m_RgAbschnId = rgAbschnId

    End Sub

    Private Sub ucRGElements_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' m_ds must be set before LoadElements runs, since both DBLayer selects read from it.
        m_ds = XMLProject.ActiveProject.DefaultDataSource
        ucElementFilter.RGId = m_RGId
        LoadElements()

    End Sub

    Private Sub LoadElements()

        Try

            Dim elementHistRows As DataTable = DBLayer.SelectElementHistorie(m_ds, m_RGId)
            Dim elementDatenHistRows As DataTable = DBLayer.SelectElementDatenHistorie(m_ds, m_RGId)

            Dim ergTable As New DataTable
            ergTable.Columns.Add("EL_TYP_NAME", GetType(String))
            ergTable.Columns.Add("EL_ID", GetType(String))
            ergTable.Columns.Add("EL_INFO", GetType(String))

            For Each elDr As DataRow In elementHistRows.Rows

                Dim elRow As DataRow = ergTable.NewRow()
                elRow("EL_TYP_NAME") = DBLayer.RGElementTypeToDisplayName(elDr("EL_TYP_ID"))
                elRow("EL_ID") = elDr("EL_ID")

                ' Picks the data-history rows whose RG_EL_HIST_ID equals this element's, comparing
                ' it as quoted text.
                Dim elDatenDrs() As DataRow = elementDatenHistRows.Select("RG_EL_HIST_ID='" & elDr("RG_EL_HIST_ID").ToString() & "'")

                Dim info As String = ""
                If elDatenDrs.Length > 0 Then
                    For Each dr As DataRow In elDatenDrs
                        ' Uses the display name when it is not empty and the internal name
                        ' otherwise; e.g. names "" and "Breite" with value 2 add "Breite: 2 ".
                        info &= If(dr("EL_DATEN_ANZ_NAME").ToString = String.Empty, dr("EL_DATEN_NAME"), dr("EL_DATEN_ANZ_NAME"))
                        info &= ": " & dr("EL_DATEN_WERT") & " "
                    Next
                End If

                elRow("EL_INFO") = info
                ergTable.Rows.Add(elRow)

            Next

            ' Each load binds a fresh table, so a reload replaces the earlier rows.
            dgElements.DataSource = ergTable

        Catch ex As Exception
            LogHandler.ShowError(GetType(ucRGElements), "Fehler beim laden der Elementliste." & vbNewLine & ex.Message, ex)
        End Try

    End Sub

    Private Sub cmdApplyFilter_Click(sender As System.Object, e As System.EventArgs) Handles cmdApplyFilter.Click

        Try
            DBLayer.ApplyElementFilter(m_ds, m_RGId)
            DBLayer.FillRaumdaten(m_RGId, m_RgAbschnId)

            ' Reloads so the grid shows the rows as they are after the filter and fill.
            LoadElements()

            MsgBox("Elemente wurden erfolgreich übernommen.", MsgBoxStyle.Information)

        Catch ex As Exception
            LogHandler.ShowError(GetType(ucRGElements), "Fehler beim übernehmen der Daten." & vbNewLine & ex.Message, ex)
        End Try

    End Sub

End Class
