' Serves as the bindable model behind an inspection-round window, choosing one of three modes by
' which id its constructor fills: a section (Abschnitt), a single element, or a whole round
' (Rundgang). InitViewModels builds the child view models for that mode and routes their
' ElementSaved events to OnElementSaved, which marks the element as evaluated in the database.
' LoadDaten then loads data; in section mode it fills the element list, and the Next/Prev commands
' step through it via ActualElementIndex, which pushes the current history id to the child models
' and refreshes the header fields. m_RejectEvents keeps the auto-saving setters from writing while
' values are being loaded. The report command opens a report form whose dataset event is answered
' by writing a Word document instead.
Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.VisualBasic.CompilerServices
Imports DOX.Framework.Core
Imports TORTERIO.BLL.DRARALIO
Imports TORTERIO.SessionService
Imports TORTERIO.LogHandler
Imports Microsoft.Reporting.WinForms

Public Class MainWindowViewModel
    Implements INotifyPropertyChanged

#Region "Base Setup"

    ''' <summary>
    ''' Each child view model property raises PropertyChanged when replaced, so bound views switch
    ''' to the new instance; InitViewModels is the only shown code that assigns them, and a mode
    ''' leaves the children it does not build as Nothing.
    ''' </summary>
    Private m_GeraeteViewModel As GeraeteViewModel
    Public Property GeraeteViewModel() As GeraeteViewModel
        Get
            Return m_GeraeteViewModel
        End Get

        Set(ByVal val As GeraeteViewModel)
            m_GeraeteViewModel = val
            OnPropertyChanged("GeraeteViewModel")
        End Set
    End Property

    Private m_RaumdatenViewModel As RaumdatenViewModel
    Public Property RaumdatenViewModel() As RaumdatenViewModel
        Get
            Return m_RaumdatenViewModel
        End Get

        Set(ByVal val As RaumdatenViewModel)
            m_RaumdatenViewModel = val
            OnPropertyChanged("RaumdatenViewModel")
        End Set
    End Property

    Private m_TaetigkeitenViewModel As TaetigkeitenViewModel
    Public Property TaetigkeitenViewModel() As TaetigkeitenViewModel
        Get
            Return m_TaetigkeitenViewModel
        End Get

        Set(ByVal val As TaetigkeitenViewModel)
            m_TaetigkeitenViewModel = val
            OnPropertyChanged("TaetigkeitenViewModel")
        End Set
    End Property

    Private m_MassnahmenViewModel As MassnahmenViewModel
    Public Property MassnahmenViewModel() As MassnahmenViewModel
        Get
            Return m_MassnahmenViewModel
        End Get

        Set(ByVal val As MassnahmenViewModel)
            m_MassnahmenViewModel = val
            OnPropertyChanged("MassnahmenViewModel")
        End Set
    End Property

    Private m_MessungenViewModel As MessungenViewModel
    Public Property MessungenViewModel() As MessungenViewModel
        Get
            Return m_MessungenViewModel
        End Get

        Set(ByVal val As MessungenViewModel)
            m_MessungenViewModel = val
            OnPropertyChanged("MessungenViewModel")
        End Set
    End Property

    Private m_PruefungenViewModel As PruefungenViewModel
    Public Property PruefungenViewModel() As PruefungenViewModel
        Get
            Return m_PruefungenViewModel
        End Get

        Set(ByVal val As PruefungenViewModel)
            m_PruefungenViewModel = val
            OnPropertyChanged("PruefungenViewModel")
        End Set
    End Property

    Private m_ImagesViewModel As ImagesViewModel
    Public Property ImagesViewModel() As ImagesViewModel
        Get
            Return m_ImagesViewModel
        End Get
        Set(ByVal val As ImagesViewModel)
            m_ImagesViewModel = val
            OnPropertyChanged("ImagesViewModel")
        End Set
    End Property

    Private m_ArbeitsmittelViewModel As ArbeitsmittelViewModel
    Public Property ArbeitsmittelViewModel() As ArbeitsmittelViewModel
        Get
            Return m_ArbeitsmittelViewModel
        End Get
        Set(ByVal val As ArbeitsmittelViewModel)
            m_ArbeitsmittelViewModel = val
            OnPropertyChanged("ArbeitsmittelViewModel")
        End Set
    End Property

    Private m_BewertungViewModel As BewertungViewModel
    Public Property BewertungViewModel() As BewertungViewModel
        Get
            Return m_BewertungViewModel
        End Get
        Set(ByVal val As BewertungViewModel)
            m_BewertungViewModel = val
            OnPropertyChanged("BewertungViewModel")
        End Set
    End Property

    Private m_ElementBewertungViewModel As ElementBewertungViewModel
    Public Property ElementBewertungViewModel() As ElementBewertungViewModel
        Get
            Return m_ElementBewertungViewModel
        End Get
        Set(ByVal val As ElementBewertungViewModel)
            m_ElementBewertungViewModel = val
            OnPropertyChanged("ElementBewertungViewModel")
        End Set
    End Property


    Private m_MTListViewModel As MTListViewModel
    Public Property MTListViewModel() As MTListViewModel
        Get
            Return m_MTListViewModel
        End Get
        Set(ByVal val As MTListViewModel)
            m_MTListViewModel = val
            OnPropertyChanged("MTListViewModel")
        End Set
    End Property

    ''' <summary>
    ''' Typed as BewertungViewModel on purpose: InitViewModels builds it with the same round,
    ''' section, file and user as BewertungViewModel, and only the fixed GUID for instructions
    ''' instead of ratings tells the two apart.
    ''' </summary>
    Private m_UnterweisungenViewModel As BewertungViewModel
    Public Property UnterweisungenViewModel() As BewertungViewModel
        Get
            Return m_UnterweisungenViewModel
        End Get
        Set(ByVal val As BewertungViewModel)
            m_UnterweisungenViewModel = val
            OnPropertyChanged("UnterweisungenViewModel")
        End Set
    End Property

    Private m_StoffeViewModel As StoffeViewModel
    Public Property StoffeViewModel() As StoffeViewModel
        Get
            Return m_StoffeViewModel
        End Get
        Set(ByVal val As StoffeViewModel)
            m_StoffeViewModel = val
            OnPropertyChanged("StoffeViewModel")
        End Set
    End Property

    Private m_EPruefViewModel As EPruefViewModel
    Public Property EPruefViewModel() As EPruefViewModel
        Get
            Return m_EPruefViewModel
        End Get
        Set(ByVal val As EPruefViewModel)
            m_EPruefViewModel = val
            OnPropertyChanged("EPruefViewModel")
        End Set
    End Property

    Private m_MassnahmenUebersichtViewModel As MassnahmenUebersichtViewModel
    Public Property MassnahmenUebersichtViewModel() As MassnahmenUebersichtViewModel
        Get
            Return m_MassnahmenUebersichtViewModel
        End Get
        Set(ByVal val As MassnahmenUebersichtViewModel)
            m_MassnahmenUebersichtViewModel = val
            OnPropertyChanged("MassnahmenUebersichtViewModel")
        End Set
    End Property

    Private m_UebersichtPraeventivViewModel As UebersichtPraeventivViewModel
    Public Property UebersichtPraeventivViewModel() As UebersichtPraeventivViewModel
        Get
            Return m_UebersichtPraeventivViewModel
        End Get
        Set(ByVal val As UebersichtPraeventivViewModel)
            m_UebersichtPraeventivViewModel = val
            OnPropertyChanged("UebersichtPraeventivViewModel")
        End Set
    End Property

    ''' <summary>
    ''' While True, the Bezeichnung, Rundgangbeschreibung and Rundgangsart setters skip their
    ''' immediate database save, so values assigned during construction and loading are not written
    ''' back.
    ''' </summary>
    Private m_RejectEvents As Boolean


    ''' <summary>
    ''' Set only by the Rundgang constructor from RG.FileName; under the other constructors it is
    ''' still Nothing when InitViewModels hands it to the child view models.
    ''' </summary>
    Public Property FileName As String

#End Region


    ''' <summary>
    ''' Header fields shown above the current element; they are refilled from element data and the
    ''' section row whenever ActualElementID or ActualElementIndex changes.
    ''' </summary>
    Private m_Nutzung As String    'Header-Daten
    Private m_Tuersnr As String
    Private m_AbschnittsName As String
    Private m_DurchgeAm As String


    Private m_Rundgangname As String
    Private m_Rundgangbeschreibung As String
    ''' <summary>
    ''' Kept as a Guid but saved by OnSave as its string form under the "ART" data key of the round.
    ''' </summary>
    Private m_Rundgangsart As Guid
    Private m_Arten As DataView


    ''' <summary>
    ''' The three mode ids: m_AbschnittID comes from the section constructor, from the id
    ''' constructor only for type 10, or from the element constructor for the types it lists;
    ''' m_RundgangID and m_RG only from the Rundgang constructor.
    ''' </summary>
    Private m_AbschnittID As Guid
    Private m_RundgangID As Guid
    Private m_RG As Rundgang



    'History
    Private m_Elements As DataView
    Private _Elements As DataView
    ''' <summary>
    ''' One-based position in m_Elements; the row read is always this value minus one, and 0 means
    ''' nothing selected yet.
    ''' </summary>
    Private m_ActualElementIndex As Integer
    Private m_ActualElementID As Guid
    Private m_ElementCount As Integer

    ''' <summary>
    ''' History id of the element given to an element constructor; stays Guid.Empty under the
    ''' section and Rundgang constructors.
    ''' </summary>
    Private m_ElementID As Guid
    Private m_ElementTypeID As Integer

    'Aktuelles Element 
    Private m_Element As RundgangElement






    ''' <summary>
    ''' Builds child view models by mode: a non-empty section id gives the full set of section
    ''' editors; otherwise types 30 and 40 get test, electrical test and device models, and a round
    ''' gets images, tests and the preventive overview. Without a section id both later blocks can
    ''' run, and the round block then replaces the PruefungenViewModel made by the element block.
    ''' </summary>
    Private Sub InitViewModels()
        If m_AbschnittID <> Guid.Empty Then
            GeraeteViewModel = New GeraeteViewModel(FileName)

            RaumdatenViewModel = New RaumdatenViewModel(m_AbschnittID, FileName)
            TaetigkeitenViewModel = New TaetigkeitenViewModel(m_AbschnittID, FileName)
            ' The round of the section: the element's, or the section row's when built from ids only.
            Dim rgId As Guid = If(m_Element IsNot Nothing, m_Element.RgId, CType(SelectRundgangAbschnitt(DataSource, m_AbschnittID)("RG_ID"), Guid))
            ' Bewertungen and Unterweisungen differ only in the fixed GUID passed here, which is
            ' why both properties share one type.
            BewertungViewModel = New BewertungViewModel(rgId, m_AbschnittID, FileName, FixedGUIDs.Begehung.Bewertungen, ModernMain.UserID)
            ElementBewertungViewModel = New ElementBewertungViewModel(m_AbschnittID, FileName)
            MTListViewModel = New MTListViewModel(m_AbschnittID, FileName)
            UnterweisungenViewModel = New BewertungViewModel(rgId, m_AbschnittID, FileName, FixedGUIDs.Begehung.Unterweisungen, ModernMain.UserID)
            MassnahmenViewModel = New MassnahmenViewModel(m_AbschnittID, FileName)
            MessungenViewModel = New MessungenViewModel(m_AbschnittID, FileName)
            ArbeitsmittelViewModel = New ArbeitsmittelViewModel(m_AbschnittID, FileName)
            StoffeViewModel = New StoffeViewModel(FileName)
            ' Receives m_Element as is, which is Nothing under the section and id constructors.
            ImagesViewModel = New ImagesViewModel(m_Element)
            MassnahmenUebersichtViewModel = New MassnahmenUebersichtViewModel(m_AbschnittID, FileName)

            ' Preselects the constructor's element in every child; under the section constructor
            ' this stays unset until LoadDaten picks index 1.
            If m_ElementID <> Guid.Empty Then
                GeraeteViewModel.ElementHistID = m_ElementID
                RaumdatenViewModel.ElementHistID = m_ElementID
                BewertungViewModel.ElementHistID = m_ElementID
                ElementBewertungViewModel.ElementHistID = m_ElementID
                MTListViewModel.ElementHistID = m_ElementID
                UnterweisungenViewModel.ElementHistID = m_ElementID
                TaetigkeitenViewModel.ElementHistID = m_ElementID
                MassnahmenViewModel.ElementHistID = m_ElementID
                MessungenViewModel.ElementHistID = m_ElementID
                ArbeitsmittelViewModel.ElementHistID = m_ElementID
                StoffeViewModel.ElementHistID = m_ElementID
                ImagesViewModel.ElementHistID = m_ElementID
                MassnahmenUebersichtViewModel.ElementHistID = m_ElementID
            End If

            ' Every section child except MTListViewModel and ImagesViewModel reports saves to
            ' OnElementSaved.
            AddHandler GeraeteViewModel.ElementSaved, AddressOf OnElementSaved
            AddHandler RaumdatenViewModel.ElementSaved, AddressOf OnElementSaved
            AddHandler TaetigkeitenViewModel.ElementSaved, AddressOf OnElementSaved
            AddHandler BewertungViewModel.ElementSaved, AddressOf OnElementSaved
            AddHandler ElementBewertungViewModel.ElementSaved, AddressOf OnElementSaved
            AddHandler UnterweisungenViewModel.ElementSaved, AddressOf OnElementSaved
            AddHandler MassnahmenViewModel.ElementSaved, AddressOf OnElementSaved
            AddHandler MessungenViewModel.ElementSaved, AddressOf OnElementSaved
            AddHandler ArbeitsmittelViewModel.ElementSaved, AddressOf OnElementSaved
            AddHandler StoffeViewModel.ElementSaved, AddressOf OnElementSaved
            AddHandler MassnahmenUebersichtViewModel.ElementSaved, AddressOf OnElementSaved
        Else

            If m_ElementID <> Guid.Empty Then
                ' Only types 30 and 40 get child models here; any other type without a section id
                ' leaves all of them Nothing.
                Select Case m_ElementTypeID
                    Case 30, 40
                        PruefungenViewModel = New PruefungenViewModel(m_ElementID, m_ElementTypeID, m_Element)
                        PruefungenViewModel.ElementHistID = m_ElementID
                        AddHandler PruefungenViewModel.ElementSaved, AddressOf OnElementSaved
                        EPruefViewModel = New EPruefViewModel(m_ElementID, m_ElementTypeID, m_Element)
                        EPruefViewModel.ElementHistID = m_ElementID
                        AddHandler EPruefViewModel.ElementSaved, AddressOf OnElementSaved
                        GeraeteViewModel = New GeraeteViewModel(FileName)
                        GeraeteViewModel.ElementHistID = m_ElementID
                        AddHandler GeraeteViewModel.ElementSaved, AddressOf OnElementSaved

                End Select
            End If

            ' m_RG is always set together with m_RundgangID, so it is not Nothing inside this
            ' block.
            If m_RundgangID <> Guid.Empty Then
                ImagesViewModel = New ImagesViewModel(m_RG)
                PruefungenViewModel = New PruefungenViewModel(m_RG)
                ' m_ElementID is Guid.Empty under the Rundgang constructor, so these children
                ' start with an empty history id.
                PruefungenViewModel.ElementHistID = m_ElementID
                UebersichtPraeventivViewModel = New UebersichtPraeventivViewModel(m_RG.RgId, m_AbschnittID, FileName)
                UebersichtPraeventivViewModel.ElementHistID = m_ElementID
            End If


        End If
    End Sub

    Private Sub OnElementSaved()
        ' The flag is set only after the database write returns. If the write throws, the element
        ' stays unmarked and the next save tries again. Without m_Element, which only the
        ' RundgangElement constructor sets, the element of m_ElementID is marked.
        If m_Element Is Nothing Then
            SetElementBewertet(DBLayer.DataSource, m_ElementID)
        ElseIf Not m_Element.IsBewertet Then
            ' Once IsBewertet is True, later ElementSaved events for this element skip the
            ' database call; the branch without m_Element writes on every event.
            SetElementBewertet(DBLayer.DataSource, m_Element.ElemHistId)
            m_Element.IsBewertet = True
        End If
    End Sub


#Region "Properties"
    Public Property Nutzung() As String
        Get
            Return m_Nutzung
        End Get

        Set(ByVal val As String)
            m_Nutzung = val
            OnPropertyChanged("Nutzung")
        End Set
    End Property

    Public Property Tuersnr() As String
        Get
            Return m_Tuersnr
        End Get

        Set(ByVal val As String)
            m_Tuersnr = val
            OnPropertyChanged("Tuersnr")
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes m_Element.Header directly, so it needs the RundgangElement constructor; the
    ''' setter saves the text under "NAME" at once but raises no PropertyChanged.
    ''' </summary>
    Public Property Bezeichnung() As String
        Get
            Return m_Element.Header
        End Get

        Set(ByVal val As String)
            m_Element.Header = val
            If Not m_RejectEvents Then OnSaveBezeichnung(Nothing)
        End Set
    End Property

    Public Property AbschnittsName() As String
        Get
            Return m_AbschnittsName
        End Get

        Set(ByVal val As String)
            m_AbschnittsName = val
            OnPropertyChanged("AbschnittsName")
        End Set
    End Property

    Public Property DurchgeAm() As String
        Get
            Return m_DurchgeAm
        End Get

        Set(ByVal val As String)
            m_DurchgeAm = val
            OnPropertyChanged("DurchgeAm")
        End Set
    End Property

    Public Property Rundgangname() As String
        Get
            Return m_Rundgangname
        End Get

        Set(ByVal val As String)
            m_Rundgangname = val
            OnPropertyChanged("Rundgangname")
        End Set
    End Property

    ''' <summary>
    ''' Saves before notifying; since OnSave writes both description and type, a change to either
    ''' field writes both.
    ''' </summary>
    Public Property Rundgangbeschreibung() As String
        Get
            Return m_Rundgangbeschreibung
        End Get

        Set(ByVal val As String)
            m_Rundgangbeschreibung = val
            If Not m_RejectEvents Then OnSave(Nothing)
            OnPropertyChanged("Rundgangbeschreibung")
        End Set
    End Property

    ''' <summary>
    ''' Same save-then-notify order as Rundgangbeschreibung, reaching the same OnSave.
    ''' </summary>
    Public Property Rundgangsart() As Guid
        Get
            Return m_Rundgangsart
        End Get

        Set(ByVal val As Guid)
            m_Rundgangsart = val
            If Not m_RejectEvents Then OnSave(Nothing)
            OnPropertyChanged("Rundgangsart")
        End Set
    End Property

    Public Property Arten() As DataView
        Get
            Return m_Arten
        End Get

        Set(ByVal val As DataView)
            m_Arten = val
            OnPropertyChanged("Arten")
        End Set
    End Property


    ''' <summary>
    ''' The setter raises no change notification; LoadDaten fills the field directly rather than
    ''' through this property.
    ''' </summary>
    Public Property Elements() As DataView
        Get
            Return m_Elements
        End Get
        Set(ByVal value As DataView)
            m_Elements = value
        End Set
    End Property


    ''' <summary>
    ''' Pushes the id to twelve section children (not ImagesViewModel) and reloads the header, so it
    ''' needs the section-mode children; LoadDaten calls it only for type 10, whose constructors set
    ''' the section id. It leaves ActualElementIndex unchanged.
    ''' </summary>
    Public Property ActualElementID As Guid
        Get
            Return m_ActualElementID
        End Get
        Set(ByVal value As Guid)
            m_ActualElementID = value

            GeraeteViewModel.ElementHistID = m_ActualElementID
            BewertungViewModel.ElementHistID = m_ActualElementID
            ElementBewertungViewModel.ElementHistID = m_ActualElementID
            MTListViewModel.ElementHistID = m_ActualElementID
            UnterweisungenViewModel.ElementHistID = m_ActualElementID
            RaumdatenViewModel.ElementHistID = m_ActualElementID
            TaetigkeitenViewModel.ElementHistID = m_ActualElementID
            MassnahmenViewModel.ElementHistID = m_ActualElementID
            MessungenViewModel.ElementHistID = m_ActualElementID
            ArbeitsmittelViewModel.ElementHistID = m_ActualElementID
            StoffeViewModel.ElementHistID = m_ActualElementID
            MassnahmenUebersichtViewModel.ElementHistID = m_ActualElementID

            ' Usage and door number are read from the data stored for the new element id.
            Nutzung = SelectElementDaten(Of String)(DataSource, m_ActualElementID, "NUTZUNG")
            Tuersnr = SelectElementDaten(Of String)(DataSource, m_ActualElementID, "TUERSNR")

            ' The section row is reloaded on every switch; its ANMERKUNGEN column supplies the
            ' section name.
            Dim RowDaten As DataRow = SelectRundgangAbschnitt(DataSource, m_AbschnittID)

            AbschnittsName = RowDaten("ANMERKUNGEN").ToString
            DurchgeAm = RowDaten("DURCHGEFUEHRT_AM_DT").ToString

        End Set
    End Property

    ''' <summary>
    ''' Accepts only 1 to ElementCount. With ElementCount 5, setting 3 reads row 2 of m_Elements and
    ''' updates the children; 0 or 6 leave the index unchanged. With an empty list every value is
    ''' ignored and the index stays 0.
    ''' </summary>
    Public Property ActualElementIndex() As Integer
        Get
            Return m_ActualElementIndex
        End Get
        Set(ByVal value As Integer)
            If value <= ElementCount AndAlso value > 0 Then
                m_ActualElementIndex = value

                ' RG_EL_HIST_ID of the row becomes the history id passed to the children.
                m_ActualElementID = CType(m_Elements.Item(m_ActualElementIndex - 1)("RG_EL_HIST_ID"), Guid)


                GeraeteViewModel.ElementHistID = m_ActualElementID
                RaumdatenViewModel.ElementHistID = m_ActualElementID
                BewertungViewModel.ElementHistID = m_ActualElementID
                ElementBewertungViewModel.ElementHistID = m_ActualElementID
                MTListViewModel.ElementHistID = m_ActualElementID
                UnterweisungenViewModel.ElementHistID = m_ActualElementID
                TaetigkeitenViewModel.ElementHistID = m_ActualElementID
                MassnahmenViewModel.ElementHistID = m_ActualElementID
                MessungenViewModel.ElementHistID = m_ActualElementID
                ArbeitsmittelViewModel.ElementHistID = m_ActualElementID
                StoffeViewModel.ElementHistID = m_ActualElementID
                MassnahmenUebersichtViewModel.ElementHistID = m_ActualElementID

                Nutzung = SelectElementDaten(Of String)(DataSource, m_ActualElementID, "NUTZUNG")
                Tuersnr = SelectElementDaten(Of String)(DataSource, m_ActualElementID, "TUERSNR")

                Dim RowDaten As DataRow = SelectRundgangAbschnitt(DataSource, m_AbschnittID)
                AbschnittsName = RowDaten("ANMERKUNGEN").ToString
                DurchgeAm = RowDaten("DURCHGEFUEHRT_AM_DT").ToString
            End If

            ' Raised even for an ignored value, so bindings read back the unchanged index.
            OnPropertyChanged("ActualElementIndex")
        End Set
    End Property

    Public Property ElementCount() As Integer
        Get
            Return m_ElementCount
        End Get
        Set(ByVal value As Integer)
            m_ElementCount = value
            OnPropertyChanged("ElementCount")
        End Set
    End Property


