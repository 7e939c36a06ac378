Imports System.ComponentModel

Namespace CheckBoxComboBox

''' <summary>
''' A ComboBox whose drop-down is a Popup with one CheckBox per item. The text shows the checked
''' items as comma-separated values; in DropDownList style a hidden item at index 0 carries it.
''' </summary>
Public Class CheckBoxComboBox
    Inherits ComboBox

    Friend _MustAddHiddenItem As Boolean
    Private _CheckBoxComboBoxListControlContainer As CheckBoxComboBoxListControlContainer
    Private _CheckBoxComboBoxListControl As CheckBoxComboBoxListControl
    Private _Popup As Popup
    Private _CheckBoxProperties As New CheckBoxProperties()

    Public Event CheckBoxCheckedChanged As EventHandler

    Sub New()
        MyBase.New()
        _CheckBoxComboBoxListControlContainer = New CheckBoxComboBoxListControlContainer()
        _CheckBoxComboBoxListControl = New CheckBoxComboBoxListControl(Me)
        _CheckBoxComboBoxListControl.Dock = DockStyle.Fill
        _CheckBoxComboBoxListControlContainer.Controls.Add(_CheckBoxComboBoxListControl)
        _Popup = New Popup(_CheckBoxComboBoxListControlContainer)
        _MustAddHiddenItem = (DropDownStyle = ComboBoxStyle.DropDownList AndAlso DataSource Is Nothing)
    End Sub

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
    Public ReadOnly Property CheckBoxProperties As CheckBoxProperties
        Get
            Return _CheckBoxProperties
        End Get
    End Property

    ''' <summary>
    ''' The check box items, kept in step with Items.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property CheckBoxItems As CheckBoxComboBoxItemList
        Get
            If _MustAddHiddenItem OrElse _CheckBoxComboBoxListControl.Items.Count <> Items.Count Then
                _CheckBoxComboBoxListControl.SynchroniseControlsWithComboBoxItems()
            End If
            Return _CheckBoxComboBoxListControl.Items
        End Get
    End Property

    ''' <summary>
    ''' The checked items' texts joined by ", ". skipFirstItem leaves out the hidden item at 0.
    ''' </summary>
    Public Function GetCSVText(ByVal skipFirstItem As Boolean) As String
        Dim texts As New List(Of String)
        Dim items = _CheckBoxComboBoxListControl.Items
        For i As Integer = If(skipFirstItem, 1, 0) To items.Count - 1
            If items(i).Checked Then texts.Add(items(i).Text)
        Next
        Return String.Join(", ", texts)
    End Function

    Friend Sub OnItemCheckedChanged(ByVal item As CheckBoxComboBoxItem)
        Dim hasHiddenItem = DropDownStyle = ComboBoxStyle.DropDownList AndAlso DataSource Is Nothing
        Dim text = GetCSVText(hasHiddenItem)
        If hasHiddenItem AndAlso Items.Count > 0 Then
            ' The list control reuses the hidden item's check box by index, so replacing it is safe.
            Items(0) = text
            SelectedIndex = 0
        Else
            Me.Text = text
        End If
        RaiseEvent CheckBoxCheckedChanged(item, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Switching to DropDownList (unbound) needs the hidden text item at index 0.
    ''' </summary>
    Protected Overrides Sub OnDropDownStyleChanged(ByVal e As EventArgs)
        MyBase.OnDropDownStyleChanged(e)
        If DropDownStyle = ComboBoxStyle.DropDownList AndAlso DataSource Is Nothing AndAlso Not DesignMode Then _MustAddHiddenItem = True
    End Sub

    Protected Overrides Sub OnDropDown(ByVal e As EventArgs)
        MyBase.OnDropDown(e)
        BeginInvoke(New MethodInvoker(AddressOf ShowPopup))
    End Sub

    Private Sub ShowPopup()
        DroppedDown = False
        _CheckBoxComboBoxListControl.SynchroniseControlsWithComboBoxItems()
        Dim height = Math.Max(20, Math.Min(400, CheckBoxItems.Where(Function(i) i.Visible).Count * 22 + 4))
        _CheckBoxComboBoxListControlContainer.Size = New Size(Width, height)
        _Popup.Show(Me, 0, Me.Height)
    End Sub
