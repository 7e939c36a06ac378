' Loads and saves the assessment of one RundgangElement for a WPF view. The constructor fills the
' Maengel, Pruefungen and Raeume views and the remark from DBLayer queries while m_RejectEvents is
' set, so none of that loading triggers a save. After that, setting Bezeichnung or Bemerkung, or
' any RowChanged in the Maengel or Pruefungen tables, calls OnSave, which writes the whole state
' back. CommandSave exposes the same method. Room lists are shared across instances through a
' static cache keyed by the round id.
Imports System.Windows
Imports TORTERIO.XMLStructure
Imports TORTERIO.Wpf.Utils
Imports TORTERIO.Wpf.Controls
Imports Microsoft.Practices.Prism.Commands

Public Class ElementBeurteilungViewModel
	Private m_RgId As Guid
	Private m_ElemHistId As Guid
	''' <summary>
	''' When True, the setters and RowChanged handlers skip OnSave; it is held True during
	''' construction and for the duration of OnSave.
	''' </summary>
	Private m_RejectEvents As Boolean
	Private m_Element As RundgangElement

	Public Property Maengel As DataView
	Public Property ShowMaengel As Visibility
	Public Property ShowEmptyInfo As Visibility = Visibility.Collapsed
	Public Property Beurteilung As String

	''' <summary>
	''' Reads and writes the wrapped element's Header directly, so the element object and the view
	''' model never disagree; the setter saves unless events are suppressed.
	''' </summary>
	Public Property Bezeichnung As String
		Get
			Return m_Element.Header
		End Get
		Set(value As String)
			m_Element.Header = value
			If Not m_RejectEvents Then
				OnSave(Nothing)
			End If
		End Set
	End Property

	Private m_Name As String
	Public ReadOnly Property Name As String
		Get
			Return m_Name
		End Get
	End Property

	Private m_Bemerkung As String
	Public Property Bemerkung As String
		Get
			Return m_Bemerkung
		End Get
		Set(ByVal value As String)
			m_Bemerkung = value
			If Not m_RejectEvents Then
				OnSave(Nothing)
			End If
		End Set
	End Property

	Public Property Pruefungen As DataView
	Public Property ShowPruefungen As Visibility

	Public Property ImagesViewModel As ImagesViewModel

	''' <summary>
	''' Shared by all instances and keyed by round id; nothing here removes entries, so every
	''' element of the same round binds to the same DataView and the rooms are read from the
	''' database only once.
	''' </summary>
	Private Shared Property RaeumeCache As New Dictionary(Of Guid, DataView)
	Public Property Raeume As DataView

	''' <summary>
	''' The command parameter is ignored by OnSave, so binding it to anything is harmless.
	''' </summary>
	Private m_CommandSave As New DelegateCommand(Of Object)(AddressOf OnSave)
	Public ReadOnly Property CommandSave As DelegateCommand(Of Object)
		Get
			Return m_CommandSave
		End Get
	End Property

	''' <summary>
	''' Order matters: LoadPruefungen runs before LoadMaengel because LoadMaengel may collapse
	''' ShowPruefungen, and both must finish before the empty-info check below.
	''' </summary>
	Public Sub New(ByVal element As RundgangElement)
		m_RejectEvents = True
		m_RgId = element.RgId
		m_ElemHistId = element.ElemHistId
		m_Element = element

		m_Name = DBLayer.SelectTemplateName(DBLayer.DataSource, m_Element.FK_ElementTemplUID, m_RgId)
		' Assigned through the property while m_RejectEvents is True, so it stores without saving;
		' a non-Nothing result means the BEMERKUNG record exists and OnSave will update rather
		' than insert it.
		Bemerkung = DBLayer.SelectElementDaten(Of String)(DBLayer.DataSource, m_ElemHistId, "BEMERKUNG")
		If Bemerkung IsNot Nothing Then
			m_BemerkungIsEmpty = False
		End If
		LoadImages()
		LoadPruefungen(DBLayer.DataSource, element.FK_ElementTemplUID)

		LoadMaengel(DBLayer.DataSource, element.FK_ElementTemplUID)
		LoadRaeume(DBLayer.DataSource)

		' The empty hint appears only when neither the defect section nor the checks section is
		' visible.
		If ShowMaengel = Windows.Visibility.Collapsed AndAlso ShowPruefungen = Windows.Visibility.Collapsed Then
			ShowEmptyInfo = Windows.Visibility.Visible
		End If

		m_RejectEvents = False
	End Sub

	''' <summary>
	''' Builds an in-memory table with one row per scale step that has template text, merging the
	''' scale, the template's TEXT_&lt;SORT&gt; columns and any existing ratings matched by code.
	''' Rows(0) is read from the template, round and round-type results, so each query must return
	''' at least one row.
	''' </summary>
	Private Sub LoadMaengel(ByVal ds As TORTERIODataSource, ByVal templElementUID As Guid)
		Dim maengelTable As New DataTable()
		maengelTable.Columns.Add("ischecked", GetType(Boolean))
		maengelTable.Columns.Add("isenabled", GetType(Boolean))
		maengelTable.Columns.Add("bewertung_id", GetType(Integer))
		maengelTable.Columns.Add("code")
		maengelTable.Columns.Add("text")
		maengelTable.Columns.Add("mangel")
		maengelTable.Columns.Add("bemerkung")
		maengelTable.Columns.Add("kosten", GetType(Single))
		maengelTable.Columns.Add("anzahl")

		maengelTable.Columns.Add("ort")
		maengelTable.Columns.Add("ort_text")
		maengelTable.Columns.Add("ort_bemerkung")

		Dim elementDT As DataTable = ds.RunQuery(DBLayer.PrepareSql("SELECT * FROM @schema.@table WHERE EL_TEMPL_UID='" & templElementUID.ToString() & "' and rg_id='" & m_Element.RgId.ToString() & "'", "RG_ElementsTemp"))
		' Existing ratings of this history entry, joined with the scale so each carries its kz for
		' matching below.
		Dim elementBewertungDT As DataTable = ds.RunQuery(DBLayer.PrepareSql("SELECT b.*,s.kz FROM @schema.@table0 as b inner join @schema.@table1 as s on b.RG_BEWERTUNGSART_SKALA_ID = s.RG_BEWERTUNGSART_SKALA_ID WHERE RG_EL_HIST_ID='" & m_ElemHistId.ToString() & "'", "RG_ELEMENTE_BEWERTUNG", "RG_BEWERTUNGSART_SKALA"))

		Beurteilung = elementDT.Rows(0)("BEURTEILUNG").ToString()

		Dim rgDT As DataTable = DBLayer.SelectRundgang(ds, m_RgId)
		Dim rgArtDT As DataTable = DBLayer.SelectRundgangArten(ds, CInt(rgDT.Rows(0)("RG_TYP_ID")))
		Dim rgBewertungsSkalaDT As DataTable = DBLayer.SelectEvalScaleParts(ds, CInt(rgArtDT.Rows(0)("RG_BEWERTUNGSART_ID")))

		' Example: a scale row with KZ "b" and SORT 2 reads column TEXT_2; if that is empty the
		' step is skipped, otherwise a row with code "B" is added and checked when a rating with
		' kz 'B' exists (Select compares case-insensitively by default).
		For Each skalaDR As DataRow In rgBewertungsSkalaDT.Rows
			Dim code As String = skalaDR("KZ").ToString().ToUpper()
			Dim sort As String = skalaDR("SORT").ToString()

			' convert code to CapChar

			Dim maengelText As String = elementDT.Rows(0)("TEXT_" & sort).ToString()
			If maengelText = String.Empty Then
				Continue For
			End If

			Dim maengelDR As DataRow = maengelTable.NewRow()
			Dim bewertungRows() As DataRow = elementBewertungDT.Select("kz='" & code & "'")
			maengelDR("ischecked") = bewertungRows.Length > 0
			' Always True here, because rows with empty text were already skipped above.
			maengelDR("isenabled") = elementDT.Rows(0)("TEXT_" & sort).ToString() <> String.Empty
			' Holds the scale id of the stored rating, or DBNull when none; OnSave uses DBNull to
			' choose between insert, update and delete.
			maengelDR("bewertung_id") = If(bewertungRows.Length > 0, bewertungRows(0)("RG_BEWERTUNGSART_SKALA_ID"), DBNull.Value)
			maengelDR("code") = code
			maengelDR("text") = maengelText
			maengelDR("mangel") = If(bewertungRows.Length > 0, bewertungRows(0)("MANGEL").ToString(), "")
			maengelDR("bemerkung") = If(bewertungRows.Length > 0, bewertungRows(0)("bemerkung").ToString(), "")
			maengelDR("kosten") = If(bewertungRows.Length > 0, bewertungRows(0)("kosten"), 0)
			maengelDR("anzahl") = If(bewertungRows.Length > 0, bewertungRows(0)("anzahl").ToString(), "")

			maengelDR("ort") = If(bewertungRows.Length > 0, bewertungRows(0)("ort"), "")
			maengelDR("ort_text") = If(bewertungRows.Length > 0, bewertungRows(0)("ort_text"), "")
			maengelDR("ort_bemerkung") = If(bewertungRows.Length > 0, bewertungRows(0)("ort_bemerkung"), "")

			maengelTable.Rows.Add(maengelDR)
		Next

		' Attached only after filling, so adding the initial rows raises no save.
		AddHandler maengelTable.RowChanged, AddressOf OnMaengelRowChanged

		Maengel = maengelTable.DefaultView
		Maengel.Sort = "code"
		' The defect section is shown only when the template has a non-empty BEURTEILUNG, and then
		' the checks section is hidden, so at most one of the two is visible.
		ShowMaengel = If(Beurteilung <> String.Empty, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
		If ShowMaengel = Windows.Visibility.Visible Then
			ShowPruefungen = Windows.Visibility.Collapsed
		End If
	End Sub

	''' <summary>
	''' The left join lists every check the template defines for this round, with this history
	''' entry's results where present; RG_EL_TEMPL_PRUEF_UID is DBNull for checks never saved, which
	''' OnSave uses to choose insert.
	''' </summary>
	Private Sub LoadPruefungen(ByVal ds As TORTERIODataSource, ByVal templElementUId As Guid)

		Dim query As String = "select templ.INTERVALL,templ.BESCHREIBUNG,pruef.GEPRUEFT,pruef.RG_EL_TEMPL_PRUEF_UID,templ.UID as TEMPL_PRUEF_UID,"
		query &= vbCrLf
		query &= "pruef.BEMERKUNG,pruef.ORT,pruef.ORT_TEXT,pruef.ORT_BEMERKUNG,pruef.KOSTEN,pruef.ANZAHL" & vbCrLf
		query &= "from @schema.@table0 as templ" & vbCrLf
		query &= "left join @schema.@table1 as pruef on templ.uid = pruef.RG_EL_TEMPL_PRUEF_UID and '" & m_ElemHistId.ToString() & "' = pruef.RG_EL_HIST_ID" & vbCrLf
		query &= "where templ.template_uid='" & templElementUId.ToString() & "' and templ.rg_id='" & m_Element.RgId.ToString() & "'"

		Dim elementDT As DataTable = ds.RunQuery(DBLayer.PrepareSql(query, "RG_ElementsTemp_Pruefungen", "RG_ELEMENTE_HT_PRUEFUNGEN"))
		Me.Pruefungen = elementDT.DefaultView

		' Null GEPRUEFT values become False for checkbox binding; this happens before the
		' RowChanged handler is attached.
		For Each r In Me.Pruefungen
			If IsDBNull(r("GEPRUEFT")) Then
				r("GEPRUEFT") = False
			End If
		Next

		AddHandler elementDT.RowChanged, AddressOf OnPruefungRowChanged

		Me.ShowPruefungen = If(elementDT.Rows.Count = 0, Windows.Visibility.Collapsed, Windows.Visibility.Visible)
	End Sub

	Private Sub LoadImages()
		Me.ImagesViewModel = New ImagesViewModel(m_Element)
	End Sub

	''' <summary>
	''' On first use per round, each RAUM is prefixed with its floor name and a blank row is
	''' inserted at index 0 so no room can be chosen; AcceptChanges leaves these edits as unchanged
	''' rows.
	''' </summary>
	Private Sub LoadRaeume(ByVal ds As TORTERIODataSource)
		If Not RaeumeCache.ContainsKey(m_RgId) Then
			Dim objId As String = DBLayer.SelectElementDaten(Of String)(ds, m_RgId, "OBJID")
			Dim raumDT As DataTable = DBLayer.SelectRaeume(ds, objId)
			For Each dr As DataRow In raumDT.Rows
				dr("RAUM") = GetFloorName(ds, dr("RKV_ID").ToString()) & " " & dr("RAUM").ToString()
			Next
			Dim emptyDR As DataRow = raumDT.NewRow()
			emptyDR("RKV_ID") = ""
			emptyDR("RAUM") = ""
			raumDT.Rows.InsertAt(emptyDR, 0)
			raumDT.AcceptChanges()

			RaeumeCache.Add(m_RgId, raumDT.DefaultView)
		End If
		Raeume = RaeumeCache(m_RgId)
	End Sub

	''' <summary>
	''' Only ids of at least 22 characters are parsed; shorter ones give an empty string. The third
	''' dash-separated part is the floor number: 100 gives "EG ", 97 gives "3.UG ", 102 gives "2.OG
	''' ", and a non-numeric part is returned as it is. Fewer than three parts throws, and the whole
	''' id is returned instead.
	''' </summary>
	Private Function GetFloorName(ByVal ds As TORTERIODataSource, ByVal RKV_ID As String) As String

		Dim floorName As String = ""
		Select Case RKV_ID
			Case String.Empty
				Return String.Empty
			Case Else
				If RKV_ID.Length >= 22 Then
					Try
						Dim pFloor As String() = RKV_ID.Split("-"c)
						Dim floorNo As String = pFloor(2)
						If Not IsNumeric(floorNo) Then
							floorName = floorNo
						Else
							Dim floorNoInt As Integer = CInt(floorNo)
							Select Case floorNoInt
								Case Is < 100
									floorName &= 100 - CInt(floorNoInt) & ".UG "
								Case 100
									floorName &= "EG "
								Case Is > 100
									floorName &= CInt(floorNoInt) - 100 & ".OG "
							End Select
						End If
						Return floorName
					Catch ex As Exception
						Return RKV_ID
					End Try
				End If
		End Select
		Return String.Empty
	End Function

	''' <summary>
	''' Any change to any cell saves the full state, not only the changed row.
	''' </summary>
	Private Sub OnMaengelRowChanged(sender As Object, e As DataRowChangeEventArgs)
		If Not m_RejectEvents Then
			OnSave(Nothing)
		End If
	End Sub

	Private Sub OnPruefungRowChanged(sender As Object, e As DataRowChangeEventArgs)
		If Not m_RejectEvents Then
			OnSave(Nothing)
		End If
	End Sub

	''' <summary>
	''' True until the BEMERKUNG record is known to exist; it decides between insert and update in
	''' OnSave.
	''' </summary>
	Private m_BemerkungIsEmpty As Boolean = True
	''' <summary>
	''' Every save runs with m_RejectEvents set. Writing bewertung_id, RG_EL_TEMPL_PRUEF_UID or
	''' Bemerkung below raises RowChanged or a setter that would otherwise call OnSave again.
	''' Any exception is shown to the user and the flag is still cleared afterwards.
	''' </summary>
	Friend Sub OnSave(ByVal param As Object)
		Try
			m_RejectEvents = True
			Dim rgDT As DataTable = DBLayer.SelectRundgang(DBLayer.DataSource, m_RgId)
			Dim rgArtDT As DataTable = DBLayer.SelectRundgangArten(DBLayer.DataSource, CInt(rgDT.Rows(0)("RG_TYP_ID")))
			Dim rgBewertungsSkalaDT As DataTable = DBLayer.SelectEvalScaleParts(DBLayer.DataSource, CInt(rgArtDT.Rows(0)("RG_BEWERTUNGSART_ID")))

			' Checked without id inserts and stores the scale id; checked with id updates;
			' unchecked with id deletes and clears the id. These writes raise RowChanged, which
			' the flag suppresses.
			For Each mangelRow In Me.Maengel
				Dim hasMangel As Boolean = mangelRow("ischecked")
				Select Case hasMangel
					Case True
						If IsDBNull(mangelRow("bewertung_id")) Then
							' Finds the scale id by the row's code; no match makes skalaRows(0)
							' throw, which the catch below reports.
							Dim skalaRows() As DataRow = rgBewertungsSkalaDT.Select("KZ='" & mangelRow("CODE") & "'")
							DBLayer.InsertElementBewertung(DBLayer.DataSource, m_ElemHistId, CInt(skalaRows(0)("RG_BEWERTUNGSART_SKALA_ID")), mangelRow("bemerkung"), mangelRow("kosten"), mangelRow("anzahl").ToString(), mangelRow("ort").ToString(), mangelRow("mangel").ToString(), mangelRow("ort_text").ToString(), mangelRow("ort_bemerkung").ToString(), m_Element.FK_ElementTemplUID)
							mangelRow("bewertung_id") = skalaRows(0)("RG_BEWERTUNGSART_SKALA_ID")
						Else
							' A null cost is sent as -1 on update, while the insert above passes
							' kosten unchanged.
							DBLayer.UpdateElementBewertung(DBLayer.DataSource, m_ElemHistId, CInt(mangelRow("bewertung_id")), mangelRow("bemerkung"), If(IsDBNull(mangelRow("kosten")), -1, mangelRow("kosten")), mangelRow("anzahl").ToString(), mangelRow("ort").ToString(), mangelRow("mangel").ToString(), mangelRow("ort_text").ToString(), mangelRow("ort_bemerkung").ToString())
						End If
					Case Else
						If Not IsDBNull(mangelRow("bewertung_id")) Then
							DBLayer.DeleteElementBewertung(DBLayer.DataSource, m_ElemHistId, CInt(mangelRow("bewertung_id")))
							mangelRow("bewertung_id") = DBNull.Value
						End If
				End Select
			Next

			' Taken only when checks exist and no defect row was built. All ratings of the entry
			' are deleted first, then one computed rating is written.
			If Pruefungen.Count > 0 AndAlso Maengel.Count = 0 Then ' prüfungen ausgewählt
				DBLayer.DeleteElementBewertung(DBLayer.DataSource, m_ElemHistId)
				' alle markierten --> bewertung einfügen wenn preüfung markiert wurde

				For Each pruefung In Pruefungen
					If IsDBNull(pruefung("RG_EL_TEMPL_PRUEF_UID")) Then
						DBLayer.InsertElementHTpruefung(DBLayer.DataSource, m_ElemHistId, pruefung("TEMPL_PRUEF_UID"),
										   pruefung("BEMERKUNG").ToString(), pruefung("ORT").ToString(),
										   pruefung("ORT_TEXT").ToString(), pruefung("ORT_BEMERKUNG").ToString(),
										   pruefung("geprueft"), If(IsDBNull(pruefung("kosten")), 0, pruefung("kosten")), pruefung("ANZAHL").ToString())
						' Marks the check as stored so the next save updates it instead of
						' inserting again.
						pruefung("RG_EL_TEMPL_PRUEF_UID") = pruefung("TEMPL_PRUEF_UID")
					Else
						DBLayer.UpdateElementHTpruefung(DBLayer.DataSource, m_ElemHistId, pruefung("TEMPL_PRUEF_UID"),
												pruefung("BEMERKUNG").ToString(), pruefung("ORT").ToString(),
												pruefung("ORT_TEXT").ToString(), pruefung("ORT_BEMERKUNG").ToString(),
												pruefung("geprueft"), If(IsDBNull(pruefung("kosten")), 0, pruefung("kosten")), pruefung("ANZAHL").ToString())
					End If
				Next

				Dim finalRating As String = ""

				Dim eltemplPruefungen As DataTable =
					DBLayer.Analyse_RundgangsElementBewertungen(DBLayer.DataSource, m_RgId, m_ElemHistId, "00000000-0000-0000-0000-000000000000")

				If eltemplPruefungen.Rows.Count > 0 Then

					Dim ElementPruefung As DataRow = eltemplPruefungen.Rows(0)

					' cRating starts as "X"; the last scale step whose text is "x" or numeric
					' supplies cRating, and a numeric text also replaces nAnzahl. Example:
					' pruef_anzahl 3 and preuf_anzahl_pruefungen 2 give 3 > 2, so cRating; with 3
					' and 3 the result is "A".
					If Not IsDBNull(ElementPruefung("pruef_anzahl")) Then

						Dim nAnzahl As Integer = CInt(ElementPruefung("pruef_anzahl"))
						Dim nPreufungen As Integer = If(IsDBNull(ElementPruefung("preuf_anzahl_pruefungen")), 0, ElementPruefung("preuf_anzahl_pruefungen"))
						Dim cRating As String = "X"
						For Each bw In rgBewertungsSkalaDT.Rows
							Dim s As String = ElementPruefung("TEXT_" & bw("SORT").ToString()).ToString().ToLower()
							If s = "x" Then  ' Nicht geprüft!
								cRating = bw("KZ").ToString().ToUpper
							ElseIf IsNumeric(s) Then
								nAnzahl = s
								cRating = bw("KZ").ToString().ToUpper
							End If
						Next

						If nAnzahl > nPreufungen Then
							finalRating = cRating
						Else
							finalRating = "A"
						End If
					End If

				End If

				' If finalRating stays empty or matches no scale step, nothing is inserted,
				' leaving the entry without a rating after the delete above.
				Dim bwSkalaRow() As DataRow = rgBewertungsSkalaDT.Select("KZ='" & finalRating & "'")
				Dim tmpl_id As Guid =
						  DBLayer.SelectELTEMPLGIDByELTEMPLID(DBLayer.DataSource, m_Element.FK_ElementTemplUID, m_RgId)
				' -1 is sent when there is no analysis row or its KOSTEN is null.
				Dim cost As Single = -1
				If eltemplPruefungen.Rows.Count > 0 AndAlso Not IsDBNull(eltemplPruefungen.Rows(0)("KOSTEN")) Then
					cost = CSng(eltemplPruefungen.Rows(0)("KOSTEN"))
				End If

				If bwSkalaRow.Length > 0 Then
					DBLayer.InsertElementBewertung(DBLayer.DataSource, m_ElemHistId,
										   bwSkalaRow(0)("RG_BEWERTUNGSART_SKALA_ID"), String.Empty, cost,
										   String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, tmpl_id)
				End If

			End If

			DBLayer.UpdateElementDaten(DBLayer.DataSource, m_ElemHistId, "NAME", Me.Bezeichnung)
			' The first save inserts the BEMERKUNG record, using "" when nothing was entered;
			' setting Bemerkung afterwards does not recurse because the flag is set.
			If m_BemerkungIsEmpty Then
				If Bemerkung Is Nothing Then
					DBLayer.InsertElementHistData(DBLayer.DataSource, m_ElemHistId, "BEMERKUNG", "Bemerkung", "", m_RgId)
					Bemerkung = ""
				Else
					DBLayer.InsertElementHistData(DBLayer.DataSource, m_ElemHistId, "BEMERKUNG", "Bemerkung", Bemerkung, m_RgId)
				End If
				m_BemerkungIsEmpty = False
			Else
				DBLayer.UpdateElementDaten(DBLayer.DataSource, m_ElemHistId, "BEMERKUNG", Bemerkung.ToString())
			End If

			' Marks the element as assessed both in the database and on the shared element object.
			DBLayer.SetElementBewertet(DBLayer.DataSource, m_ElemHistId)
			m_Element.IsBewertet = True
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(ElementBeurteilungViewModel), "Die Daten konnten nicht gespeichert werden: " & ex.Message, ex)
		End Try

		m_RejectEvents = False
	End Sub
End Class
