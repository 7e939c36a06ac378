' Lets a WPF element act as a drag source and, if wanted, as a drop target. A left press records a
' start point, and a move of more than five units drags the value of a chosen dependency property.
' A drop the target accepts raises DragCompleted. Drops are accepted only for configured type
' formats, and never while this same handler is dragging. Handlers made through Register are kept
' in a shared list, which the shared lookups search.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class DragDropHandler

    Delegate Sub DragCompletedEventHandler(ByVal sender As Object, ByVal e As DragCompletedEventArgs)

    Public Event DragCompleted As DragCompletedEventHandler

    ''' <summary>
    ''' Only Register adds to this list, so handlers built directly with New are invisible to
    ''' GetHandler, SetHandlerState and InDragDropHandler.
    ''' </summary>
    Private Shared m_Handler As New List(Of DragDropHandler)

    Private m_DragElement As FrameworkElement

    Private m_DragElementSource As DependencyProperty

    Private m_Enabled As Boolean = True
    ''' <summary>
    ''' m_dragging means a press was seen that may still become a drag; m_inDragDrop means
    ''' DoDragDrop is running for this handler.
    ''' </summary>
    Private m_dragging As Boolean = False
    Private m_inDragDrop As Boolean = False
    Private m_DragStartPoint As Point

    ''' <summary>
    ''' Types whose full names are the accepted drop formats; when empty, every drop is refused.
    ''' </summary>
    Private m_Formats() As Type
    Private m_Effects As DragDropEffects

    Public Shared ReadOnly Property Handler As List(Of DragDropHandler)
        Get
            Return m_Handler
        End Get
    End Property

    ''' <summary>
    ''' Returns the first registered handler, in list order, that is inside DoDragDrop, or Nothing.
    ''' </summary>
    Public Shared ReadOnly Property InDragDropHandler As DragDropHandler
        Get
            For Each hndl In m_Handler
                If hndl.InDragDrop Then
                    Return hndl
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DragSource As FrameworkElement
        Get
            Return m_DragElement
        End Get
    End Property

    Public ReadOnly Property InDragDrop As Boolean
        Get
            Return m_inDragDrop
        End Get
    End Property

    Public Property Enabled As Boolean
        Get
            Return m_Enabled
        End Get
        Set(value As Boolean)
            m_Enabled = value
        End Set
    End Property

    Public Sub New(ByVal DragElement As FrameworkElement, ByVal DragElementSource As DependencyProperty)
        MyClass.New(DragElement, DragElementSource, False, DragDropEffects.None)
    End Sub

    Public Sub New(ByVal DragElement As FrameworkElement, ByVal DragElementSource As DependencyProperty, _
                   ByVal AllowDrop As Boolean, ByVal Effects As DragDropEffects, ByVal ParamArray Formats() As Type)
        m_DragElement = DragElement
        m_DragElementSource = DragElementSource
        m_Formats = Formats
        m_Effects = Effects

        ' PreviewMouseDown tunnels, so the start point is recorded even when a child control
        ' handles the ordinary MouseDown.
        AddHandler DragElement.PreviewMouseDown, AddressOf OnMouseDown
        AddHandler DragElement.MouseMove, AddressOf OnMouseMove
        AddHandler DragElement.DragEnter, AddressOf OnDragEnter
        AddHandler DragElement.DragOver, AddressOf OnDragOver
        DragElement.AllowDrop = AllowDrop
    End Sub

    ''' <summary>
    ''' Creates a handler and adds it to the shared list, the only path by which the lookups can
    ''' find it later.
    ''' </summary>
    Public Shared Function Register(ByVal DragElement As FrameworkElement, ByVal DragElementSource As DependencyProperty, _
                                    ByVal AllowDrop As Boolean, ByVal Effects As DragDropEffects, _
                                    ByVal ParamArray Formats() As Type) As DragDropHandler
        Dim dd As New DragDropHandler(DragElement, DragElementSource, AllowDrop, Effects, Formats)
        m_Handler.Add(dd)
        Return dd
    End Function

    Private Sub OnMouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Pressed Then
            ' A press whose hit type name is like scroll, classicborderdecorator, rectangle or
            ' border does not arm a drag, so scrolling or clicking a frame is not taken as a drag.
            Dim htr As HitTestResult = VisualTreeHelper.HitTest(m_DragElement, e.GetPosition(m_DragElement))
            If htr IsNot Nothing AndAlso htr.VisualHit IsNot Nothing Then
                Dim name As String = htr.VisualHit.GetType.Name.ToLower
                If name Like "*scroll*" OrElse name = "classicborderdecorator" OrElse name = "rectangle" OrElse name = "border" Then
                    Return
                End If
            End If

            ' No drag is armed while the element holds mouse capture.
            If Not m_DragElement.IsMouseCaptured Then
                m_dragging = True
                m_DragStartPoint = e.GetPosition(m_DragElement)
            End If
        End If
    End Sub

    Private Sub OnMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' While disabled, moves leave m_dragging as it was, so a drag armed earlier can still
        ' start after re-enabling if the button is still held.
        If m_Enabled Then
            If m_dragging AndAlso e.LeftButton = MouseButtonState.Pressed Then
                Dim p As Point = e.GetPosition(m_DragElement)
                ' Each axis is tested on its own: going from (10,10) to (13,16) starts a drag
                ' because Y moved 6, while (14,14) does not.
                If Math.Abs(p.X - m_DragStartPoint.X) > 5 OrElse Math.Abs(p.Y - m_DragStartPoint.Y) > 5 Then
                    Dim htr As HitTestResult = VisualTreeHelper.HitTest(m_DragElement, e.GetPosition(m_DragElement))
                    If htr IsNot Nothing AndAlso htr.VisualHit IsNot Nothing AndAlso htr.VisualHit.GetType.Name.ToLower Like "*scroll*" Then
                        Return
                    End If
                    m_inDragDrop = True
                    ' A collection with one item is dragged as that item, and zero or several
                    ' items are wrapped in a DataObject with the IEnumerable format. A String also
                    ' counts here, so "a" becomes the Char a.
                    Dim src As Object = m_DragElement.GetValue(m_DragElementSource)
                    If TypeOf src Is IEnumerable Then
                        Dim count As Integer = 0
                        For Each value In DirectCast(src, IEnumerable)
                            count += 1
                        Next
                        If count = 1 Then
                            src = DirectCast(src, IEnumerable).Cast(Of Object)().ElementAt(0)
                        Else
                            src = New DataObject(GetType(IEnumerable), src)
                        End If
                    End If
                    ' DragCompleted is raised only when the drop target accepted the data.
                    If src IsNot Nothing AndAlso DragDrop.DoDragDrop(m_DragElement, src, DragDropEffects.Copy) <> DragDropEffects.None Then
                        AfterDrag(New DragCompletedEventArgs(Me, src))
                    End If
                    ' DoDragDrop blocks until the drop ends and offers only Copy, whatever
                    ' m_Effects holds, so both flags are reset only afterwards.
                    m_inDragDrop = False
                    m_dragging = False
                End If
            Else
                m_dragging = False
            End If
        End If
    End Sub

    Private Sub AfterDrag(ByVal e As DragCompletedEventArgs)
        RaiseEvent DragCompleted(Me, e)
    End Sub

    Private Sub OnDragEnter(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
        e.Effects = DragDropEffects.None

        ' While this handler is dragging, its own element refuses the drop, so an item cannot be
        ' dropped back onto its source.
        If Not m_inDragDrop Then
            If m_Formats IsNot Nothing AndAlso m_Formats.Length > 0 Then
                For Each format As String In e.Data.GetFormats
                    For Each [type] In m_Formats
                        If format = [type].FullName Then
                            ' The configured effects are ORed with those the source allows: None
                            ' with Copy gives Copy. Exit For leaves only the inner loop.
                            e.Effects = m_Effects Or e.AllowedEffects
                            Exit For
                        End If
                    Next
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the same format test as OnDragEnter on each DragOver, which sets the effect shown
    ''' while the pointer moves over the element.
    ''' </summary>
    Private Sub OnDragOver(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
        e.Effects = DragDropEffects.None

        If Not m_inDragDrop Then
            If m_Formats IsNot Nothing AndAlso m_Formats.Length > 0 Then
                For Each format As String In e.Data.GetFormats()
                    For Each [type] In m_Formats
                        If format = [type].FullName Then
                            e.Effects = m_Effects Or e.AllowedEffects
                            Exit For
                        End If
                    Next
                Next
            End If
        End If
    End Sub

    Private Sub OnGiveFeedback(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs)

    End Sub

    ''' <summary>
    ''' Returns the first registered handler whose element equals dragElement, or Nothing; later
    ''' handlers for the same element are never returned.
    ''' </summary>
    Public Shared Function GetHandler(ByVal dragElement As FrameworkElement) As DragDropHandler
        If m_Handler IsNot Nothing Then
            For Each ddh In m_Handler
                If Object.Equals(ddh.DragSource, dragElement) Then
                    Return ddh
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Does nothing for an element without a registered handler.
    ''' </summary>
    Public Shared Sub SetHandlerState(ByVal dragElement As FrameworkElement, ByVal Enabled As Boolean)
        Dim ddh As DragDropHandler = GetHandler(dragElement)
        If ddh IsNot Nothing Then
            ddh.Enabled = Enabled
        End If
    End Sub


End Class

''' <summary>
''' Carries the handler that started the drag and the payload it dragged, either a single item or a
''' DataObject wrapping a collection.
''' </summary>
Public Class DragCompletedEventArgs

    Private m_DragSource As DragDropHandler
    Private m_DragElement As Object

    Public Sub New(ByVal DragSource As DragDropHandler, ByVal DragElement As Object)
        m_DragSource = DragSource
        m_DragElement = DragElement
    End Sub

    Public ReadOnly Property DragSource As DragDropHandler
        Get
            Return m_DragSource
        End Get
    End Property

    Public ReadOnly Property DragElement As Object
        Get
            Return m_DragElement
        End Get
    End Property

End Class
