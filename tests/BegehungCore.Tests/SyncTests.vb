Imports Begehung.Core
Imports Xunit

''' <summary>BG7: the offline copy of a round, through the Sync Framework and SQL Server Compact stand-ins.</summary>
<Collection("bgh")>
Public Class SyncTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub SyncCopiesTheRoundAndItsPreviousOnly()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "bgh_sync_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dir)
        ModDBSync.SyncRG(db.Ds, db.Rg(1), dir)
        Dim local As New DataSet
        local.ReadXml(IO.Directory.GetFiles(dir).Single(), XmlReadMode.ReadSchema)
        Dim rounds = local.Tables("BGH.RG").Rows.Cast(Of DataRow).Select(Function(r) CType(r("RG_ID"), Guid)).ToList()
        Assert.Contains(db.Rg(1), rounds)
        Assert.DoesNotContain(db.Rg(2), rounds)
        Assert.All(local.Tables("BGH.RG_ELEMENTE_HISTORIE_DATEN").Rows.Cast(Of DataRow), Sub(r) Assert.Contains(CType(r("RG_ID"), Guid), rounds))
        IO.Directory.Delete(dir, True)
    End Sub
End Class
