' Provides data access for lookup values, rating scales with their levels, tour types and
' inspection elements, all as shared members of DBLayer working against a TORTERIODataSource.
' Writes go either through hand-written parameterised INSERT text or through InsertUpateManager:
' columns are registered with AddDataParameter, key conditions with AddWhereParameter, and a
' Perform call runs the statement. Reads return DataTables or, for lookups, a dictionary keyed by
' ID. Scale levels belong to a scale through RG_BEWERTUNGSART_ID, so deleting a scale removes its
' levels first. The inspection queries share one join pattern that turns per-name rows of the
' element data table into columns.
Imports System.Data.Common
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

Partial Public Class DBLayer

    ''' <summary>
    ''' Fetches only ID and VALUE_INT for the given area and sub-area and maps each ID to its
    ''' integer value. A NULL value becomes 0, so the caller cannot tell a stored 0 from a missing
    ''' value.
    ''' </summary>
    Public Shared Function SelectLookupValuesIntegerDictionary(ds As TORTERIODataSource, bereich As String, subBereich As String) As Dictionary(Of Guid, Integer)
        Dim result = New Dictionary(Of Guid, Integer)
        Dim res = SelectLookupValues(ds, bereich, subBereich, "ID,VALUE_INT")
        For Each row As DataRow In res.Rows
            ' Dictionary.Add throws on a repeated key, so two rows with the same ID make the whole
            ' call fail instead of keeping one of them.
            result.Add(row("ID"), If(IsDBNull(row("VALUE_INT")), 0, row("VALUE_INT")))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Overwrites both string values of one lookup row by ID. The change is stamped with user id 0
    ''' and the local clock from Now() rather than database time.
    ''' </summary>
    Public Shared Sub UpdateLookupValue(ds As TORTERIODataSource, Id As Guid, Value As String, Value2 As String, Optional ByVal isDeleted As Boolean = False, Optional ByVal valueSort As String = Nothing)
        Dim sql = PrepareSql("@schema.@table", Table_Lookup_Valus)
        Dim im As InsertUpateManager = New InsertUpateManager(ds, sql)
        im.AddDataParameter("VALUE_STR", Value)
        im.AddDataParameter("VALUE_STR2", Value2)
        im.AddDataParameter("CHUID", 0)
        im.AddDataParameter("CHDAT", Now())
        ' IsDeleted is written on every call, so calling without the flag sets the row back to not
        ' deleted.
        im.AddDataParameter("IsDeleted", isDeleted)

        ' VALUE_SORT is added only when a value is given, so passing Nothing leaves the stored
        ' sort value untouched instead of clearing it.
        If Not valueSort Is Nothing Then
            im.AddDataParameter("VALUE_SORT", valueSort)
        End If

        im.AddWhereParameter("ID", Id)
        im.PerformUpdate()
    End Sub

    Public Shared Sub InsertLookupValue(ds As TORTERIODataSource, Bereich As String, Subbereich As String, Name As String, Value As String, Value2 As String, Comment As String, SORT As String)
        Dim sql = "INSERT INTO @schema.@table (ID,BEREICH,SUBBEREICH,NAME,VALUE_STR,VALUE_STR2,Comment,CRUID,CRDAT,CHUID,CHDAT,SORT)" & vbNewLine _
                & "VALUES (NEWID(),@ber,@sub,@name,@val1,@val2,@com,@uid,GETDATE(),@uid,GETDATE(),@sort)"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@ber", Bereich))
        params.Add(ds.GetNewParameter("@sub", Subbereich))
        params.Add(ds.GetNewParameter("@name", Name))
        params.Add(ds.GetNewParameter("@val1", Value))
        params.Add(ds.GetNewParameter("@val2", Value2))
        params.Add(ds.GetNewParameter("@com", Comment))
        params.Add(ds.GetNewParameter("@uid", TORTERIOPlugIn.LROOESecurityProvider.CurrentUser.ID))
        params.Add(ds.GetNewParameter("@sort", SORT))
        ds.ExcecuteNonQuery(PrepareSql(sql, Table_Lookup_Valus), params.ToArray)
    End Sub

    ''' <summary>
    ''' Same insert as the string overload, but the value goes into VALUE_INT. Overload resolution
    ''' picks this one for an Integer argument: passing 5 stores 5 in VALUE_INT, while 5.0 selects
    ''' the Double overload and VALUE_FLOAT.
    ''' </summary>
    Public Shared Sub InsertLookupValue(ds As TORTERIODataSource, Bereich As String, Subbereich As String, Name As String, Value As Integer, Comment As String, SORT As String)
        Dim sql = "INSERT INTO @schema.@table (ID,BEREICH,SUBBEREICH,NAME,VALUE_INT,Comment,CRUID,CRDAT,CHUID,CHDAT,SORT)" & vbNewLine _
            & "VALUES (NEWID(),@ber,@sub,@name,@val,@com,@uid,GETDATE(),@uid,GETDATE(),@sort)"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@ber", Bereich))
        params.Add(ds.GetNewParameter("@sub", Subbereich))
        params.Add(ds.GetNewParameter("@name", Name))
        params.Add(ds.GetNewParameter("@val", Value))
        params.Add(ds.GetNewParameter("@com", Comment))
        params.Add(ds.GetNewParameter("@uid", TORTERIOPlugIn.LROOESecurityProvider.CurrentUser.ID))
        params.Add(ds.GetNewParameter("@sort", SORT))
        ds.ExcecuteNonQuery(PrepareSql(sql, Table_Lookup_Valus), params.ToArray)
    End Sub

    ''' <summary>
    ''' Stores the value in VALUE_FLOAT. The other value columns are not listed, so they receive
    ''' their column defaults.
    ''' </summary>
    Public Shared Sub InsertLookupValue(ds As TORTERIODataSource, Bereich As String, Subbereich As String, Name As String, Value As Double, Comment As String, SORT As String)
        Dim sql = "INSERT INTO @schema.@table (ID,BEREICH,SUBBEREICH,NAME,VALUE_FLOAT,Comment,CRUID,CRDAT,CHUID,CHDAT,SORT)" & vbNewLine _
            & "VALUES (NEWID(),@ber,@sub,@name,@val,@com,@uid,GETDATE(),@uid,GETDATE(),@sort)"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@ber", Bereich))
        params.Add(ds.GetNewParameter("@sub", Subbereich))
        params.Add(ds.GetNewParameter("@name", Name))
        params.Add(ds.GetNewParameter("@val", Value))
        params.Add(ds.GetNewParameter("@com", Comment))
        params.Add(ds.GetNewParameter("@uid", TORTERIOPlugIn.LROOESecurityProvider.CurrentUser.ID))
        params.Add(ds.GetNewParameter("@sort", SORT))
        ds.ExcecuteNonQuery(PrepareSql(sql, Table_Lookup_Valus), params.ToArray)
    End Sub

    ''' <summary>
    ''' Minimal insert with only a string value. No comment or sort is written, and both user
    ''' columns are set to 0 instead of the current user.
    ''' </summary>
    Public Shared Sub InsertLookupValue(ds As TORTERIODataSource, Bereich As String, Subbereich As String, Name As String, Value As String)
        Dim sql = "INSERT INTO @schema.@table (ID,BEREICH,SUBBEREICH,NAME,VALUE_STR,CRUID,CRDAT,CHUID,CHDAT)" & vbNewLine _
                & "VALUES (NEWID(),@ber,@sub,@name,@val1,@uid,GETDATE(),@uid,GETDATE())"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@ber", Bereich))
        params.Add(ds.GetNewParameter("@sub", Subbereich))
        params.Add(ds.GetNewParameter("@name", Name))
        params.Add(ds.GetNewParameter("@val1", Value))
        ' A single @uid parameter feeds both CRUID and CHUID in the VALUES list.
        params.Add(ds.GetNewParameter("@uid", 0))
        ds.ExcecuteNonQuery(PrepareSql(sql, Table_Lookup_Valus), params.ToArray)
    End Sub

    ''' <summary>
    ''' Unlike the other inserts, the caller supplies the row key, so the same lookupId can later be
    ''' passed to UpdateLookupValue. Timestamps come from the client clock, and IsDeleted starts as
    ''' 0.
    ''' </summary>
    Public Shared Sub InsertLookupValue(ds As TORTERIODataSource, Bereich As String, Subbereich As String, Name As String, Value As String, lookupId As Guid, Optional ByVal valueSort As String = Nothing)
        Dim sql = PrepareSql("@schema.@table", Table_Lookup_Valus)
        Dim im As InsertUpateManager = New InsertUpateManager(ds, sql)
        im.AddDataParameter("ID", lookupId)
        im.AddDataParameter("BEREICH", Bereich)
        im.AddDataParameter("SUBBEREICH", Subbereich)
        im.AddDataParameter("NAME", Name)
        im.AddDataParameter("VALUE_STR", Value)
        im.AddDataParameter("CRUID", 0)
        im.AddDataParameter("CHUID", 0)
        im.AddDataParameter("CRDAT", Now())
        im.AddDataParameter("CHDAT", Now())
        im.AddDataParameter("IsDeleted", 0)

        ' VALUE_SORT is added only when given, in the same way as in UpdateLookupValue.
        If Not valueSort Is Nothing Then
            im.AddDataParameter("VALUE_SORT", valueSort)
        End If

        im.PerformInsert()
    End Sub

    ''' <summary>
    ''' Returns every rating scale, sorted by name.
    ''' </summary>
    Public Shared Function SelectEvalScale(ds As TORTERIODataSource) As DataTable
        Dim sql As String
        sql = PrepareSql("SELECT * FROM @schema.@table ORDER BY NAME", Table_RundgangBewertungsart)
        Return ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Reads the same table filtered to one scale id and bound as a parameter, so the result holds
    ''' only rows for that scale.
    ''' </summary>
    Public Shared Function SelectEvalScale(ds As TORTERIODataSource, rgBewertungsartId As Integer) As DataTable
        Dim sql As String
        sql = PrepareSql("SELECT * FROM @schema.@table WHERE RG_BEWERTUNGSART_ID=@id ORDER BY NAME", Table_RundgangBewertungsart)
        Return ds.RunQuery(sql, ds.GetNewParameter("@id", rgBewertungsartId))
    End Function

    ''' <summary>
    ''' With an id, the scale's name is updated and the same id is returned. Without one, a new row
    ''' is inserted and the RG_BEWERTUNGSART_ID produced by PerformInsertIncrementIntPrimary is
    ''' returned. The table name is written out with its schema here instead of going through
    ''' PrepareSql.
    ''' </summary>
    Public Shared Function InsertUpdateEvalScale(ds As TORTERIODataSource, id As Integer?, name As String) As Integer
        Dim sql As String
        sql = "BGH.RG_BEWERTUNGSART"
        Dim im As InsertUpateManager = New InsertUpateManager(ds, sql)
        im.AddDataParameter("NAME", name)

        If id.HasValue Then
            im.AddWhereParameter("RG_BEWERTUNGSART_ID", id.Value)
            im.PerformUpdate()
            Return id.Value
        Else
            Return im.PerformInsertIncrementIntPrimary("RG_BEWERTUNGSART_ID")
        End If
    End Function

    ''' <summary>
    ''' Deletes the scale's levels first and then the scale, so no level row is left referring to a
    ''' removed scale. The two commands run separately, so if the second one fails, the levels are
    ''' already gone.
    ''' </summary>
    Public Shared Sub DeleteEvalScale(ds As TORTERIODataSource, id As Integer)
        ds.ExcecuteNonQuery("DELETE FROM BGH.RG_BEWERTUNGSART_SKALA WHERE RG_BEWERTUNGSART_ID=@id",
                            ds.GetNewParameter("@id", id))
        ds.ExcecuteNonQuery("DELETE FROM BGH.RG_BEWERTUNGSART WHERE RG_BEWERTUNGSART_ID=@id",
                            ds.GetNewParameter("@id", id))
    End Sub

    ''' <summary>
    ''' Returns the levels of one scale, ordered by SORT and then NAME.
    ''' </summary>
    Public Shared Function SelectEvalScaleParts(ds As TORTERIODataSource, evalScaleId As Integer) As DataTable
        Dim sql As String
        sql = PrepareSql("SELECT * FROM @schema.@table WHERE RG_BEWERTUNGSART_ID=@rgbewid ORDER BY SORT,NAME", Table_RundgangBewertungsartSkala)
        Return ds.RunQuery(sql, ds.GetNewParameter("@rgbewid", evalScaleId))
    End Function

    ''' <summary>
    ''' With no evalScalePartId a new level is inserted under the next free level id, which is returned.
    ''' Otherwise the level is updated in place.
    ''' </summary>
    Public Shared Function InsertUpdateEvalScalePart(ds As TORTERIODataSource, evalScaleId As Integer, evalScalePartId As Integer?, name As String, kz As String, gewichtung As String, sort As String) As Integer
        Dim sql As String
        sql = "BGH.RG_BEWERTUNGSART_SKALA"
        Dim im As InsertUpateManager = New InsertUpateManager(ds, sql)
        im.AddDataParameter("NAME", name)
        im.AddDataParameter("KZ", kz)
        im.AddDataParameter("GEWICHTUNG", gewichtung)
        im.AddDataParameter("SORT", sort)

        ' On update, the scale id is a key condition and not a data column, so a level cannot be
        ' moved to another scale here. The level id must match as well.
        If evalScalePartId.HasValue Then
            im.AddWhereParameter("RG_BEWERTUNGSART_ID", evalScaleId)
            im.AddWhereParameter("RG_BEWERTUNGSART_SKALA_ID", evalScalePartId)
            im.PerformUpdate()
            Return evalScalePartId.Value
        Else
            ' On insert, the scale id is written as data so the new row is attached to its scale.
            im.AddDataParameter("RG_BEWERTUNGSART_ID", evalScaleId)
            Return im.PerformInsertIncrementIntPrimary("RG_BEWERTUNGSART_SKALA_ID")
        End If
    End Function

    ''' <summary>
    ''' Both ids must match, so a level id given together with the wrong scale id deletes nothing.
    ''' </summary>
    Public Shared Sub DeleteEvalScalePart(ds As TORTERIODataSource, evalScaleId As Integer, evalScalePartId As Integer)
        ds.ExcecuteNonQuery("DELETE FROM BGH.RG_BEWERTUNGSART_SKALA WHERE RG_BEWERTUNGSART_ID=@idBew AND RG_BEWERTUNGSART_SKALA_ID=@idBewSkala",
                            ds.GetNewParameter("@idBew", evalScaleId),
                            ds.GetNewParameter("@idBewSkala", evalScalePartId))
    End Sub

    ''' <summary>
    ''' Lists all tour types by name.
    ''' </summary>
    Public Shared Function SelectRundgangArten(ds As TORTERIODataSource) As DataTable
        Return ds.RunQuery(PrepareSql("SELECT * FROM @schema.@table ORDER BY NAME", Table_RundgangTyp))
    End Function

    ''' <summary>
    ''' The id is typed Integer, so it reaches the SQL text only as a number; for example, 7 gives
    ''' WHERE RG_TYP_ID=7.
    ''' </summary>
    Public Shared Function SelectRundgangArten(ds As TORTERIODataSource, rgTypId As Integer) As DataTable
        Return ds.RunQuery(PrepareSql("SELECT * FROM @schema.@table WHERE RG_TYP_ID=" & rgTypId & " ORDER BY NAME", Table_RundgangTyp))
    End Function

    ''' <summary>
    ''' Reads the tour type linked to a scale through ds.GetValue and converts it to Integer. There
    ''' is no ORDER BY, so if several tour types use the same scale, the query does not fix which
    ''' one comes back.
    ''' </summary>
    Public Shared Function SelectRundgangArtByBewertungsart(ds As TORTERIODataSource, RG_BEWERTUNGSART_ID As Integer) As Integer
        Return ds.GetValue(PrepareSql("SELECT RG_TYP_ID FROM @schema.@table WHERE RG_BEWERTUNGSART_ID=" & RG_BEWERTUNGSART_ID, Table_RundgangTyp))
    End Function

    ''' <summary>
    ''' Does the reverse lookup of the previous method on the same table, returning the scale id
    ''' stored on one tour type.
    ''' </summary>
    Public Shared Function SelectBewertungsartByRundgangArt(ds As TORTERIODataSource, RG_TYP_ID As Integer) As Integer
        Return ds.GetValue(PrepareSql("SELECT RG_BEWERTUNGSART_ID FROM @schema.@table WHERE RG_TYP_ID=" & RG_TYP_ID, Table_RundgangTyp))
    End Function

    ''' <summary>
    ''' Returns only the element data rows named DOXIMAGE.
    ''' </summary>
    Public Shared Function SelectPruefungenDoxImages(ds As TORTERIODataSource) As DataTable
        Dim sql As String = "select  doximage.* from @schema.@table doximage where doximage.EL_DATEN_NAME = 'DOXIMAGE'"
        Return ds.RunQuery(PrepareSql(sql, Table_ELEMENTE_DATEN))
    End Function

    ''' <summary>
    ''' Gibt alle Prüfungen zurück, welche sich im RG befinden.
    ''' Z.B. Mängel, Maßnahmen
    ''' </summary>
    Public Shared Function SelectPruefungenByRG(ds As TORTERIODataSource, rg_id As Guid) As DataTable
        ' Each attribute of an element is stored as its own row in the element data table, so each
        ' one is pulled in by a separate left join on RG_EL_HIST_ID and EL_DATEN_NAME. A missing
        ' attribute gives NULL in that column instead of dropping the element. DisplayName joins
        ' interval, interval name and name with +; for example, 3, Month and Check give '3 x Month
        ' Check', and under SQL Server's default null handling a single NULL part makes the whole
        ' DisplayName NULL.
        Dim sql As String = "SELECT el.RG_EL_HIST_ID as EL_ID, el.RG_EL_HIST_PID as EL_PID, datname.EL_DATEN_WERT as Name, datinta.EL_DATEN_WERT as Intervallname, datint.EL_DATEN_WERT as Intervall, dattaet.EL_DATEN_WERT as Taetigkeit,datdefnum.EL_DATEN_WERT as DEF_NUMBER,el.EL_TYP,el.EL_ID as ASSIGN_UID,el.EL_TYP as DEF_UID,el.EL_TEMPL_UID as TYPE_UID, pr.*, convert(nvarchar(4000),datint.EL_DATEN_WERT) + ' x ' + convert(nvarchar(4000),datinta.EL_DATEN_WERT) + ' ' + convert(nvarchar(4000),datname.EL_DATEN_WERT) as DisplayName" & vbNewLine
        ' ELEMENT_ICON_B64 is a NULL column and IsEditable is the constant 1, so every row carries
        ' both columns with the same value.
        sql &= ", elname.EL_DATEN_WERT as ELEMENT_NAME,elicon.EL_DATEN_WERT as DOX_IMAGE_ID,NULL as ELEMENT_ICON_B64, datrel.EL_DATEN_WERT as IS_RELEVANT,doxel.EL_ID as ELEMENT_HID,el.BEWERTET" & vbNewLine
        sql &= ",1 as IsEditable" & vbNewLine
        sql &= "FROM @schema.@table0 as el" & vbNewLine
        sql &= "left join @schema.@table1 as datname on el.RG_EL_HIST_ID = datname.RG_EL_HIST_ID And datname.EL_DATEN_NAME = 'DEF_NAME'" & vbNewLine
        sql &= "left join @schema.@table1 as datinta on el.RG_EL_HIST_ID = datinta.RG_EL_HIST_ID AND datinta.EL_DATEN_NAME = 'ITYPE_INTERVALLNAME'" & vbNewLine
        sql &= "left join @schema.@table1 as datint on el.RG_EL_HIST_ID = datint.RG_EL_HIST_ID AND datint.EL_DATEN_NAME = 'ASSIGN_INTERVALL'" & vbNewLine
        sql &= "left join @schema.@table1 as dattaet on el.RG_EL_HIST_ID = dattaet.RG_EL_HIST_ID AND dattaet.EL_DATEN_NAME = 'DEF_COMMENT'" & vbNewLine
        sql &= "left join @schema.@table1 as datdefnum on el.RG_EL_HIST_ID = datdefnum.RG_EL_HIST_ID AND datdefnum.EL_DATEN_NAME = 'DEF_NUMBER'" & vbNewLine
        sql &= "left join @schema.@table1 as datrel on el.RG_EL_HIST_ID = datrel.RG_EL_HIST_ID AND datrel.EL_DATEN_NAME = 'IS_RELEVANT'" & vbNewLine
        sql &= "left join @schema.@table2 as pr on el.RG_EL_HIST_ID = pr.RG_EL_HIST_ID" & vbNewLine
        ' doxel is the parent element of each row, reached through RG_EL_HIST_PID. Its NAME
        ' attribute gives ELEMENT_NAME, and the icon id found under its EL_TYP gives DOX_IMAGE_ID.
        sql &= "left join @schema.@table0 as doxel on el.RG_EL_HIST_PID = doxel.RG_EL_HIST_ID" & vbNewLine
        sql &= "left join @schema.@table1 as elname on doxel.RG_EL_HIST_ID = elname.RG_EL_HIST_ID AND elname.EL_DATEN_NAME = 'NAME'" & vbNewLine
        ' EL_TYP is converted to text so it can be compared with RG_EL_HIST_ID in the data table.
        sql &= "left join @schema.@table1 as elicon on convert(nvarchar(4000),doxel.EL_TYP) = elicon.RG_EL_HIST_ID and elicon.EL_DATEN_NAME = 'ICON_ID'" & vbNewLine
        sql &= "left join @schema.@table1 as doximage on convert(nvarchar(4000),elicon.EL_DATEN_WERT) = doximage.RG_EL_HIST_ID and doximage.EL_DATEN_NAME = 'DOXIMAGE'" & vbNewLine
        ' Only elements of the given tour with EL_TYP_ID 40 are returned.
        sql &= "WHERE el.RG_ID = @rgid and el.EL_TYP_ID = 40" & vbNewLine
        ' The tables are passed in the order of the numbered placeholders: history as @table0,
        ' element data as @table1 and Table_Pruefungen as @table2. The tour id is bound as a
        ' string.
        Return ds.RunQuery(PrepareSql(sql, {Table_ELEMENTE_HISTORIE, Table_ELEMENTE_DATEN, Table_Pruefungen}), ds.GetNewParameter("@rgid", rg_id.ToString))
    End Function

    ''' <summary>
    ''' Collects element ids through SelectRG_EL_HIST_IDs for the given element. It then returns the
    ''' EL_TYP_ID 40 elements whose parent is one of those ids, with the tour's id and description
    ''' joined in.
    ''' </summary>
    Public Shared Function SelectPruefungenByDOXElement(ds As TORTERIODataSource, ByVal RG_EL_HIST_PID As Guid) As DataTable
        Dim elIds = SelectRG_EL_HIST_IDs(ds, RG_EL_HIST_PID)
        Dim sql As String = "SELECT rg.RG_ID, rg.BESCHREIBUNG, el.RG_EL_HIST_ID as EL_ID, el.RG_EL_HIST_PID as EL_PID, datname.EL_DATEN_WERT as Name, datinta.EL_DATEN_WERT as Intervallname, " & vbNewLine
        sql &= "datint.EL_DATEN_WERT as Intervall, dattaet.EL_DATEN_WERT as Taetigkeit,datdefnum.EL_DATEN_WERT as DEF_NUMBER,el.EL_TYP,el.EL_ID as ASSIGN_UID,el.EL_TYP as DEF_UID,el.EL_TEMPL_UID as TYPE_UID, pr.*, " & vbNewLine
        sql &= "convert(nvarchar(4000),datint.EL_DATEN_WERT) + ' x ' + convert(nvarchar(4000),datinta.EL_DATEN_WERT) + ' ' + convert(nvarchar(4000),datname.EL_DATEN_WERT) as DisplayName, " & vbNewLine
        sql &= "datrel.EL_DATEN_WERT as IS_RELEVANT,el.BEWERTET, elname.EL_DATEN_WERT as ELEMENT_NAME,doxel.EL_ID as ELEMENT_HID,elicon.EL_DATEN_WERT as DOX_IMAGE_ID,NULL as ELEMENT_ICON_B64" & vbNewLine
        sql &= "FROM @schema.@table0 as el" & vbNewLine
        sql &= "left join @schema.@table1 as datname on el.RG_EL_HIST_ID = datname.RG_EL_HIST_ID And datname.EL_DATEN_NAME = 'DEF_NAME'" & vbNewLine
        sql &= "left join @schema.@table1 as datinta on el.RG_EL_HIST_ID = datinta.RG_EL_HIST_ID AND datinta.EL_DATEN_NAME = 'ITYPE_INTERVALLNAME'" & vbNewLine
        sql &= "left join @schema.@table1 as datint on el.RG_EL_HIST_ID = datint.RG_EL_HIST_ID AND datint.EL_DATEN_NAME = 'ASSIGN_INTERVALL'" & vbNewLine
        sql &= "left join @schema.@table1 as dattaet on el.RG_EL_HIST_ID = dattaet.RG_EL_HIST_ID AND dattaet.EL_DATEN_NAME = 'DEF_COMMENT'" & vbNewLine
        sql &= "left join @schema.@table1 as datdefnum on el.RG_EL_HIST_ID = datdefnum.RG_EL_HIST_ID AND datdefnum.EL_DATEN_NAME = 'DEF_NUMBER'" & vbNewLine
        sql &= "left join @schema.@table1 as datrel on el.RG_EL_HIST_ID = datrel.RG_EL_HIST_ID AND datrel.EL_DATEN_NAME = 'IS_RELEVANT'" & vbNewLine
        sql &= "left join @schema.@table2 as pr on el.RG_EL_HIST_ID = pr.RG_EL_HIST_ID" & vbNewLine
        sql &= "left join @schema.@table0 as doxel on el.RG_EL_HIST_PID = doxel.RG_EL_HIST_ID" & vbNewLine
        sql &= "left join @schema.@table1 as elname on doxel.RG_EL_HIST_ID = elname.RG_EL_HIST_ID AND elname.EL_DATEN_NAME = 'NAME'" & vbNewLine
        sql &= "left join @schema.@table1 as elicon on convert(nvarchar(4000),doxel.EL_TYP) = elicon.RG_EL_HIST_ID and elicon.EL_DATEN_NAME = 'ICON_ID'" & vbNewLine
        sql &= "left join @schema.@table1 as doximage on convert(nvarchar(4000),elicon.EL_DATEN_WERT) = doximage.RG_EL_HIST_ID and doximage.EL_DATEN_NAME = 'DOXIMAGE'" & vbNewLine
        ' The fourth table, the tour table, adds RG_ID and BESCHREIBUNG of the tour each row
        ' belongs to.
        sql &= "left join @schema.@table3 as rg on el.RG_ID = rg.RG_ID" & vbNewLine
        ' The ids are written into an IN list as quoted literals with any single quote doubled;
        ' for example, ids a and b give IN ('a','b').
        sql &= "WHERE el.RG_EL_HIST_PID in ('" & Join(elIds.Select(Function(elId) Replace(elId, "'", "''")).ToArray, "','") & "') and el.EL_TYP_ID = 40"
        Return ds.RunQuery(PrepareSql(sql, {Table_ELEMENTE_HISTORIE, Table_ELEMENTE_DATEN, Table_Pruefungen, Table_Rundgang}))
    End Function

    ''' <summary>
    ''' Matches the collected ids against the elements themselves rather than their parents and has
    ''' no EL_TYP_ID filter, so any element in the list is returned. Parent name and icon are not
    ''' joined.
    ''' </summary>
    Public Shared Function SelectPruefungenByDOXWIElement(ds As TORTERIODataSource, ByVal RG_EL_HIST_ID As Guid) As DataTable
        Dim elIds = SelectRG_EL_HIST_IDs(ds, RG_EL_HIST_ID)
        ' The element key is exposed as RG_EL_HIST_ID here, not as the EL_ID and EL_PID pair used
        ' by the other two queries.
        Dim sql As String = "SELECT rg.RG_ID, rg.BESCHREIBUNG, el.RG_EL_HIST_ID, datname.EL_DATEN_WERT as Name, datinta.EL_DATEN_WERT as Intervallname, datint.EL_DATEN_WERT as Intervall, dattaet.EL_DATEN_WERT as Taetigkeit,datdefnum.EL_DATEN_WERT as DEF_NUMBER,el.EL_TYP,el.EL_ID as ASSIGN_UID,el.EL_TYP as DEF_UID,el.EL_TEMPL_UID as TYPE_UID, pr.*, convert(nvarchar(4000),datint.EL_DATEN_WERT) + ' x ' + convert(nvarchar(4000),datinta.EL_DATEN_WERT) + ' ' + convert(nvarchar(4000),datname.EL_DATEN_WERT) as DisplayName, datrel.EL_DATEN_WERT as IS_RELEVANT,el.BEWERTET" & vbNewLine
        sql &= "FROM @schema.@table2 as el" & vbNewLine
        sql &= "left join @schema.@table1 as datname on el.RG_EL_HIST_ID = datname.RG_EL_HIST_ID And datname.EL_DATEN_NAME = 'DEF_NAME'" & vbNewLine
        sql &= "left join @schema.@table1 as datdefnum on el.RG_EL_HIST_ID = datdefnum.RG_EL_HIST_ID AND datdefnum.EL_DATEN_NAME = 'DEF_NUMBER'" & vbNewLine
        sql &= "left join @schema.@table1 as datinta on el.RG_EL_HIST_ID = datinta.RG_EL_HIST_ID AND datinta.EL_DATEN_NAME = 'ITYPE_INTERVALLNAME'" & vbNewLine
        sql &= "left join @schema.@table1 as datint on el.RG_EL_HIST_ID = datint.RG_EL_HIST_ID AND datint.EL_DATEN_NAME = 'ASSIGN_INTERVALL'" & vbNewLine
        sql &= "left join @schema.@table1 as dattaet on el.RG_EL_HIST_ID = dattaet.RG_EL_HIST_ID AND dattaet.EL_DATEN_NAME = 'DEF_COMMENT'" & vbNewLine
        sql &= "left join @schema.@table1 as datrel on el.RG_EL_HIST_ID = datrel.RG_EL_HIST_ID AND datrel.EL_DATEN_NAME = 'IS_RELEVANT'" & vbNewLine
        sql &= "left join @schema.@table0 as pr on el.RG_EL_HIST_ID = pr.RG_EL_HIST_ID" & vbNewLine
        sql &= "left join @schema.@table3 as rg on el.RG_ID = rg.RG_ID" & vbNewLine
        sql &= "WHERE el.RG_EL_HIST_ID in ('" & Join(elIds.Select(Function(elId) Replace(elId, "'", "''")).ToArray, "','") & "')"
        ' The table array order differs from the other queries: Table_Pruefungen is @table0 and
        ' the element history is @table2, matching the aliases pr and el in the text above.
        Return ds.RunQuery(PrepareSql(sql, {Table_Pruefungen, Table_ELEMENTE_DATEN, Table_ELEMENTE_HISTORIE, Table_Rundgang}))
    End Function

End Class
