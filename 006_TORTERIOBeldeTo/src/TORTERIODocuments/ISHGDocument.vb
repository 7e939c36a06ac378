Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.BeldeTo.TORTERIOLayers

Namespace TORTERIODocuments
    ''' <summary>
    ''' The drawing: holds the graph objects, block definitions, layers, the selection with its grip
    ''' and snap points, and the mapping between CAD coordinates and the screen. The CAD viewport is
    ''' fitted into the screen viewport with one scale for both axes, centred; screen Y grows
    ''' downward, CAD Y upward. Rotation (radians) turns the drawing about RotationNullPoint.
    ''' </summary>
    Public Class ISHGDocument
        Implements IObjectSyncInfo

        Public Enum SnapModeEnum
            None
            Center
            Group
            Insertion
            PolyLine
        End Enum

        Public Shared Property DontSaveGObj As Boolean = False
        Public Shared Property DontSaveInnerLayermanager As Boolean = False

        Public Event RedrawRequested(ByVal sender As Object, ByVal area As RectangleF, ByVal e As RequestRedrawEventArgs)
        Public Event SelectionChanged As EventHandler

        Public Property Graph As Graphics
        Public Property Rotation As Double
        Public Property IsPrinting As Boolean
        Public Property DrawText As Boolean = True
        Public Property UseBuffer As Boolean
        Public Property GraphEditmode As Boolean
        Public Property GraphEditmodeDisabled As Boolean
        Public Property DropNotifySubscribers As Boolean
        Public Property CMDActiveObject As Object

        Public ReadOnly Property GraphObjects As New TORTERIOHashArrayList
        Public ReadOnly Property GeomGroupDefinitions As New TORTERIOHashArrayList
        Public ReadOnly Property SelectedObjects As New TORTERIOHashArrayList
        Public ReadOnly Property GripPoints As New TORTERIOHashArrayList
        Public ReadOnly Property SnapPoints As New List(Of ISHGSnapPoint)
        Public ReadOnly Property BrushManager As New TORTERIOBrushManager

        Friend _AESuspended As Boolean

        Private pLayerManager As TORTERIOLayerManager
        Private pCadVP As TORTERIOPoint() = {New TORTERIOPoint(0, 0), New TORTERIOPoint(100, 100)}
        Private pScrVP As PointF() = {New PointF(0, 100), New PointF(100, 0)}
        Private pScale As Double = 1
        Private pCadCenter As New TORTERIOPoint(50, 50)
        Private pScrCenter As New PointF(50, 50)
        Private pDrawOrder As ISHGBase() = {}

        Public Sub New()
            LayerManager = New TORTERIOLayerManager()
        End Sub

        Public Property LayerManager As TORTERIOLayerManager
            Get
                Return pLayerManager
            End Get
            Set(ByVal value As TORTERIOLayerManager)
                pLayerManager = value
                If value IsNot Nothing Then value.SetDocument(Me)
            End Set
        End Property