#End Region

#Region "Ctor"

    ''' <summary>
    ''' Für Abschnitte
    ''' </summary>
    ''' <param name="AbschnittID"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal AbschnittID As Guid)
        ' Section mode: only the section id is set before InitViewModels builds the section
        ' children.
        m_AbschnittID = AbschnittID
        InitViewModels()
    End Sub

    ''' <summary>
    ''' Für Prüfungen, Messeungen, ...
    ''' </summary>
    ''' <param name="ElementID"></param>
    ''' <param name="ElementTypeID"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ElementID As Guid, ByVal ElementTypeID As Integer, ByVal AbschnittGUID As Guid)
        m_ElementID = ElementID
        m_ElementTypeID = ElementTypeID
        ' The section id counts only for type 10; other types keep it empty, so InitViewModels
        ' takes the element branch.
        If m_ElementTypeID = 10 Then
            m_AbschnittID = AbschnittGUID
        End If
        InitViewModels()
    End Sub

    ''' <summary>
    ''' Keeps m_RejectEvents True while assigning the description and type so they are not saved
    ''' back. FileName and m_RG must be set before InitViewModels, which passes them to the round
    ''' children.
    ''' </summary>
    Public Sub New(ByVal RG As Rundgang)
        m_RejectEvents = True
        FileName = RG.FileName
        m_RundgangID = RG.RgId
        m_RG = RG
        Rundgangname = RG.Beschreibung
        Rundgangbeschreibung = RG.BeschreibungLang
        ' The round type is read from the database, not taken from RG.
        Rundgangsart = SelectRundgangart(DataSource, RG.RgId)
        InitViewModels()
        LoadComboData(FileName)
        m_RejectEvents = False
        LoadDaten()
    End Sub

    'Neu / 09.08.2014
    Public Sub New(ByVal Element As RundgangElement)
        m_RejectEvents = True
        m_Element = Element
        m_ElementID = Element.ElemHistId
        m_ElementTypeID = Element.RGElementType
        ' Section mode is chosen for type 10; for type 30 or 100 with one of the four content
        ' frames listed; for type 20 whose frame contains "praeventiv" (both sides lowercased, so
        ' "/Content/ElementBeurteilungPraeventivX.xaml" matches); and for types 150 and 160. All
        ' comparisons ignore case.
        If m_ElementTypeID = 10 _
            OrElse ((m_ElementTypeID = 30 OrElse m_ElementTypeID = 100) AndAlso (Element.ContentFrame.ToLower = "/Content/ElementBeurteilungPraeventivDox.xaml".ToLower OrElse
                                                                                                             Element.ContentFrame.ToLower = "/Content/ElementBeurteilungPraeventiv.xaml".ToLower OrElse
                                                                                                             Element.ContentFrame.ToLower = "/Content/ElementBeurteilungPraeventivStoff.xaml".ToLower OrElse
                                                                                                             Element.ContentFrame.ToLower = "/Content/ElementBeurteilungDoxGeraet.xaml".ToLower)) OrElse
            (m_ElementTypeID = 20 AndAlso Element.ContentFrame.ToLower Like "*praeventiv*") OrElse m_ElementTypeID = 150 OrElse m_ElementTypeID = 160 Then
            m_AbschnittID = Element.AbschnId
            Dim RowDaten As DataRow = SelectRundgangAbschnitt(DataSource, m_AbschnittID)
            ' Only the date is preset here; the section name and other header fields wait for
            ' ActualElementID or ActualElementIndex.
            If RowDaten IsNot Nothing Then DurchgeAm = RowDaten("DURCHGEFUEHRT_AM_DT").ToString
        End If
        InitViewModels()
        LoadComboData(FileName)
        m_RejectEvents = False
        LoadDaten()
    End Sub

