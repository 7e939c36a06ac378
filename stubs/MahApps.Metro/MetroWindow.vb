' Stand-in for MahApps.Metro (not served by the package feed): MetroWindow and its
' WindowCommands, as Begehung.Core's ModernMain.xaml uses them, on a plain WPF Window.
Imports System.Windows
Imports System.Windows.Controls

Namespace MahApps.Metro.Controls
    Public Class WindowCommands
        Inherits ItemsControl
    End Class

    Public Class MetroWindow
        Inherits Window
        Public Property RightWindowCommands As WindowCommands
        Public Property LeftWindowCommands As WindowCommands
    End Class
End Namespace
