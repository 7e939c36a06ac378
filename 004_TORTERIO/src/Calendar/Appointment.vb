' Holds the data for one calendar appointment as WPF dependency properties, so each value can be
' bound, styled and change-notified by the property system instead of living in plain fields. Each
' public property is a thin wrapper that reads and writes its registered property through GetValue
' and SetValue. The constructor fills all of them except IsSelected in one call. Because the class
' derives from DependencyObject, an instance belongs to the thread that created it.
Imports System.Windows
Imports System.Windows.Media

Namespace Calendar
Public Class Appointment
    Inherits DependencyObject

    ''' <summary>
    ''' The registered name must match the wrapper property's name, because bindings and XAML reach
    ''' the value through the registered name and bypass the wrapper; the same holds for every
    ''' Register call below.
    ''' </summary>
    Public Shared ReadOnly TitelProperty As DependencyProperty = DependencyProperty.Register("Titel", GetType(String), GetType(Appointment), New PropertyMetadata(Nothing))
    Public Property Titel() As String
        Get
            ' GetValue returns Object, so the narrowing to String here, and to the declared type
            ' in every other getter, relies on implicit late-bound conversion being allowed.
            Return GetValue(TitelProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TitelProperty, value)
        End Set
    End Property
    Public Shared ReadOnly StartDateProperty As DependencyProperty = DependencyProperty.Register("StartDate", GetType(Date), GetType(Appointment), New PropertyMetadata(Nothing))
    Public Property StartDate() As Date
        Get
            Return GetValue(StartDateProperty)
        End Get
        Set(ByVal value As Date)
            SetValue(StartDateProperty, value)
        End Set
    End Property
    Public Shared ReadOnly EndDateProperty As DependencyProperty = DependencyProperty.Register("EndDate", GetType(Date), GetType(Appointment), New PropertyMetadata(Nothing))
    Public Property EndDate() As Date
        Get
            Return GetValue(EndDateProperty)
        End Get
        Set(ByVal value As Date)
            SetValue(EndDateProperty, value)
        End Set
    End Property
    Public Shared ReadOnly BereichProperty As DependencyProperty = DependencyProperty.Register("Bereich", GetType(String), GetType(Appointment), New PropertyMetadata(Nothing))
    Public Property Bereich() As String
        Get
            Return GetValue(BereichProperty)
        End Get
        Set(ByVal value As String)
            SetValue(BereichProperty, value)
        End Set
    End Property
    Public Shared ReadOnly BereichBrushProperty As DependencyProperty = DependencyProperty.Register("BereichBrush", GetType(Brush), GetType(Appointment), New PropertyMetadata(Nothing))
    Public Property BereichBrush() As Brush
        Get
            Return GetValue(BereichBrushProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(BereichBrushProperty, value)
        End Set
    End Property
    Public Shared ReadOnly RefIDProperty As DependencyProperty = DependencyProperty.Register("RefID", GetType(String), GetType(Appointment), New PropertyMetadata(Nothing))
    Public Property RefID() As String
        Get
            Return GetValue(RefIDProperty)
        End Get
        Set(ByVal value As String)
            SetValue(RefIDProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' This is the only registration with an explicit default, False, and the constructor never
    ''' sets it, so every new appointment starts unselected.
    ''' </summary>
    Public Shared ReadOnly IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(Appointment), New PropertyMetadata(False))
    Public Property IsSelected As Boolean
        Get
            Return GetValue(IsSelectedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Content holds a ready-made visual element, while ContentData holds an arbitrary object; both
    ''' are stored exactly as passed, without checks.
    ''' </summary>
    Public Shared ReadOnly ContentProperty As DependencyProperty = DependencyProperty.Register("Content", GetType(FrameworkElement), GetType(Appointment), New PropertyMetadata(Nothing))
    Public Property Content As FrameworkElement
        Get
            Return GetValue(ContentProperty)
        End Get
        Set(ByVal value As FrameworkElement)
            SetValue(ContentProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ContentDataProperty As DependencyProperty = DependencyProperty.Register("ContentData", GetType(Object), GetType(Appointment), New PropertyMetadata(Nothing))
    Public Property ContentData As Object
        Get
            Return GetValue(ContentDataProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(ContentDataProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Because this is the only declared constructor, the class has no implicit parameterless one,
    ''' so appointments are created in code with all eight values. Reference arguments may be
    ''' Nothing, and nothing here checks that EndDate falls after StartDate.
    ''' </summary>
    Public Sub New(ByVal titel As String, ByVal startDate As Date, ByVal endDate As Date, ByVal bereich As String, ByVal bereichBrush As Brush, ByVal refID As String, ByVal content As FrameworkElement, ByVal contentData As Object)

        Me.Titel = titel
        Me.StartDate = startDate
        Me.EndDate = endDate
        Me.Bereich = bereich
        Me.BereichBrush = bereichBrush
        Me.RefID = refID
        Me.Content = content
        Me.ContentData = contentData
    End Sub
End Class
End Namespace
