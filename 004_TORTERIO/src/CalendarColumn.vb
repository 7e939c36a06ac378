Namespace Global.TORTERIO

    ''' <summary>
    ''' Grid column for dates: the cells show the date as text and are edited with a DateTimePicker.
    ''' With EditOnEnter the editor opens as soon as a cell of this column is entered.
    ''' </summary>
    Public Class CalendarColumn
        Inherits DataGridViewColumn

        Private WithEvents m_Grid As DataGridView

        Public Property EditOnEnter As Boolean

        Public Sub New()
            MyBase.New(New CalendarCell())
        End Sub

        Public Overrides Property CellTemplate As DataGridViewCell
            Get
                Return MyBase.CellTemplate
            End Get
            Set(value As DataGridViewCell)
                If value IsNot Nothing AndAlso Not TypeOf value Is CalendarCell Then
                    Throw New InvalidCastException("CalendarColumn needs a CalendarCell.")
                End If
                MyBase.CellTemplate = value
            End Set
        End Property

        Protected Overrides Sub OnDataGridViewChanged()
            MyBase.OnDataGridViewChanged()
            m_Grid = Me.DataGridView
        End Sub

        Private Sub m_Grid_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles m_Grid.CellEnter
            If EditOnEnter AndAlso e.ColumnIndex = Me.Index AndAlso Not Me.ReadOnly Then
                m_Grid.BeginEdit(True)
            End If
        End Sub

        Public Overrides Function Clone() As Object
            Dim col As CalendarColumn = MyBase.Clone()
            col.EditOnEnter = EditOnEnter
            Return col
        End Function
    End Class

    Public Class CalendarCell
        Inherits DataGridViewTextBoxCell

        Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As DataGridViewCellStyle)
            ' Mono's text box cell puts its own text box in place of the grid's editing control; Mono's grid places the picker itself.
            If Type.GetType("Mono.Runtime") Is Nothing Then MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
            Dim ctl As CalendarEditingControl = DataGridView.EditingControl
            Dim value As Object = Me.Value
            If value Is Nothing OrElse IsDBNull(value) OrElse Not IsDate(value) Then
                ctl.Value = Now.Date
            Else
                ctl.Value = CDate(value)
            End If
        End Sub

        Public Overrides ReadOnly Property EditType As Type
            Get
                Return GetType(CalendarEditingControl)
            End Get
        End Property

        Public Overrides ReadOnly Property ValueType As Type
            Get
                Return GetType(DateTime)
            End Get
        End Property

        Public Overrides ReadOnly Property DefaultNewRowValue As Object
            Get
                Return Nothing
            End Get
        End Property
    End Class

    Public Class CalendarEditingControl
        Inherits DateTimePicker
        Implements IDataGridViewEditingControl

        Private m_Changed As Boolean

        Public Sub New()
            Me.Format = DateTimePickerFormat.Short
        End Sub

        Public Property EditingControlFormattedValue As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
            Get
                Return Me.Value.ToShortDateString()
            End Get
            Set(value As Object)
                If IsDate(value) Then Me.Value = CDate(value)
            End Set
        End Property

        Public Function GetEditingControlFormattedValue(context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
            Return EditingControlFormattedValue
        End Function

        Public Sub ApplyCellStyleToEditingControl(dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
            Me.Font = dataGridViewCellStyle.Font
        End Sub

        Public Property EditingControlRowIndex As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex

        Public Function EditingControlWantsInputKey(key As Keys, dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
            Select Case key And Keys.KeyCode
                Case Keys.Left, Keys.Up, Keys.Down, Keys.Right, Keys.Home, Keys.End, Keys.PageDown, Keys.PageUp
                    Return True
                Case Else
                    Return Not dataGridViewWantsInputKey
            End Select
        End Function

        Public Sub PrepareEditingControlForEdit(selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
        End Sub

        Public ReadOnly Property RepositionEditingControlOnValueChange As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
            Get
                Return False
            End Get
        End Property

        Public Property EditingControlDataGridView As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView

        Public Property EditingControlValueChanged As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged
            Get
                Return m_Changed
            End Get
            Set(value As Boolean)
                m_Changed = value
            End Set
        End Property

        Public ReadOnly Property EditingPanelCursor As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
            Get
                Return MyBase.Cursor
            End Get
        End Property

        Protected Overrides Sub OnValueChanged(eventargs As EventArgs)
            ' The grid is told of the change so it commits the new date.
            m_Changed = True
            If EditingControlDataGridView IsNot Nothing Then EditingControlDataGridView.NotifyCurrentCellDirty(True)
            MyBase.OnValueChanged(eventargs)
        End Sub
    End Class

End Namespace
