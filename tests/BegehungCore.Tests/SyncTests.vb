Imports Begehung.Core
Imports TORTERIO.XMLStructure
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
        Dim local As New TORTERIOSqlCEServerDS(IO.Directory.GetFiles(dir).Single())
        Dim rounds = local.RunQuery("SELECT RG_ID FROM [BGH.RG]").Rows.Cast(Of DataRow).Select(Function(r) CType(r("RG_ID"), Guid)).ToList()
        Assert.Contains(db.Rg(1), rounds)
        Assert.DoesNotContain(db.Rg(2), rounds)
        Assert.All(local.RunQuery("SELECT RG_ID FROM [BGH.RG_ELEMENTE_HISTORIE_DATEN]").Rows.Cast(Of DataRow), Sub(r) Assert.Contains(CType(r("RG_ID"), Guid), rounds))
        IO.Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub SyncAgainBringsTheChangedRoundIntoAFileWithoutRgId()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "bgh_sync_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dir)
        ModDBSync.SyncRG(db.Ds, db.Rg(2), dir)
        Dim file = IO.Directory.GetFiles(dir).Single()
        Call New TORTERIOSqlCEServerDS(file).ExcecuteNonQuery("ALTER TABLE [BGH.RG_ELEMENTE_HISTORIE_DATEN] DROP COLUMN RG_ID")
        db.Scalar("UPDATE BGH.RG SET BESCHREIBUNG = 'Runde 3 neu' WHERE RG_ID = @p0", db.Rg(2))
        ModDBSync.SyncRG(db.Ds, db.Rg(2), dir)
        db.Scalar("UPDATE BGH.RG SET BESCHREIBUNG = 'Runde 3' WHERE RG_ID = @p0", db.Rg(2))
        Dim local As New TORTERIOSqlCEServerDS(file)
        Assert.Equal("Runde 3 neu", local.GetValue("SELECT BESCHREIBUNG FROM [BGH.RG] WHERE RG_ID = @id", local.GetNewParameter("@id", db.Rg(2))))
        Assert.Contains(db.Rg(2), local.RunQuery("SELECT RG_ID FROM [BGH.RG_ELEMENTE_HISTORIE_DATEN]").Rows.Cast(Of DataRow).Select(Function(r) r("RG_ID")))
        IO.Directory.Delete(dir, True)
    End Sub
End Class
