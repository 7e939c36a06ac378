' Code-behind for a control that exposes AbschnittID as a string dependency property, so markup
' can bind it; the constructor only builds the designer-defined content.
Imports System.Windows

Public Class ucArbeitsmittel

    Private m_ViewModel As ArbeitsmittelViewModel

    Public Shared ReadOnly AbschnittIDProperty As DependencyProperty = _
    DependencyProperty.Register("AbschnittID", GetType(String), GetType(ucArbeitsmittel), New PropertyMetadata(""))

    ''' <summary>
    ''' This CLR wrapper makes XAML bindings and code read and write one stored value.
    ''' </summary>
    Public Property AbschnittID() As String
        Get
            Return CStr(GetValue(AbschnittIDProperty))
        End Get
        Set(ByVal value As String)
            SetValue(AbschnittIDProperty, value)
        End Set
    End Property


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

End Class