#End Region

#Region "Combodatanen"
    'Combodaten
    Public Shared Event LoadComboDataEvent()
    Private Sub LoadComboData(ByVal Filename As String)
    End Sub
#End Region



    ''' <summary>
    ''' Call this after construction (the round and element constructors, which the views use, call it
    ''' last). The mode is chosen by which of the section, element and tour ids is non-empty.
    ''' </summary>
    Public Sub LoadDaten()
        ' Sets m_RejectEvents to False at the end whatever it was on entry, so a caller cannot
        ' keep saving disabled across this call.
        m_RejectEvents = True
        If m_AbschnittID <> Guid.Empty Then
            ' Lists the RKVElem elements of the whole round the section belongs to, found through
            ' the section row's RG_ID; setting the index to 1 selects the first and pushes its id
            ' to the children.
            m_Elements = SelectElemente(DataSource, SelectRundgangAbschnitt(DataSource, m_AbschnittID)("RG_ID"), RGElementType.RKVElem).DefaultView
            ElementCount = m_Elements.Count
            ActualElementIndex = 1
        ElseIf m_ElementID <> Guid.Empty Then
            ' Section mode is handled above, so only elements without a section id reach these
            ' loads.
            If m_ElementTypeID = 30 OrElse m_ElementTypeID = 40 Then
                'Befund/Messung/Prüfung laden
                PruefungenViewModel.LoadData()
                EPruefViewModel.LoadData()
                GeraeteViewModel.LoadData()
            End If
        End If


        ' Runs after the section branch, so for type 10 the constructor's element replaces the
        ' first-row selection while ActualElementIndex stays at 1.
        If m_ElementID <> Guid.Empty AndAlso m_ElementTypeID = 10 Then
            ActualElementID = m_ElementID
        End If

        ' The round children exist only in the round branch of InitViewModels, which this same
        ' check guards.
        If m_RundgangID <> Guid.Empty Then
            ImagesViewModel.LoadData()
            PruefungenViewModel.LoadData()
            UebersichtPraeventivViewModel.LoadData()
        End If

        ' Commands only re-query OnCanNext and OnCanPrev when told, so the new count and index
        ' must be announced here.
        RaiseCanExecuteChanged()
        m_RejectEvents = False
    End Sub


    ''' <summary>
    ''' Field initializers run before any constructor body, so both commands exist when the
    ''' constructors reach LoadDaten and RaiseCanExecuteChanged.
    ''' </summary>
    Private m_CommandNext As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnNext, AddressOf OnCanNext)
    Public ReadOnly Property CommandNext() As DelegateCommand(Of Object)
        Get
            Return m_CommandNext
        End Get
    End Property
    Private Sub OnNext(ByVal param As Object)
        ' Stepping past the end is already stopped by the setter's range check; OnCanNext only
        ' disables the button.
        ActualElementIndex += 1
        RaiseCanExecuteChanged()
    End Sub
    Private Function OnCanNext(ByVal param As Object) As Boolean
        ' With ElementCount 3, index 2 gives True and index 3 gives False.
        Return ActualElementIndex < ElementCount
    End Function

    Private m_CommandPrev As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnPrev, AddressOf OnCanPrev)
    Public ReadOnly Property CommandPrev() As DelegateCommand(Of Object)
        Get
            Return m_CommandPrev
        End Get
    End Property


    Private Sub OnPrev(ByVal param As Object)
        ActualElementIndex -= 1
        RaiseCanExecuteChanged()
    End Sub
    Private Function OnCanPrev(ByVal param As Object) As Boolean
        ' Index 1 is the first element, so Prev is enabled from index 2 on.
        Return ActualElementIndex > 1
    End Function

    Private Sub RaiseCanExecuteChanged()
        ' Prism's DelegateCommand raises CanExecuteChanged only on this call, so every index
        ' change must end here.
        CommandNext.RaiseCanExecuteChanged()
        CommandPrev.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Writes the long description, then inserts or updates the "ART" entry for the round, then
    ''' copies the description into m_RG. An exception is shown in a message box and not rethrown,
    ''' so m_RG keeps its old text when the write fails.
    ''' </summary>
    Private Sub OnSave(ByVal param As Object)
        m_RejectEvents = True
        Try
            UpdateRundgangBeschreibung(DataSource, m_RundgangID, Rundgangbeschreibung, 0)
            ' A Nothing result counts as "no ART entry yet", which picks the insert with the label
            ' "Art der Evaluierung".
            If SelectElementDaten(Of Object)(DataSource, m_RundgangID, "ART") IsNot Nothing Then
                UpdateElementDaten(DataSource, m_RundgangID, "ART", Rundgangsart.ToString)
            Else
                InsertElementHistData(DataSource, m_RundgangID, "ART", "Art der Evaluierung", Rundgangsart.ToString, m_RundgangID)
            End If
            m_RG.BeschreibungLang = Rundgangbeschreibung
        Catch Ex As Exception
            MsgBox(Ex.ToString, MsgBoxStyle.Critical, "Fehler...")
        End Try
        m_RejectEvents = False
    End Sub

    Private Sub OnSaveBezeichnung(ByVal p As Object)
        ' Keyed by m_ElementID, which the element constructor sets from the same element whose
        ' Header Bezeichnung holds.
        UpdateElementDaten(DataSource, m_ElementID, "NAME", Bezeichnung)
    End Sub

    Private m_CommandReport As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnShowReport)
    Public ReadOnly Property CommandReport() As DelegateCommand(Of Object)
        Get
            Return m_CommandReport
        End Get
    End Property

    ''' <summary>
    ''' Needs m_Element for the round id. Opens a report form on the AppData\Reports folder next to
    ''' the program, with any "RGOffline\" part removed from the base directory; the round's
    ''' BESCHREIBUNG becomes the title. OnUpdateReportDataset then produces the document when the
    ''' form asks for data.
    ''' </summary>
    Private Sub OnShowReport(ByVal param As Object)
        Try
            'To fix the different app domain thing
            TORTERIO.SessionService.InitializeService()

            Dim rgtable As DataTable = DBLayer.SelectRundgang(DBLayer.DataSource, m_Element.RgId)
            Dim report = New TORTERIO.BLL.DRARALIO.FReports(IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory.Replace("RGOffline\", ""), "AppData\Reports"), "BGH", {"000000-000-000"}, DataSource.Connection, "", "User", TORTERIO.BLL.DRARALIO.ReportWindowStyle.Form, Nothing)
            report.Filter = FReports.FilterScope.Element
            AddHandler report.UpdateReportDataSetEvent, AddressOf OnUpdateReportDataset
            ' The id is wrapped in single quotes, the same form OnUpdateReportDataset builds for
            ' its ids string.
            report.SQLParameters.Add("@rgids", "'" & m_Element.RgId.ToString & "'")
            Dim reportName As String = rgtable.Rows(0)("BESCHREIBUNG").ToString
            report.Text = reportName
            'Remove invalid chars from report name
            Dim reportFileName As String = reportName
            ' Characters not allowed in file names become underscores, so "Halle<1" turns into
            ' "Halle_1" for the viewer's display name.
            For Each c In IO.Path.GetInvalidFileNameChars()
                reportFileName = reportFileName.Replace(c, "_"c)
            Next

            report.StartPosition = FormStartPosition.CenterScreen
            report.Show()
            report.SelectedReport = "JALTAZA"
            report.RunReport()
            ' The display name is set only after RunReport, on the viewer the form then holds.
            report.ReportControl.ReportViewer.LocalReport.DisplayName = reportFileName

        Catch ex As Exception
            ' Any failure in building or showing the report ends in this message box, leaving the
            ' form in whatever state it reached.
            MsgBox(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Answers the report form's dataset request by writing a Word file from the template at
    ''' e.ReportPath. With more than one workplace row the user picks rows; two picked ids A and B
    ''' give "'A','B'" once the trailing comma is trimmed. Cancel returns without a file.
    ''' </summary>
    Private Sub OnUpdateReportDataset(sender As Object, e As TORTERIO.BLL.LROOE.UpdateReportDataSetEventArgs)

        Dim ids As String = "'" & m_Element.RgId.ToString & "'"

        'Daten laden
        Dim dsrgtable As DataTable = DBLayer.SelectRundgang(DBLayer.DataSource, m_Element.RgId)

        Dim rgtable As DataTable = TORTERIO.BLL.FMBegehung.GetBGHUniverseWordArbeitsstaettenAuswahl(DBLayer.DataSource, ids)

        Dim selIds As String = Nothing

        ' If rgtable is Nothing the comparison yields Nothing, which If treats as False; with zero
        ' or one row no dialog appears and selIds stays Nothing.
        If rgtable?.Rows.Count > 1 Then
            Dim sel As New TORTERIO.BLL.Report.ListSelection(rgtable, 1, "Selected", True, "Wählen Sie die Arbeitsstätten für den Bericht...", New List(Of String) From {"hid", "el_id", "el_typ_id", "rg_el_hist_id"})
            If sel.ShowDialog() = DialogResult.OK Then
                Dim selectedRows = sel.GetSelectedRows
                ' OK with no rows picked also leaves selIds as Nothing for the dataset query.
                If selectedRows IsNot Nothing AndAlso selectedRows.Count > 0 Then
                    For Each row As DataRow In selectedRows
                        selIds &= "'" & row("rg_el_hist_id").ToString & "',"
                    Next
                    selIds = selIds.TrimEnd(","c)
                End If
            Else
                'Cancel
                Return
            End If
        End If



        ' The Using block disposes the dataset after the document is written; nothing is produced
        ' unless it holds a table named "BGH".
        Using reportDataSet = TORTERIO.BLL.FMBegehung.GetBGHUniverseWordArbeitsstaetten(DBLayer.DataSource, ids, selIds)
            If reportDataSet IsNot Nothing Then
                If reportDataSet.Tables.Count > 0 AndAlso reportDataSet.Tables.Contains("BGH") Then

                    Dim reportName As String = dsrgtable.Rows(0)("BESCHREIBUNG").ToString
                    For Each c In IO.Path.GetInvalidFileNameChars()
                        reportName = reportName.Replace(c, "_"c)
                    Next
                    ' "HH" is the 24-hour clock, so 14:05:09 is written as 140509 in the file
                    ' name.
                    Dim newfilename As String = IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments), reportName & "_" & Now.ToString("yyyyMMddHHmmss") & ".docx")

                    TORTERIO.BLL.Report.Word.NewWordFromTemplate(DBLayer.DataSource, e.ReportPath, newfilename, reportDataSet.Tables("BGH"))
                    ' The file's existence is the only sign of success checked; if it is missing
                    ' an error is shown instead of the open prompt.
                    If IO.File.Exists(newfilename) Then
                        Dim res = MsgBox("Möchten Sie den Bericht öffnen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Bericht...")
                        If res = MsgBoxResult.Yes Then
                            Process.Start(newfilename)
                        End If
                    Else
                        ShowError(GetType(ucRGList), "Fehler beim Erstellen des Berichts!", New Exception("Bericht wurde nicht erstellt."))
                    End If

                End If
            End If
        End Using
    End Sub

#Region "PropertyChanged"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name must match the property's name exactly as a string, since bindings look it up by
    ''' that text.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

#End Region
End Class
