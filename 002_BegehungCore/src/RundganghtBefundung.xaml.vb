' Shows a Rundgang through RundgangHTBefundungViewModel and fills its tabs with sheet controls on
' load. Element creates the view model; Loaded then fills the empty tabs and calls
' InsertInitialAuswertung on that view model.
Imports System.Windows.Controls

''' <summary>
'''     Interaktionslogik für "RundgangHTBefundung.xaml"
''' </summary>
Partial Public Class RundgangHTBefundung
    Inherits UserControl
    Implements IContent

#Region "Constructor Part"

    Sub New()
        InitializeComponent()
    End Sub

#End Region 'Constructor Part

#Region "IContent Part"

    Public Property Element As RundgangBase Implements IContent.Element
        Get
            Return Nothing
        End Get
        Set(ByVal value As RundgangBase)
            ' Any RundgangBase, including Nothing, is passed to the view model without a type
            ' check.
            DataContext = New RundgangHTBefundungViewModel(value)
        End Set
    End Property

    Private Sub RundgangHTBefundung_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        ' Each tab is filled only when empty, so repeated Loaded events, which WPF raises again
        ' when the control is re-added, keep the existing sheets.
        If tabBefundung.Content Is Nothing Then
            tabBefundung.Content = New BlattBefundung
        End If
        If tabAuswertung.Content Is Nothing Then
            tabAuswertung.Content = New BlattPruefungsauswertung
        End If
        If tabHinweise.Content Is Nothing Then
            tabHinweise.Content = New BlattHinweise
        End If
        If tabBefund.Content Is Nothing Then
            tabBefund.Content = New BlattBefund
        End If
        If tabObjekthistorie.Content Is Nothing Then
            tabObjekthistorie.Content = New BlattObjektHistorie
        End If
        If DataContext IsNot Nothing AndAlso TypeOf DataContext Is RundgangHTBefundungViewModel Then
            DirectCast(DataContext, RundgangHTBefundungViewModel).InsertInitialAuswertung()
        End If
    End Sub

#End Region 'IContent Part

End Class
