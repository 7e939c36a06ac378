Imports System.ComponentModel

Namespace CheckBoxComboBox

''' <summary>
''' This control is shown inside the CheckBoxComboBoxListControlContainer.
''' The ListControlContainer has a fixed border.
''' The ListControlContainer determines the size of this control by its Size property
''' and has no inner border.
''' </summary>
''' <remarks>
''' This control holds all the checkbox items,
'''   and will give them some space for scrolling.
''' </remarks>
<ToolboxItem(False)>
Public Class CheckBoxComboBoxListControl
    Inherits System.Windows.Forms.ScrollableControl

    ' The CheckBoxComboBox that owns this control
    Dim _CheckBoxComboBox As CheckBoxComboBox
    ' The list of items renders in this control
    Dim _Items As CheckBoxComboBoxItemList

    ''' <summary>
    ''' The owner is kept for the whole lifetime, and the item list is bound to it; the size is
    ''' capped at 500x500.
    ''' </summary>
    Sub New(ByVal owner As CheckBoxComboBox)
        Me.DoubleBuffered = True

        _CheckBoxComboBox = owner
        _Items = New CheckBoxComboBoxItemList(_CheckBoxComboBox)

        BackColor = SystemColors.Window

        AutoScroll = True
        ' Ensures a good redraw upon size changes
        ResizeRedraw = True
        MinimumSize = New Size(1, 1)
        MaximumSize = New Size(500, 500)
    End Sub

    Public ReadOnly Property Items() As CheckBoxComboBoxItemList
        Get
            Return (_Items)
        End Get
    End Property

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' This control must sit inside a container whose parent is a Popup. Messages the Popup
        ' handles in ProcessResizing are not passed on to the base WndProc.
        If Not TryCast(Parent.Parent, Popup). _
                ProcessResizing(m) Then

            MyBase.WndProc(m)
        End If
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
        ' Make sure the Control<->Item synchronisation stays in synch
        SynchroniseControlsWithComboBoxItems()

        MyBase.OnVisibleChanged(e)
    End Sub

    ' Make sure this synchroniser is called every time these properties
    ' might have been changed potentially by code attached to the form's events
    ' * Parent.Items.Count
    ' * Parent.Items.Item(X).GetType
    ' * Parent.DataSource
    ' * Parent.DropDownStyle
    Public Sub SynchroniseControlsWithComboBoxItems()
        ' Layout is held until ResumeLayout at the end, so clearing and re-adding every docked
        ' control lays out once instead of per control.
        SuspendLayout()
        ' The hidden entry at index 0 holds the CSV text and is selected, so a DropDownList shows
        ' the checked values. The flag is cleared, so the insert happens only once.
        If _CheckBoxComboBox._MustAddHiddenItem Then
            _CheckBoxComboBox.Items.Insert(0, _CheckBoxComboBox.GetCSVText(False))
            _CheckBoxComboBox.SelectedIndex = 0
            _CheckBoxComboBox._MustAddHiddenItem = False
        End If

        '' The cycle of actions
        '' a) Remove controls not corresponding to combobox items any more
        '' b) Based on present combo items, create missing CheckBoxComboBoxItems
        '' c) Add each control based on CheckBoxComboBoxItem adopted.

        ' First remove a ListControlItem from both
        ' this listview and Items whose ComboBoxItem has been removed 
        ' from the combobox using it's RemoveAt() method
        Controls.Clear()
        ' Walks backwards so removing an entry does not shift the indexes still to be visited.
        For i As Integer = _Items.Count - 1 To 0 Step -1
            Dim item As CheckBoxComboBoxItem
            item = _Items(i)

            If Not _CheckBoxComboBox.Items.Contains(item.ComboBoxItem) Then

                ' Disposed because no list entry refers to it any more.
                _Items.Remove(item)
                ' Orphaned items
                item.Dispose()
            End If
        Next
        ' Add any _CheckBoxComboBox.Items as ComboBoxItems not found in _Items
        ' annd create their control counterparts
        Dim skipFirstItem As Boolean

        ' Same condition as the hiding step at the end; both must stay in step.
        skipFirstItem = (_CheckBoxComboBox.DropDownStyle = ComboBoxStyle.DropDownList _
                            AndAlso _CheckBoxComboBox.DataSource Is Nothing AndAlso Not DesignMode)

        Dim NewListControlItems As New CheckBoxComboBoxItemList(_CheckBoxComboBox)

        '' For each combo box item, fetch its ComboBox item counterpart
        '' Note: This algorithm reuses existing ComboBoxItem entries.
        '' If there is a performance problem with a large number of items,
        '' then consider doing a reverse search instead;
        '' try for ComboBoxItem first

        For i As Integer = 0 To _CheckBoxComboBox.Items.Count - 1
            Dim comboBoxItem As Object

            comboBoxItem = _CheckBoxComboBox.Items(i)

            Dim LookupCheckBoxComboBoxItem As CheckBoxComboBoxItem = Nothing

            '' Ensure that the first item is always added
            '' if _CheckBoxComboBox are in "dropdown" style
            '' and there is no databound data
            '' In this case the _CheckBoxComboBox.Items can't be trusted
            '' (The _CheckBoxComboBox control hides the 0 index item
            ''  from both the UI and the Items[]-'collection').
            If i = 0 AndAlso skipFirstItem AndAlso _Items.Count > 0 Then
                ' Index 0 reuses the existing first control without comparing references, so the
                ' hidden entry keeps its control even when its text object changes.
                LookupCheckBoxComboBoxItem = _Items(0)
            Else
                '' Normal search
                For j As Integer = If(skipFirstItem, 1, 0) To _Items.Count - 1
                    ' Matching is by reference. If the same object appears twice, both entries
                    ' reuse one control.
                    If _Items(j).ComboBoxItem Is comboBoxItem Then
                        LookupCheckBoxComboBoxItem = _Items(j)
                        Exit For
                    End If
                Next

            End If


            '' Was an item found in the LVI collection
            '' with a ComboBoxItem reference that matched?
            If LookupCheckBoxComboBoxItem Is Nothing Then
                '' No item has been found with a ComboBoxItem reference
                '' matching, so a new will have to be created.

                '' Create a new Control item
                LookupCheckBoxComboBoxItem = _
                    New CheckBoxComboBoxItem(_CheckBoxComboBox, comboBoxItem)

                '' Set up the new control item properties
                LookupCheckBoxComboBoxItem.ApplyProperties(_CheckBoxComboBox.CheckBoxProperties)

            End If
            NewListControlItems.Add(LookupCheckBoxComboBoxItem)

            ' Prepare UI control
            LookupCheckBoxComboBoxItem.Dock = DockStyle.Top

        Next
        ' _Items now follows combo box order; unmatched controls were disposed above.
        _Items.Clear()
        _Items.AddRange(NewListControlItems)

        If NewListControlItems.Count > 0 Then
            ' Top docking places the last-added control on top, so reversing makes the first combo
            ' item appear first.
            NewListControlItems.Reverse()

            Controls.AddRange(NewListControlItems.ToArray())
        End If
        ' Neutralise the nil item
        ' skipFirstItem = true if the nil item was skipped
        ' during processing above
        If _CheckBoxComboBox.DropDownStyle = ComboBoxStyle.DropDownList _
                AndAlso _CheckBoxComboBox.DataSource Is Nothing AndAlso Not DesignMode Then
            '' Hide element if dropdownList
            _CheckBoxComboBox.CheckBoxItems(0).Visible = False

        End If

        ' Pairs with SuspendLayout above; the whole docking layout runs here.
        ResumeLayout()
    End Sub


End Class

End Namespace
