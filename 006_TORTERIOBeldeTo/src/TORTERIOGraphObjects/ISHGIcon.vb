' Places an icon or a raster/metafile image at a point, so that it can be drawn, hit-tested,
' selected, moved, copied and serialized like the other graph objects. Draw, PointInObject and
' GetBounds each work out a size from the same fields. An icon takes priority over the image, and
' pScaled swaps the source size for pWidth/pHeight times |pScale|. Draw and PointInObject share
' CorrectBasePointAlign to turn the anchor into a top-left corner. A drag is MoveDelta, which
' stores a preview offset that Draw adds, followed by MoveEnd, which commits that offset to X/Y.
' Serialization runs through base-class helpers whose callbacks store pBasePointAlign as an
' Integer and turn it back into ContentAlignment on load.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOGeometrics
Imports Sg2d = TORTERIO.BeldeTo
Imports System.Reflection
Imports System.Runtime.Serialization

Namespace TORTERIOGraphObjects

    <Serializable()> _
    Public Class ISHGIcon
        Inherits ISHGBase
        Implements ISerializable, IDeserializationCallback

#Region "Variablen"
        ''' <summary>
        ''' ARGB values that Draw treats as "no keying colour": a transparent colour equal to either
        ''' of them never triggers MakeTransparent.
        ''' </summary>
        Private Shared ReadOnly COLOR_TRANS As Integer = Drawing.Color.Transparent.ToArgb
        Private Shared ReadOnly COLOR_BLACK As Integer = Drawing.Color.Black.ToArgb
        ''' <summary>
        ''' Whenever both are set, the icon wins over the image in Draw, PointInObject, GetBounds
        ''' and Copy.
        ''' </summary>
        Private pIcon As System.Drawing.Icon
        Private pImage As System.Drawing.Image
        ''' <summary>
        ''' When this is non-empty and a layer is attached, Image reads the picture from the layer,
        ''' and pImage is then ignored for drawing.
        ''' </summary>
        Private pImageName As String
        ''' <summary>
        ''' Width and height are in document units and are only used when pScaled is True,
        ''' multiplied by the absolute value of pScale, so a negative scale does not mirror the
        ''' picture.
        ''' </summary>
        Private pWidth As Double
        Private pHeight As Double
        Private pScale As Double = 1.0
        Private pScaled As Boolean = False
        ''' <summary>
        ''' Anchor position that CorrectBasePointAlign applies. The default value 0 matches no
        ''' ContentAlignment member, so it behaves like TopLeft.
        ''' </summary>
        Private pBasePointAlign As Drawing.ContentAlignment
        ''' <summary>
        ''' Stored as an ARGB Integer so that the field serializes as a plain number; the
        ''' TransparentColor property converts it in both directions.
        ''' </summary>
        Private pTransparentColor As Integer = Drawing.Color.Transparent.ToArgb
        ''' <summary>
        ''' Set only by the Image setter and cleared by the Icon setter. When True, pixel sizes are
        ''' divided by the image resolution.
        ''' </summary>
        Private pIsMetaFile As Boolean = False
        ''' <summary>
        ''' Offsets are added after alignment; CorrectBasePointAlign reads them as document
        ''' distances when scaled and as raw pixels when unscaled.
        ''' </summary>
        Private pOffsetX As Double = 0
        Private pOffsetY As Double = 0
        ''' <summary>
        ''' When a non-identity Matrix is present, Draw transforms this point instead of the
        ''' object's own X/Y.
        ''' </summary>
        Private pBasePoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint 'new point for the possibility to attach to points
        ''' <summary>
        ''' Set by Draw when it keys a bitmap and cleared whenever TransparentColor changes; it is
        ''' excluded from serialization.
        ''' </summary>
        <NonSerialized()> Private pMadeTransparent As Boolean = False
        <NonSerialized()> Private Shared m_TypeFieldInfo As Dictionary(Of String, FieldInfo)
#End Region

#Region "Properties"
        <System.ComponentModel.DisplayName("Icon")> _
        <System.ComponentModel.Category("Symbolinfo")> _
        Public Property Icon() As System.Drawing.Icon
            Get
                Return pIcon
            End Get
            Set(ByVal Value As System.Drawing.Icon)
                SetAEInfo()
                pIcon = Value
                ' Assigning an icon clears the metafile flag, so the resolution correction is
                ' never applied to icons.
                pIsMetaFile = False
            End Set
        End Property

        <System.ComponentModel.DisplayName("Bild")> _
        <System.ComponentModel.Category("Symbolinfo")> _
        Public Property Image() As System.Drawing.Image
            Get
                ' This is resolved on every read, and Draw reads Image several times per paint. A
                ' named reference image therefore always comes from the layer and not from pImage.
                If pImageName <> String.Empty AndAlso Layer IsNot Nothing Then
                    Return Layer.GetImage(pImageName)
                Else
                    Return pImage
                End If
            End Get
            Set(ByVal Value As System.Drawing.Image)
                SetAEInfo()
                pImage = Value
                ' Only the directly assigned image sets this flag; a picture resolved through
                ' ImageName does not change it.
                pIsMetaFile = TypeOf (Value) Is System.Drawing.Imaging.Metafile
            End Set
        End Property

        <System.ComponentModel.DisplayName("Referenzbildname")> _
        <System.ComponentModel.Category("Symbolinfo")> _
        Public Property ImageName() As String
            Get
                Return pImageName
            End Get
            Set(ByVal Value As String)
                pImageName = Value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Breite (CAD Koordinaten)")> _
        <System.ComponentModel.Category("Geometrie")> _
        Public Property Width() As Double
            Get
                Return pWidth
            End Get
            Set(ByVal value As Double)
                pWidth = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Höhe (CAD Koordinaten)")> _
        <System.ComponentModel.Category("Geometrie")> _
        Public Property Height() As Double
            Get
                Return pHeight
            End Get
            Set(ByVal value As Double)
                pHeight = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Skalierfaktor")> _
        <System.ComponentModel.Category("Geometrie")> _
        Public Property Scale() As Double
            Get
                Return pScale
            End Get
            Set(ByVal value As Double)
                pScale = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Skalieren")> _
        <System.ComponentModel.Category("Geometrie")> _
        Public Property Scaled() As Boolean
            Get
                Return pScaled
            End Get
            Set(ByVal value As Boolean)
                pScaled = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Ausrichtung")> _
        <System.ComponentModel.Category("Geometrie")> _
        Public Property BasePointAlign() As Drawing.ContentAlignment
            Get
                Return pBasePointAlign
            End Get
            Set(ByVal value As Drawing.ContentAlignment)
                pBasePointAlign = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Transparenzfarbe")> _
        <System.ComponentModel.Category("Geometrie")> _
        Public Property TransparentColor() As Drawing.Color
            Get
                Return Drawing.Color.FromArgb(pTransparentColor)
            End Get
            Set(ByVal value As Drawing.Color)
                pTransparentColor = value.ToArgb
                ' Clearing the flag ties it to the current key colour: it becomes True again only
                ' when Draw next keys a bitmap.
                pMadeTransparent = False
            End Set
        End Property

        <System.ComponentModel.DisplayName("Offset X")> _
        <System.ComponentModel.Category("Geometrie")> _
        Public Property OffsetX() As Double
            Get
                Return pOffsetX
            End Get
            Set(ByVal value As Double)
                pOffsetX = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Offset Y")> _
        <System.ComponentModel.Category("Geometrie")> _
        Public Property OffsetY() As Double
            Get
                Return pOffsetY
            End Get
            Set(ByVal value As Double)
                pOffsetY = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Basispunkt")> _
        <System.ComponentModel.Category("Geometrie")> _
        Public Property BasePoint() As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            Get
                Return pBasePoint
            End Get
            Set(ByVal value As TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
                ' Copies the coordinates into X/Y so that position and base point agree. Later
                ' moves change X/Y but leave pBasePoint untouched.
                pBasePoint = value
                X = pBasePoint.X
                Y = pBasePoint.Y
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.Icon
            End Get
        End Property
#End Region

#Region "Draw"
        ''' <summary>
        ''' Draws only on an unfrozen, plotable layer. It finds the screen anchor, rotates the
        ''' Graphics about it, picks the icon or image and its pixel size, aligns the result and
        ''' draws it. Errors are swallowed, and Finally always restores the transform and disposes
        ''' any keyed bitmap copy.
        ''' </summary>
        Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics)
            Dim oldMatrix As Drawing.Drawing2D.Matrix = Nothing
            Dim keyedImage As Drawing.Image = Nothing
            Try
                If Layer.Frozen = False And LayerPlotable = True Then
                    Dim drawPoint As Drawing.PointF

                    ' The object itself serves as the anchor point unless the matrix branch below
                    ' replaces it.
                    Dim tempPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = Me
                    Dim tempRot As Double = pRot
                    ' A non-identity matrix moves the base point and adds its rotation, converted
                    ' from degrees to radians, to the object's own rotation.
                    If Matrix IsNot Nothing AndAlso Not Matrix.IsIdentity AndAlso pBasePoint IsNot Nothing Then
                        'transform the basepoint
                        tempPoint = Matrix.ConvertPoint(pBasePoint)
                        tempRot += Math.Math.DegreeToRad(Matrix.RotateAngle)
                    End If

                    ' While a drag is in progress, pMoveDelta is non-null. The preview is drawn at
                    ' a new shifted point, so X/Y only change in MoveEnd.
                    If pMoveDelta Is Nothing Then
                        drawPoint = Document.TransformPoint(tempPoint)
                    Else
                        'new graphobject -> do not change original-values
                        drawPoint = Document.TransformPoint(New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(tempPoint.X + pMoveDelta.X, tempPoint.Y + pMoveDelta.Y))
                    End If
                    ' Fixed-screen objects ignore the document position and are drawn at their
                    ' stored screen point.
                    If pFixedScreen AndAlso pScreenPoint IsNot Nothing Then
                        drawPoint = pScreenPoint.ToPointF
                    End If

                    oldMatrix = g.Transform
                    Dim newMatrix As System.Drawing.Drawing2D.Matrix = g.Transform
                    ' Converts radians to degrees with the sign flipped. For example, tempRot =
                    ' π/2 gives -90°, applied about drawPoint.
                    newMatrix.RotateAt(-360.0 * (tempRot / (2 * System.Math.PI)), New Drawing.PointF(drawPoint.X, drawPoint.Y))
                    g.Transform = newMatrix
                    ' Graphics.Transform hands out and takes copies, so newMatrix can be disposed
                    ' once it has been assigned, and oldMatrix stays a separate copy for the
                    ' restore.
                    newMatrix.Dispose()

                    Dim drawObj As Object = Nothing
                    Dim drawImg As Boolean = True
                    Dim imgWidth As Single
                    Dim imgHeight As Single

                    If Icon IsNot Nothing Then
                        imgWidth = Icon.Width
                        imgHeight = Icon.Height
                        drawImg = False
                        drawObj = Icon
                    ElseIf Image IsNot Nothing Then
                        imgWidth = Image.Width
                        imgHeight = Image.Height

                        ' Metafile sizes are divided by their DPI. For example, 1000 px at 100 dpi
                        ' gives 10.
                        If pIsMetaFile Then
                            imgWidth /= Image.HorizontalResolution
                            imgHeight /= Image.VerticalResolution
                        End If

                        Try
                            Dim myImage As Drawing.Image = Image
                            ' Keying happens only for a real Bitmap, checked by type name, with a
                            ' key colour other than transparent or black. A copy is keyed so that
                            ' the shared image stays unchanged, and keyedImage records the copy
                            ' for disposal in Finally.
                            If pTransparentColor <> COLOR_TRANS AndAlso pTransparentColor <> COLOR_BLACK AndAlso Image.GetType.Name = GetType(Drawing.Bitmap).Name Then
                                pMadeTransparent = True
                                myImage = New Drawing.Bitmap(Image)
                                keyedImage = myImage
                                Dim TransColor As Drawing.Color = Drawing.Color.FromArgb(pTransparentColor)
                                ' A fully opaque key colour is turned into the same RGB at alpha 0
                                ' before it is passed to MakeTransparent.
                                If TransColor.A = 255 Then
                                    TransColor = Drawing.Color.FromArgb(0, TransColor.R, TransColor.G, TransColor.B)
                                End If
                                DirectCast(myImage, System.Drawing.Bitmap).MakeTransparent(TransColor)
                                drawObj = myImage
                            Else
                                drawObj = Image
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                    ' In scaled mode the size comes from document units, and a zero dimension is
                    ' filled in from the image aspect ratio. For example, with width 0, height 50
                    ' px and a 200×100 image, the width becomes 50 × 2 = 100.
                    If pScaled = True Then
                        imgWidth = pDocument.TransformDist2d(pWidth * System.Math.Abs(pScale))
                        imgHeight = pDocument.TransformDist2d(pHeight * System.Math.Abs(pScale))
                        If Image IsNot Nothing Then
                            If imgWidth = 0 Then
                                imgWidth = imgHeight * (Image.Width / Image.Height)
                            ElseIf imgHeight = 0 Then
                                imgHeight = imgWidth * (Image.Height / Image.Width)
                            End If
                        End If
                    End If
                    ' Anything under 2 px in either direction is skipped entirely, including the
                    ' selection border. The same applies when keying threw before drawObj was set.
                    If imgWidth >= 2 AndAlso imgHeight >= 2 AndAlso drawObj IsNot Nothing Then
                        drawPoint = Me.CorrectBasePointAlign(drawPoint, imgWidth, imgHeight)
                        If Me.pSelected Then
                            Me.DrawSelectionBorder(g, drawPoint, imgWidth, imgHeight)
                        End If
                        If drawImg Then
                            ' Matrix scaling is applied only to images, and only after the
                            ' alignment and the selection border have used the unscaled size.
                            If Matrix IsNot Nothing AndAlso Not Matrix.IsIdentity Then
                                imgHeight *= Matrix.ScaleY
                                imgWidth *= Matrix.ScaleX
                            End If
                            g.DrawImage(drawObj, drawPoint.X, drawPoint.Y, imgWidth, imgHeight)
                        Else
                            ' The Single values are converted to Integer for the Rectangle, so
                            ' icons land on whole pixels.
                            g.DrawIcon(Me.Icon, New Drawing.Rectangle(drawPoint.X, drawPoint.Y, imgWidth, imgHeight))
                        End If
                    End If
                    g.ResetTransform()
                    g.Transform = oldMatrix
                End If
            Catch ex As Exception
            Finally
                If oldMatrix IsNot Nothing Then
                    g.Transform = oldMatrix
                    oldMatrix.Dispose()
                End If
                If keyedImage IsNot Nothing Then keyedImage.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Turns the anchor into the top-left corner of a Width×Height box, then adds the offsets.
        ''' PointF is a structure passed ByVal, so the caller's value is untouched. For example,
        ''' MiddleCenter with a 40×20 box at (100,100) gives (80,90).
        ''' </summary>
        Private Function CorrectBasePointAlign(ByVal Point As System.Drawing.PointF, ByVal Width As Single, ByVal Height As Single) As Drawing.PointF
            Select Case pBasePointAlign
                Case Drawing.ContentAlignment.TopLeft
                Case Drawing.ContentAlignment.TopCenter
                    Point.X -= Width / 2
                Case Drawing.ContentAlignment.TopRight
                    Point.X -= Width
                Case Drawing.ContentAlignment.MiddleLeft
                    Point.X = Point.X
                    Point.Y -= Height / 2
                Case Drawing.ContentAlignment.MiddleCenter
                    Point.X -= Width / 2
                    Point.Y -= Height / 2
                Case Drawing.ContentAlignment.MiddleRight
                    Point.X -= Width
                    Point.Y -= Height / 2
                Case Drawing.ContentAlignment.BottomLeft
                    Point.Y -= Height
                Case Drawing.ContentAlignment.BottomCenter
                    Point.X -= Width / 2
                    Point.Y -= Height
                Case Drawing.ContentAlignment.BottomRight
                    Point.X -= Width
                    Point.Y -= Height
            End Select
            If pScaled = True Then
                ' The offset's sign is multiplied onto the transformed distance, so a negative
                ' offset always shifts left or up.
                Point.X += (If(pOffsetX < 0.0F, -1, 1) * pDocument.TransformDist2d(pOffsetX))
                Point.Y += (If(pOffsetY < 0.0F, -1, 1) * pDocument.TransformDist2d(pOffsetY))
            Else 'used only in unscaled icons
                Point.X += pOffsetX
                Point.Y += pOffsetY
            End If
            Return Point
        End Function

        ''' <summary>
        ''' Fills the image area with half-transparent red and frames it with a 2 px red pen placed
        ''' 2 px outside it. Draw calls this before the image, so the image paints over the fill.
        ''' </summary>
        Private Sub DrawSelectionBorder(ByVal g As System.Drawing.Graphics, ByVal origin As Drawing.PointF, ByVal boxWidth As Single, ByVal boxHeight As Single)
            Using fillBrush As New Drawing.SolidBrush(Drawing.Color.FromArgb(128, 200, 0, 0))
                g.FillRectangle(fillBrush, origin.X, origin.Y, boxWidth, boxHeight)
            End Using
            Using borderPen As New System.Drawing.Pen(Drawing.Color.Red, 2)
                g.DrawRectangle(borderPen, origin.X - 2, origin.Y - 2, boxWidth + 4, boxHeight + 4)
            End Using
        End Sub
