Imports Begehung.Core
Imports TORTERIO
Imports Xunit

''' <summary>BG1: the round list screen ucRGList as the start shows it.</summary>
<Collection("bgh")>
Public Class RoundListTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    Private Shared Function Keys(g As DataGridView) As String()
        Return g.Rows.Cast(Of DataGridViewRow).Select(Function(r) CType(r.DataBoundItem, DataRowView)("RKVID").ToString()).OrderBy(Function(k) k).ToArray()
    End Function

    <Fact>
    Public Sub PropertyListFiltersByRoundsAndShowsTheirStates()
        PropertyService.Set("RKVView.Begehung.ShowRGOnly", True)
        Dim uc As New ucRGList
        Using f = Shown(uc)
            Dim lieg = Ctl(Of DataGridView)(uc, "dgLiegObjList")
            Assert.Equal({"100001-001", "100002-001"}, Keys(lieg))
            Dim first = CType(lieg.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, DataRowView)("RKVID").ToString() = "100001-001").DataBoundItem, DataRowView)
            Assert.Contains("1 Daten hinzugefügt", first("STATUS_TEXT").ToString())
            Ctl(Of CheckBox)(uc, "chkShowRGOnly").Checked = False
            Application.DoEvents()
            Assert.Equal({"100001", "100001-001", "100002", "100002-001"}, Keys(lieg))
        End Using
    End Sub

    <Fact>
    Public Sub SavedColumnLayoutIsAppliedToTheNextList()
        Dim uc As New ucRGList
        Using f = Shown(uc)
            Dim lieg = Ctl(Of DataGridView)(uc, "dgLiegObjList")
            lieg.Columns(1).Width = 211
            Invoke(uc, "cmdSaveView_Click", uc, EventArgs.Empty)
        End Using
        Dim uc2 As New ucRGList
        Using f = Shown(uc2)
            Assert.Equal(211, Ctl(Of DataGridView)(uc2, "dgLiegObjList").Columns(1).Width)
        End Using
    End Sub

    ''' <summary>The customer setup deleted the property list type and then read the deleted row.</summary>
    <Fact>
    Public Sub CustomerSetupDropsThePropertyList()
        Dim uc As New ucRGList
        Using f = Shown(uc)
            PropertyService.Set("RKVView.Costumer", "solvalix_brandschutz")
            Try
                uc.CheckCustomerSetup()
            Finally
                PropertyService.Set("RKVView.Costumer", "")
            End Try
            Assert.DoesNotContain(uc.ListTypesView.Cast(Of DataRowView), Function(r) r("Name").ToString() = "Liegenschaftsliste")
        End Using
    End Sub

    <Fact(Skip:="SelectRundgangListe needs T-SQL's implicit conversions (nvarchar = uniqueidentifier, nvarchar / int, CONVERT(nvarchar|bit, ...)), which the SQL Server stand-in does not make yet.")>
    Public Sub RoundListShowsTheRoundsOfTheChosenObjectAndAll()
        Dim uc As New ucRGList
        Using f = Shown(uc)
            Dim lieg = Ctl(Of DataGridView)(uc, "dgLiegObjList")
            Dim rg = Ctl(Of DataGridView)(uc, "dgRGList")
            lieg.ClearSelection()
            lieg.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, DataRowView)("RKVID").ToString() = "100001-001").Selected = True
            Application.DoEvents()
            Assert.Equal(2, rg.Rows.Count)
            Ctl(Of ComboBox)(uc, "cmbListType").SelectedValue = CInt(ucRGList.ListTypes.Rundgangsliste)
            Application.DoEvents()
            Assert.Equal(3, rg.Rows.Count)
        End Using
    End Sub
End Class
