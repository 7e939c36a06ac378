Imports System.Windows.Controls

''' <summary>
'''     Interaktionslogik für Blattpruefungsauswertung.xaml
''' </summary>
Partial Public Class BlattPruefungsauswertung
    Inherits UserControl

    ''' <summary>
    ''' Only loads the XAML layout with DG1; no further setup is done here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
