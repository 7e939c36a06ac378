' Stand-in for the Extended WPF Toolkit's DateTimePicker (WPFToolkit.Extended): Begehung.Core's
' ucEPruef.xaml binds its Value; a WPF DatePicker holds it.
Imports System.Windows

Namespace Microsoft.Windows.Controls
    Public Class DateTimePicker
        Inherits System.Windows.Controls.DatePicker
        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Date?), GetType(DateTimePicker),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(d, e) CType(d, DateTimePicker).SelectedDate = CType(e.NewValue, Date?)))
        Public Property Value As Date?
            Get
                Return CType(GetValue(ValueProperty), Date?)
            End Get
            Set(v As Date?)
                SetValue(ValueProperty, v)
            End Set
        End Property
        Public Property Format As Object
        Public Property FormatString As String
    End Class
End Namespace