#Region "Viewport and transforms"
        ''' <summary>Screen viewport corners as set: bottom-left, then top-right.</summary>
        Public ReadOnly Property ClipRect As PointF()
            Get
                Return pScrVP
            End Get
        End Property

        ''' <summary>Screen viewport with Left/Bottom the smaller and Right/Top the larger values.</summary>
        Public ReadOnly Property ViewPortScreen As TORTERIORectangle
            Get
                Return New TORTERIORectangle(System.Math.Min(pScrVP(0).X, pScrVP(1).X), System.Math.Min(pScrVP(0).Y, pScrVP(1).Y),
                                             System.Math.Max(pScrVP(0).X, pScrVP(1).X), System.Math.Max(pScrVP(0).Y, pScrVP(1).Y))
            End Get
        End Property

        ''' <summary>Centre of the screen viewport, about which Rotation turns the drawing.</summary>
        Public ReadOnly Property RotationNullPoint As TORTERIOPoint
            Get
                Return TORTERIOPoint.FromPointF(pScrCenter)
            End Get
        End Property

        Public Function GetViewPortCad() As TORTERIOPoint()
            Return {pCadVP(0), pCadVP(1)}
        End Function

        Public Function GetViewPortScreen() As PointF()
            Return {pScrVP(0), pScrVP(1)}
        End Function

        Public Sub SetViewPortCAD(ByVal p1 As TORTERIOPoint, ByVal p2 As TORTERIOPoint)
            pCadVP = {p1, p2}
            UpdateTransform()
        End Sub

        Public Sub SetViewPortScreen(ByVal p1 As PointF, ByVal p2 As PointF)
            pScrVP = {p1, p2}
            UpdateTransform()
        End Sub

        Private Sub UpdateTransform()
            Dim cadW As Double = System.Math.Abs(pCadVP(1).X - pCadVP(0).X)
            Dim cadH As Double = System.Math.Abs(pCadVP(1).Y - pCadVP(0).Y)
            Dim scrW As Double = System.Math.Abs(pScrVP(1).X - pScrVP(0).X)
            Dim scrH As Double = System.Math.Abs(pScrVP(1).Y - pScrVP(0).Y)
            If cadW = 0 AndAlso cadH = 0 Then
                pScale = 1
            ElseIf cadW = 0 OrElse cadH = 0 Then
                pScale = If(cadW = 0, scrH / cadH, scrW / cadW)
            Else
                pScale = System.Math.Min(scrW / cadW, scrH / cadH)
            End If
            If pScale = 0 Then pScale = 1
            pCadCenter = New TORTERIOPoint((pCadVP(0).X + pCadVP(1).X) / 2, (pCadVP(0).Y + pCadVP(1).Y) / 2)
            pScrCenter = New PointF((pScrVP(0).X + pScrVP(1).X) / 2, (pScrVP(0).Y + pScrVP(1).Y) / 2)
        End Sub

        Public Function TransformPoint(ByVal pt As TORTERIOPoint, Optional ByVal mtrx As Matrix3 = Nothing) As PointF
            If mtrx IsNot Nothing Then pt = mtrx.ConvertPoint(pt)
            Return New PointF(CSng(pScrCenter.X + (pt.X - pCadCenter.X) * pScale), CSng(pScrCenter.Y - (pt.Y - pCadCenter.Y) * pScale))
        End Function

        Public Function TransformPoints(ByVal pts As TORTERIOPoint()) As PointF()
            If pts Is Nothing Then Return Nothing
            Return pts.Select(Function(p) TransformPoint(p)).ToArray()
        End Function

        Public Function TransformPointCAD(ByVal pt As PointF) As TORTERIOPoint
            Return New TORTERIOPoint(pCadCenter.X + (pt.X - pScrCenter.X) / pScale, pCadCenter.Y - (pt.Y - pScrCenter.Y) / pScale, 0)
        End Function

        Public Function TransformPointCAD(ByVal pt As TORTERIOPoint) As TORTERIOPoint
            Return TransformPointCAD(pt.ToPointF)
        End Function

        Public Function TransformPointsCAD(ByVal pts As PointF()) As TORTERIOPoint()
            If pts Is Nothing Then Return Nothing
            Return pts.Select(Function(p) TransformPointCAD(p)).ToArray()
        End Function

        ''' <summary>A CAD length in screen pixels.</summary>
        Public Function TransformDist2d(ByVal dist As Double) As Double
            Return dist * pScale
        End Function

        ''' <summary>The screen distance p1→p2 in CAD units per axis (sign of the screen delta).</summary>
        Public Function TransformDist2d(ByVal p1 As PointF, ByVal p2 As PointF) As PointF
            Return New PointF(CSng((p2.X - p1.X) / pScale), CSng((p2.Y - p1.Y) / pScale))
        End Function
#End Region

#Region "Drawing"
        ''' <summary>
        ''' Draws the graph objects (when drawObjects) in layer draw order, higher DrawOrder first,
        ''' skipping frozen layers and, when printing, unprintable ones; then the grip and snap points
        ''' (when drawGripPoints).
        ''' </summary>
        Public Sub Draw(ByVal g As Graphics, ByVal drawObjects As Boolean, ByVal drawGripPoints As Boolean)
            Graph = g
            Dim orgTransform As Drawing2D.Matrix = Nothing
            If Rotation <> 0 Then
                orgTransform = g.Transform
                Dim rot As Drawing2D.Matrix = g.Transform
                rot.RotateAt(-CSng(Rotation * 180 / System.Math.PI), pScrCenter)
                g.Transform = rot
            End If
            If drawObjects Then
                If Not GraphObjects.Sorted Then
                    pDrawOrder = GraphObjects.ToArray().OfType(Of ISHGBase).
                        OrderByDescending(Function(o) If(o.Layer Is Nothing, CShort(100), o.Layer.DrawOrder)).ToArray()
                    GraphObjects.Sorted = True
                End If
                For Each obj As ISHGBase In pDrawOrder
                    Dim l As TORTERIOLayer = obj.Layer
                    If l IsNot Nothing AndAlso (l.Frozen OrElse (IsPrinting AndAlso Not l.PrintAble)) Then Continue For
                    obj.Draw(g)
                Next
            End If
            If drawGripPoints Then
                For Each gp As ISHGGripPoint In GripPoints
                    gp.Draw(g)
                Next
                For Each sp As ISHGSnapPoint In SnapPoints
                    sp.Draw(g)
                Next
            End If
            If orgTransform IsNot Nothing Then g.Transform = orgTransform
        End Sub
