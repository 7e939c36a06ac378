' Shows a metafile image of a CAD region inside a screen rectangle on a parent document, and draws
' a second model document over it within the same clip. MetaView gives the CAD extent the image
' covers, and VP gives the CAD point whose image pixel is shifted to the graphics origin. Draw
' must run before the overlay is drawn, because it rebuilds m_cadsvp, the CAD window under the
' frame, which DrawModelDocument then uses. Panning is stateful: MouseDown or MouseClick records
' the screen anchor and the current VP, and each left-button MouseMove recomputes VP from that
' snapshot. Serialization copies fields by name through reflection.
Imports System.Runtime.Serialization
Imports TORTERIO.BeldeTo.Math
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TypeConverters

Namespace TORTERIOGraphObjects
    Public Class TORTERIOView
        Inherits ISHGBase
        Implements ISerializable, IDeserializationCallback


        ''' <summary>
        ''' Must be set before Draw or VP_PX is used, since both read its Width and Height.
        ''' </summary>
        Private pMetaImg As Imaging.Metafile
        Private pScreenView As System.Drawing.Rectangle
        Private pMetaView As TORTERIORectangle
        ''' <summary>
        ''' Seeded by the MetaView setter, then replaced on every Draw with the CAD window that lies
        ''' behind the screen frame.
        ''' </summary>
        Private m_cadsvp As TORTERIORectangle 'view port in cad after postwork   
        ''' <summary>
        ''' CAD point that Draw maps to image pixels to find how far the image is shifted.
        ''' </summary>
        Private m_vp As TORTERIOPoint = New TORTERIOPoint() 'new revbasepoint in WCS
        ''' <summary>
        ''' Snapshot of VP taken when the mouse is pressed; MouseMove offsets from it, so repeated
        ''' moves do not accumulate error.
        ''' </summary>
        Private m_oldvp As TORTERIOPoint
        Private m_mtsvp As Drawing.Rectangle
        ''' <summary>
        ''' Multiplies the drawn image size. ZoomIn multiplies it by 0.9, so two calls give 0.81 and
        ''' the image is drawn smaller.
        ''' </summary>
        Private pZoom As Double = 1
        ''' <summary>
        ''' Only stored here and carried over by Copy.
        ''' </summary>
        Private pDWFScale As Double = 1

        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return BeldeTo.GraphObjectType.View
            End Get
        End Property

        Public Property MeataImg As Imaging.Metafile
            Get
                Return pMetaImg
            End Get
            Set(value As Imaging.Metafile)
                pMetaImg = value
            End Set
        End Property

        <System.ComponentModel.TypeConverter(GetType(TORTERIORectangleConverter))>
        Public Property MetaView As TORTERIORectangle
            Get
                Return pMetaView
            End Get
            Set(value As TORTERIORectangle)
                pMetaView = value
                ' Resetting m_cadsvp gives DrawModelDocument a window even before the first Draw
                ' recomputes it.
                m_cadsvp = value
            End Set
        End Property

        Public Property MetaScreenView As Drawing.Rectangle
            Get
                Return m_mtsvp
            End Get
            Set(value As Drawing.Rectangle)
                m_mtsvp = value
            End Set
        End Property

        Public Property ScreenView As Drawing.Rectangle
            Get
                Return pScreenView
            End Get
            Set(value As Drawing.Rectangle)
                pScreenView = value
            End Set
        End Property

        Public ReadOnly Property ParentCADRect As TORTERIORectangle
            Get
                ' The frame's bottom-left corner is passed first, matching the pairing of screen
                ' Bottom with the CAD Location corner in SelectMe and DrawModelDocument.
                If Document IsNot Nothing Then
                    Dim temp1 = Document.TransformPointCAD(New PointF(pScreenView.Left, pScreenView.Bottom))
                    Dim temp2 = Document.TransformPointCAD(New PointF(pScreenView.Right, pScreenView.Top))
                    Return New TORTERIORectangle(temp1.X, temp1.Y, temp2.X, temp2.Y)
                Else
                    ' A view with no parent document reports an empty rectangle instead of
                    ' failing.
                    Return New TORTERIORectangle(0, 0, 0, 0)
                End If
            End Get
        End Property

        <System.ComponentModel.TypeConverter(GetType(TORTERIOPointConverter))>
        Public Property VP As TORTERIOPoint
            Get
                Return m_vp
            End Get
            Set(value As TORTERIOPoint)
                m_vp = value
            End Set
        End Property

        Public ReadOnly Property VP_PX As PointF
            Get
                ' MetaView's Location corner maps to the image's bottom-left pixel (0, Height) and
                ' LocationTop to the top-right (Width, 0), so CAD Y runs up while pixel Y runs
                ' down.
                Dim trm As New TransformMatrix(pMetaView.Location, pMetaView.LocationTop, New PointF(0, pMetaImg.Height), New PointF(pMetaImg.Width, 0))
                Return trm.TransformPoint(m_vp)
            End Get
        End Property

        Private pModelDoc As TORTERIODocuments.ISHGDocument

        Public Property ModelDoc As TORTERIODocuments.ISHGDocument
            Get
                Return pModelDoc
            End Get
            Set(value As TORTERIODocuments.ISHGDocument)
                pModelDoc = value
            End Set
        End Property
        Private pCenterCad As TORTERIOPoint

        Private pPanPoint As TORTERIOPoint
        Private pPanPointS As PointF
        Private pOldCadView As TORTERIORectangle

        Private pOpened As Boolean

        Public Property Opened As Boolean
            Get
                Return pOpened
            End Get
            Set(value As Boolean)
                pOpened = value
            End Set
        End Property

        Public Property ZoomX As Double
            Get
                Return pZoom
            End Get
            Set(value As Double)
                pZoom = value
            End Set
        End Property

        Public Property DWFScale As Double
            Get
                Return pDWFScale
            End Get
            Set(value As Double)
                pDWFScale = value
            End Set
        End Property

        Public Overrides Sub Draw(g As Graphics)
            ' The caller's clip is saved so it can be restored after drawing inside the frame.
            Dim svp_old As Drawing.Region = g.Clip

            ' An opened view is outlined with a 3-pixel pen, and other views with the thin stock
            ' pen.
            If pOpened Then
                Dim pn As Pen = New Pen(Color.Black, 3)
                g.DrawRectangle(pn, pScreenView)
            Else
                g.DrawRectangle(Pens.Black, pScreenView)
            End If

            ' Limits both the image and the model overlay to the frame.
            g.SetClip(pScreenView)
            Dim trm As New TransformMatrix(pMetaView.Location, pMetaView.LocationTop, New PointF(0, pMetaImg.Height), New PointF(pMetaImg.Width, 0))
            Dim mp As PointF = trm.TransformPoint(m_vp)
            ' The image is scaled by pZoom, and so is the CAD mapping below; the offset -mp is
            ' not.
            g.DrawImage(pMetaImg, -mp.X, -mp.Y, CSng(pMetaImg.Width * pZoom), CSng(pMetaImg.Height * pZoom))

            ' Maps MetaView onto the image as it was just drawn, offset by -mp. Its inverse turns
            ' the frame's screen corners back into the CAD window the overlay must show.
            Dim trmCAD As New TransformMatrix(pMetaView.Location, pMetaView.LocationTop, New PointF(-mp.X, CSng(-mp.Y + pMetaImg.Height * pZoom)), New PointF(CSng(-mp.X + pMetaImg.Width * pZoom), -mp.Y))
            ' The frame's top-left and bottom-right screen corners become the two CAD corners of
            ' m_cadsvp.
            Dim scv1 = trmCAD.TransformPointCAD(New PointF(pScreenView.Left, pScreenView.Top))
            Dim scv2 = trmCAD.TransformPointCAD(New PointF(pScreenView.Right, pScreenView.Bottom))

            ' Rebuilt on every Draw, after panning or zooming, just before DrawModelDocument reads
            ' it, so the overlay matches the image currently shown.
            m_cadsvp = New TORTERIORectangle(scv1.X, scv1.Y, scv2.X, scv2.Y)
            Debug.Print(scv1.X - scv2.X & "  ##  " & scv1.Y - scv2.Y)
            DrawModelDocument(g)
            ' The restored clip is the union of the saved region and the frame clip.
            g.SetClip(svp_old, Drawing2D.CombineMode.Union)

        End Sub

        Private Sub DrawModelDocument(g As Graphics)
            ' With no model document, only the image and frame are drawn.
            If pModelDoc Is Nothing Then Exit Sub

            ' The model document's viewports, buffering flag and Graphics are saved here and
            ' restored after drawing, so its own display is left as it was.
            Dim oldCADvp() As TORTERIOPoint = pModelDoc.GetViewPortCad()
            Dim oldscrvp As PointF() = pModelDoc.GetViewPortScreen()
            Dim OldBufferedDrawing = pModelDoc.UseBuffer
            Dim OldGraph = pModelDoc.Graph

            ' Screen bottom-left and top-right pair with m_cadsvp's Location and LocationTop, so
            ' the CAD window fills the frame.
            pModelDoc.SetViewPortScreen(New System.Drawing.PointF(pScreenView.Left, pScreenView.Bottom) _
                                        , New System.Drawing.PointF(pScreenView.Right, pScreenView.Top))

            pModelDoc.SetViewPortCAD(m_cadsvp.Location, m_cadsvp.LocationTop)

            ' Buffering is turned off and the shared Graphics is handed over so the model paints
            ' directly into the current clipped surface.
            pModelDoc.UseBuffer = False
            pModelDoc.Graph = g

            pModelDoc.Draw(g, True, False)

            pModelDoc.SetViewPortCAD(oldCADvp(0), oldCADvp(1))
            pModelDoc.SetViewPortScreen(oldscrvp(0), oldscrvp(1))

            pModelDoc.UseBuffer = OldBufferedDrawing
            pModelDoc.Graph = OldGraph
        End Sub

        Private Sub UpdateViews()
            Dim trm As New TransformMatrix(pMetaView.Location, pMetaView.LocationTop, New PointF(0, 0), New PointF(pMetaImg.Width, pMetaImg.Height))
            Dim trmrev = trm

            Dim svp1 As PointF = trmrev.TransformPoint(New TORTERIOPoint(m_cadsvp.Left, m_cadsvp.Top))
            Dim svp2 As PointF = trmrev.TransformPoint(New TORTERIOPoint(m_cadsvp.Right, m_cadsvp.Bottom))

            Dim mtsvp As Rectangle = New Rectangle(svp1.X, svp1.Y, svp2.X - svp1.X, svp2.Y - svp1.Y)
        End Sub

        Private Sub MetaCenterPoint(ByRef CADPoint As TORTERIOPoint, ByRef SPoint As Point)
            SPoint = New Point(pMetaImg.Width / 2, pMetaImg.Height / 2)
            CADPoint = New TORTERIOPoint(pMetaView.Width / 2, pMetaView.Heigth / 2)
        End Sub

        Public Sub ZoomIn()
            pZoom *= 0.9
            Document.NotifySubscribers()
        End Sub

        ''' <summary>
        ''' Multiplies by 1.1. Subscribers are notified so the parent redraws with the new size.
        ''' </summary>
        Public Sub ZoomOut()
            pZoom *= 1.1
            Document.NotifySubscribers()
        End Sub

        ''' <summary>
        ''' Example: with an anchor at screen (100,100) and the cursor at (90,100), dx is 10 pixels.
        ''' That is converted to a CAD distance and added to the saved VP X, so dragging left moves
        ''' the image left. Y is subtracted where X is added.
        ''' </summary>
        Public Sub MouseMove(Point As TORTERIOPoint, e As System.Windows.Forms.MouseEventArgs)

            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim Pointd = Document.TransformPoint(Point)
                Dim trmrev As TransformMatrix = New TransformMatrix(pMetaView.Location, pMetaView.LocationTop, New PointF(0, pMetaImg.Height), New PointF(pMetaImg.Width, 0))
                Dim dx As Double = pPanPointS.X - Pointd.X
                Dim dy As Double = pPanPointS.Y - Pointd.Y

                dx = trmrev.TransformDist2d(New PointF(0, 0), New PointF(dx, 0)).X
                dy = trmrev.TransformDist2d(New PointF(0, 0), New PointF(0, dy)).Y

                ' VP is always rebuilt from m_oldvp, so MouseDown or MouseClick must have run
                ' first.
                m_vp = New TORTERIOPoint(m_oldvp.X + dx, m_oldvp.Y - dy)
                Document.NotifySubscribers()
            End If

        End Sub

        Public Sub MouseClick(Point As TORTERIOPoint, e As System.Windows.Forms.MouseEventArgs)
            ' Records the pan anchor in screen coordinates together with the VP it starts from.
            pPanPointS = Document.TransformPoint(Point)
            m_oldvp = m_vp
        End Sub
        Public Sub MouseDown(Point As TORTERIOPoint, e As System.Windows.Forms.MouseEventArgs)
            pPanPointS = Document.TransformPoint(Point)
            m_oldvp = m_vp
        End Sub

        Public Overrides Function PointInObject(Point As TORTERIOPoint) As Boolean
            ' The point is compared directly against the screen frame; strict comparisons exclude
            ' points lying exactly on the border.
            Dim Svp = Point.ToPointF()

            If Svp.X > pScreenView.Left AndAlso Svp.X < pScreenView.Right AndAlso Svp.Y > pScreenView.Top AndAlso Svp.Y < pScreenView.Bottom Then
                Return True
            End If

            Return False
        End Function

        Public Overrides Function PointOnObject(Point As TORTERIOPoint) As Integer
            ' Reports no grip hit for any point.
            Return -1
        End Function

        Public Overrides Function AreaIntersects(area() As TORTERIOPoint) As Boolean

        End Function

        Public Overrides Function GetBounds() As RectangleF

        End Function

        Public Overrides Sub RemoveChild(Child As ISHGBase)
            'Nothing to do here
        End Sub

        Public Overrides Sub AddChild(Child As ISHGBase)
            'Nothing to do here
        End Sub

        Public Overrides Sub UpdateChilds()
            ' Nothing to do
        End Sub

        Public Overrides Sub DeselectMe()
            ' Nothing is the default Rectangle here, so a view never given a frame has no grips to
            ' remove.
            If pScreenView = Nothing Then Return

            If Document.GripPoints Is Nothing Then Return

            ' The keys match the four grips created in SelectMe: the object name, "GPP_", and an
            ' index from 0 to 3.
            Document.GripPoints.Remove(Name & "GPP_" & 0)
            Document.GripPoints.Remove(Name & "GPP_" & 1)
            Document.GripPoints.Remove(Name & "GPP_" & 2)
            Document.GripPoints.Remove(Name & "GPP_" & 3)

            Document.SelectedObjects.Remove(Name)
            pSelected = False
            ' Deselecting also closes the view, which returns Draw to the thin border.
            pOpened = False
            Document.NotifySelectionChangedSubscribers()
        End Sub

        Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)

            If pScreenView = Nothing Then Return

            ' Indices 0 to 3 are the frame's bottom-left, bottom-right, top-right and top-left
            ' corners. Only missing keys are created, so selecting again adds no duplicates.
            For i = 0 To 3
                If Document.GripPoints.Item(Name & "GPP_" & i) Is Nothing Then
                    Dim gp As New TORTERIOPoint
                    Dim gpCAD1 As New TORTERIOPoint
                    Dim pvcad1 = Document.TransformPointCAD(New PointF(pScreenView.X, pScreenView.Y + pScreenView.Height))
                    Dim pvcad2 = Document.TransformPointCAD(New PointF(pScreenView.X + pScreenView.Width, pScreenView.Y))
                    Dim pvcad As New TORTERIORectangle(pvcad1.X, pvcad1.Y, pvcad2.X, pvcad2.Y)

                    Select Case i
                        Case 0
                            gp = New TORTERIOPoint(pScreenView.Left, pScreenView.Bottom)
                            gpCAD1 = pvcad.Location

                        Case 1
                            gp = New TORTERIOPoint(pScreenView.Right, pScreenView.Bottom)
                            gpCAD1 = New TORTERIOPoint(pvcad.Right, pvcad.Bottom)
                        Case 2
                            gp = New TORTERIOPoint(pScreenView.Right, pScreenView.Top)
                            gpCAD1 = pvcad.LocationTop
                        Case 3
                            gp = New TORTERIOPoint(pScreenView.Left, pScreenView.Top)
                            gpCAD1 = New TORTERIOPoint(pvcad.Left, pvcad.Top)
                    End Select

                    ' Fixed-screen grips sit on the screen corners. Otherwise, each grip sits on
                    ' the matching corner of the frame mapped into CAD through the parent
                    ' document.
                    If pFixedScreen Then
                        Dim gripPt = New ISHGGripPoint(gp, Document, i, Me, pIsReadonly)
                        gripPt.Tag = Me
                        Document.GripPoints.Add(gripPt, Name & "GPP_" & i)
                        CType(pDocument.GripPoints.Item(Name & "GPP_" & i), ISHGGripPoint).FixedScreen = pFixedScreen
                    Else
                        Dim gripPt = New ISHGGripPoint(gpCAD1, Document, i, Me, pIsReadonly)
                        gripPt.Tag = Me
                        Document.GripPoints.Add(gripPt, Name & "GPP_" & i)
                    End If
                End If
            Next
            pSelected = True
            Document.NotifySelectionChangedSubscribers()

        End Sub

        Public Overrides Sub MoveDelta(Point As TORTERIOPoint)
            ' The delta is stored for the base class and a redraw is requested; MoveEnd clears it.
            pMoveDelta = Point
            Document.NotifySubscribers()
        End Sub

        Public Overrides Sub MoveEnd()
            pMoveDelta = Nothing

        End Sub

        Public Overrides Sub RotateDelta(radDegree As Double)
        End Sub

        Public Overrides Sub RotateEnd(abort As Boolean)
        End Sub

        Public Sub New()
            MyBase.New("", "VIEW")
        End Sub

        Public Sub New(ScreenView As System.Drawing.Rectangle)
            MyBase.New("", "VIEW")
            pScreenView = ScreenView
        End Sub

        ''' <summary>
        ''' Each field found by reflection is read by its own name. A field that is missing or fails
        ''' to convert is only traced and keeps its initializer value, such as pZoom = 1. GetFields
        ''' on this type does not return private fields declared in base classes.
        ''' </summary>
        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Dim myType = Me.GetType()
            Dim myFields = myType.GetFields(Reflection.BindingFlags.Public + Reflection.BindingFlags.NonPublic + Reflection.BindingFlags.Instance)

            For i As Integer = 0 To myFields.Length - 1 Step 1
                Try
                    Dim fieldValue As Object = info.GetValue(myFields(i).Name, myFields(i).FieldType)
                    myFields(i).SetValue(Me, fieldValue)
                Catch ex As Exception
                    Trace.WriteLine(Reflection.MethodBase.GetCurrentMethod().Name & " " & ex.ToString)
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Writes each reflected field under its own name, the same names the deserialization
        ''' constructor reads back.
        ''' </summary>
        Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            Dim myType = Me.GetType()
            Dim myFields = myType.GetFields(Reflection.BindingFlags.Public + Reflection.BindingFlags.NonPublic + Reflection.BindingFlags.Instance)

            For i As Integer = 0 To myFields.Length - 1 Step 1
                Dim fieldValue As Object = myFields(i).GetValue(Me)
                info.AddValue(myFields(i).Name, fieldValue)
            Next
        End Sub

        Public Overridable Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
            'Empty
        End Sub

        Public Overrides Function Copy() As Object
            ' The new view is registered with the parent document under a derived name, with the
            ' same frame and CAD rectangle, before the remaining state is assigned.
            Dim newObj = Document.AddView(CopyName(Name, 0), ScreenView, ParentCADRect)
            newObj.MeataImg = MeataImg
            ' The MetaView setter also resets the copy's m_cadsvp.
            newObj.MetaView = MetaView
            newObj.MetaScreenView = MetaScreenView
            newObj.VP = VP
            newObj.ModelDoc = ModelDoc
            newObj.Opened = Opened
            newObj.ZoomX = ZoomX
            newObj.DWFScale = DWFScale
            CopyBase(newObj)

            Return newObj
        End Function

    End Class
End Namespace
