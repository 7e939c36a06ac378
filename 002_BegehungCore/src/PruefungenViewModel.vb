' Backs a WPF grid of inspection entries (Pruefungen), either for a whole walkthrough (Rundgang)
' or for one element. Each entry is loaded from DBLayer into a DataTable that is exposed as a
' DataView. LoadData builds and filters the table, then selects the first row. Edits to the
' selected row raise RowChanged, and OnPruefungRowChanged turns them into derived field updates
' and an immediate OnSave to the database. Choosing a deviation or urgency fills default values
' and sets the Schaeden flag through ChangeSchaden, and DelegateCommands add, delete, copy, paste
' and attach images. The shared flag m_RejectEvents stays True while the code writes rows itself,
' so those writes are not echoed back into saves or default logic.
Imports TORTERIO.BLL
Imports TORTERIO.LogHandler
Imports Microsoft.Practices.Prism
Imports Microsoft.Practices.Prism.Commands
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Media

Public Class PruefungenViewModel
    Inherits BaseViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Key of the element whose entries are shown in element mode. When not in Rundgang mode,
    ''' OnSave also writes the NAME element data under this ID.
    ''' </summary>
    Private m_ElementHistID As Guid
    ''' <summary>
    ''' Chooses the loading branch in LoadData: 30 loads the element plus the IDs returned for its
    ''' DOX children, and 40 loads one work-item element with column defaults. Outside Rundgang
    ''' mode, any other value loads nothing.
    ''' </summary>
    Private m_ElementTypeID As Integer
    ''' <summary>
    ''' Only the Rundgang constructor sets this. When it is non-null it drives Rundgang mode in
    ''' LoadData, the config lookup, the begin date in GefaehrdungChange and the tree updates in
    ''' OnSave.
    ''' </summary>
    Private m_Rundgang As Rundgang
    Private m_IsRundgang As Boolean = False
    ''' <summary>
    ''' Holds the DataRowView reference, not a snapshot, so a paste copies the source row's values
    ''' as they are at paste time.
    ''' </summary>
    Private m_PruefungZwischenablage As DataRowView
    ''' <summary>
    ''' Icons decoded from base64, keyed by DOX_IMAGE_ID. The cache lives as long as this view
    ''' model, so reloads reuse images that are already decoded.
    ''' </summary>
    Private m_IconCache As New Dictionary(Of String, ImageSource)
    ''' <summary>
    ''' Starts True, so the first assignment to SelectedAbweichung applies no defaults. Every
    ''' assignment then sets it False, and LoadData also clears it when the first row has no
    ''' Abweichung.
    ''' </summary>
    Private m_FirstSelectedAbweichungChanged As Boolean = True
    Private m_FirstSelectedMassnahme As Boolean = True

    Public Property IsRundgang As Boolean
        Get
            Return m_IsRundgang
        End Get
        Set(value As Boolean)
            m_IsRundgang = value
            OnPropertyChanged("IsRundgang")
        End Set
    End Property

    Public Property ElementHistID() As Guid
        Get
            Return m_ElementHistID
        End Get
        Set(ByVal value As Guid)
            ' Setting the ID reloads at once, while the ElementTypeID setter does not. When both
            ' change, assign the type first, because LoadData branches on it.
            m_ElementHistID = value
            LoadData()
            OnPropertyChanged("ElementHistID")
        End Set
    End Property

    Public Property ElementTypeID() As Integer
        Get
            Return m_ElementTypeID
        End Get
        Set(ByVal value As Integer)
            m_ElementTypeID = value
            OnPropertyChanged("ElementTypeID")
        End Set
    End Property

    Private WithEvents m_Pruefungen As DataView
    Public Property Pruefungen() As DataView
        Get
            Return m_Pruefungen
        End Get
        Set(ByVal value As DataView)
            m_Pruefungen = value
            OnPropertyChanged("Pruefungen")
        End Set
    End Property
    Private m_AuftraegeSelectedRG As DataView
    Public Property AuftraegeSelectedRG As DataView
        Get
            Return m_AuftraegeSelectedRG
        End Get
        Set(value As DataView)
            m_AuftraegeSelectedRG = value
            OnPropertyChanged("AuftraegeSelectedRG")
        End Set
    End Property

    Private m_SelectedPruefung As DataRowView
    ''' <summary>
    ''' Reads the type of m_Rundgang, which exists only in Rundgang mode.
    ''' </summary>
    Public ReadOnly Property BG_RG_Typ As String
        Get
            Return m_Rundgang.RG_TYP_ID.Value
        End Get
    End Property

    Public Property SelectedPruefung() As DataRowView
        Get
            Return m_SelectedPruefung
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedPruefung = value
            ' Any selector setter reached during this notification sees m_RejectEvents as True.
            ' Switching rows therefore applies no defaults and does not change Schaeden on the
            ' newly selected entry.
            m_RejectEvents = True
            OnPropertyChanged("SelectedPruefung")
            m_RejectEvents = False
            OnPropertyChanged("EditVisibility")
            ' Command availability depends on the selection (delete checks IsEditable, copy checks
            ' RG_ID), so each command re-queries its CanExecute.
            CommandDelete.RaiseCanExecuteChanged()
            CommandImages.RaiseCanExecuteChanged()
            CommandAdd.RaiseCanExecuteChanged()
            CommandCopyAbweichung.RaiseCanExecuteChanged()
            CommandCopyData.RaiseCanExecuteChanged()
            CommandPasteData.RaiseCanExecuteChanged()

            ' Loads the orders for the new row's element and round. A Nothing selection clears the
            ' list.
            LoadAuftraege(False)
        End Set
    End Property

    Private m_SelectedAbweichung As DataRowView
    Public Property SelectedAbweichung() As DataRowView
        Get
            Return m_SelectedAbweichung
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedAbweichung = value
            ' Defaults are applied only for an outside choice. They are skipped while another code
            ' path holds m_RejectEvents, when the selection is cleared, and on the very first
            ' assignment.
            If m_RejectEvents = False AndAlso value IsNot Nothing AndAlso m_FirstSelectedAbweichungChanged = False Then
                Dim oldMassnahme As Guid
                Dim oldDringlichkeit As Guid
                Dim newDringlichkeit As Guid
                Dim oldGewerk As Guid
                Dim oldGefaehrdung As Guid
                Dim newMassnahme As Guid
                Dim newGewerk As Guid
                Dim newGefaehrdung As Guid
                Dim originalDringlichkeit As Guid
                m_RejectEvents = True
                ' Collects the fields that already hold a value different from the new default.
                ' These fields are only overwritten after the user confirms.
                Dim StandardWerte As New Dictionary(Of String, Guid)

                'prüfen ob warnung kommen soll

                'alt (für massnahme) holen
                oldMassnahme = CType(If(IsDBNull(SelectedPruefung("Massnahme")), Guid.Empty, SelectedPruefung("Massnahme")), Guid)
                oldDringlichkeit = CType(If(IsDBNull(SelectedPruefung("Dringlichkeit")), Guid.Empty, SelectedPruefung("Dringlichkeit")), Guid)
                oldGewerk = CType(If(IsDBNull(SelectedPruefung("Gewerk")), Guid.Empty, SelectedPruefung("Gewerk")), Guid)
                oldGefaehrdung = CType(If(IsDBNull(SelectedPruefung("Gefaehrdung")), Guid.Empty, SelectedPruefung("Gefaehrdung")), Guid)


                'new (für massnahme) holen
                newMassnahme = CType(If(IsDBNull(value("DEFAULT_Massnahme")), Guid.Empty, value("DEFAULT_Massnahme")), Guid)
                newDringlichkeit = CType(If(IsDBNull(value("DEFAULT_Dringlichkeit")), Guid.Empty, value("DEFAULT_Dringlichkeit")), Guid)
                newGewerk = CType(If(IsDBNull(value("DEFAULT_Gewerk")), Guid.Empty, value("DEFAULT_Gewerk")), Guid)
                newGefaehrdung = CType(If(IsDBNull(value("DEFAULT_Gefaehrdung")), Guid.Empty, value("DEFAULT_Gefaehrdung")), Guid)
                ' Kept so ChangeSchaden compares against the urgency the row had before this
                ' selection, even when a default urgency has been written in the meantime.
                originalDringlichkeit = oldDringlichkeit

                ' The same rule applies to each of the four fields. An empty value takes the
                ' default silently, a different value is queued for the question, and an equal
                ' value is left alone. Example: Massnahme empty with default X gives Massnahme =
                ' X, while Gewerk A with default B queues Gewerk. An empty default over a filled
                ' value is queued too, and accepting it writes Guid.Empty.
                If oldMassnahme <> newMassnahme Then
                    If oldMassnahme = Guid.Empty Then
                        SelectedPruefung("Massnahme") = newMassnahme
                    Else
                        StandardWerte.Add("Massnahme", newMassnahme)
                    End If

                End If
                If oldDringlichkeit <> newDringlichkeit Then
                    If oldDringlichkeit = Guid.Empty Then
                        SelectedPruefung("Dringlichkeit") = newDringlichkeit
                    Else
                        StandardWerte.Add("Dringlichkeit", newDringlichkeit)
                    End If

                End If
                If oldGewerk <> newGewerk Then
                    If oldGewerk = Guid.Empty Then
                        SelectedPruefung("Gewerk") = newGewerk
                    Else
                        StandardWerte.Add("Gewerk", newGewerk)
                    End If

                End If
                If oldGefaehrdung <> newGefaehrdung Then
                    If oldGefaehrdung = Guid.Empty Then
                        SelectedPruefung("Gefaehrdung") = newGefaehrdung
                    Else
                        StandardWerte.Add("Gefaehrdung", newGefaehrdung)
                    End If

                End If

                'warnung wenn was in stadnardwerte ist
                If StandardWerte?.Count > 0 AndAlso (MsgBox("Die Auswahl enthält unterschiedliche Standardwerte." & vbCrLf & _
                                                            "Möchten Sie die Standaradwerte übernehmen?", CType(MsgBoxStyle.Question + MsgBoxStyle.YesNo, MsgBoxStyle), "Standardwerte...") = MsgBoxResult.Yes) Then
                    'werte übernehmen
                    For Each item In StandardWerte
                        SelectedPruefung(item.Key) = item.Value
                    Next

                    oldDringlichkeit = newDringlichkeit
                End If


                ' Passes the row's urgency after the defaults and the one from before. Schaeden
                ' thus follows an urgency that changed through the defaults, and ChangeSchaden
                ' does nothing if it stayed the same.
                ChangeSchaden(CType(If(IsDBNull(SelectedPruefung("Dringlichkeit")), Guid.Empty, SelectedPruefung("Dringlichkeit")), Guid), originalDringlichkeit)
                m_RejectEvents = False
            End If
            m_FirstSelectedAbweichungChanged = False
        End Set
    End Property

    Private m_SelectedDringlichkeit As DataRowView
    Public Property SelectedDringlichkeit() As DataRowView
        Get
            Return m_SelectedDringlichkeit
        End Get
        Set(ByVal value As DataRowView)
            ' The previous selection is kept to give ChangeSchaden the old urgency ID. Guid.Empty
            ' is used when there was none, so a first selection with a damage urgency can still
            ' set Schaeden.
            Dim oldDringlichkeit = m_SelectedDringlichkeit
            m_SelectedDringlichkeit = value
            If m_RejectEvents = False AndAlso value IsNot Nothing Then
                m_RejectEvents = True
                If oldDringlichkeit Is Nothing Then
                    ChangeSchaden(CType(value("ID"), Guid), Guid.Empty)
                Else
                    ChangeSchaden(CType(value("ID"), Guid), CType(oldDringlichkeit("ID"), Guid))
                End If
                m_RejectEvents = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shared, so the choice applies to every instance. Setting it reloads only this instance's
    ''' data.
    ''' </summary>
    Private Shared m_ShowImages As Boolean = False
    Public Property ShowImages() As Boolean
        Get
            Return m_ShowImages
        End Get
        Set(ByVal value As Boolean)
            m_ShowImages = value
            LoadData()
            OnPropertyChanged("ShowImages")
        End Set
    End Property

    Public ReadOnly Property IsDirty() As Boolean
        Get
            If Pruefungen IsNot Nothing Then
                ' Builds a second view over the same table that counts only modified, deleted and
                ' added rows. Rows already accepted by LoadData or OnSave are not counted.
                Dim dv As New DataView(Pruefungen.Table, "", "", DataViewRowState.ModifiedCurrent Or DataViewRowState.Deleted Or DataViewRowState.Added)
                Return dv.Count > 0
            Else
                Return False
            End If
        End Get
    End Property
    Public Property Element As RundgangElement
    ''' <summary>
    ''' Reads and writes Element.Header and returns an empty string when there is no Element, as in
    ''' Rundgang mode.
    ''' </summary>
    Public Property Bezeichnung As String
        Get
            If Element IsNot Nothing Then
                Return Element.Header
            Else
                Return String.Empty
            End If
        End Get
        Set(value As String)
            Element.Header = value
            ' Saves at once unless a load or save is running. OnSave then stores the value as the
            ' element's NAME.
            If m_RejectEvents = False Then
                Me.OnSave(Nothing)
            End If
        End Set
    End Property
    Public Property BezeichnungVisibility As Visibility
    Private m_ElementColumnsVisibility As Visibility = Visibility.Visible
    Public Property ElementColumnsVisibility As Visibility
        Get
            Return m_ElementColumnsVisibility
        End Get
        Set(value As Visibility)
            m_ElementColumnsVisibility = value
            OnPropertyChanged("ElementColumnsVisibility")
        End Set
    End Property

    Private Declare Function GetDesktopWindow Lib "user32.dll" () As IntPtr

    ''' <summary>
    ''' Stays False unless the config value for the round type parses as a Boolean.
    ''' </summary>
    Private m_UseSkalaTexts As Boolean
    ReadOnly Property UseSkalaTexts As Boolean
        Get
            Return m_UseSkalaTexts
        End Get
    End Property


    ''' <summary>
    ''' Element mode. The ID and type go straight into the fields, so nothing is loaded until
    ''' ElementHistID or ShowImages is set or LoadData is called.
    ''' </summary>
    Public Sub New(ByVal ElementID As Guid, ByVal ElementTypeID As Integer, Element As RundgangElement)
        m_ElementHistID = ElementID
        m_ElementTypeID = ElementTypeID
        Me.Element = Element

        ' Only DOX elements show the editable name (Bezeichnung).
        If Me.Element.RGElementType = DBLayer.RGElementType.DOXElem Then
            Me.BezeichnungVisibility = Visibility.Visible
        Else
            Me.BezeichnungVisibility = Visibility.Collapsed
        End If
        CheckConfigUseSkalaText()
    End Sub
    Public Sub New(ByVal rg As Rundgang)
        m_Rundgang = rg
        Me.IsRundgang = True
        Me.BezeichnungVisibility = Visibility.Collapsed
        Me.ElementColumnsVisibility = Visibility.Visible
        ' Each IsVisible change on the round triggers a full reload, which re-reads the round's
        ' show filters.
        AddHandler m_Rundgang.PropertyChanged, Sub(sender As Object, e As PropertyChangedEventArgs)
                                                   If e.PropertyName = "IsVisible" Then
                                                       LoadData()
                                                   End If
                                               End Sub
        CheckConfigUseSkalaText()
    End Sub

    ''' <summary>
    ''' Finds the round type either from m_Rundgang or by reading the element's round row. It then
    ''' reads the UseSkalaTextForAbweichungen config for that type.
    ''' </summary>
    Private Sub CheckConfigUseSkalaText()
        'Config laden
        Dim str_UseSkalaText As String = String.Empty
        Dim rgTyp As TORTERIO.BLL.FMBegehung.RundgangArt
        If m_Rundgang IsNot Nothing Then
            str_UseSkalaText = DBLayer.SelectConfig(DBLayer.DataSource, DBLayer.ConfigKeys.UseSkalaTextForAbweichungen, CInt(m_Rundgang.RG_TYP_ID.Value))
        ElseIf Me.Element IsNot Nothing Then
            Dim rgDT As DataTable = DBLayer.SelectRundgang(DBLayer.DataSource, Me.Element.RgId)
            If rgDT IsNot Nothing AndAlso rgDT.Rows.Count > 0 Then
                rgTyp = rgDT.Rows(0)("RG_TYP_ID")
                str_UseSkalaText = DBLayer.SelectConfig(DBLayer.DataSource, DBLayer.ConfigKeys.UseSkalaTextForAbweichungen, CInt(rgTyp))
            End If
        End If

        'Config parsen
        If str_UseSkalaText <> String.Empty Then
            Dim res As Boolean
            ' A value that Boolean.TryParse rejects leaves the flag unchanged.
            If Boolean.TryParse(str_UseSkalaText, res) Then
                m_UseSkalaTexts = res
            End If
        End If
    End Sub

    Private m_AddButtonVisiblity As Visibility
    Public Property AddButtonVisibility() As Visibility
        Get
            Return m_AddButtonVisiblity
        End Get
        Set(ByVal value As Visibility)
            m_AddButtonVisiblity = value
            OnPropertyChanged("AddButtonVisibility")
        End Set
    End Property
    Private m_SingleAddButtonVisiblity As Visibility
    Public Property SingleAddButtonVisibility() As Visibility
        Get
            Return m_SingleAddButtonVisiblity
        End Get
        Set(ByVal value As Visibility)
            m_SingleAddButtonVisiblity = value
            OnPropertyChanged("SingleAddButtonVisibility")
        End Set
    End Property

    Private m_CanUserAddRows As Boolean = False
    Public Property CanUserAddRows() As Boolean
        Get
            Return m_CanUserAddRows
        End Get
        Set(ByVal value As Boolean)
            m_CanUserAddRows = value
            OnPropertyChanged("CanUserAddRows")
        End Set
    End Property

    ''' <summary>
    ''' Shows the edit controls only while a row is selected. The SelectedPruefung setter raises the
    ''' change notice for this property.
    ''' </summary>
    Public ReadOnly Property EditVisibility() As Visibility
        Get
            If SelectedPruefung IsNot Nothing Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property
    ''' <summary>
    ''' Sets the selected row's Schaeden flag from the isschaden entry in the lookup config of the
    ''' new urgency, with the old urgency as fallback.
    ''' </summary>
    Private Sub ChangeSchaden(dringlichkeit As Guid, oldDringlichkeit As Guid)
        ' Equal IDs, including both empty, leave Schaeden untouched.
        If dringlichkeit <> oldDringlichkeit Then
            Dim dtDringlichkeiten As DataTable = Nothing
            Dim addSchadenChecked As Boolean?
            Dim dtOldDringlichkeiten As DataTable = Nothing
            Dim removeSchadenChecked As Boolean?
            If dringlichkeit <> Guid.Empty Then
                dtDringlichkeiten = FMBegehung.SelectLookupValue(DBLayer.DataSource, dringlichkeit.ToString(), "*")
            End If
            ' KeepRunning is Nothing when no lookup was made (empty urgency) and False when the
            ' lookup returned no rows. In both cases the inner test fails, so addSchadenChecked
            ' stays Nothing.
            Dim KeepRunning As Boolean? = dtDringlichkeiten?.Rows.Count > 0
            If KeepRunning Is Nothing OrElse KeepRunning Then
                If dtDringlichkeiten?.Rows(0)("Config").ToString() <> String.Empty AndAlso KeepRunning IsNot Nothing Then
                    Dim Config As Dictionary(Of String, String) = FMBegehung.GetRgLookupConfig(dtDringlichkeiten.Rows(0)("Config").ToString())
                    If Config.ContainsKey("isschaden") Then

                        ' Any value other than "0" counts as a damage urgency, so "1" gives True
                        ' and "0" gives False.
                        If Not IsDBNull(Config("isschaden")) AndAlso Config("isschaden") IsNot Nothing AndAlso Config("isschaden") <> "0" Then
                            addSchadenChecked = True
                        Else
                            addSchadenChecked = False
                        End If
                    End If
                End If
            End If

            If oldDringlichkeit <> Guid.Empty Then
                dtOldDringlichkeiten = FMBegehung.SelectLookupValue(DBLayer.DataSource, oldDringlichkeit.ToString(), "*")
            End If
            KeepRunning = dtOldDringlichkeiten?.Rows.Count > 0
            If KeepRunning Is Nothing OrElse KeepRunning Then
                If dtOldDringlichkeiten?.Rows(0)("Config").ToString() <> String.Empty AndAlso KeepRunning IsNot Nothing Then
                    Dim Config As Dictionary(Of String, String) = FMBegehung.GetRgLookupConfig(dtOldDringlichkeiten.Rows(0)("Config").ToString())
                    If Config.ContainsKey("isschaden") Then

                        If Not IsDBNull(Config("isschaden")) AndAlso Config("isschaden") IsNot Nothing AndAlso Config("isschaden") <> "0" Then
                            removeSchadenChecked = True
                        Else
                            removeSchadenChecked = False
                        End If
                    End If
                End If
            End If
            'new werden addisert
            If addSchadenChecked IsNot Nothing Then
                If CBool(addSchadenChecked) <> SelectedPruefung("Schaeden") Then
                    SelectedPruefung("Schaeden") = addSchadenChecked
                End If
            ElseIf removeSchadenChecked IsNot Nothing AndAlso SelectedPruefung("Schaeden") <> False Then
                SelectedPruefung("Schaeden") = False
            End If
        End If
    End Sub


    Public Sub LoadData()
        Dim Sort As String = Nothing
        ' Holds back RowChanged handling for the whole rebuild, including the SelectedPruefung
        ' assignment at the end.
        m_RejectEvents = True
        If Pruefungen IsNot Nothing Then
            ' The sort is kept so the new view can take it over. The handler is removed before
            ' disposal so the old table no longer calls into this instance.
            Sort = Pruefungen.Sort
            RemoveHandler Pruefungen.Table.RowChanged, AddressOf OnPruefungRowChanged
            Pruefungen.Dispose()
            Pruefungen.Table.Dispose()
            Pruefungen = Nothing
        End If


        Dim dtPruefung As DataTable = Nothing

        'alle elemente lesen (images laden)
        Dim dtRGElement As DataTable = DBLayer.SelectPruefungenDoxImages(DBLayer.DataSource)

        If IsRundgang Then
            AddButtonVisibility = Visibility.Visible
            SingleAddButtonVisibility = Visibility.Collapsed
            dtPruefung = DBLayer.SelectPruefungenByRG(DBLayer.DataSource, m_Rundgang.RgId)
            If dtPruefung IsNot Nothing Then
                ' A row stays in any of three cases: the round shows rated entries and the row is
                ' rated with an ID, the round shows unrated entries and the row is unrated without
                ' an ID, or neither flag is set. With ShowRelevanteElemente set, rows whose
                ' IS_RELEVANT reads "false" are then dropped.
                For Each dr As DataRow In dtPruefung.Rows
                    Dim acceptRow As Boolean = False
                    'Pruefung für element setzen
                    If m_Rundgang.ShowBewertetElements = True AndAlso CBool(dr("BEWERTET")) = True AndAlso Not IsDBNull(dr("ID")) Then
                        acceptRow = True
                    End If
                    If m_Rundgang.ShowNotBewertetElements = True AndAlso Not dr("BEWERTET") AndAlso IsDBNull(dr("ID")) Then
                        acceptRow = True
                    End If
                    If m_Rundgang.ShowNotBewertetElements = False AndAlso m_Rundgang.ShowBewertetElements = False Then
                        acceptRow = True
                    End If
                    'Wenn relevante Elemente ausgeblendet sind, muss die Elemente auch nicht berücksichtigt werden bei der Prüfung
                    If acceptRow AndAlso m_Rundgang.ShowRelevanteElemente AndAlso dr("IS_RELEVANT").ToString().ToLower() = "false" Then
                        acceptRow = False
                    End If
                    If Not acceptRow Then
                        dr.Delete()
                    End If
                Next
                ' Turns the deletions into removals. Without this, OnSave would see the filtered
                ' rows in its Deleted view and delete them from the database.
                dtPruefung.AcceptChanges()
            End If
        ElseIf Me.ElementTypeID = 30 Then
            AddButtonVisibility = Visibility.Visible
            SingleAddButtonVisibility = Visibility.Collapsed
            ' The list starts with the element itself and is passed to SelectRGElementByParent
            ' with the DOX element type. Every ID it holds afterwards is queried, and the results
            ' are merged into one table.
            Dim elements As New List(Of Guid)
            elements.Add(Me.ElementHistID)
            DBLayer.SelectRGElementByParent(DBLayer.DataSource, ElementHistID, DBLayer.RGElementType.DOXElem, elements)
            For Each el As Guid In elements
                Dim temp = DBLayer.SelectPruefungenByDOXElement(DBLayer.DataSource, el)
                If dtPruefung Is Nothing Then
                    dtPruefung = temp
                Else
                    dtPruefung.Merge(temp)
                End If
            Next
        ElseIf Me.ElementTypeID = 40 Then
            AddButtonVisibility = Visibility.Collapsed
            SingleAddButtonVisibility = Visibility.Visible

            dtPruefung = DBLayer.SelectPruefungenByDOXWIElement(DBLayer.DataSource, ElementHistID)

            ' Type 40: column DefaultValues make a row added without a template (the single add
            ' button) start with this element's definition data. The UID defaults come from the
            ' first loaded row, so this branch needs at least one row.
            dtPruefung.Columns("Name").DefaultValue = DBLayer.SelectElementDaten(Of String)(DBLayer.DataSource, m_ElementHistID, "DEF_NAME")
            dtPruefung.Columns("Intervallname").DefaultValue = DBLayer.SelectElementDaten(Of String)(DBLayer.DataSource, m_ElementHistID, "ITYPE_INTERVALLNAME")
            dtPruefung.Columns("Intervall").DefaultValue = DBLayer.SelectElementDaten(Of String)(DBLayer.DataSource, m_ElementHistID, "ASSIGN_INTERVALL")
            ' Example: Intervall "2", Intervallname "Wochen" and Name "Sichtprüfung" give "2 x
            ' Wochen Sichtprüfung", the same pattern OnAdd uses.
            dtPruefung.Columns("DisplayName").DefaultValue = dtPruefung.Columns("Intervall").DefaultValue & " x " & dtPruefung.Columns("Intervallname").DefaultValue & " " & dtPruefung.Columns("Name").DefaultValue
            dtPruefung.Columns("RG_EL_HIST_ID").DefaultValue = Me.ElementHistID
            dtPruefung.Columns("RG_EL_HIST_PID").DefaultValue = DBLayer.SelectRG_EL_HIST_PID(DBLayer.DataSource, Me.ElementHistID)
            dtPruefung.Columns("EL_TYP").DefaultValue = Element.FK_ElementTyp
            dtPruefung.Columns("ASSIGN_UID").DefaultValue = dtPruefung.Rows(0)("ASSIGN_UID")
            dtPruefung.Columns("DEF_UID").DefaultValue = dtPruefung.Rows(0)("DEF_UID")
            dtPruefung.Columns("TYPE_UID").DefaultValue = dtPruefung.Rows(0)("TYPE_UID")
            dtPruefung.Columns("Taetigkeit").DefaultValue = DBLayer.SelectElementDaten(Of String)(DBLayer.DataSource, m_ElementHistID, "DEF_COMMENT")

        End If
        If Not IsRundgang AndAlso dtPruefung IsNot Nothing Then
            If Not dtPruefung.Columns.Contains("IsEditable") Then
                dtPruefung.Columns.Add("IsEditable", GetType(Boolean))
            End If

            For Each dr As DataRow In dtPruefung.Rows
                ' Rows from another round are dropped when they were already copied (IsCopied) or
                ' have no saved ID. After OnCopyAbweichung, this hides the copied source on
                ' reload.
                If dr("RG_ID").ToString().ToLower() <> Me.Element.RgId.ToString().ToLower AndAlso ((Not IsDBNull(dr("IsCopied")) AndAlso CBool(dr("IsCopied"))) OrElse IsDBNull(dr("ID"))) Then
                    dr.Delete()
                Else
                    Dim acceptRow = False
                    If Me.Element.ShowBewertetElements = True AndAlso CBool(dr("BEWERTET")) = True Then
                        acceptRow = True
                    End If
                    If Me.Element.ShowNotBewertetElements = True AndAlso Not dr("BEWERTET") Then
                        acceptRow = True
                    End If
                    If Me.Element.ShowNotBewertetElements = False AndAlso Me.Element.ShowBewertetElements = False Then
                        acceptRow = True
                    End If
                    'Wenn relevante Elemente ausgeblendet sind, muss die Elemente auch nicht berücksichtigt werden bei der Prüfung
                    If acceptRow AndAlso Me.Element.ShowRelevanteElemente AndAlso dr("IS_RELEVANT").ToString().ToLower() = "false" Then
                        acceptRow = False
                    End If
                    ' Kept rows of this round are editable. Kept rows of another round become
                    ' read-only, and their ELEMENT_NAME gets a second line naming the source from
                    ' BESCHREIBUNG. Without an ELEMENT_NAME column IsEditable stays DBNull, which
                    ' OnCanDelete treats as editable.
                    If acceptRow = False Then
                        dr.Delete()
                    ElseIf dr("RG_ID").ToString().ToLower() = Me.Element.RgId.ToString().ToLower Then
                        dr("IsEditable") = True
                    Else
                        If dr.Table.Columns.Contains("ELEMENT_NAME") Then
                            dr("IsEditable") = False
                            dr("ELEMENT_NAME") &= vbNewLine & "Übern. von: " & dr("BESCHREIBUNG")
                        End If
                    End If

                End If

            Next
            ' As in Rundgang mode, accepting here keeps the dropped rows out of OnSave's delete
            ' pass.
            dtPruefung.AcceptChanges()
        End If


        If dtPruefung IsNot Nothing Then
            Dim showImagesColumn As Boolean = dtPruefung.Columns.Contains("ELEMENT_ICON_B64")
            If showImagesColumn Then
                ' The ImageSource column is filled from m_IconCache or by decoding EL_DATEN_WERT
                ' of the image row whose RG_EL_HIST_ID equals DOX_IMAGE_ID. Rows without a match
                ' get no icon.
                dtPruefung.Columns.Add("ELEMENT_ICON", GetType(ImageSource))
            End If

            For Each dr As DataRow In dtPruefung.Rows
                ' Null flags become False, so bindings and the Boolean comparisons in
                ' ChangeSchaden always get a value.
                If IsDBNull(dr("geprueft")) Then dr("geprueft") = False
                If IsDBNull(dr("Schaeden")) Then dr("Schaeden") = False

                If showImagesColumn AndAlso dr("DOX_IMAGE_ID").ToString <> String.Empty Then
                    Dim key As String = dr("DOX_IMAGE_ID").ToString
                    If m_IconCache.ContainsKey(key) Then
                        dr("ELEMENT_ICON") = m_IconCache(key)
                    Else
                        Dim rows As DataRow() = dtRGElement.Select("RG_EL_HIST_ID='" & key & "'")
                        If rows IsNot Nothing AndAlso rows.Length > 0 Then
                            Dim bytestream As Byte()
                            bytestream = System.Convert.FromBase64String(rows(0).Item("EL_DATEN_WERT").ToString)
                            m_IconCache.Add(key, DBLayer.ImageFromBuffer(bytestream))
                            dr("ELEMENT_ICON") = m_IconCache(key)
                        End If
                    End If
                End If
            Next

            ' Thumbnails are built only when ShowImages is on, with one database read per row that
            ' has an ID.
            If Me.ShowImages Then
                dtPruefung.Columns.Add("Image", GetType(System.Windows.Controls.Image))
                For Each dr As DataRow In dtPruefung.Rows
                    GetImage(dr)
                Next
            End If

            ' Attached only after the table is filled, and m_RejectEvents stays True to the end,
            ' so the initial selection saves nothing.
            AddHandler dtPruefung.RowChanged, AddressOf OnPruefungRowChanged
            dtPruefung.Columns("geprueft").DefaultValue = False
            dtPruefung.Columns("Schaeden").DefaultValue = False


            ' In Rundgang mode the default sort is "ELEMENT_HID,DEF_NUMBER, Taetigkeit", which
            ' groups entries by element first.
            dtPruefung.DefaultView.Sort = If(Me.IsRundgang, "ELEMENT_HID,", "") & "DEF_NUMBER, Taetigkeit"

            ' Accepts all fill writes, so a fresh load has no pending changes for IsDirty or
            ' OnSave.
            dtPruefung.AcceptChanges()
            Pruefungen = dtPruefung.DefaultView
            If Pruefungen IsNot Nothing AndAlso Sort IsNot Nothing Then
                ' The previous view's sort replaces the default above, so a user-chosen order
                ' survives a reload. Without a previous view the default stays.
                Pruefungen.Sort = Sort
            End If
            If Pruefungen.Count > 0 Then
                ' Selecting the first row also loads its orders through the SelectedPruefung
                ' setter.
                SelectedPruefung = Pruefungen.Item(0)

                ' When the first row has no Abweichung, the next selector assignment is treated as
                ' a choice that applies defaults. Otherwise the flag keeps its current value.
                If SelectedPruefung?("Abweichung") Is Nothing OrElse IsDBNull(SelectedPruefung?("Abweichung")) Then
                    m_FirstSelectedAbweichungChanged = False
                End If
            End If
        Else
            ' With no table (an unknown type, or a Rundgang query that returned Nothing) the grid
            ' is empty.
            Pruefungen = Nothing
        End If
        m_RejectEvents = False
    End Sub

    ''' <summary>
    ''' Returns the SHA-256 of the UTF-8 bytes as 64 uppercase hex digits without separators. An
    ''' empty or Nothing input returns Nothing.
    ''' </summary>
    Private Shared Function GetStringSha256Hash(hashStr As String) As String
        If hashStr <> String.Empty Then
            Using sha As New System.Security.Cryptography.SHA256Managed
                Dim textData As Byte() = System.Text.Encoding.UTF8.GetBytes(hashStr)
                Dim hash As Byte() = sha.ComputeHash(textData)
                Return BitConverter.ToString(hash).Replace("-", String.Empty)
            End Using
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Loads only the first stored image of a saved entry and scales it to 250 pixels wide, keeping
    ''' the aspect ratio. It then re-encodes the image as JPEG and stores an Image control in the
    ''' row's Image column. Entries without an ID are skipped, and saved entries without images get
    ''' Nothing.
    ''' </summary>
    Private Sub GetImage(dr As DataRow)
        If Not IsDBNull(dr("ID")) Then
            Dim dtImages As DataTable = DBLayer.SelectImagesByElementHistId(DBLayer.DataSource, CType(dr("ID"), Guid))

            Try
                If dtImages.Rows.Count > 0 Then
                    Dim bytes() As Byte = dtImages.Rows(0)("DATA")
                    Dim mstream As New IO.MemoryStream(bytes)
                    Dim image As System.Drawing.Image = System.Drawing.Image.FromStream(mstream)
                    mstream.Dispose()

                    Dim ratio As Double = image.Size.Width / image.Size.Height

                    Dim newWidth As Integer = 250
                    ' Example: 1000×600 gives scale 0.25 and height 150. The Double height is
                    ' converted to Integer when the Bitmap size is built.
                    Dim scale As Double = newWidth / image.Size.Width
                    Dim newHeight = scale * image.Size.Height
                    Dim bitmap As New System.Drawing.Bitmap(image, New System.Drawing.Size(newWidth, newHeight))
                    image.Dispose()

                    ' The JPEG stream becomes the BitmapImage's StreamSource and is not disposed
                    ' here.
                    mstream = New IO.MemoryStream()
                    bitmap.Save(mstream, System.Drawing.Imaging.ImageFormat.Jpeg)
                    mstream.Position = 0
                    bitmap.Dispose()

                    Dim MyImage As New System.Windows.Media.Imaging.BitmapImage
                    MyImage.BeginInit()
                    MyImage.StreamSource = mstream
                    MyImage.EndInit()

                    Dim imageControl As New System.Windows.Controls.Image
                    imageControl.Source = MyImage
                    dr("Image") = imageControl
                Else
                    dr("Image") = Nothing
                End If
            Finally
                If dtImages IsNot Nothing Then dtImages.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Set True by every path that writes rows or selector values itself. OnPruefungRowChanged and
    ''' the selector setters check it so they do not react to those writes.
    ''' </summary>
    Private m_RejectEvents As Boolean
    ''' <summary>
    ''' Only changes to the selected row are processed: derived fields first, then an immediate
    ''' save. A modification on any other row is rolled back, so only the selected row can be
    ''' edited.
    ''' </summary>
    Private Sub OnPruefungRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If m_RejectEvents = False AndAlso SelectedPruefung IsNot Nothing AndAlso e.Row Is SelectedPruefung.Row Then
            Me.GefaehrdungChange(e.Row)
            Me.AbweichungChanged(e.Row)
            Me.OnSave(Nothing)
        ElseIf SelectedPruefung IsNot Nothing AndAlso e.Row IsNot SelectedPruefung.Row AndAlso e.Row.RowState = DataRowState.Modified Then
            e.Row.RejectChanges()
        End If
    End Sub
    ''' <summary>
    ''' Sets geprueft only when Abweichung differs between its Original and Current versions. Empty,
    ''' DBNull or "keine auswahl" in any letter case marks the entry unchecked, and any other text
    ''' marks it checked. These writes run under m_RejectEvents, so they trigger no second save.
    ''' </summary>
    Private Sub AbweichungChanged(row As DataRow)
        Try
            m_RejectEvents = True
            If row IsNot Nothing Then
                If row("Abweichung", DataRowVersion.Original).ToString <> row("Abweichung", DataRowVersion.Current).ToString Then
                    If IsDBNull(row("Abweichung")) OrElse row("Abweichung") Is Nothing OrElse row("Abweichung").ToString = String.Empty OrElse row("Abweichung").ToString.ToLower = "keine auswahl" Then
                        row("geprueft") = False
                    Else
                        row("geprueft") = True
                    End If
                End If
            End If
        Catch e As Exception
            ShowError(GetType(PruefungenViewModel), "Fehler beim Setzen des Datums!", e)
        Finally
            m_RejectEvents = False
        End Try
    End Sub


    ''' <summary>
    ''' When the hazard changes and its lookup config has adddatemonth, eingeleitet becomes the
    ''' round's or element's begin date plus that many months. Without a begin date it falls back to
    ''' Now. Example: adddatemonth=6 gives the begin date plus six months. A non-numeric value makes
    ''' CInt throw, which is reported through ShowError.
    ''' </summary>
    Private Sub GefaehrdungChange(row As DataRow)
        Try
            m_RejectEvents = True
            If row IsNot Nothing Then
                If row("Gefaehrdung", DataRowVersion.Original).ToString <> row("Gefaehrdung", DataRowVersion.Current).ToString Then
                    Dim dtGefaehrdung As DataTable = FMBegehung.SelectLookupValue(DBLayer.DataSource, row("Gefaehrdung").ToString(), "*")
                    Dim KeepRunning As Boolean? = dtGefaehrdung?.Rows.Count > 0
                    If KeepRunning Is Nothing OrElse KeepRunning Then
                        If dtGefaehrdung.Rows(0)("Config").ToString() <> String.Empty AndAlso KeepRunning IsNot Nothing Then
                            Dim Config As Dictionary(Of String, String) = FMBegehung.GetRgLookupConfig(dtGefaehrdung.Rows(0)("Config").ToString())
                            If Config.ContainsKey("adddatemonth") Then
                                Dim tmpDateTime As DateTime? = Nothing
                                If m_Rundgang IsNot Nothing Then
                                    tmpDateTime = m_Rundgang.BeginDate
                                ElseIf Element IsNot Nothing Then
                                    tmpDateTime = Element.BeginDate
                                End If
                                If tmpDateTime Is Nothing Then
                                    tmpDateTime = Now
                                End If
                                row("eingeleitet") = tmpDateTime.Value.AddMonths(CInt(Config("adddatemonth")))
                            End If
                        End If
                    End If
                End If
            End If
        Catch e As Exception
            ShowError(GetType(PruefungenViewModel), "Fehler beim Setzen des Datums!", e)
        Finally
            m_RejectEvents = False
        End Try
    End Sub


    ''' <summary>
    ''' With ShowAllAuftraege set, lists all orders of the selected row's round. Otherwise it lists
    ''' only the orders for the row's ELEMENT_HID in that round. Missing columns or an empty RG_ID
    ''' clear the list, and errors go to ShowError instead of being thrown.
    ''' </summary>
    Private Sub LoadAuftraege(ShowAllAuftraege As Boolean)
        Try
            If ShowAllAuftraege Then
                If m_SelectedPruefung.Row.Table.Columns.Contains("RG_ID") Then
                    Dim dt As DataTable = DBLayer.GetAllAuftraege(DBLayer.DataSource, CType(m_SelectedPruefung("RG_ID"), Guid))
                    If dt IsNot Nothing Then
                        AuftraegeSelectedRG = dt.DefaultView
                    Else
                        AuftraegeSelectedRG = Nothing
                    End If
                Else
                    AuftraegeSelectedRG = Nothing
                End If
            Else


                If Not m_SelectedPruefung Is Nothing AndAlso m_SelectedPruefung.Row.Table.Columns.Contains("ELEMENT_HID") AndAlso m_SelectedPruefung.Row.Table.Columns.Contains("RG_ID") AndAlso m_SelectedPruefung("RG_ID").ToString() <> String.Empty Then

                    Dim dt As DataTable = DBLayer.GetAuftraegeByRGID(DBLayer.DataSource, m_SelectedPruefung("ELEMENT_HID").ToString, CType(m_SelectedPruefung("RG_ID"), Guid))
                    If dt IsNot Nothing Then
                        AuftraegeSelectedRG = dt.DefaultView
                    Else
                        AuftraegeSelectedRG = Nothing
                    End If
                Else

                    AuftraegeSelectedRG = Nothing
                End If
            End If
        Catch e As Exception
            ShowError(GetType(PruefungenViewModel), "Fehler beim Laden der Aufträge!", e)
        End Try
    End Sub

    Private Sub OnSave(ByVal param As Object)
        ' Its own writes (ID, hist IDs, BEWERTET) must not re-enter OnPruefungRowChanged and start
        ' another save.
        m_RejectEvents = True
        Try
            Dim dv As New DataView(Pruefungen.Table, "", "", DataViewRowState.ModifiedCurrent Or DataViewRowState.Added)
            For Each row As DataRowView In dv
                ' Rundgang and type 30 rows carry their element in EL_ID, which is copied into
                ' RG_EL_HIST_ID before saving. Type 40 rows already have RG_EL_HIST_ID from the
                ' column defaults.
                If IsRundgang OrElse Me.ElementTypeID = 30 Then
                    row("RG_EL_HIST_ID") = row("EL_ID")
                ElseIf Me.ElementTypeID = 40 Then
                    'nix tun
                End If
                If IsRundgang Then
                    row("RG_EL_HIST_PID") = row("EL_PID")
                End If
                ' The row keeps the ID that SavePruefung returns. Each saved entry then marks its
                ' element as rated in three places: the database, the row, and the tree node found
                ' under the round or element.
                row("ID") = DBLayer.SavePruefung(DBLayer.DataSource, row.Row)
                DBLayer.SetElementBewertet(DBLayer.DataSource, CType(row("RG_EL_HIST_ID"), Guid))
                row("BEWERTET") = True
                If m_Rundgang IsNot Nothing Then
                    Dim Element = RundgangBase.FindChild(m_Rundgang, CType(row("RG_EL_HIST_ID"), Guid))
                    If Element IsNot Nothing Then
                        Element.IsBewertet = True
                    End If
                ElseIf Me.Element IsNot Nothing Then
                    Dim Element = RundgangBase.FindChild(Me.Element, CType(row("RG_EL_HIST_ID"), Guid))
                    If Element IsNot Nothing Then
                        Element.IsBewertet = True
                    End If
                End If
            Next
            ' Deleted rows are read from a separate view after the inserts and updates.
            ' AcceptChanges then clears all pending states, so the next save sends only new
            ' changes.
            dv = New DataView(Pruefungen.Table, "", "", DataViewRowState.Deleted)
            For Each row As DataRowView In dv
                DBLayer.DeletePruefung(DBLayer.DataSource, row.Row)
            Next
            Pruefungen.Table.AcceptChanges()
            ' In element mode, every save also stores Bezeichnung as the element's NAME, even when
            ' only a row changed.
            If IsRundgang = False Then
                DBLayer.UpdateElementDaten(DBLayer.DataSource, m_ElementHistID, "NAME", Me.Bezeichnung)
            End If
            Me.RaiseElementSaved()
        Finally
            m_RejectEvents = False
        End Try
    End Sub

    Private m_CommandShowAllAuftraege As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf onShowAllAuftraege)
    Public ReadOnly Property CommandShowAllAuftraege As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandShowAllAuftraege
        End Get
    End Property


    Private Sub onShowAllAuftraege()
        LoadAuftraege(True)
    End Sub

    Private m_CommandCopyData As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf onCopyData)
    Public ReadOnly Property CommandCopyData As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandCopyData
        End Get
    End Property


    ''' <summary>
    ''' Stores a reference to the selected row, which CommandPasteData reads later.
    ''' </summary>
    Private Sub onCopyData()
        m_PruefungZwischenablage = SelectedPruefung
    End Sub

    Private m_CommandPasteData As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf onPasteData)
    Public ReadOnly Property CommandPasteData As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandPasteData
        End Get
    End Property

    ''' <summary>
    ''' Copies the deviation, measure, hazard, trade, flags, urgency, cost, place and date into the
    ''' selected row. Each write raises RowChanged on the selected row while m_RejectEvents is
    ''' False, so OnPruefungRowChanged saves after each field. Text and flag values go through
    ''' ToString, which turns DBNull into an empty string.
    ''' </summary>
    Private Sub onPasteData()
        SelectedPruefung("Abweichung") = m_PruefungZwischenablage("Abweichung").ToString
        SelectedPruefung("Abweichung_zus") = m_PruefungZwischenablage("Abweichung_zus").ToString
        SelectedPruefung("Massnahme") = m_PruefungZwischenablage("Massnahme")
        SelectedPruefung("Massnahme_zus") = m_PruefungZwischenablage("Massnahme_zus").ToString
        SelectedPruefung("Gefaehrdung") = m_PruefungZwischenablage("Gefaehrdung")
        SelectedPruefung("Gewerk") = m_PruefungZwischenablage("Gewerk")
        SelectedPruefung("geprueft") = m_PruefungZwischenablage("geprueft").ToString
        SelectedPruefung("Schaeden") = m_PruefungZwischenablage("Schaeden").ToString
        SelectedPruefung("Dringlichkeit") = m_PruefungZwischenablage("Dringlichkeit")
        SelectedPruefung("Kosten") = m_PruefungZwischenablage("Kosten").ToString
        SelectedPruefung("Ort") = m_PruefungZwischenablage("Ort").ToString
        SelectedPruefung("eingeleitet") = m_PruefungZwischenablage("eingeleitet")
    End Sub

    Private m_CommandAdd As New DelegateCommand(Of Object)(AddressOf OnAdd, AddressOf OnCanAdd)
    Public ReadOnly Property CommandAdd As DelegateCommand(Of Object)
        Get
            Return m_CommandAdd
        End Get
    End Property


    ''' <summary>
    ''' With a template row, the new entry copies that row's element, definition and interval
    ''' columns and builds its DisplayName. Without a parameter, the column defaults from LoadData
    ''' fill the new row. In both cases the entry is saved at once and then selected.
    ''' </summary>
    Private Sub OnAdd(ByVal param As Object)
        Dim row As DataRow = Nothing
        If param IsNot Nothing AndAlso TypeOf param Is DataRowView Then
            'Mit Param hinzufügen.
            Dim dr As DataRowView = DirectCast(param, DataRowView)
            row = Pruefungen.Table.NewRow
            row("Name") = dr("Name")
            row("Intervallname") = dr("Intervallname")
            row("Intervall") = dr("Intervall")
            row("RG_EL_HIST_ID") = dr("RG_EL_HIST_ID")
            row("RG_EL_HIST_PID") = dr("RG_EL_HIST_PID")
            row("EL_ID") = dr("EL_ID")
            row("EL_PID") = dr("EL_PID")
            row("EL_TYP") = dr("EL_TYP")
            row("ASSIGN_UID") = dr("ASSIGN_UID")
            row("DEF_UID") = dr("DEF_UID")
            row("DEF_NUMBER") = dr("DEF_NUMBER")
            row("TYPE_UID") = dr("TYPE_UID")
            row("Taetigkeit") = dr("Taetigkeit")


            row("DisplayName") = dr("Intervall") & " x " & dr("Intervallname") & " " & dr("Name")
            If IsRundgang Then
                ' The "_" suffix gives the new row an ELEMENT_HID that differs from the template's
                ' and sorts after it under the ELEMENT_HID-first sort.
                row("ELEMENT_HID") = dr("ELEMENT_HID").ToString & "_"
                row("ELEMENT_NAME") = dr("ELEMENT_NAME")
                row("ELEMENT_ICON") = dr("ELEMENT_ICON")
            End If

            Pruefungen.Table.Rows.Add(row)
        ElseIf param Is Nothing Then
            'ohne param hinzufügen
            row = Pruefungen.Table.NewRow()
            Pruefungen.Table.Rows.Add(row)
        End If
        OnSave(Nothing)
        ' The new row is found again by reference in the view so it can be selected. If no row was
        ' added (a parameter that is not a DataRowView), nothing matches and the selection is
        ' cleared.
        Dim drv As DataRowView = Nothing
        For Each r As DataRowView In Pruefungen
            If r.Row Is row Then
                drv = r
                Exit For
            End If
        Next
        Me.SelectedPruefung = drv
    End Sub

    ''' <summary>
    ''' While the multi-add button is shown (Rundgang and type 30), a template row is required. With
    ''' it hidden (type 40), adding is always allowed.
    ''' </summary>
    Private Function OnCanAdd(ByVal param As Object) As Boolean
        If Me.AddButtonVisibility = Visibility.Visible Then
            If param IsNot Nothing AndAlso TypeOf param Is DataRowView Then
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    Private m_CommandDelete As New DelegateCommand(Of Object)(AddressOf OnDelete, AddressOf OnCanDelete)
    Public ReadOnly Property CommandDelete As DelegateCommand(Of Object)
        Get
            Return m_CommandDelete
        End Get
    End Property


    Private Sub OnDelete(ByVal param As Object)
        If param IsNot Nothing AndAlso TypeOf param Is DataRowView Then
            ' After confirmation the row is only marked as deleted. OnSave then removes it from
            ' the database and accepts the change.
            If MsgBox("Wollen Sie diesen Eintrag wirklich löschen?", CType(MsgBoxStyle.Question + MsgBoxStyle.YesNo, MsgBoxStyle), "Eintrag löschen...") = CType(MsgBoxResult.Yes, MsgBoxResult) Then
                DirectCast(param, DataRowView).Delete()
                OnSave(Nothing)
            End If
        End If
    End Sub

    Private Function OnCanDelete(ByVal param As Object) As Boolean
        ' Entries taken over from another round have IsEditable False and cannot be deleted.
        ' DBNull counts as editable.
        Return SelectedPruefung IsNot Nothing AndAlso (IsDBNull(SelectedPruefung("IsEditable")) OrElse CBool(SelectedPruefung("IsEditable")))
    End Function


    Private m_CommandImages As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnImages, AddressOf OnCanImages)
    Public ReadOnly Property CommandImages As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandImages
        End Get
    End Property


    Private Sub OnImages(ByVal param As Object)
        If param IsNot Nothing AndAlso TypeOf param Is DataRowView Then
            Dim drv As DataRowView = DirectCast(param, DataRowView)
            ' An unsaved entry is saved first, because the images dialog is keyed by the entry's
            ' ID. AcceptChanges keeps the next OnSave from saving it again, and type 30 rows take
            ' their element from EL_ID as in OnSave.
            If IsDBNull(drv("ID")) Then
                If Me.ElementTypeID = 30 Then drv("RG_EL_HIST_ID") = drv("EL_ID")
                drv("ID") = DBLayer.SavePruefung(DBLayer.DataSource, drv.Row)
                drv.Row.AcceptChanges()
            End If
            If IsDBNull(drv("ID")) = False Then
                Dim ImageWindows As New Window
                Dim l_ucImages As New ucImages
                Dim vm As New ImagesViewModel(Guid.Empty, CType(DirectCast(param, DataRowView)("ID"), Guid), Me.Element)
                l_ucImages.DataContext = vm
                ImageWindows.Content = l_ucImages
                ImageWindows.Width = 800
                ImageWindows.Height = 600
                ' Closing refreshes the thumbnail of the currently selected entry when ShowImages
                ' is on.
                AddHandler ImageWindows.Closing, AddressOf ImageWindowClosing
                WindowManager.ShowModal(ImageWindows, 800, 600)
            End If
        End If
    End Sub

    Private Function OnCanImages(ByVal param As Object) As Boolean
        Return SelectedPruefung IsNot Nothing
    End Function
    ''' <summary>
    ''' Refreshes SelectedPruefung, which is the row the dialog opened for only when the selection
    ''' did not change in between.
    ''' </summary>
    Public Sub ImageWindowClosing(sender As Object, e As EventArgs)
        If ShowImages AndAlso SelectedPruefung IsNot Nothing Then
            GetImage(SelectedPruefung.Row)
        End If
    End Sub


    Private m_CommandImagesWithCamera As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnImagesWithCamera, AddressOf OnCanImagesWithCamera)
    Public ReadOnly Property CommandImagesWithCamera As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandImagesWithCamera
        End Get
    End Property


    ''' <summary>
    ''' Works like OnImages, but opens the control in camera mode and calls StartCamera after
    ''' ShowModal returns.
    ''' </summary>
    Private Sub OnImagesWithCamera(ByVal param As Object)
        If param IsNot Nothing AndAlso TypeOf param Is DataRowView Then
            Dim drv As DataRowView = DirectCast(param, DataRowView)
            If IsDBNull(drv("ID")) Then
                If Me.ElementTypeID = 30 Then drv("RG_EL_HIST_ID") = drv("EL_ID")
                drv("ID") = DBLayer.SavePruefung(DBLayer.DataSource, drv.Row)
                drv.Row.AcceptChanges()
            End If
            If IsDBNull(drv("ID")) = False Then
                Dim ImageWindows As New Window
                Dim l_ucImages As New ucImages(True)
                Dim vm As New ImagesViewModel(Guid.Empty, CType(DirectCast(param, DataRowView)("ID"), Guid), Me.Element)
                l_ucImages.DataContext = vm
                ImageWindows.Content = l_ucImages
                ImageWindows.Width = 800
                ImageWindows.Height = 600
                AddHandler ImageWindows.Closing, AddressOf ImageWindowClosing
                WindowManager.ShowModal(ImageWindows, 800, 600)
                l_ucImages.StartCamera()
            End If
        End If
    End Sub

    Private Function OnCanImagesWithCamera(ByVal param As Object) As Boolean
        Return SelectedPruefung IsNot Nothing
    End Function


    Private m_CommandCopyAbweichung As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnCopyAbweichung, AddressOf OnCanCopyAbweichung)
    Public ReadOnly Property CommandCopyAbweichung As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandCopyAbweichung
        End Get
    End Property


    ''' <summary>
    ''' Copies an entry from another round into this element's round. SelectRG_EL_HIST_IDFromRG_ID
    ''' supplies the hist IDs in this round for the entry's EL_ID. The copy gets PID = source ID and
    ''' a new ID from SavePruefung, and the source is saved with IsCopied. The source's images are
    ''' then copied to the new entry, and the reload hides the source through the IsCopied filter.
    ''' </summary>
    Private Sub OnCopyAbweichung(ByVal param As Object)

        Dim RG_EL_HIST_ID As Guid
        Dim RG_EL_HIST_PID As Guid
        DBLayer.SelectRG_EL_HIST_IDFromRG_ID(DBLayer.DataSource, SelectedPruefung("EL_ID").ToString(), Me.Element.RgId, RG_EL_HIST_ID, RG_EL_HIST_PID)

        ' The copy is never added to the table. It is only passed to SavePruefung, so OnSave does
        ' not handle it.
        Dim newRow As DataRow = Pruefungen.Table.NewRow
        newRow.ItemArray = SelectedPruefung.Row.ItemArray
        newRow("RG_EL_HIST_ID") = RG_EL_HIST_ID.ToString()
        newRow("RG_EL_HIST_PID") = RG_EL_HIST_PID.ToString()
        newRow("PID") = newRow("ID")
        newRow("ID") = DBNull.Value
        Dim NewID As Guid = DBLayer.SavePruefung(DBLayer.DataSource, newRow)

        'original als kopiert markieren
        SelectedPruefung("IsCopied") = True
        DBLayer.SavePruefung(DBLayer.DataSource, SelectedPruefung.Row)

        'Copy Images
        Dim dt As DataTable = DBLayer.SelectImagesByElementHistId(DBLayer.DataSource, SelectedPruefung("ID"))
        For Each dr As DataRow In dt.Rows
            DBLayer.CopyImage(DBLayer.DataSource, dr("ID"), NewID, Me.Element.RgId)
        Next

        LoadData()
    End Sub


    ''' <summary>
    ''' Only entries taken over from another round can be copied. Tables without an RG_ID column
    ''' never allow it.
    ''' </summary>
    Private Function OnCanCopyAbweichung(ByVal param As Object) As Boolean
        If Pruefungen.Table.Columns.Contains("RG_ID") AndAlso SelectedPruefung IsNot Nothing Then
            'wenn die id nicht mit meiner übereinstimmt kann kopiert werden
            Return SelectedPruefung("RG_ID").ToString().ToLower() <> Me.Element.RgId.ToString().ToLower()
        Else
            Return False
        End If
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises this class's own PropertyChanged event, which the property setters above use for
    ''' every notification.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub
End Class
