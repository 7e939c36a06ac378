Imports System.Windows

''' <summary>
''' The configuration screens of the program window: check catalogue (KatalogConfig) and templates
''' (TemplateConfig, which resolves its view model from the first application space).
''' </summary>
Partial Public Class ModernMain
    Private Sub cmdKatalogConfig_Click(sender As Object, e As RoutedEventArgs)
        ShowConfig("Prüfkatalog", New KatalogConfig With {.DataContext = New KatalogConfigViewModel(DBLayer.DataSource)})
    End Sub

    Private Sub cmdTemplateConfig_Click(sender As Object, e As RoutedEventArgs)
        ShowConfig("Vorlagen", New TemplateConfig)
    End Sub

    Private Sub ShowConfig(title As String, content As UIElement)
        Call New Window With {.Title = title, .Content = content, .Owner = Me, .Width = 1000, .Height = 700}.ShowDialog()
    End Sub
End Class
