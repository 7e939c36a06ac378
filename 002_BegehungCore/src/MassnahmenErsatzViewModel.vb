' Backs a dialog that picks a replacement measure (Ersatzmassnahme) for a parent
' MassnahmenViewModel. The constructor copies FileName and ElementHistID from the parent. LoadData
' then builds a child MassnahmenViewModel from the parent row's ID and ErsatzmassnahmeUID. OK
' writes the child's ID and mn1 into the parent row, sets a new status and raises CloseView with
' OK. Cancel raises CloseView with Cancel and leaves the parent row untouched.
Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Commands

Public Class MassnahmenErsatzViewModel
    Implements INotifyPropertyChanged

    Private m_AbschnittID As Guid
    Private m_ElementHistID As Guid
    Private m_MassnahmenVM As MassnahmenViewModel
    ''' <summary>
    ''' The parent is kept so that OK can write its result straight into the parent's
    ''' MassnahmeDaten.
    ''' </summary>
    Private m_ParentMassnahme As MassnahmenViewModel

    ''' <summary>
    ''' Close the View and used also from parentViewmodel
    ''' </summary>
    Public Event CloseView(ByVal result As Windows.Forms.DialogResult)

    Public Property ElementHistID() As Guid
        Get
            Return m_ElementHistID
        End Get
        Set(ByVal Value As Guid)
            m_ElementHistID = Value
            OnPropertyChanged("ElementHistID")
        End Set
    End Property

    Public Property FileName As String

    Public Property MassnahmenVM As MassnahmenViewModel
        Get
            Return m_MassnahmenVM
        End Get
        Set(ByVal value As MassnahmenViewModel)
            m_MassnahmenVM = value
            OnPropertyChanged("MassnahmenVM")
        End Set
    End Property

    Public Sub New(ByVal abschnittID As Guid, ByVal parentMassnahme As MassnahmenViewModel)
        ' Must be assigned before LoadData, which reads the parent's MassnahmeDaten.
        m_ParentMassnahme = parentMassnahme
        m_AbschnittID = abschnittID
        Me.FileName = parentMassnahme.FileName
        Me.ElementHistID = parentMassnahme.ElementHistID
        LoadData()
    End Sub

    Private Sub LoadData()
        ' Passes the parent's own ID and its current ErsatzmassnahmeUID, converted to strings, to
        ' the child view model.
        Dim myViewModel As New MassnahmenViewModel(m_AbschnittID, Me.FileName, m_ParentMassnahme.MassnahmeDaten("ID").ToString, m_ParentMassnahme.MassnahmeDaten("ErsatzmassnahmeUID").ToString)
        ' ElementHistID is set after construction, once the child exists.
        myViewModel.ElementHistID = Me.ElementHistID
        MassnahmenVM = myViewModel
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    ''' <summary>
    ''' Field initializers run before the constructor body, so both commands exist before LoadData.
    ''' </summary>
    Private m_CommandOK As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf Me.OnCommandOK, AddressOf Me.OnCanCommandOK)
    Public ReadOnly Property CommandOK() As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandOK
        End Get
    End Property

    Private Sub OnCommandOK(param As Object)
        'OK Button Click

        'MAssnahme zurückschreiben
        m_ParentMassnahme.MassnahmeDaten("ErsatzmassnahmeUID") = MassnahmenVM.MassnahmeDaten("ID")
        ' The child's mn1 value becomes the text shown for the replacement on the parent.
        m_ParentMassnahme.MassnahmeDaten("ErsatzmassnahmeText") = MassnahmenVM.MassnahmeDaten("mn1")

        'Set Status "Umgesetzt"
        Dim tmpRows() As System.Data.DataRow
        ' Takes the first Stati row whose NAME is '4'. If there is none, the parent's Status is
        ' left unchanged.
        tmpRows = MassnahmenVM.Stati.Table.Select("NAME = '4'")
        If tmpRows.Length > 0 Then
            Dim neuerStatus As Guid = tmpRows(0)("ID")
            m_ParentMassnahme.MassnahmeDaten("Status") = neuerStatus
        End If

        RaiseEvent CloseView(Windows.Forms.DialogResult.OK)
    End Sub

    ''' <summary>
    ''' Always returns True, so OK is always enabled.
    ''' </summary>
    Private Function OnCanCommandOK(param As Object) As Object
        Return True
    End Function

    Private m_CommandCancle As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf Me.OnCommandCancle, AddressOf Me.OnCanCommandCancle)
    Public ReadOnly Property CommandCancle() As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandCancle
        End Get
    End Property

    Private Sub OnCommandCancle(param As Object)
        'Cancel Button Click
        RaiseEvent CloseView(Windows.Forms.DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Always returns True, so Cancel is always enabled.
    ''' </summary>
    Private Function OnCanCommandCancle(param As Object) As Object
        Return True
    End Function

End Class
