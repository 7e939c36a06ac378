' Shared data-access helpers for the room-data part of an inspection database, along with the
' schema and table-name constants they use. The DataSource property reads and writes
' FMBegehung.DataSource, so both classes always share one connection object, and the lazily built
' Unity container registers whichever instance is current at that moment. SQL text is written with
' @schema/@table placeholders and passed through PrepareSql together with the matching table
' names, then run through the data source's query methods. FillRaumdaten is the bulk path. It
' inserts room rows for a whole round from plan data and earlier records, derives volume and
' window area, and then writes inventory text onto the rows.
Imports TORTERIO
Imports TORTERIO.Oracle.DAO.Framework
Imports System.Data.Common
Imports TORTERIO.XMLStructure.Enum
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports Microsoft.Practices.Unity


Partial Public Class DBLayer
    Public Const CustomerSOLVALIX As String = "solvalix_brandschutz"
#Region "DB Container"

    ''' <summary>
    ''' Backing field for UnityContainer, created on the first read of that property.
    ''' </summary>
    Private Shared m_Container As Microsoft.Practices.Unity.IUnityContainer
    ''' <summary>
    ''' Holds no value of its own: get and set go straight to FMBegehung.DataSource, so assigning
    ''' here also changes what FillRaumdaten and the container use.
    ''' </summary>
    Public Shared Property DataSource As XMLStructure.TORTERIODataSource
        Get
            Return FMBegehung.DataSource
        End Get
        Set(value As XMLStructure.TORTERIODataSource)
            FMBegehung.DataSource = value
        End Set
    End Property

    ''' <summary>
    ''' Built once per process. The data source is registered from DataSource only at that first
    ''' read, so DataSource must be set before anything touches UnityContainer; a later assignment
    ''' is not re-registered by this code.
    ''' </summary>
    Public Shared ReadOnly Property UnityContainer As Microsoft.Practices.Unity.IUnityContainer
        Get
            If m_Container Is Nothing Then
                m_Container = New Microsoft.Practices.Unity.UnityContainer()
                m_Container.RegisterInstance(Of XMLStructure.TORTERIODataSource)(DataSource)
            End If

            Return m_Container
        End Get
    End Property

#End Region

