Imports System.ComponentModel

Namespace CheckBoxComboBox

''' <summary>
''' Sole purpose is to remove the inner border of the ListControl
''' that offsets the content inwards.
''' When the CheckBoxComboBoxListControl is scrollable this
''' inner offset place content behind the listcontrol scroll handles
''' Now we can place the listcontrol inside a very thin contol without any
''' border, and therefore the content can fully utilise this
''' entire area.
''' </summary>
<ToolboxItem(False)>
Public Class CheckBoxComboBoxListControlContainer
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' The FixedSingle border is the only visible border. The inner list control has none, so its
    ''' content can use the full inner area.
    ''' </summary>
    Sub New()
        MyBase.New()
        BackColor = SystemColors.Window
        BorderStyle = Windows.Forms.BorderStyle.FixedSingle
        AutoScaleMode = Windows.Forms.AutoScaleMode.Inherit
        ' Ensures a good redraw upon size changes
        ResizeRedraw = True
        MinimumSize = New Size(1, 1)
        MaximumSize = New Size(500, 500)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' Must be hosted directly in a Popup. Messages that ProcessResizing handles never reach
        ' the base WndProc.
        If Not TryCast(Parent, Popup). _
                ProcessResizing(m) Then

            MyBase.WndProc(m)
        End If
    End Sub

End Class
End Namespace