End Class

''' <summary>
''' One check box per combo box item.
''' </summary>
<ToolboxItem(False)>
Public Class CheckBoxComboBoxItem
    Inherits CheckBox

    Private _CheckBoxComboBox As CheckBoxComboBox
    Private _ComboBoxItem As Object

    Public Sub New(ByVal owner As CheckBoxComboBox, ByVal comboBoxItem As Object)
        _CheckBoxComboBox = owner
        _ComboBoxItem = comboBoxItem
        Text = owner.GetItemText(comboBoxItem)
    End Sub

    Public ReadOnly Property ComboBoxItem As Object
        Get
            Return _ComboBoxItem
        End Get
    End Property

    Public Sub ApplyProperties(ByVal properties As CheckBoxProperties)
        Appearance = properties.Appearance
        AutoCheck = properties.AutoCheck
        CheckAlign = properties.CheckAlign
        FlatStyle = properties.FlatStyle
        ForeColor = properties.ForeColor
        TextAlign = properties.TextAlign
    End Sub

    Protected Overrides Sub OnCheckedChanged(ByVal e As EventArgs)
        MyBase.OnCheckedChanged(e)
        _CheckBoxComboBox.OnItemCheckedChanged(Me)
    End Sub
End Class

Public Class CheckBoxComboBoxItemList
    Inherits List(Of CheckBoxComboBoxItem)

    Private _CheckBoxComboBox As CheckBoxComboBox

    Public Sub New(ByVal owner As CheckBoxComboBox)
        _CheckBoxComboBox = owner
    End Sub
End Class

''' <summary>
''' The look the check boxes take over from the combo box.
''' </summary>
<TypeConverter(GetType(ExpandableObjectConverter))>
Public Class CheckBoxProperties
    Public Property Appearance As Appearance = Appearance.Normal
    Public Property AutoCheck As Boolean = True
    Public Property CheckAlign As ContentAlignment = ContentAlignment.MiddleLeft
    Public Property FlatStyle As FlatStyle = FlatStyle.Standard
    Public Property ForeColor As Color = SystemColors.ControlText
    Public Property TextAlign As ContentAlignment = ContentAlignment.MiddleLeft
End Class

''' <summary>
''' A drop-down that hosts one control and can be resized at its bottom-right corner.
''' </summary>
<ToolboxItem(False)>
Public Class Popup
    Inherits ToolStripDropDown

    Private Const WM_NCHITTEST As Integer = &H84
    Private Const HTBOTTOMRIGHT As Integer = 17
    Private Const GripSize As Integer = 8

    Public Sub New(ByVal content As Control)
        AutoSize = False
        Padding = Padding.Empty
        Margin = Padding.Empty
        Dim host As New ToolStripControlHost(content) With {.AutoSize = False, .Padding = Padding.Empty, .Margin = Padding.Empty}
        Items.Add(host)
        AddHandler content.SizeChanged, Sub() Size = content.Size
    End Sub

    ''' <summary>
    ''' Answers a hit test on the bottom-right corner with the resize grip. True when handled.
    ''' </summary>
    Public Function ProcessResizing(ByRef m As Message) As Boolean
        If m.Msg <> WM_NCHITTEST Then Return False
        Dim lParam = m.LParam.ToInt64()
        Dim pt = PointToClient(New Point(CInt(CShort(lParam And &HFFFF)), CInt(CShort((lParam >> 16) And &HFFFF))))
        If pt.X >= ClientSize.Width - GripSize AndAlso pt.Y >= ClientSize.Height - GripSize Then
            m.Result = New IntPtr(HTBOTTOMRIGHT)
            Return True
        End If
        Return False
    End Function
End Class

End Namespace
