' Partial code-behind for the ucMTList WPF control, exposing a bindable AbschnittID string that
' defaults to empty.
Option Strict Off
Imports System.Windows

Partial Public Class ucMTList

    Dim m_ViewModel As MTListViewModel

    Public Shared ReadOnly AbschnittIDProperty As DependencyProperty = DependencyProperty.Register("AbschnittID", GetType(String), GetType(ucMTList), New PropertyMetadata(""))
    ''' <summary>
    ''' Keep this wrapper free of extra logic, since WPF bindings set the value through SetValue and
    ''' bypass it.
    ''' </summary>
    Public Property AbschnittID As String
        Get
            Return GetValue(AbschnittIDProperty)
        End Get
        Set(value As String)
            SetValue(AbschnittIDProperty, value)
        End Set
    End Property

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    Private Sub ucBewertung_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

End Class
