' Binds a Rundgang to this view by wrapping it in a MainWindowViewModel. The view model is stored
' when Element is assigned and becomes the DataContext either at once, if the control is already
' loaded, or in the Loaded handler.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
'''     Interaktionslogik für RundgangPraeventivView.xaml.
''' </summary>
Partial Public Class RundgangPraeventivView
    Inherits UserControl
    Implements IContent

#Region "Constructors"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region 'Constructors

#Region "Fields"

    Private m_DataContext As MainWindowViewModel
    Private m_IsLoaded As Boolean = False
    Private m_RejectEvents As Boolean = False

#End Region 'Fields

#Region "Properties"

#Region "IContent Members"

    Public Property Element As RundgangBase Implements IContent.Element
        Get
            Return Nothing
        End Get
        Set(value As RundgangBase)
            ' Clearing first sets a local Nothing over any inherited context.
            DataContext = Nothing
            If TypeOf value Is Rundgang Then
                m_DataContext = New MainWindowViewModel(DirectCast(value, Rundgang))
                If IsLoaded Then DataContext = m_DataContext
            End If
        End Set
    End Property

#End Region 'IContent Members

#End Region 'Properties

#Region "Methods"

    Private Sub RundgangStandard_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If Not m_RejectEvents Then
            ' Guards the reset below, whose two assignments re-raise DataContextChanged; without
            ' it the handler would keep calling itself.
            m_RejectEvents = True

            Dim dc As Object = DataContext
            DataContext = Nothing
            DataContext = dc
            m_RejectEvents = False
        End If
    End Sub

    Private Sub RundgangStandard_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Skips when a context is already present, such as one applied by the Element setter after
        ' loading.
        If DataContext Is Nothing Then DataContext = m_DataContext
    End Sub

#End Region 'Methods

End Class