#Region "Table Begehung"

    Private Const PMBereich As String = "BGH"
    Private Const Schema As String = "BGH"
    Private Const Table_Rundgang As String = "RG"
    Private Const Table_RundgangAbschnitt = "RG_ABSCHN"
    Private Const Table_RundgangBewertungsart = "RG_BEWERTUNGSART"
    Private Const Table_RundgangBewertungsartSkala = "RG_BEWERTUNGSART_SKALA"
    ''' <summary>
    ''' Raumzusatzdaten
    ''' </summary>
    Private Const Table_Raumdaten As String = "RG_ABSCHN_RAUMZUSATZDATEN"
    ''' <summary>
    ''' Tätigkeiten
    ''' </summary>
    Private Const Table_Taetigkeiten As String = "RG_ABSCHN_TAETIGKEITEN"
    ''' <summary>
    ''' Auswahllistenwerte
    ''' </summary>
    Private Const Table_Lookup_Valus As String = "RG_LOOKUP"
    ''' <summary>
    ''' Maßnahmen (noch nicht in XML integriert (TORTERIOLesson...))
    ''' </summary>
    Private Const Table_Massnahmen As String = "RG_ABSCHN_MASSNAHMEN"
    ''' <summary>
    ''' Messungen
    ''' </summary>
    Private Const Table_Messungen As String = "RG_ABSCHN_MESSUNGEN"
    ''' <summary>
    ''' Arbeitsmittel
    ''' </summary>
    Private Const Table_Arbeitsmittel As String = "RG_ABSCHN_ARBEITSMITTEL"
    ''' <summary>
    ''' Table Elemente
    ''' </summary>
    Private Const Table_ELEMENTE_HISTORIE As String = "RG_ELEMENTE_HISTORIE"
    ''' <summary>
    ''' Table Elemente
    ''' </summary>
    Private Const Table_ELEMENTE_DATEN As String = "RG_ELEMENTE_HISTORIE_DATEN"
    Private Const Table_ELEMENTE_BEWERTUNG As String = "RG_ELEMENTE_BEWERTUNG"
    ''' <summary>
    ''' HUefe Prüfung
    ''' </summary>
    Private Const Table_ELEMENTE_HT_PRUEFUNGEN As String = "RG_ELEMENTE_HT_PRUEFUNGEN"
    Private Const Table_PRUEFUNGEN_KATALOG As String = "RG_TYP_PRUEFUNGEN_KATALOG"
    Private Const Table_PRUEFUNGEN_KATEGORIE As String = "RG_TYP_PRUEFUNGEN_KATEGORIE"
    ''' <summary>
    ''' Prüfungen
    ''' </summary>
    Private Const Table_ELEMENTE_PRUEFUNGEN As String = "RG_ELEMENTE_PRUEFUNGEN"
    Private Const Table_FENSTER As String = "QRR_FENSTER"
    Private Const Table_TUEREN As String = "QRR_TUER"

    'FM-Data
    ''' <summary>
    ''' Prüfungen
    ''' </summary>
    Private Const Table_Pruefungen As String = "RG_PRUEFUNGEN"
    Private Const Table_Images As String = "RG_IMAGES"
    Private Const Table_Images_FILESTREAM As String = "RG_IMAGES_FILESTREAM"
    Public Const Table_Images_UNION As String = "(SELECT * FROM [BGH].[RG_IMAGES] UNION ALL SELECT * FROM [BGH].[RG_IMAGES_FILESTREAM])"
    Private Const Table_Hinweise As String = "RG_HINWEISE"
    Private Const Table_Befund As String = "RG_BEFUND"
    Private Const Table_Personen As String = "RG_PERSONEN"
    Private Const Table_RG_Templates As String = "RG_ElementsTemp"
    Private Const Table_RG_Templates_Flaechen As String = "RG_ElementsTemp_Flaechen"
    ''' <summary>
    ''' welcher User hat welchen Status gesetzt ?
    ''' </summary>
    Private Const Table_Historie_User As String = "RG_OBJEKT_HISTORIE"
    Private Const Table_ELEMENTE_GEPRUEF As String = "RG_ELEMENTE_GEPRUEF"


