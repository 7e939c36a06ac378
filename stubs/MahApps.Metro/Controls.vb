' Stand-in for MahApps.Metro (not served by the package feed): only the controls that
' TORTERIO's Calendar.xaml uses, as plain WPF controls.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls")>

Namespace MahApps.Metro.Controls

    ''' <summary>A ContentControl (the real one adds a transition on load).</summary>
    Public Class MetroContentControl
        Inherits ContentControl
    End Class

    ''' <summary>A TextBox holding a number between Minimum and Maximum.</summary>
    Public Class NumericUpDown
        Inherits TextBox

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Double?), GetType(NumericUpDown),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValueChanged))
        Public Shared ReadOnly ValueChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble,
            GetType(RoutedPropertyChangedEventHandler(Of Double?)), GetType(NumericUpDown))

        Public Property Minimum As Double = Double.MinValue
        Public Property Maximum As Double = Double.MaxValue
        Public Property Interval As Double = 1

        Public Property Value As Double?
            Get
                Return CType(GetValue(ValueProperty), Double?)
            End Get
            Set(v As Double?)
                SetValue(ValueProperty, v)
            End Set
        End Property

        Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Double?)
            AddHandler(h As RoutedPropertyChangedEventHandler(Of Double?))
                [AddHandler](ValueChangedEvent, h)
            End AddHandler
            RemoveHandler(h As RoutedPropertyChangedEventHandler(Of Double?))
                [RemoveHandler](ValueChangedEvent, h)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?))
                Me.[RaiseEvent](e)
            End RaiseEvent
        End Event

        Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim n = CType(d, NumericUpDown)
            Dim v = CType(e.NewValue, Double?)
            n.Text = If(v.HasValue, v.Value.ToString(), "")
            n.RaiseEvent(New RoutedPropertyChangedEventArgs(Of Double?)(CType(e.OldValue, Double?), v, ValueChangedEvent))
        End Sub

        Protected Overrides Sub OnLostFocus(e As RoutedEventArgs)
            MyBase.OnLostFocus(e)
            Dim d As Double
            If Double.TryParse(Text, d) Then Value = Math.Max(Minimum, Math.Min(Maximum, d)) Else Text = If(Value.HasValue, Value.Value.ToString(), "")
        End Sub
    End Class

End Namespace
