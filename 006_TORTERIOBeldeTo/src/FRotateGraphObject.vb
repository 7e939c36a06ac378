' A modal dialog for rotating the document's active object when it is a group instance or an
' attribute. Each change in numRot is passed to RotateDelta and followed by a redraw request, so
' the rotation previews live. OK ends the rotation with RotateEnd(False). Cancel, or closing the
' form any other way, first calls RotateDelta(0) and then RotateEnd(True).
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects

Public Class FRotateGraphObject
    Property Document As ISHGDocument
    Property BoundControl As Control
    ''' <summary>
    ''' Set by OK and Cancel before Close, so the FormClosing handler they trigger does not end the
    ''' rotation a second time.
    ''' </summary>
    Private rotationEnded As Boolean

    Private Sub FRotateGraphObject_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Converts the control's top-right corner to screen coordinates.
        Dim pt As Point = Me.BoundControl.PointToScreen(New Point(Me.BoundControl.Width, 0))
        ' Aligns the form's right edge with the control's: a right edge at screen x 800 and a form
        ' width of 200 put the form's left at 600.
        Me.Location = New Point(pt.X - Me.Width, pt.Y)
        Me.numRot.Focus()
        ' Selects the text from its start so typing replaces the shown value.
        Me.numRot.Select(0, 100)
    End Sub

    Private Sub numRot_ValueChanged(sender As Object, e As EventArgs) Handles numRot.ValueChanged
        Me.ValueChanged()
    End Sub

    Private Sub numRot_KeyPress(sender As Object, e As KeyPressEventArgs) Handles numRot.KeyPress
    End Sub

    ''' <summary>
    ''' Reapplies the rotation after each key release as well as on ValueChanged.
    ''' </summary>
    Private Sub numRot_KeyUp(sender As Object, e As KeyEventArgs) Handles numRot.KeyUp
        Me.ValueChanged()
    End Sub

    Private Sub ValueChanged()
        If TypeOf (Me.Document.CMDActiveObject) Is ISHGGroupInstance OrElse
           TypeOf (Me.Document.CMDActiveObject) Is ISHGAttribute Then

            Dim GraphObj As ISHGBase = CType(Document.CMDActiveObject, ISHGBase)
            ' Attributes get the opposite sign: numRot 30 passes -30 to an attribute and 30 to a
            ' group instance. The full current value is sent each time, not the change since the
            ' last call.
            If TypeOf (GraphObj) Is ISHGAttribute Then
                GraphObj.RotateDelta(CDbl(-Me.numRot.Value))
            Else
                GraphObj.RotateDelta(CDbl(Me.numRot.Value))
            End If

            Me.Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("numRot_ValueChanged"))
        End If
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        If TypeOf (Me.Document.CMDActiveObject) Is ISHGGroupInstance OrElse
           TypeOf (Me.Document.CMDActiveObject) Is ISHGAttribute Then


            Dim GraphObj As ISHGBase = CType(Document.CMDActiveObject, ISHGBase)
            GraphObj.RotateEnd(False)
            Me.rotationEnded = True
            Me.Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("numRot_ValueChanged"))
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        If TypeOf (Me.Document.CMDActiveObject) Is ISHGGroupInstance OrElse
          TypeOf (Me.Document.CMDActiveObject) Is ISHGAttribute Then

            Dim GraphObj As ISHGBase = CType(Document.CMDActiveObject, ISHGBase)
            GraphObj.RotateDelta(0)
            GraphObj.RotateEnd(True)
            Me.rotationEnded = True
            Me.Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("numRot_ValueChanged"))
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If
    End Sub

    Private Sub FRotateGraphObject_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Covers closing by any route other than OK or Cancel, treating it like Cancel.
        If Not Me.rotationEnded AndAlso (TypeOf (Me.Document.CMDActiveObject) Is ISHGGroupInstance OrElse
          TypeOf (Me.Document.CMDActiveObject) Is ISHGAttribute) Then

            Dim GraphObj As ISHGBase = CType(Document.CMDActiveObject, ISHGBase)
            GraphObj.RotateDelta(0)
            GraphObj.RotateEnd(True)
            Me.rotationEnded = True
            Me.Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("numRot_ValueChanged"))
        End If
    End Sub
End Class
