' Code-behind half of the KatalogConfig partial class; its Loaded handler and its view-model
' PropertyChanged handler both have empty bodies.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class KatalogConfig

    Private Sub KatalogConfig_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub OnViewModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

    End Sub
End Class