#End Region

    ''' <summary>
    ''' Shared fields are process-wide, so every caller and every data source sees the same caches
    ''' and tables.
    ''' </summary>
    Private Shared m_DOXElementsExisting As Dictionary(Of String, Guid)
    Private Shared m_DOXElements As DataSet
    ' The two image caches hold Dictionary(Of Guid, BitmapImage); typed Object so DBLayer loads where WPF is missing (Mono).
    Private Shared DoxImageFromTypeCache As Object
    Private Shared DoxImageFromTypeGuidCache As Dictionary(Of Guid, Guid?)
    Private Shared m_DoxImageCache As Object
    Private Shared m_TemplateTable As DataTable = Nothing
    Private Shared m_MTTable As DataTable = Nothing
    Private Shared m_ElementHistDataBulkTable As DataTable = Nothing
    Private Shared m_ElementHistBulkTable As DataTable = Nothing

    ''' <summary>
    ''' Maps an element type to its German display text; any value not listed in the Select Case
    ''' returns the empty string.
    ''' </summary>
    Public Shared Function RGElementTypeToDisplayName(e As RGElementType) As String
        Dim sDisp = ""
        Select Case e
            Case RGElementType.FMSClass
                sDisp = "Strukturelement"
            Case RGElementType.RKVElem
                sDisp = "Planelement"
            Case RGElementType.DOXElem
                sDisp = "freies Element"
            Case RGElementType.DOXMT
                sDisp = "Wartungs- / Prüfungselement"
            Case RGElementType.DOXAPPSPACE
                sDisp = "Anwendungsbereich"
            Case RGElementType.LINKElement
                sDisp = "Linkelement"
            Case RGElementType.FLKat
                sDisp = "Flächenkategorie"
            Case RGElementType.FLKatMain
                sDisp = "Flächenkategorie Hauptknoten"
            Case RGElementType.Org
                sDisp = "Organistationsknoten"
        End Select

        Return sDisp
    End Function

    Public Shared Function PrepareSql(SQL As String, TableName As String) As Object
        Return FMBegehung.PrepareSql(SQL, TableName)
    End Function

    Public Shared Function PrepareSql(SQL As String, ParamArray TableNames As String()) As Object
        Return FMBegehung.PrepareSql(SQL, TableNames)
    End Function

    ''' <summary>
    ''' Current user's ID, or -1 when there is no plug-in manager or no security provider to ask.
    ''' </summary>
    Private Shared ReadOnly Property UID As Integer
        Get
            If PlugInLib.PlugInManager.Instance IsNot Nothing AndAlso PlugInLib.PlugInManager.Instance.SecurityProvider IsNot Nothing Then
                Return PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
            Else
                Return -1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gives every Boolean column a default of False, so rows created from the table start with
    ''' False instead of DBNull; columns of other types keep their defaults.
    ''' </summary>
    Private Shared Sub SetDefaultValues(dt As DataTable)
        For Each dc As DataColumn In dt.Columns
            If dc.DataType Is GetType(Boolean) Then
                dc.DefaultValue = False
            End If
        Next
    End Sub

#Region "Raumdaten"
    ''' <summary>
    ''' Returns the first matching row, or Nothing when no row has this ID.
    ''' </summary>
    Public Shared Function SelectRaumdaten(ds As XMLStructure.TORTERIODataSource, ID As Guid) As DataRow
        Dim SQL As String = "SELECT * FROM @schema.@table WHERE ID=@id"
        Dim dt As DataTable = ds.RunQuery(PrepareSql(SQL, Table_Raumdaten), ds.GetNewParameter("@id", ID))
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Sub SaveRaumdaten(ds As XMLStructure.TORTERIODataSource, Row As DataRow)
        Dim SQL As String = ""
        If IsDBNull(Row("ID")) Then
            SQL = "INSERT INTO @schema.@table (ID,RG_EL_HIST_ID,RG_ABSCHN_ID,Bezeichnung,Raumnummer,Anzahl_Arbeitnehmer,Grundflaeche,Raumhoehe,Fensterflaeche,Raumvolumen,Ber_Schalter_vorh,Dok_vorh,LaermAP,Anmerkung,gueltigbis,Anmerk_Datum,TSNR,Stoffe,Pers_name,Pers_pnr,AnmerkungTag,temp,luftmenge,beleuchtung,Bewertet)" & vbCrLf
            SQL &= "VALUES (@id,@histid,@abid,@bez,@rnr,@anz,@gfl,@rh,@ff,@rv,@bsv,@dv,@lap,@anm,@gbis,@anmdat,@tsnr,@stoffe,@pn,@pp,@anmtag,@temp,@luft,@beleucht,@bewertet)"
            ' Must come before the @id parameter is read below; otherwise the INSERT would get
            ' DBNull as its key.
            Row("ID") = Guid.NewGuid
        Else
            SQL = "UPDATE @schema.@table SET Bezeichnung=@bez, Raumnummer=@rnr, Anzahl_Arbeitnehmer=@anz, Grundflaeche=@gfl," & vbCrLf
            SQL &= "Raumhoehe=@rh, Fensterflaeche=@ff, Raumvolumen=@rv, Ber_Schalter_vorh=@bsv," & vbCrLf
            SQL &= "Dok_vorh=@dv, LaermAP=@lap, Anmerkung=@anm, gueltigbis=@gbis, Anmerk_Datum=@anmdat, TSNR=@tsnr, Stoffe=@stoffe, Pers_name=@pn, Pers_pnr=@pp, AnmerkungTag=@anmtag, temp=@temp, luftmenge=@luft, beleuchtung=@beleucht, Bewertet=@bewertet" & vbCrLf
            SQL &= "WHERE ID=@id"
        End If

        ' Anmerk_Datum is read as text and parsed with the current culture. When it is null or
        ' does not parse, the empty AnmDatStr is written instead of a converted date.
        Dim AnmDat As DateTime = DateTime.MinValue
        Dim AnmDatStr As String = ""
        If Not IsDBNull(Row("Anmerk_Datum")) AndAlso DateTime.TryParse(CStr(Row("Anmerk_Datum")), AnmDat) Then
            AnmDatStr = FMCommon.ToX14DateNulled(AnmDat)
        End If
        ' One list serves both statements, so it holds every placeholder used by either INSERT or
        ' UPDATE.
        Dim Params As New List(Of DbParameter)
        Params.Add(ds.GetNewParameter("@bez", Row("Bezeichnung")))
        Params.Add(ds.GetNewParameter("@rnr", Row("Raumnummer")))
        Params.Add(ds.GetNewParameter("@anz", Row("Anzahl_Arbeitnehmer")))
        Params.Add(ds.GetNewParameter("@gfl", Row("Grundflaeche")))
        Params.Add(ds.GetNewParameter("@rh", Row("Raumhoehe")))
        Params.Add(ds.GetNewParameter("@ff", Row("Fensterflaeche")))
        Params.Add(ds.GetNewParameter("@rv", Row("Raumvolumen")))
        Params.Add(ds.GetNewParameter("@bsv", Row("Ber_Schalter_vorh")))
        Params.Add(ds.GetNewParameter("@dv", Row("Dok_vorh")))
        Params.Add(ds.GetNewParameter("@lap", Row("LaermAP")))
        Params.Add(ds.GetNewParameter("@anm", Row("Anmerkung")))
        Params.Add(ds.GetNewParameter("@gbis", Row("gueltigbis")))
        Params.Add(ds.GetNewParameter("@anmdat", AnmDatStr))
        Params.Add(ds.GetNewParameter("@tsnr", Row("TSNR")))
        Params.Add(ds.GetNewParameter("@stoffe", Row("Stoffe")))
        Params.Add(ds.GetNewParameter("@pn", Row("Pers_name")))
        Params.Add(ds.GetNewParameter("@pp", Row("Pers_pnr")))
        Params.Add(ds.GetNewParameter("@anmtag", Row("AnmerkungTag")))
        Params.Add(ds.GetNewParameter("@temp", Row("temp")))
        Params.Add(ds.GetNewParameter("@luft", Row("luftmenge")))
        Params.Add(ds.GetNewParameter("@beleucht", Row("beleuchtung")))
        Params.Add(ds.GetNewParameter("@bewertet", Row("Bewertet")))
        Params.Add(ds.GetNewParameter("@id", Row("ID")))
        Params.Add(ds.GetNewParameter("@histid", Row("RG_EL_HIST_ID")))
        Params.Add(ds.GetNewParameter("@abid", Row("RG_ABSCHN_ID")))
        ds.ExcecuteNonQuery(PrepareSql(SQL, Table_Raumdaten), Params.ToArray)
    End Sub

    ''' <summary>
    ''' Starts from the element-history row and left-joins room data, so an element with no room
    ''' data still yields one row. In that row ID is null, RG_ABSCHN_ID is the passed section, and
    ''' the flag columns read '0', which makes it ready for SaveRaumdaten to insert. The WHERE keeps
    ''' room rows of this section, or the null row. Example: room data for section A only; called
    ''' with A gives that row, but called with B gives no row at all, because the join matched A and
    ''' the CASE yields A, not B.
    ''' </summary>
    Public Shared Function SelectRaumdatenByElementID(ds As TORTERIODataSource, RG_ABSCHN_ID As Guid, RG_EL_HIST_ID As Guid) As DataTable
        ' The Guids are written into the SQL text via ToString instead of as parameters; the same
        ' literal is repeated in the SELECT and the WHERE.
        Dim SQL As String = "SELECT raum.ID,elem.RG_EL_HIST_ID,CASE WHEN raum.RG_ABSCHN_ID IS NULL THEN '" & RG_ABSCHN_ID.ToString & "' ELSE raum.RG_ABSCHN_ID END as RG_ABSCHN_ID" & vbCrLf
        SQL &= ",raum.Bezeichnung,raum.Raumnummer,raum.TSNR,raum.Anzahl_Arbeitnehmer,raum.Grundflaeche,raum.Raumhoehe,raum.Fensterflaeche" & vbCrLf
        SQL &= ",raum.Raumvolumen,CASE WHEN raum.Ber_Schalter_vorh IS NULL THEN '0' ELSE raum.Ber_Schalter_vorh END as Ber_Schalter_vorh," & _
                "CASE WHEN raum.Dok_vorh IS NULL THEN '0' ELSE raum.Dok_vorh END as Dok_vorh," & vbCrLf
        SQL &= "CASE WHEN raum.LaermAP IS NULL THEN '0' ELSE raum.LaermAP END as LaermAP,raum.Anmerkung,raum.gueltigbis" & vbCrLf
        SQL &= ",raum.Anmerk_Datum,CASE WHEN raum.Stoffe IS NULL THEN '0' ELSE raum.Stoffe END as Stoffe" & vbCrLf
        SQL &= ",raum.Pers_name,raum.Pers_pnr,raum.AnmerkungTag,raum.temp, raum.luftmenge, raum.beleuchtung,raum.Bewertet,raum.Inventar" & vbCrLf
        SQL &= "FROM @schema.@table0 as elem" & vbCrLf
        SQL &= "LEFT JOIN @schema.@table1 as raum on elem.RG_EL_HIST_ID = raum.RG_EL_HIST_ID" & vbCrLf
        SQL &= "WHERE elem.RG_EL_HIST_ID = '" & RG_EL_HIST_ID.ToString & "' AND CASE WHEN raum.RG_ABSCHN_ID IS NULL THEN '" & RG_ABSCHN_ID.ToString & "' ELSE raum.RG_ABSCHN_ID END = '" & RG_ABSCHN_ID.ToString & "'"
        Return ds.RunQuery(PrepareSql(SQL, Table_ELEMENTE_HISTORIE, Table_Raumdaten))
    End Function
    ''' <summary>
    ''' Finds every round (RG_ID) that has at least one room row in this section, then returns all
    ''' its elements with the same null-or-this-section filter as above. Unlike
    ''' SelectRaumdatenByElementID it returns fewer columns and no '0' defaults for the flags. It
    ''' runs with a 60-second timeout.
    ''' </summary>
    Public Shared Function SelectRaumdatenAll(ds As TORTERIODataSource, RG_ABSCHN_ID As Guid) As DataTable
        Dim SQL As String = "SELECT raum.ID,elem.RG_EL_HIST_ID,CASE WHEN raum.RG_ABSCHN_ID IS NULL THEN '" & RG_ABSCHN_ID.ToString & "' ELSE raum.RG_ABSCHN_ID END as RG_ABSCHN_ID" & vbCrLf
        SQL &= ",raum.Bezeichnung,raum.Raumnummer,raum.TSNR,raum.Anzahl_Arbeitnehmer,raum.Grundflaeche,raum.Raumhoehe,raum.Fensterflaeche" & vbCrLf
        SQL &= ",raum.Raumvolumen,raum.Ber_Schalter_vorh,raum.Dok_vorh,raum.LaermAP,raum.Anmerkung,raum.gueltigbis" & vbCrLf
        SQL &= ",raum.Anmerk_Datum,raum.Stoffe,raum.Inventar" & vbCrLf
        SQL &= "FROM @schema.@table0 as elem" & vbCrLf
        SQL &= "LEFT JOIN @schema.@table1 as raum on elem.RG_EL_HIST_ID = raum.RG_EL_HIST_ID" & vbCrLf
        SQL &= "WHERE elem.RG_ID IN (SELECT el0.RG_ID FROM @schema.@table0 as el0 INNER JOIN @schema.@table1 as ra0 on el0.RG_EL_HIST_ID = ra0.RG_EL_HIST_ID WHERE ra0.RG_ABSCHN_ID = @abid)" & vbCrLf
        SQL &= "AND CASE WHEN raum.RG_ABSCHN_ID IS NULL THEN '" & RG_ABSCHN_ID.ToString & "' ELSE raum.RG_ABSCHN_ID END = '" & RG_ABSCHN_ID.ToString & "'"
        Return ds.RunQueryTimeOut(PrepareSql(SQL, Table_ELEMENTE_HISTORIE, Table_Raumdaten), 60, ds.GetNewParameter("@abid", RG_ABSCHN_ID))
    End Function


    Public Shared Function SelectRaumdatenByRGID(ds As TORTERIODataSource, RG_IDs As String) As DataTable
        Dim SQL As String = "SELECT distinct elem.EL_ID," & vbCrLf
        SQL &= "raum.Bezeichnung,raum.Raumnummer,raum.TSNR" & vbCrLf
        SQL &= "FROM @schema.@table0 as elem" & vbCrLf
        SQL &= "LEFT JOIN @schema.@table1 as raum on elem.RG_EL_HIST_ID = raum.RG_EL_HIST_ID" & vbCrLf
        Dim Params As New List(Of DbParameter)
        Dim ParamNames As New List(Of String)
        For Each Item As String In If(RG_IDs, String.Empty).Split(","c)
            Dim Value As String = Item.Trim().Trim("'"c).Trim()
            If Value = String.Empty Then Continue For
            Dim RgId As Guid
            If Not Guid.TryParse(Value, RgId) Then
                Throw New ArgumentException("Invalid RG_ID: " & Value, "RG_IDs")
            End If
            ' Parameter names are numbered from the list's current count, so they stay unique and
            ' line up with ParamNames.
            Dim ParamName As String = "@rgid" & Params.Count.ToString()
            ParamNames.Add(ParamName)
            Params.Add(ds.GetNewParameter(ParamName, RgId))
        Next
        ' With nothing to bind, IN (NULL) keeps the SQL valid and matches no row, so the caller
        ' gets an empty table that still has the columns.
        If ParamNames.Count = 0 Then ParamNames.Add("NULL")
        SQL &= "WHERE elem.RG_ID in (" & String.Join(",", ParamNames) & ") AND EL_TYP = '49'"
        Return ds.RunQuery(PrepareSql(SQL, Table_ELEMENTE_HISTORIE, Table_Raumdaten), Params.ToArray)
    End Function
    ''' <summary>
    ''' Spans all rounds. The join is a LEFT JOIN, but the WHERE needs at least one non-null label
    ''' column, so only elements that have room data with a name, number or TSNR come back.
    ''' </summary>
    Public Shared Function SelectRaeume(ds As TORTERIODataSource) As DataTable
        Dim SQL As String = "SELECT distinct elem.EL_ID," & vbCrLf
        SQL &= "raum.Bezeichnung,raum.Raumnummer,raum.TSNR" & vbCrLf
        SQL &= "FROM @schema.@table0 as elem" & vbCrLf
        SQL &= "LEFT JOIN @schema.@table1 as raum on elem.RG_EL_HIST_ID = raum.RG_EL_HIST_ID" & vbCrLf
        SQL &= "WHERE EL_TYP = '49' and (raum.Bezeichnung is not null or raum.Raumnummer is not null or raum.TSNR is not null)"
        Return ds.RunQuery(PrepareSql(SQL, Table_ELEMENTE_HISTORIE, Table_Raumdaten))
    End Function
    ''' <summary>
    ''' Uses the shared DataSource and fixed schema names instead of PrepareSql. For every history
    ''' row of rgId whose EL_ID matches a qrr_raum RKV_ID, it inserts a new room row under
    ''' rgAbschnId. Name, number, TSNR, height and area come from qrr_raum. The assessment fields
    ''' come from "rold": for each type-10 element of this round, the most recently updated room row
    ''' for the same EL_ID in any round. Each call inserts a new set of rows; it does not look for
    ''' rows already present for the section.
    ''' </summary>
    Public Shared Sub FillRaumdaten(rgId As Guid, rgAbschnId As Guid)
        Dim SQL As String

        SQL = "insert into [BGH].[RG_ABSCHN_RAUMZUSATZDATEN] (ID,[RG_EL_HIST_ID],[RG_ABSCHN_ID],[Bezeichnung],[Raumnummer],[TSNR],[Raumhoehe],[Grundflaeche],Ber_Schalter_vorh,Dok_vorh,LaermAP,Stoffe,Anzahl_Arbeitnehmer,temp,luftmenge,beleuchtung,gueltigbis,Anmerk_Datum,Anmerkung)" & vbCrLf
        SQL &= "select NewID(),hist.RG_EL_HIST_ID,@rgabschnid,qrr.NUTZUNG,qrr.RAUMBUCHNUMMER,qrr.TUERSNR,qrr.HOEHE,qrr.FLAECHE,"
        SQL &= "rold.Ber_Schalter_vorh,rold.Dok_vorh,rold.LaermAP,rold.Stoffe,rold.Anzahl_Arbeitnehmer,rold.temp,rold.luftmenge,rold.beleuchtung,rold.gueltigbis,rold.Anmerk_Datum,rold.Anmerkung" & vbCrLf
        SQL &= "from qrr_raum as qrr" & vbCrLf
        SQL &= "inner join bgh.RG_ELEMENTE_HISTORIE as hist on qrr.RKV_ID = hist.EL_ID" & vbCrLf
        SQL &= "left join" & vbCrLf
        SQL &= "(" & vbCrLf
        SQL &= "select el.el_id, ra.Ber_Schalter_vorh,ra.Dok_vorh,ra.LaermAP,ra.Stoffe,ra.Anzahl_Arbeitnehmer,ra.temp,ra.luftmenge,ra.beleuchtung,ra.gueltigbis,ra.Anmerk_Datum,ra.Anmerkung" & vbCrLf
        SQL &= "from bgh.rg_elemente_historie as el " & vbCrLf
        SQL &= "inner join BGH.rg_elemente_historie as el1 on el.EL_ID = el1.EL_ID" & vbCrLf
        SQL &= "inner join BGH.RG_ABSCHN_RAUMZUSATZDATEN as ra on el1.RG_EL_HIST_ID = ra.RG_EL_HIST_ID" & vbCrLf
        SQL &= "where el.rg_id=@rgid and el.EL_TYP_ID=10 " & vbCrLf
        SQL &= "and ra.ID = (" & vbCrLf
        SQL &= "select top 1 ra1.ID from bgh.RG_ABSCHN_RAUMZUSATZDATEN as ra1 " & vbCrLf
        SQL &= "inner join bgh.rg_elemente_historie as el2 on ra1.RG_EL_HIST_ID = el2.RG_EL_HIST_ID" & vbCrLf
        SQL &= "where el2.EL_ID=el.el_id order by ra1.update_timestamp desc" & vbCrLf
        SQL &= ")" & vbCrLf
        SQL &= ") as rold on hist.el_id=rold.EL_ID" & vbCrLf
        SQL &= "where hist.RG_ID=@rgid" & vbCrLf
        DataSource.ExcecuteNonQuery(SQL, DataSource.GetNewParameter("@rgid", rgId), DataSource.GetNewParameter("@rgabschnid", rgAbschnId))

        ' Volume and window area are best-effort: any exception is logged, and the inventory step
        ' below still runs.
        Try
            'Volumen berechnen
            SQL = "UPDATE BGH.RG_ABSCHN_RAUMZUSATZDATEN SET Raumvolumen = ROUND(convert(float,Raumhoehe) * convert(float,Grundflaeche),2,0) where ISNUMERIC(Raumhoehe) = 1 and ISNUMERIC(Grundflaeche) = 1 AND Raumvolumen is NULL"
            ' Applies to every room row in the table with numeric height and area and no volume,
            ' not just this round. Example: Raumhoehe '2.5' and Grundflaeche '20' give Raumvolumen
            ' 50.
            DataSource.ExcecuteNonQuery(SQL)

            ' Sums the windows whose ZU_RAUM_INNEN is the room element's EL_ID, after turning
            ' decimal commas into dots. Dividing by 10000 turns cm² into m²: one 100 × 150 window
            ' gives 1.5, and two of them give 3. Only rows without a Fensterflaeche are filled,
            ' again across the whole table.
            SQL = ""
            SQL &= "update raum set raum.Fensterflaeche = ROUND(fenster.Fensterflaeche,2,0)" & vbCrLf
            SQL &= "from BGH.RG_ABSCHN_RAUMZUSATZDATEN as raum" & vbCrLf
            SQL &= "inner join ( " & vbCrLf
            'HINWEIS: Fensterfläche in cm² !!!
            SQL &= "select sum((convert(float,replace(WEITE,',','.')) * convert(float,replace(HOEHE,',','.'))) / 10000) as Fensterflaeche,raum.RG_EL_HIST_ID" & vbCrLf
            SQL &= "from bgh.RG_ABSCHN_RAUMZUSATZDATEN as raum" & vbCrLf
            SQL &= "inner join bgh.RG_ELEMENTE_HISTORIE as elem on raum.RG_EL_HIST_ID = elem.RG_EL_HIST_ID" & vbCrLf
            SQL &= "inner join BGH.QRR_FENSTER as fen on elem.EL_ID = fen.ZU_RAUM_INNEN" & vbCrLf
            SQL &= "where ISNUMERIC(WEITE) = 1 and ISNUMERIC(HOEHE) = 1 and raum.Fensterflaeche is NULL" & vbCrLf
            SQL &= "group by raum.RG_EL_HIST_ID" & vbCrLf
            SQL &= ") as fenster on raum.RG_EL_HIST_ID = fenster.RG_EL_HIST_ID" & vbCrLf
            DataSource.ExcecuteNonQuery(SQL)
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), ex.ToString, ex)
        End Try

        ' Inventory rows for this round's type-10 elements. The ORDER BY fixes the order in which
        ' items are listed in the generated text.
        Dim dt As DataTable
        Dim strSql As String = ""
        strSql &= "SELECT * FROM BGH.RG_ELEMENTE_HISTORIE as elhist" & vbCrLf
        strSql &= "INNER JOIN T_UM_INVENTAR_SAP as inve on elhist.EL_ID = inve.IXFMS_RKVID" & vbCrLf
        strSql &= "WHERE elhist.RG_ID=@rgid and elhist.EL_TYP_ID = 10" & vbCrLf
        strSql &= "order by inve.Bezeichnung,inve.Inventarnummer" & vbCrLf
        dt = DataSource.RunQuery(strSql, DataSource.GetNewParameter("@rgid", rgId))

        Dim sqlUpdate As String = "UPDATE [BGH].[RG_ABSCHN_RAUMZUSATZDATEN] SET Inventar = @inv WHERE RG_EL_HIST_ID = @histid"

        ' Builds one text block per RG_EL_HIST_ID, one line per inventory row: "Bezeichnung,
        ' Inventarnummer: N", then ", " and "Bezeichnung 2" when both are non-blank, then CRLF.
        ' Example: Schrank/123/grau gives "Schrank, Inventarnummer: 123, grau". With a blank
        ' number, "Bezeichnung 2" is appended without a separator.
        Dim listInvData As New Dictionary(Of Guid, String)
        For Each dr As DataRow In dt.Rows
            If Not listInvData.ContainsKey(CType(dr("RG_EL_HIST_ID"), Guid)) Then
                listInvData.Add(CType(dr("RG_EL_HIST_ID"), Guid), "")
            End If
            listInvData(CType(dr("RG_EL_HIST_ID"), Guid)) = listInvData(CType(dr("RG_EL_HIST_ID"), Guid)) + dr("Bezeichnung").ToString + ", Inventarnummer: " + dr("Inventarnummer").ToString + _
                If(dr("Inventarnummer").ToString().Trim <> String.Empty AndAlso dr("Bezeichnung 2").ToString().Trim <> String.Empty, ", ", "") + dr("Bezeichnung 2").ToString() + vbCrLf
        Next
        ' The UPDATE is keyed by RG_EL_HIST_ID, so it overwrites Inventar on every room row for
        ' that history ID, including rows from earlier fills. The key is passed as a string.
        For Each kpv As KeyValuePair(Of Guid, String) In listInvData
            If kpv.Value <> String.Empty Then
                DataSource.ExcecuteNonQuery(sqlUpdate, DataSource.GetNewParameter("@inv", kpv.Value), DataSource.GetNewParameter("@histid", kpv.Key.ToString))
            End If
        Next
    End Sub
#End Region
End Class