#End Region

#Region "Hitpoint"
        ''' <summary>
        ''' Compares the click directly with the screen-space anchor and size, so ClickPoint must be
        ''' in those same screen coordinates. Unlike Draw, it ignores Matrix, pMoveDelta and the
        ''' base point.
        ''' </summary>
        Public Overrides Function PointInObject(ByVal ClickPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Boolean
            If Icon Is Nothing AndAlso Image Is Nothing Then
                Return False
            End If
            Dim drawPoint As Drawing.PointF = Document.TransformPoint(Me)
            If pFixedScreen AndAlso pScreenPoint IsNot Nothing Then
                drawPoint = pScreenPoint.ToPointF
            End If
            Dim imgWidth As Single
            Dim imgHeight As Single
            Dim size As Drawing.Size
            Dim drawImg As Boolean = False
            If pIcon IsNot Nothing Then
                size = New Drawing.Size(pIcon.Width, pIcon.Height)
                drawImg = True
                imgWidth = pIcon.Width
                imgHeight = pIcon.Height
            ElseIf Image IsNot Nothing Then
                size = New Drawing.Size(Image.Width, Image.Height)
                drawImg = True
                imgWidth = Image.Width
                imgHeight = Image.Height
                ' The resolution used here is pImage's, even when Image was resolved from the
                ' layer through ImageName.
                If pIsMetaFile Then
                    imgWidth /= pImage.HorizontalResolution
                    imgHeight /= pImage.VerticalResolution
                    size = New Drawing.Size(imgWidth, imgHeight)
                End If
            End If
            ' Uses the same scaled-size and aspect-fill rule as Draw, but the values are stored in
            ' an Integer-based Size and so are truncated to whole pixels.
            If pScaled = True Then
                size.Width = pDocument.TransformDist2d(pWidth * System.Math.Abs(pScale))
                size.Height = pDocument.TransformDist2d(pHeight * System.Math.Abs(pScale))
                If Image IsNot Nothing Then
                    If size.Width = 0 Then
                        size.Width = size.Height * (Image.Width / Image.Height)
                    ElseIf size.Height = 0 Then
                        size.Height = size.Width * (Image.Height / Image.Width)
                    End If
                End If
            End If
            ' The anchor, the click and pRot are passed to RotateVector, and the returned point is
            ' then tested against an unrotated box.
            If pRot <> 0.0 Then
                Dim rotPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = TORTERIO.TORTERIOGeometrics.TORTERIOPoint.FromPointF(drawPoint)
                Dim rotatedPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = TORTERIO.BeldeTo.Math.Math.RotateVector(rotPoint, ClickPoint, pRot)
                ClickPoint = rotatedPoint
            End If
            ' Uses the same alignment and offsets as Draw, so the hit box lines up with the drawn
            ' image.
            drawPoint = CorrectBasePointAlign(drawPoint, size.Width, size.Height)
            If drawImg Then
                If ClickPoint.X >= drawPoint.X AndAlso ClickPoint.X <= drawPoint.X + size.Width _
                AndAlso ClickPoint.Y >= drawPoint.Y AndAlso ClickPoint.Y <= drawPoint.Y + size.Height Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        End Function

        Public Overrides Function PointOnObject(ByVal Point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Integer
            Return -1
        End Function
#End Region

#Region "Area"
        ''' <summary>
        ''' Builds a rectangle centred on X/Y with the GetBounds size, whatever BasePointAlign is
        ''' set to, and reports any overlap with the given polygon. A zero-size bounds leaves a
        ''' degenerate rectangle at X/Y.
        ''' </summary>
        Public Overrides Function AreaIntersects(ByVal area() As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Boolean
            Dim area2d As Drawing.RectangleF = Me.GetBounds

            Dim points As New TORTERIO.TORTERIOGeometrics.TORTERIORectangle(X, Y, 0, 0)
            If area2d <> Drawing.RectangleF.Empty Then
                points.Left -= area2d.Width / 2
                points.Bottom -= area2d.Height / 2
                points.Right = points.Left + area2d.Width
                points.Top = points.Bottom + area2d.Height
            End If

            Dim intersect As List(Of TORTERIO.TORTERIOGeometrics.TORTERIOPoint) = Sg2d.Math.Math.IntersectionAreaWithArea(area, points.ToPointArray)
            Return intersect IsNot Nothing AndAlso intersect.Count > 0
        End Function
#End Region

#Region "Constructor"
        ''' <summary>
        ''' "ICON" is the type tag that every constructor passes to the base class.
        ''' </summary>
        Public Sub New()
            MyBase.New("", "ICON")
        End Sub
        Public Sub New(ByVal Name As String)
            MyBase.New(Name, "ICON")
        End Sub

        Public Sub New(ByVal Name As String, ByVal Point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, ByVal GIcon As System.Drawing.Icon)
            MyBase.New(Name, "ICON")
            pIcon = GIcon
            ' The passed point is used for X/Y and is also kept by reference as pBasePoint.
            X = Point.X
            Y = Point.Y
            pBasePoint = Point
        End Sub

        Public Sub New(ByVal Name As String, ByVal Point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, ByVal GImage As System.Drawing.Image)
            MyBase.New(Name, "ICON")
            pImage = GImage
            X = Point.X
            Y = Point.Y
            pBasePoint = Point
        End Sub
#End Region

#Region "Select/Deselect"
        ''' <summary>
        ''' Removes the grip under the same key that SelectMe creates, with AE handling suspended
        ''' around the change.
        ''' </summary>
        Public Overrides Sub DeselectMe()
            Document.SuspendAE()
            pSelected = False
            Document.GripPoints.Remove(Me.Name & "ICO_0")
            Me.Document.RemoveSelectedObject(Me, False)
            Document.ResumeAE()
        End Sub

        Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
            Document.SuspendAE()
            'Nur Objekte selektierbar machen, für die bis jetzt kein Grip generiert wurde
            If Document.GripPoints.Item(Me.Name & "ICO_0") Is Nothing Then
                If ShowGripPoints Then
                    ' Fixed-screen objects get their grip at the stored screen point, and the grip
                    ' is flagged FixedScreen too.
                    If pFixedScreen Then
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(pScreenPoint.X, pScreenPoint.Y, 0), Document, -1, Me, pIsReadonly), Me.Name & "ICO_" & 0)
                        DirectCast(Document.GripPoints.Item(Me.Name & "ICO_" & 0), ISHGGripPoint).FixedScreen = pFixedScreen
                    Else
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(Me.X, Me.Y, 0), Document, -1, Me, pIsReadonly), Me.Name & "ICO_" & 0)
                    End If
                End If
                Document.Add2SelectedObject(Me, , MultiSelect)
                pSelected = True
                Document.NotifySelectionChangedSubscribers()
            End If
            Document.ResumeAE()
        End Sub
#End Region

#Region "GetBounds"
        ''' <summary>
        ''' Position is X/Y. Width and height come from the two-point TransformDist2d overload
        ''' applied to the icon's or image's pixel span; a scaled image first goes through the
        ''' single-argument overload. Unlike Draw, there is no metafile correction or aspect fill
        ''' here.
        ''' </summary>
        Public Overrides Function GetBounds() As Drawing.RectangleF
            Dim area2d As Drawing.RectangleF = Drawing.RectangleF.Empty
            ' Without a document no size can be computed, so the result is Empty.
            If Document Is Nothing Then
                Return Drawing.RectangleF.Empty
            Else
                area2d.X = X
                area2d.Y = Y
                If pIcon IsNot Nothing Then
                    area2d.Width = Document.TransformDist2d(New Drawing.Point(0, 0), New Drawing.Point(Icon.Width, 0)).X
                    area2d.Height = Document.TransformDist2d(New Drawing.Point(0, 0), New Drawing.Point(0, Icon.Height)).Y
                ElseIf Image IsNot Nothing Then
                    Dim imgWidth As Single = Image.Width
                    Dim imgHeight As Single = Image.Height
                    If pScaled = True Then
                        imgWidth = pDocument.TransformDist2d(pWidth * System.Math.Abs(pScale))
                        imgHeight = pDocument.TransformDist2d(pHeight * System.Math.Abs(pScale))
                    End If
                    area2d.Width = Document.TransformDist2d(New Drawing.Point(0, 0), New Drawing.Point(imgWidth, 0)).X
                    area2d.Height = Document.TransformDist2d(New Drawing.Point(0, 0), New Drawing.Point(0, imgHeight)).Y
                End If
                Return area2d
            End If
        End Function
#End Region

#Region "Childs"
        Public Overrides Sub AddChild(ByVal Child As ISHGBase)
            ' Children are keyed by name, and both the key and the value are the name.
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)
            pChilds.Remove(Child.Name)
        End Sub

        Public Overrides Sub UpdateChilds()
        End Sub
#End Region

#Region "Move"
        Public Overrides Sub MoveDelta(ByVal Point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
            ' Stores only the preview offset that Draw adds and requests a repaint; X/Y stay
            ' unchanged until MoveEnd.
            pMoveDelta = Point
            Document.NotifySubscribers(Drawing.RectangleF.Empty)
        End Sub

        ''' <summary>
        ''' Requires a preceding MoveDelta, because pMoveDelta is dereferenced here. X/Y are
        ''' shifted, but pBasePoint is not.
        ''' </summary>
        Public Overrides Sub MoveEnd()
            X += pMoveDelta.X
            Y += pMoveDelta.Y
            pMoveDelta = Nothing
        End Sub
#End Region

#Region "Rotate"
        Public Overrides Sub RotateDelta(ByVal radDegree As Double)
        End Sub

        Public Overrides Sub RotateEnd(ByVal abort As Boolean)
        End Sub
#End Region

#Region "Scale"

#End Region


#Region "Copy"
        ''' <summary>
        ''' Creates the copy through the document with an empty name and this object as its point.
        ''' It prefers the icon, and otherwise uses Image, which may be the layer-resolved picture.
        ''' Attached objects are copied through ICopyAble.
        ''' </summary>
        Public Overrides Function Copy() As Object
            Dim iconCopy As ISHGIcon
            If pIcon IsNot Nothing Then
                iconCopy = pDocument.AddIcon("", Me, pIcon)
            Else
                iconCopy = pDocument.AddIcon("", Me, Image)
            End If

            If pAttachedObjects IsNot Nothing Then
                iconCopy.pAttachedObjects = DirectCast(pAttachedObjects, ICopyAble).Copy
            End If
            Return iconCopy
        End Function

#End Region

#Region "Serialize"
        ''' <summary>
        ''' Restores the fields through the base helper with the custom callback. An identity matrix
        ''' is then dropped to Nothing, so Draw and the other checks treat it as absent.
        ''' </summary>
        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            SetObjectDataInternal(info, context, New TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase.CustomSetObjectDataInternal(AddressOf CustomSetObjectDataInternalFunc))
            If Matrix IsNot Nothing AndAlso Matrix.IsIdentity Then Matrix = Nothing
        End Sub

        Private Sub CustomSetObjectDataInternalFunc(ByVal fieldinfo As FieldInfo, ByVal info As SerializationInfo, ByVal entry As SerializationEntry, ByVal context As StreamingContext)
            ' When the stored type matches the field type, the value is assigned directly.
            ' ContentAlignment still goes through CInt and a cast.
            If entry.ObjectType.Name = fieldinfo.FieldType.Name Then
                If fieldinfo.FieldType.FullName = GetType(Drawing.ContentAlignment).FullName Then
                    fieldinfo.SetValue(Me, CType(CInt(entry.Value), Drawing.ContentAlignment))
                Else
                    fieldinfo.SetValue(Me, entry.Value)
                End If
                Return
            End If
            ' This mismatch path covers pBasePointAlign, which GetObjectDataInternalCustomFunc
            ' writes as an Integer; it is cast back to ContentAlignment. Other fields are
            ' converted by SerializationInfo.GetValue.
            If fieldinfo.FieldType.FullName = GetType(Drawing.ContentAlignment).FullName Then
                fieldinfo.SetValue(Me, CType(CInt(entry.Value), Drawing.ContentAlignment))
            Else
                Dim obj As Object = info.GetValue(entry.Name, fieldinfo.FieldType)
                fieldinfo.SetValue(Me, obj)
            End If
        End Sub

        Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            Me.GetObjectDataInternal(info, context, New TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase.CustomGetObjectDataInternal(AddressOf GetObjectDataInternalCustomFunc))
        End Sub

        Private Sub GetObjectDataInternalCustomFunc(ByVal fieldinfo As System.Reflection.FieldInfo, ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            ' pBasePointAlign is written as an Integer, which the mismatch branch of the
            ' deserialization callback expects.
            If fieldinfo.Name = "pBasePointAlign" Then
                info.AddValue(fieldinfo.Name, CInt(fieldinfo.GetValue(Me)))
            Else
                info.AddValue(fieldinfo.Name, fieldinfo.GetValue(Me))
            End If
        End Sub

        ''' <summary>
        ''' Runs after the whole graph has been deserialized, so that pLayer is available, and
        ''' refreshes LayerName from it.
        ''' </summary>
        Public Overridable Sub OnDeserialization(ByVal sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization
            If pLayer IsNot Nothing Then
                LayerName = pLayer.Name
            End If
        End Sub
#End Region


    End Class
End Namespace