#End Region

#Region "Objects, selection, snapping"
        Private Function Register(Of T As ISHGBase)(ByVal obj As T) As T
            obj.Document = Me
            Dim layer As TORTERIOLayer = If(LayerManager.CurrentLayer, LayerManager.StdLayer)
            If layer IsNot Nothing Then obj.LayerName = layer.Name
            GraphObjects.Add(obj, obj.Name)
            NotifySubscribers(RectangleF.Empty, New RequestRedrawEventArgs("Add " & obj.Name))
            Return obj
        End Function

        Public Function AddLine(ByVal name As String, ByVal p1 As TORTERIOPoint, ByVal p2 As TORTERIOPoint) As ISHGLinie
            Return Register(New ISHGLinie(name, p1, p2))
        End Function

        Public Function AddPolyLine(ByVal name As String, ByVal points As TORTERIOPoint()) As ISHGPolyLine
            Return Register(New ISHGPolyLine(name, points))
        End Function

        Public Function AddCircle(ByVal name As String, ByVal center As TORTERIOPoint, ByVal radius As Double) As ISHGCircle
            Return Register(New ISHGCircle(name, center, radius))
        End Function

        Public Function AddArc(ByVal name As String, ByVal center As TORTERIOPoint, ByVal startAngle As Double, ByVal sweepAngle As Double, ByVal radius As Double) As ISHGArc
            Return Register(New ISHGArc(name, center, startAngle, sweepAngle, radius))
        End Function

        Public Function AddEllipse(ByVal name As String, ByVal center As TORTERIOPoint, ByVal topLeft As TORTERIOPoint, ByVal bottomRight As TORTERIOPoint) As ISHGEllipse
            Return Register(New ISHGEllipse(name, center, topLeft, bottomRight))
        End Function

        Public Function AddEllipticalArc(ByVal name As String, ByVal center As TORTERIOPoint, ByVal topLeft As TORTERIOPoint, ByVal bottomRight As TORTERIOPoint, ByVal startAngle As Double, ByVal sweepAngle As Double) As ISHGEllipticalArc
            Return Register(New ISHGEllipticalArc(name, center, topLeft, bottomRight, startAngle, sweepAngle))
        End Function

        Public Function AddText(ByVal name As String, ByVal point As TORTERIOPoint, ByVal text As String) As ISHGText
            Return Register(New ISHGText(name, point, text))
        End Function

        Public Function AddSingleText(ByVal name As String, ByVal point As TORTERIOPoint, ByVal text As String) As ISHGSingleText
            Return Register(New ISHGSingleText(name, point, text))
        End Function

        Public Function AddIcon(ByVal name As String, ByVal point As TORTERIOPoint, ByVal icon As Icon) As ISHGIcon
            Return Register(New ISHGIcon(name, point, icon))
        End Function

        Public Function AddIcon(ByVal name As String, ByVal point As TORTERIOPoint, ByVal image As Image) As ISHGIcon
            Return Register(New ISHGIcon(name, point, image))
        End Function

        Public Function AddScriptIcon(ByVal name As String, ByVal point As TORTERIOPoint, ByVal scriptName As String) As ISHGScriptIcon
            Return Register(New ISHGScriptIcon(name, point, scriptName))
        End Function

        Public Function AddGroupInstance(ByVal name As String, ByVal blockName As String, ByVal point As TORTERIOPoint) As ISHGGroupInstance
            Return Register(New ISHGGroupInstance(name, blockName, point))
        End Function

        Public Function AddHatch(ByVal name As String, ByVal blockName As String) As ISHGHatch
            Return Register(New ISHGHatch(name, blockName))
        End Function

        Public Function AddView(ByVal name As String, ByVal screenView As Rectangle, ByVal cadView As TORTERIORectangle) As TORTERIOView
            Dim view As New TORTERIOView(screenView)
            If name <> "" Then view.Name = name
            view.MetaView = cadView
            Return Register(view)
        End Function

        ''' <summary>A block definition; it is kept in GeomGroupDefinitions, not drawn itself.</summary>
        Public Function AddGroupDefiniton(ByVal name As String) As ISHGGroupDefinition
            Dim def As New ISHGGroupDefinition(name)
            def.Document = Me
            GeomGroupDefinitions.Add(def, def.Name)
            Return def
        End Function

        Public Sub RemoveGraphObject(ByVal obj As ISHGBase)
            If SelectedObjects.ContainsKey(obj.Name) Then obj.DeselectMe()
            SelectedObjects.Remove(obj.Name)
            If obj.Layer IsNot Nothing Then obj.Layer.RemoveGraphObj(obj)
            GraphObjects.Remove(obj.Name)
            NotifySubscribers(RectangleF.Empty, New RequestRedrawEventArgs("Remove " & obj.Name))
        End Sub

        ''' <summary>
        ''' Registers obj as selected. Without multiSelect every other selected object is deselected
        ''' first.
        ''' </summary>
        Public Sub Add2SelectedObject(ByVal obj As ISHGBase, Optional ByVal notify As Boolean = True, Optional ByVal multiSelect As Boolean = False)
            If Not multiSelect Then
                For Each other As ISHGBase In SelectedObjects
                    If other IsNot obj Then
                        other.DeselectMe()
                        SelectedObjects.Remove(other.Name)
                    End If
                Next
            End If
            If Not SelectedObjects.ContainsKey(obj.Name) Then SelectedObjects.Add(obj, obj.Name)
            If notify Then NotifySelectionChangedSubscribers()
        End Sub

        Public Sub RemoveSelectedObject(ByVal obj As ISHGBase, Optional ByVal notify As Boolean = True)
            SelectedObjects.Remove(obj.Name)
            If notify Then NotifySelectionChangedSubscribers()
        End Sub

        ''' <summary>The snap point with the smallest distance, or Nothing when none was offered.</summary>
        Public Function GetNearestSnapPoint() As ISHGSnapPoint
            Return SnapPoints.OrderBy(Function(s) s.Distance).FirstOrDefault()
        End Function
