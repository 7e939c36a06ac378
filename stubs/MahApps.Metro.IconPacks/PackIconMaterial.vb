' Stand-in for MahApps.Metro.IconPacks (not served by the package feed): PackIconMaterial with
' the three kinds TORTERIO's Calendar.xaml uses, drawn as a text glyph.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/iconpacks", "MahApps.Metro.IconPacks")>

Namespace MahApps.Metro.IconPacks

    Public Enum PackIconMaterialKind
        ChevronLeft
        ChevronRight
        CalendarToday
    End Enum

    Public Class PackIconMaterial
        Inherits TextBlock

        Private m_Kind As PackIconMaterialKind

        Public Property Kind As PackIconMaterialKind
            Get
                Return m_Kind
            End Get
            Set(value As PackIconMaterialKind)
                m_Kind = value
                Select Case value
                    Case PackIconMaterialKind.ChevronLeft : Text = "<"
                    Case PackIconMaterialKind.ChevronRight : Text = ">"
                    Case Else : Text = "Heute"
                End Select
            End Set
        End Property
    End Class

End Namespace
