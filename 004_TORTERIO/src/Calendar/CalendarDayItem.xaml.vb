' Code-behind for one day cell of the calendar: it stores the shown date, a selection flag and the
' day's appointments. It turns the appointment count into text that also shows or hides an
' overflow element. A mouse-up marks the cell selected and reports it to its Calendar, if one is
' assigned.
Imports System.Windows

Namespace Calendar
Public Class CalendarDayItem

    Public Shared ReadOnly DayProperty As DependencyProperty = DependencyProperty.Register("Day", GetType(Date), GetType(CalendarDayItem), New PropertyMetadata(Nothing))
    Public Shared ReadOnly IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(CalendarDayItem), New PropertyMetadata(False))
    Public Shared ReadOnly AppCountProperty As DependencyProperty = DependencyProperty.Register("AppCount", GetType(String), GetType(CalendarDayItem), New PropertyMetadata("0"))

    ''' <summary>
    ''' Only the day of the month is returned, converted from Integer to String; for example, 14 for
    ''' the 14th.
    ''' </summary>
    Public ReadOnly Property Header As String
        Get
            Return Day.Day
        End Get
    End Property

    Public Property Day As Date
        Get
            Return GetValue(DayProperty)
        End Get

        Set(ByVal value As Date)
            SetValue(DayProperty, value)
        End Set
    End Property
    Public Property IsSelected As Boolean
        Get
            Return GetValue(IsSelectedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Public Property AppCount As String
        Get
            Return GetValue(AppCountProperty)
        End Get
        Set(ByVal value As String)
            SetValue(AppCountProperty, value)
            ' "99+" is tested first so it never reaches the numeric comparison, where the string
            ' is converted implicitly. Counts 0 to 2 collapse the overflow element, while 3 and
            ' above show it; for example, "5" makes it Visible.
            If value <> "99+" AndAlso value < 3 Then
                AppOverflow.Visibility = Visibility.Collapsed
            Else
                AppOverflow.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Private m_Appointments As List(Of Appointment)
    Public Property Appointments As List(Of Appointment)
        Get
            Return m_Appointments
        End Get
        Set(ByVal value As List(Of Appointment))
            m_Appointments = value
            ' Resetting to 0 first means a Nothing list leaves the text at "0" with the overflow
            ' collapsed, while a list of 120 items gives "99+".
            AppCount = 0
            If m_Appointments IsNot Nothing Then
                If m_Appointments.Count > 99 Then
                    AppCount = "99+"
                Else
                    AppCount = m_Appointments.Count
                End If
            End If
        End Set
    End Property

    Friend Property Calendar As Calendar

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Ziehe eine Markierung auf diesen Tag
    ''' </summary>
    Private Sub CalendarDayItem_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        ' The flag is set before the Calendar is told, so the owner sees this cell already
        ' selected; without a Calendar, only the flag changes.
        Me.IsSelected = True
        If Me.Calendar IsNot Nothing Then
            Me.Calendar.UpdateSelection(Me, Nothing)
        End If
    End Sub



End Class
End Namespace
