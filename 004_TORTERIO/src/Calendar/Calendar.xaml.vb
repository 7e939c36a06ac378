' Shows one month as a six-week grid of day cells, starting on the Monday on or before the 1st,
' and lays appointments over it as bars that span columns and wrap into the next week.
' BuildMonthView does the work. CreateRowDefinitions first splits each week into a 26-pixel header
' row plus slot rows that fit the grid height. Day cells are then created, and each appointment
' goes into the first free slot recorded in a shared set of occupied cells. Navigation handlers
' change Month and Year and force a rebuild, while a height change rebuilds only when the row
' count changes. UpdateSelection keeps day and appointment selection exclusive, sets SelectedDate,
' SelectedAppointment and DetailsSource, and raises the selection events.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports MahApps.Metro.Controls

Namespace Calendar
''' <summary>
''' Interaction logic for Calendar.xaml
''' </summary>
Partial Public Class Calendar
    Inherits MahApps.Metro.Controls.MetroContentControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Passed with SelectedAppointmentChanged; a handler can hand back a visual for the appointment
    ''' through DetailItem.
    ''' </summary>
    Public Class SelectedAppointmentChangedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Starts as Nothing; when a handler sets it, UpdateSelection assigns it to the
        ''' appointment's Content.
        ''' </summary>
        Public Property DetailItem As FrameworkElement
        Public ReadOnly Property Appointment As Appointment
        Public Sub New(appointment As Appointment)
            _Appointment = appointment
        End Sub
    End Class

    Public Class SelectedDayChangedEventArgs
        Inherits EventArgs

        Property Day As DateTime
        ''' <summary>
        ''' This is the same list object stored in m_DayAppointments for that day, so a handler that
        ''' changes it also changes SelectedDayAppointments.
        ''' </summary>
        Public ReadOnly Property Appointments As List(Of Appointment)

        Public Sub New(day As DateTime, appointments As List(Of Appointment))
            Me.Day = day
            _Appointments = appointments
        End Sub
    End Class

    ''' <summary>
    ''' Holds the 42 day cells of the latest build; UpdateSelection walks it to clear selection on
    ''' the other days.
    ''' </summary>
    Private m_DayItems As List(Of CalendarDayItem) = New List(Of CalendarDayItem)()
    ''' <summary>
    ''' Maps each grid date at midnight to the appointments starting that day; it is cleared and
    ''' refilled with all 42 keys on every rebuild.
    ''' </summary>
    Private m_DayAppointments As Dictionary(Of DateTime, List(Of Appointment)) = New Dictionary(Of Date, List(Of Appointment))()
    ''' <summary>
    ''' WinForms timer used as a one-second debounce before refreshing the appointment list after
    ''' resizes.
    ''' </summary>
    Private WithEvents m_Timer As Forms.Timer = New Forms.Timer()
    ''' <summary>
    ''' Total grid rows, which is rows per week times six; it starts at 0, so the first
    ''' CreateRowDefinitions call always reports a change.
    ''' </summary>
    Dim m_RowCount As Integer = 0
    ''' <summary>
    ''' Entries are "column;row" strings for cells already taken by a week header row or an
    ''' appointment bar; placement scans it for the first free slot.
    ''' </summary>
    Dim m_OccupiedCells As HashSet(Of String) = New HashSet(Of String)()

    ''' <summary>
    ''' The default is read once when the type is initialised, so it is the month at application
    ''' start, not at control creation.
    ''' </summary>
    Public Shared ReadOnly MonthProperty As DependencyProperty = DependencyProperty.Register("Month", GetType(Integer), GetType(Calendar), New PropertyMetadata(Now.Month))
    Public Shared ReadOnly MonthTextProperty As DependencyProperty = DependencyProperty.Register("MonthText", GetType(String), GetType(Calendar), New PropertyMetadata(MonthName(Now.Month)))
    Public Shared ReadOnly YearProperty As DependencyProperty = DependencyProperty.Register("Year", GetType(Integer), GetType(Calendar), New PropertyMetadata(Now.Year))
    Public Shared ReadOnly ActiveDayBrushProperty As DependencyProperty = DependencyProperty.Register("ActiveDayBrush", GetType(Brush), GetType(Calendar), New PropertyMetadata(New SolidColorBrush(Color.FromRgb(205, 230, 247))))
    Public Shared ReadOnly InActiveDayBrushProperty As DependencyProperty = DependencyProperty.Register("InActiveDayBrush", GetType(Brush), GetType(Calendar), New PropertyMetadata(New SolidColorBrush(Color.FromRgb(230, 242, 251))))
    Public Shared ReadOnly ActiveFontBrushProperty As DependencyProperty = DependencyProperty.Register("ActiveFontBrush", GetType(Brush), GetType(Calendar), New PropertyMetadata(Brushes.Black))
    Public Shared ReadOnly InActiveFontBrushProperty As DependencyProperty = DependencyProperty.Register("InActiveFontBrush", GetType(Brush), GetType(Calendar), New PropertyMetadata(Brushes.Gray))
    Public Shared ReadOnly DefaultAppointmentBrushProperty As DependencyProperty = DependencyProperty.Register("DefaultAppointmentBrush", GetType(Brush), GetType(Calendar), New PropertyMetadata(New SolidColorBrush(Color.FromRgb(205, 230, 247))))
    Public Shared ReadOnly MinRowHeightProperty As DependencyProperty = DependencyProperty.Register("MinRowHeight", GetType(Double), GetType(Calendar), New PropertyMetadata(26.0))
    ''' <summary>
    ''' The callback runs only when a different collection object is assigned. Adding or removing
    ''' items does not change the property value, so it does not rebuild. Every instance shares the
    ''' default collection until the constructor replaces it.
    ''' </summary>
    Public Shared ReadOnly AppointmentsProperty As DependencyProperty = DependencyProperty.Register("Appointments", GetType(ObservableCollection(Of Appointment)), GetType(Calendar), New PropertyMetadata(New ObservableCollection(Of Appointment), Sub(o As Calendar, e As DependencyPropertyChangedEventArgs)
                                                                                                                                                                                                                          If e.NewValue IsNot Nothing Then o.BuildMonthView(True)
                                                                                                                                                                                                                      End Sub))
    Public Shared ReadOnly SelectedDateProperty As DependencyProperty = DependencyProperty.Register("SelectedDate", GetType(Nullable(Of DateTime)), GetType(Calendar), New PropertyMetadata(Nothing))
    Public Shared ReadOnly SelectedAppointmentProperty As DependencyProperty = DependencyProperty.Register("SelectedAppointment", GetType(Appointment), GetType(Calendar), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' BuildMonthView writes the first shown Monday here, and MaxDate becomes 41 days later, the
    ''' last cell of the grid.
    ''' </summary>
    Public Shared ReadOnly MinDateProperty As DependencyProperty = DependencyProperty.Register("MinDate", GetType(DateTime), GetType(Calendar), New PropertyMetadata(Nothing))
    Public Shared ReadOnly MaxDateProperty As DependencyProperty = DependencyProperty.Register("MaxDate", GetType(DateTime), GetType(Calendar), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' NaN is WPF's automatic size, so the details area sizes to its content unless a value is set.
    ''' </summary>
    Public Shared ReadOnly DetailsHeightProperty As DependencyProperty = DependencyProperty.Register("DetailsHeight", GetType(Double), GetType(Calendar), New PropertyMetadata(Double.NaN))
    Public Shared ReadOnly DetailsWidthProperty As DependencyProperty = DependencyProperty.Register("DetailsWidth", GetType(Double), GetType(Calendar), New PropertyMetadata(Double.NaN))
    Public Shared ReadOnly DetailsTemplateProperty As DependencyProperty = DependencyProperty.Register("DetailsTemplate", GetType(DataTemplate), GetType(Calendar), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' UpdateSelection fills this with the ContentData of the selected day's appointments, or of
    ''' the single selected appointment.
    ''' </summary>
    Public Shared ReadOnly DetailsSourceProperty As DependencyProperty = DependencyProperty.Register("DetailsSource", GetType(IEnumerable), GetType(Calendar), New PropertyMetadata(Nothing))

    Public Property DetailsSource As IEnumerable
        Get
            Return GetValue(DetailsSourceProperty)
        End Get
        Set(value As IEnumerable)
            SetValue(DetailsSourceProperty, value)
        End Set
    End Property

    Public Property Month() As Integer
        Get
            Return GetValue(MonthProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(MonthProperty, value)
            ' Only this CLR setter keeps MonthText in step; bindings and XAML write MonthProperty
            ' directly and skip it.
            MonthText = MonthName(value)
        End Set
    End Property


    Public Property MonthText() As String
        Get
            Return GetValue(MonthTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(MonthTextProperty, value)
        End Set
    End Property


    Public Property Year() As Integer
        Get
            Return GetValue(YearProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(YearProperty, value)
        End Set
    End Property


    Public Property ActiveDayBrush() As Brush
        Get
            Return GetValue(ActiveDayBrushProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(ActiveDayBrushProperty, value)
        End Set
    End Property


    Public Property InActiveDayBrush() As Brush
        Get
            Return GetValue(InActiveDayBrushProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(InActiveDayBrushProperty, value)
        End Set
    End Property


    Public Property ActiveFontBrush() As Brush
        Get
            Return GetValue(ActiveFontBrushProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(ActiveFontBrushProperty, value)
        End Set
    End Property


    Public Property InActiveFontBrush() As Brush
        Get
            Return GetValue(InActiveFontBrushProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(InActiveFontBrushProperty, value)
        End Set
    End Property


    Public Property DefaultAppointmentBrush() As Brush
        Get
            Return GetValue(DefaultAppointmentBrushProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(DefaultAppointmentBrushProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' CreateRowDefinitions uses this as the lower bound when choosing rows per week; a new value
    ''' applies at the next height change or forced rebuild.
    ''' </summary>
    Public Property MinRowHeight() As Double
        Get
            Return GetValue(MinRowHeightProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(MinRowHeightProperty, value)
        End Set
    End Property


    Public Property Appointments() As ObservableCollection(Of Appointment)
        Get
            Return GetValue(AppointmentsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Appointment))
            SetValue(AppointmentsProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' May hold a time of day when set from outside; UpdateSelection later resets it to the day's
    ''' midnight.
    ''' </summary>
    Public Property SelectedDate() As Nullable(Of DateTime)
        Get
            Return GetValue(SelectedDateProperty)
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            SetValue(SelectedDateProperty, value)
        End Set
    End Property


    Public Property SelectedAppointment() As Appointment
        Get
            Return GetValue(SelectedAppointmentProperty)
        End Get
        Set(ByVal value As Appointment)
            SetValue(SelectedAppointmentProperty, value)
        End Set
    End Property


    Public Property MinDate() As DateTime
        Get
            Return GetValue(MinDateProperty)
        End Get
        Set(ByVal value As DateTime)
            SetValue(MinDateProperty, value)
        End Set
    End Property


    Public Property MaxDate() As DateTime
        Get
            Return GetValue((MaxDateProperty))
        End Get
        Set(ByVal value As DateTime)
            SetValue(MaxDateProperty, value)
        End Set
    End Property


    Public Property DetailsHeight() As Double
        Get
            Return GetValue(DetailsHeightProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(DetailsHeightProperty, value)
        End Set
    End Property


    Public Property DetailsWidth() As Double
        Get
            Return GetValue(DetailsWidthProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(DetailsWidthProperty, value)
        End Set
    End Property


    Public Property DetailsTemplate() As DataTemplate
        Get
            Return GetValue(DetailsTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(DetailsTemplateProperty, value)
        End Set
    End Property

#Region "Public Properties"
    Public ReadOnly Property SelectedDayAppointments As List(Of Appointment)
        Get
            ' Keys are the 42 midnight dates of the shown grid. A selected date outside the grid,
            ' or one carrying a time of day, finds no key, and this returns Nothing.
            If m_DayAppointments.ContainsKey(SelectedDate) Then
                Return m_DayAppointments(SelectedDate)
            Else
                Return Nothing
            End If
        End Get
    End Property
#End Region

    Public Sub New()
        InitializeComponent()
        ' Gives this instance its own collection instead of the shared default. Because the
        ' reference changes, the Appointments callback runs and builds a first view before layout
        ' has given the grid any height.
        SetCurrentValue(AppointmentsProperty, New ObservableCollection(Of Appointment))
        ' One-second delay in milliseconds for the lvAppointments refresh.
        m_Timer.Interval = 1000
    End Sub

    Private Sub Calendar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Passing Now selects today; matching is by date only, so the time of day does not matter.
        Me.BuildMonthView(True, Now)
    End Sub

    ''' <summary>
    ''' Rebuilds everything when the row layout changed or Force is set. Otherwise the day to select
    ''' stays Nothing and the call does nothing. A given selectDate replaces SelectedDate before any
    ''' cell is built.
    ''' </summary>
    Private Sub BuildMonthView(Force As Boolean, Optional selectDate As Nullable(Of DateTime) = Nothing)
        Try
            Dim calenderDayItemTosel As CalendarDayItem = Nothing
            ' OrElse evaluates CreateRowDefinitions first, so row definitions match the current
            ' height even when Force is true.
            If CreateRowDefinitions() OrElse Force Then
                grdCalendar.Children.Clear()
                m_DayItems.Clear()
                m_OccupiedCells.Clear()
                If selectDate.HasValue Then
                    Me.SelectedDate = selectDate
                End If

                Dim currentDate As New DateTime(Me.Year, Me.Month, 1)
                ' Walks back to the Monday on or before the 1st; a month starting on a Sunday
                ' steps back six days.
                While currentDate.DayOfWeek <> DayOfWeek.Monday
                    currentDate = currentDate.AddDays(-1)
                End While
                Dim minDat As New DateTime
                minDat = currentDate
                ' MinDate and MaxDate are written only when the first shown day moves.
                If Me.MinDate <> minDat Then
                    Me.MinDate = minDat
                    Me.MaxDate = Me.MinDate.AddDays(7 * 6 - 1)
                End If
                Dim WeekCount = 6
                ' Rows per week; for example, 18 total rows give 3, one header row plus two
                ' appointment slots.
                Dim RowSpan As Double = m_RowCount / WeekCount
                grdCalendar.Children.Clear()
                m_DayItems.Clear()
                m_OccupiedCells.Clear()
                m_DayAppointments.Clear()

                Dim TmpDayItems As New Dictionary(Of DateTime, CalendarDayItem)()

                ' First pass: r steps from one week's header row to the next, and each of the
                ' seven columns gets a day cell spanning all rows of that week.
                For r As Integer = 0 To m_RowCount - 1 Step RowSpan
                    For c = 0 To 6
                        m_DayAppointments.Add(currentDate, New List(Of Appointment)())
                        Dim dayItem As CalendarDayItem = New CalendarDayItem With {.Calendar = Me, .Day = currentDate}
                        ' Days belonging to the neighbouring months get the inactive brushes.
                        dayItem.Foreground = If(currentDate.Month = Me.Month, Me.ActiveFontBrush, Me.InActiveFontBrush)
                        dayItem.BorderBrush = If(currentDate.Month = Me.Month, Me.ActiveDayBrush, Me.InActiveDayBrush)
                        dayItem.BorderThickness = New Thickness(1)
                        Grid.SetRow(dayItem, r)
                        Grid.SetRowSpan(dayItem, RowSpan)
                        Grid.SetColumn(dayItem, c)
                        grdCalendar.Children.Add(dayItem)
                        m_DayItems.Add(dayItem)
                        TmpDayItems.Add(dayItem.Day, dayItem)


                        ' Reserves the week's header row in this column, so no appointment bar
                        ' starts there.
                        m_OccupiedCells.Add(String.Format("{0};{1}", c, r))

                        currentDate = currentDate.AddDays(1)
                        If Me.SelectedDate.HasValue Then
                            ' Compares dates only, so a SelectedDate carrying a time still finds
                            ' its cell.
                            If dayItem.Day = Me.SelectedDate.Value.Date Then
                                calenderDayItemTosel = dayItem
                            End If
                        End If
                    Next
                Next

                'Insert Appointments
                currentDate = minDat

                ' Second pass walks the same 42 dates again, once every header row is reserved,
                ' and places the appointments.
                For r As Integer = 0 To m_RowCount - 1 Step RowSpan
                    ' Last row index of this week; for example, r = 3 with RowSpan 3 gives 5.
                    Dim maxRowCount As Double = (r + RowSpan - 1)
                    For c = 0 To 6
                        If Me.Appointments IsNot Nothing Then
                            ' Matches by start date only. The query is deferred, so each ToList
                            ' and the loop below evaluate it again over Appointments.
                            Dim selAppointments = From tApp In Me.Appointments
                                                  Where tApp.StartDate.Date = currentDate
                            TmpDayItems(currentDate).Appointments = selAppointments.ToList()
                            m_DayAppointments(currentDate).AddRange(selAppointments.ToList())

                            For Each App As Appointment In selAppointments
                                Dim startRow = r + 1 'Skip First (Day-Row)
                                Dim appItem As AppointmentItem = New AppointmentItem With {.Calendar = Me, .DataContext = App}
                                ' Moves down to the first free slot below the header. Cells
                                ' claimed by bars that spanned or wrapped into this column from
                                ' earlier days are skipped.
                                While m_OccupiedCells.Contains(String.Format("{0};{1}", c, startRow))
                                    startRow += 1
                                End While
                                ' When this week has no free slot left, the day's remaining
                                ' appointments get no bar, though they stay in the day's lists.
                                If startRow > maxRowCount Then Exit For
                                Grid.SetRow(appItem, startRow)
                                Grid.SetColumn(appItem, c)
                                m_OccupiedCells.Add(String.Format("{0};{1}", c, startRow))

                                Dim nextDate As DateTime = currentDate
                                Dim curColumn As Integer = c
                                Dim colSpan = 1
                                ' Grows the bar by one column per extra day. For example, Friday
                                ' (c = 4) to Tuesday spans Friday to Sunday (span 3). Reaching
                                ' Monday makes curColumn 7, so that bar is added and a new one
                                ' starts at column 0 of the next week, then grows to span 2 for
                                ' Tuesday.
                                While nextDate < App.EndDate.Date
                                    nextDate = nextDate.AddDays(1)
                                    curColumn += 1
                                    colSpan += 1
                                    If curColumn < 7 Then
                                        Grid.SetColumnSpan(appItem, colSpan)
                                        m_OccupiedCells.Add(String.Format("{0};{1}", curColumn, startRow))
                                    End If
                                    If curColumn = 7 Then
                                        grdCalendar.Children.Add(appItem)
                                        curColumn = 0
                                        colSpan = 1
                                        ' Moves to the same slot position within the next week's
                                        ' rows.
                                        startRow = startRow + RowSpan
                                        appItem = New AppointmentItem With {.Calendar = Me, .DataContext = App}
                                        Grid.SetRow(appItem, startRow)
                                        Grid.SetColumn(appItem, curColumn)
                                        m_OccupiedCells.Add(String.Format("{0};{1}", curColumn, startRow))
                                    End If
                                End While
                                ' Adds the last, or only, segment of the bar.
                                grdCalendar.Children.Add(appItem)
                            Next
                        End If
                        currentDate = currentDate.AddDays(1)
                    Next
                Next
            End If

            ' Set only by a rebuild that found the selected date inside the grid.
            If calenderDayItemTosel IsNot Nothing Then
                calenderDayItemTosel.IsSelected = True
                UpdateSelection(calenderDayItemTosel, Nothing)

            End If
        Catch ex As Exception
            ' Errors while building are logged and swallowed, leaving whatever cells were already
            ' added.
            LogHandler.LogError(GetType(Calendar), ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the most rows per week whose height still exceeds MinRowHeight, with one as the
    ''' floor. For example, height 600 and minimum 26 give 50, then 33.3, then 25, which stops the
    ''' loop, so 3 rows per week and 18 in all. A height of 0 before layout gives 1. Returns True
    ''' only when the total changes.
    ''' </summary>
    Private Function CreateRowDefinitions() As Boolean
        Dim calendarHeight = grdCalendar.ActualHeight
        Dim rowCount = 2
        While calendarHeight / (rowCount * 6) > MinRowHeight
            rowCount += 1
        End While
        rowCount -= 1
        Dim newRowCount As Integer = rowCount * 6
        If newRowCount <> m_RowCount Then
            grdCalendar.RowDefinitions.Clear()
            For r = 1 To 6
                ' With one row per week that row is star-sized, and no fixed header row is made.
                If rowCount = 1 Then
                    grdCalendar.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
                Else
                    For i = 1 To rowCount
                        If i = 1 Then
                            ' Each week's header row is fixed at 26 pixels whatever MinRowHeight
                            ' is.
                            grdCalendar.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(26, GridUnitType.Pixel)})
                        Else
                            grdCalendar.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
                        End If
                    Next
                End If
            Next
            m_RowCount = newRowCount
            Return True
        End If
        Return False
    End Function

    Private Sub cmdPrev_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub cmdNext_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Steps back a month, wrapping January to December of the previous year. The forced rebuild
    ''' keeps SelectedDate and reselects it if it falls inside the new grid.
    ''' </summary>
    Private Sub cmdPrev_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        If Me.Month = 1 Then
            Me.Month = 12
            Me.Year = Me.Year - 1
        Else
            Me.Month = Me.Month - 1
        End If
        Me.BuildMonthView(True)
    End Sub

    ''' <summary>
    ''' Steps forward a month, wrapping December to January of the next year, with the same forced
    ''' rebuild.
    ''' </summary>
    Private Sub cmdNext_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        If Me.Month = 12 Then
            Me.Month = 1
            Me.Year = Me.Year + 1
        Else
            Me.Month = Me.Month + 1
        End If
        Me.BuildMonthView(True)
    End Sub

    Private Sub cmdToday_Click(sender As Object, e As RoutedEventArgs)
        Me.Month = Now.Month
        Me.Year = Now.Year
        ' Passing Now makes today the selection once the grid is rebuilt.
        Me.BuildMonthView(True, Now)
    End Sub

    ''' <summary>
    ''' A left click moves the view to the month that holds SelectedDate.
    ''' </summary>
    Private Sub txtSelectedDay_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        If e.ChangedButton = Input.MouseButton.Left Then
            If Me.SelectedDate IsNot Nothing Then
                Me.Month = Me.SelectedDate.Value.Month
                Me.Year = Me.SelectedDate.Value.Year
                Me.BuildMonthView(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stopping first makes each timer run fire only once. Errors during the refresh are ignored.
    ''' </summary>
    Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
        Try
            m_Timer.Stop()
            Dim view = CollectionViewSource.GetDefaultView(Me.lvAppointments.ItemsSource)
            If view IsNot Nothing Then view.Refresh()
        Catch ex As Exception
            ex = ex
        End Try
    End Sub

    Private Sub lvAppointments_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        ' Restarting on every size change delays the refresh until resizing has paused for a
        ' second.
        m_Timer.Stop()
        m_Timer.Start()
    End Sub

    Private Sub grdCalendar_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        ' A non-forced rebuild redraws only if the new height changes the number of rows per week.
        If e.HeightChanged Then BuildMonthView(False)
    End Sub


    Public Event SelectedAppointmentChanged(sender As Object, e As SelectedAppointmentChangedEventArgs)
    Public Event SelectedDayChanged(sender As Object, e As SelectedDayChangedEventArgs)

    ''' <summary>
    ''' Handles either a day or an appointment. When both are given, the appointment branch runs
    ''' last and its selection wins.
    ''' </summary>
    Friend Sub UpdateSelection(selectedDay As CalendarDayItem, selAppointment As Appointment)
        Try
            If selectedDay IsNot Nothing Then
                If Appointments IsNot Nothing Then
                    For Each Appointment In Appointments
                        Appointment.IsSelected = False
                    Next
                End If

                For Each Day In m_DayItems
                    ' Only the other days are cleared, so the chosen day keeps whatever IsSelected
                    ' state the caller gave it.
                    If Day IsNot selectedDay Then Day.IsSelected = False
                Next
                Dim oldSelectedDate = SelectedDate
                SelectedDate = selectedDay.Day
                SelectedAppointment = Nothing

                Dim eDt As New SelectedDayChangedEventArgs(SelectedDate, SelectedDayAppointments)
                RaiseEvent SelectedDayChanged(Me, eDt)
                ' selectedDay.Day is always a key of m_DayAppointments, so the list here is never
                ' Nothing.
                DetailsSource = (From tApp In SelectedDayAppointments Select tApp.ContentData).ToList()
            End If

            If selAppointment IsNot Nothing Then
                For Each Day In m_DayItems
                    Day.IsSelected = False
                Next
                If Appointments IsNot Nothing Then
                    For Each Appointment In Appointments
                        If Appointment IsNot selAppointment Then Appointment.IsSelected = False
                    Next
                End If

                SelectedAppointment = selAppointment
                ' Uses the date part of StartDate, which SelectedDayAppointments then looks up.
                SelectedDate = selAppointment.StartDate.Date

                Dim tList = New List(Of Object)
                tList.Add(SelectedAppointment.ContentData)
                DetailsSource = tList

                Dim eDet As New SelectedAppointmentChangedEventArgs(selAppointment)
                RaiseEvent SelectedAppointmentChanged(Me, eDet)
                ' Lets a SelectedAppointmentChanged handler supply the content shown for the
                ' appointment.
                If eDet.DetailItem IsNot Nothing Then selAppointment.Content = eDet.DetailItem

            End If

            ' SelectedDayAppointments is computed from SelectedDate and has no change notice of
            ' its own, so bindings are told to read it again.
            OnPropertyChanged("SelectedDayAppointments")
        Catch ex As Exception
            LogHandler.LogError(GetType(Calendar), ex.Message, ex)
        End Try
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Exceptions thrown by PropertyChanged handlers are swallowed here.
    ''' </summary>
    Public Sub OnPropertyChanged(Name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Any change of the year control forces a rebuild that keeps SelectedDate.
    ''' </summary>
    Private Sub iudYear_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?)) Handles iudYear.ValueChanged
        BuildMonthView(True)
    End Sub
End Class
End Namespace