#End Region

#Region "Notifications"
        ''' <summary>Asks the views to redraw area (empty: everything), unless DropNotifySubscribers.</summary>
        Public Sub NotifySubscribers(Optional ByVal area As RectangleF = Nothing, Optional ByVal e As RequestRedrawEventArgs = Nothing)
            If DropNotifySubscribers Then Return
            RaiseEvent RedrawRequested(Me, area, e)
        End Sub

        Public Sub NotifySelectionChangedSubscribers()
            If DropNotifySubscribers Then Return
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub
#End Region

#Region "IObjectSyncInfo"
        Public Property AEComment As String Implements IObjectSyncInfo.AEComment
        Public Property AEComputer As String Implements IObjectSyncInfo.AEComputer
        Public Property AEDateTime As String Implements IObjectSyncInfo.AEDateTime
        Public Property AEUser As String Implements IObjectSyncInfo.AEUser
        Public Property CreateComputer As String Implements IObjectSyncInfo.CreateComputer
        Public Property CreateDateTime As String Implements IObjectSyncInfo.CreateDateTime
        Public Property CreateUser As String Implements IObjectSyncInfo.CreateUser

        Public Sub SetAEInfo() Implements IObjectSyncInfo.SetAEInfo
            If _AESuspended Then Return
            AEDateTime = Format(Now, "yyyyMMddHHmmss")
            AEUser = My.User.Name
            AEComputer = My.Computer.Name
        End Sub

        Public Sub SetCreateInfo() Implements IObjectSyncInfo.SetCreateInfo
            CreateDateTime = Format(Now, "yyyyMMddHHmmss")
            CreateUser = My.User.Name
            CreateComputer = My.Computer.Name
            SetAEInfo()
        End Sub

        Public Sub SetAEComment(ByVal Comment As String) Implements IObjectSyncInfo.SetAEComment
            AEComment = Comment
        End Sub

        Public Sub SuspendAE() Implements IObjectSyncInfo.SuspendAE
            _AESuspended = True
        End Sub

        Public Sub ResumeAE() Implements IObjectSyncInfo.ResumeAE
            _AESuspended = False
        End Sub
#End Region
    End Class

    ''' <summary>Why a redraw is requested.</summary>
    Public Class RequestRedrawEventArgs
        Inherits EventArgs

        Public ReadOnly Property Reason As String

        Public Sub New(ByVal reason As String)
            Me.Reason = reason
        End Sub
    End Class

    ''' <summary>
    ''' Pens and brushes for graph objects: an object with its own colour (ColorInt &lt;&gt; 0) uses it
    ''' with its Alpha (or the layer's); otherwise the layer's pens and brushes, the solid ones while
    ''' the object is selected.
    ''' </summary>
    Public Class TORTERIOBrushManager
        Public Function GetPenForElement(ByVal element As ISHGBase) As Pen
            Dim layer As TORTERIOLayer = element.Layer
            If element.ColorInt = 0 AndAlso layer IsNot Nothing Then
                Return If(element.Selected AndAlso layer.OutLineFullAlpha, layer.PenSolid, layer.PenAlpha)
            End If
            Return New Pen(ElementColor(element, layer), element.LineWidth)
        End Function

        Public Function GetBrushForElement(ByVal element As ISHGBase) As Brush
            Dim layer As TORTERIOLayer = element.Layer
            If element.ColorInt = 0 AndAlso layer IsNot Nothing Then
                Return If(element.Selected, layer.BrushSolid, layer.BrushAlpha)
            End If
            Return New SolidBrush(ElementColor(element, layer))
        End Function

        Private Function ElementColor(ByVal element As ISHGBase, ByVal layer As TORTERIOLayer) As Color
            Dim baseColor As Color = If(element.ColorInt <> 0, element.Color, Color.Black)
            Dim alpha As Integer = If(element.Alpha >= 0, element.Alpha, If(layer Is Nothing, 255, CInt(layer.Alpha)))
            Return Color.FromArgb(System.Math.Min(alpha, 255), baseColor)
        End Function
    End Class
End Namespace
