' Draws a single line of CAD text on screen, along with its font, height, alignment and mirroring
' settings. Draw(Graphics) wraps the graphics in a NativeTextRenderer. Draw(renderer) then works
' out the screen position from Matrix and the document rotation, skips text that is too small or
' outside the viewport, and renders the first line. The first successful draw caches the text's
' bounds in CAD units; GetBounds converts that cache back to screen space, and changing Text
' clears it. Moving and rotating are deferred: MoveDelta/RotateDelta store a pending value and
' MoveEnd/RotateEnd commit it. The Font is not serialized itself. It travels as the semicolon
' string pFontStr, which GetObjectData refreshes and OnDeserialization turns back into a Font.
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.BeldeTo.Base
Imports System.Runtime.Serialization
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects
    <System.SerializableAttribute()>
    Public Class ISHGSingleText
        Inherits ISHGBase
        Implements ISerializable
        Implements IDeserializationCallback

        ''' <summary>
        ''' This may be Nothing; GetTextToDraw then treats it as an empty string.
        ''' </summary>
        Protected pText As String
        <NonSerialized>
        Protected pFont As System.Drawing.Font
        ''' <summary>
        ''' An empty string makes Str2Font fall back to Arial 12.
        ''' </summary>
        Protected pFontStr As String = ""
        Protected pCadHeight As Double = 1.0
        Protected pTextHeight As Double = 1.0
        Protected pWidthFactor As Double = 0.0
        Protected pUpsideDown As Boolean = False
        Protected pBackwards As Boolean = False
        Protected pAlignment As Integer = 7
        Protected pAlignmentPoint As TORTERIOGeometrics.TORTERIOPoint
        Protected pAcadBound As System.Drawing.RectangleF

        Public Enum TextTypes
            SingleText
            Attribute
        End Enum
        <NonSerialized>
        Protected pTextType As TextTypes = TextTypes.SingleText

        <NonSerialized>
        Private pScaledFont As Font
        <NonSerialized>
        Private pLastScreenPoint As PointF

        <NonSerialized>
        Private pCADBounds As TORTERIORectangle

        <NonSerialized>
        Private pRotateDelta As Double = 0


        <NonSerialized>
        Private pOrgBasePoint As TORTERIOPoint

        <System.ComponentModel.DisplayName("Schriftart"), System.ComponentModel.CategoryAttribute("Textinfo")>
        Public Property Font As System.Drawing.Font
            Get
                Return pFont
            End Get
            Set(value As System.Drawing.Font)
                ' The comparison is by reference, so an equal but separate Font still counts as a
                ' change. The value must not be Nothing, because Font2Str reads its members
                ' straight away.
                If value IsNot pFont Then Me.SetAEInfo()
                pFont = value
                Font2Str()
            End Set
        End Property
        <System.ComponentModel.DisplayName("Text"), System.ComponentModel.CategoryAttribute("Textinfo")>
        <System.ComponentModel.EditorAttribute(GetType(UIEditors.LongTextEditorClass), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property Text As String
            Get
                Return pText
            End Get
            Set(value As String)
                ' VB string comparison treats Nothing like "", so changing from Nothing to "" is
                ' not seen as a change. The bounds cache is cleared because the bounds depend on
                ' the text.
                If value <> pText Then
                    Me.SetAEInfo()
                    pCADBounds = Nothing
                End If
                pText = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("CAD Texthöhe"), System.ComponentModel.CategoryAttribute("Textinfo")>
        Public Property CadHeight As Double
            Get
                Return pCadHeight
            End Get
            Set(value As Double)
                ' Zero and negative heights are ignored without any error.
                If value > 0 Then
                    If value <> pCadHeight Then Me.SetAEInfo()
                    pCadHeight = value
                End If
            End Set
        End Property
        <System.ComponentModel.DisplayName("CAD Abmessungen"), System.ComponentModel.CategoryAttribute("Textinfo")>
        Public Property CadBounds As TORTERIORectangle
            Get
                Return pCADBounds
            End Get
            Set(value As TORTERIORectangle)
                pCADBounds = value
            End Set
        End Property
        <System.ComponentModel.DisplayName("Ausrichtung"), System.ComponentModel.CategoryAttribute("Textinfo"), System.ComponentModel.TypeConverterAttribute(GetType(System.ComponentModel.EnumConverter))>
        Public Property Alignment As TextAlign
            Get
                Return pAlignment
            End Get
            Set(ByVal value As TextAlign)
                If value <> pAlignment Then Me.SetAEInfo()
                pAlignment = value
            End Set
        End Property
        <System.ComponentModel.DisplayName("Texthöhe"), System.ComponentModel.CategoryAttribute("Textinfo"), System.ComponentModel.TypeConverterAttribute(GetType(System.ComponentModel.DoubleConverter))>
        Public Property TextHeight As Double
            Get
                Return pTextHeight
            End Get
            Set(ByVal value As Double)
                If value <> pTextHeight Then Me.SetAEInfo()
                pTextHeight = value
            End Set
        End Property
        <System.ComponentModel.DisplayName("Breitenfaktor"), System.ComponentModel.CategoryAttribute("Textinfo"), System.ComponentModel.TypeConverterAttribute(GetType(System.ComponentModel.DoubleConverter))>
        Public Property WidthFactor As Double
            Get
                Return pWidthFactor
            End Get
            Set(ByVal value As Double)
                If value <> pWidthFactor Then Me.SetAEInfo()
                pWidthFactor = value
            End Set
        End Property
        <System.ComponentModel.DisplayName("Auf dem Kopf"), System.ComponentModel.CategoryAttribute("Textinfo"), System.ComponentModel.TypeConverterAttribute(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property UpsideDown As Boolean
            Get
                Return pUpsideDown
            End Get
            Set(ByVal value As Boolean)
                If value <> pUpsideDown Then Me.SetAEInfo()
                pUpsideDown = value
            End Set
        End Property
        <System.ComponentModel.DisplayName("Rückwärts"), System.ComponentModel.CategoryAttribute("Textinfo"), System.ComponentModel.TypeConverterAttribute(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property Backwards As Boolean
            Get
                Return pBackwards
            End Get
            Set(ByVal value As Boolean)
                If value <> pBackwards Then Me.SetAEInfo()
                pBackwards = value
            End Set
        End Property
        <System.ComponentModel.DisplayName("Autocad Bound"), System.ComponentModel.CategoryAttribute("Textinfo"), System.ComponentModel.TypeConverterAttribute(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property AcadBound As System.Drawing.RectangleF
            Get
                Return pAcadBound
            End Get
            Set(ByVal value As System.Drawing.RectangleF)
                If value <> pAcadBound Then Me.SetAEInfo()
                pAcadBound = value
            End Set
        End Property
        <System.ComponentModel.DisplayName("Ausrichtungs Punkt"), System.ComponentModel.CategoryAttribute("Textinfo"), System.ComponentModel.TypeConverterAttribute(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property AlignmentPoint As TORTERIOGeometrics.TORTERIOPoint
            Get
                Return pAlignmentPoint
            End Get
            Set(ByVal value As TORTERIOGeometrics.TORTERIOPoint)
                ' The comparison is by reference, so a new point with the same coordinates still
                ' triggers SetAEInfo.
                If value IsNot pAlignmentPoint Then Me.SetAEInfo()
                pAlignmentPoint = value
            End Set
        End Property
        <System.ComponentModel.Browsable(False)>
        Public Property OrgBasePoint As TORTERIOPoint
            Get
                Return pOrgBasePoint
            End Get
            Set(value As TORTERIOPoint)
                pOrgBasePoint = value
            End Set
        End Property
        <System.ComponentModel.Browsable(False)>
        ReadOnly Property ScaledFont(Optional useMatrix As Boolean = False) As Font
            Get
                Dim fSize As Single

                ' TextHeight is converted from drawing units into a screen distance at the current
                ' zoom.
                fSize = CSng(Document.TransformDist2d(Me.TextHeight))
                ' A new Font is created on every read and the previous one is disposed, so
                ' callers should not keep an earlier result.
                If pScaledFont IsNot Nothing Then pScaledFont.Dispose()
                ' pFont must already be set. The family and style come from pFont, but the size
                ' comes from the zoomed height, so the same text gets a larger font when zoomed
                ' in.
                pScaledFont = New Font(pFont.FontFamily, fSize, pFont.Style)
                Return pScaledFont
            End Get
        End Property
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property TextType As TextTypes
            Get
                Return pTextType
            End Get
        End Property
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property LastScreenPoint As PointF
            Get
                Return pLastScreenPoint
            End Get
        End Property
        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return GraphObjectType.SingleText
            End Get
        End Property

        Public Sub New()
            MyBase.New("", "SINGLETEXT")
            pText = "Text123"
        End Sub

        Public Sub New(Point As TORTERIOGeometrics.TORTERIOPoint, Text As String)
            MyBase.New("", "SINGLETEXT")
            pText = Text
            X = Point.X
            Y = Point.Y
        End Sub
        Public Sub New(Name As String, Point As TORTERIOGeometrics.TORTERIOPoint, Text As String)
            MyBase.New(Name, "SINGLETEXT")
            pText = Text
            X = Point.X
            Y = Point.Y
        End Sub
        Protected Friend Sub New(name As String, gObjName As String)
            MyBase.New(name, gObjName)

        End Sub

        Public Overrides Sub Draw(g As Graphics)
            If g IsNot Nothing Then
                ' Graphics.Transform returns a copy, so this copy can be restored after drawing
                ' and then disposed.
                Dim m As Drawing2D.Matrix = g.Transform

                ' The Using block disposes the renderer before the saved transform is put back.
                Using ntr As New NativeTextRenderer(g, Me.Document.IsPrinting)
                    Draw(ntr)
                End Using
                g.ResetTransform()

                g.Transform = m
                m.Dispose()

            End If
        End Sub

        Public Overridable Overloads Sub Draw(ntr As NativeTextRenderer)

            Dim txt() As String
            Dim pt As TORTERIOGeometrics.TORTERIOPoint
            Dim tHeight As Single
            Dim gFont As Font

            Dim rot As Double
            Dim scaleX As Double = 1.0
            Dim scaleY As Double = 1.0


            Dim testscreenpoint As System.Drawing.PointF

            Try
                If Document IsNot Nothing Then
                    ' When the document turns text off, nothing is drawn and none of the cached
                    ' values are updated.
                    If Not Document.DrawText Then Exit Sub
                End If
                If ntr IsNot Nothing And Me.LayerPlotable = True Then
                    pt = CType(Me, TORTERIOGeometrics.TORTERIOPoint)
                    ' Only the first entry is drawn below. If the split leaves no entries (for
                    ' example text that is only "\n"), reading txt(0) throws and the Catch ends
                    ' the draw silently.
                    txt = Me.GetTextToDraw

                    ' In the next two statements, True converts to -1 in VB. For single text, rot
                    ' = -(matrix angle + document rotation in degrees); for attributes, rot = 0.
                    ' orientation = -Rotation + pRotateDelta, plus the document rotation in
                    ' degrees for single text. Example: Rotation 30, no delta and a document
                    ' rotation of 90° give an orientation of 60.
                    tHeight = CSng(Document.TransformDist2d(Me.TextHeight))

                    'Wenn CAD Rotation gedreht wird müssen die Texte mitgedreht werden
                    rot = (ISHGSingleText.TextTypes.SingleText = Me.TextType) * (If(Matrix Is Nothing, 0, Matrix.RotateAngle) + Math.RadToDegree(Document.Rotation))
                    'Drehen des Grafikobjektes


                    Dim orientation As Double = -Rotation + pRotateDelta - ((ISHGSingleText.TextTypes.SingleText = Me.TextType) * Math.RadToDegree(Document.Rotation))

                    ' Fixed-screen objects use this stored point unchanged; if pScreenPoint is
                    ' Nothing, the point stays at (0,0).
                    If pScreenPoint IsNot Nothing Then testscreenpoint = Me.pScreenPoint.ToPointF

                    If pFixedScreen = True Then
                    Else
                        If Matrix IsNot Nothing Then
                            ' An identity matrix is skipped, so scaleX and scaleY stay 1.0.
                            If Not Matrix.IsIdentity Then

                                'Scale zurücksetzen
                                If TextType = TextTypes.SingleText Then
                                    scaleX = Matrix.ScaleX
                                    scaleY = Matrix.ScaleY
                                End If

                                'Einfügepunkt Drehen wenn texte gedreht werden
                                If rot <> 0 Then
                                    ' The insertion point is turned about the origin by rot (in
                                    ' degrees, converted to radians) before the offset and scale
                                    ' are applied.
                                    pt = Math.RotateVector(New TORTERIOGeometrics.TORTERIOPoint(0, 0), pt, Math.DegreeToRad(rot))
                                End If

                                'Zurück zu Einheiten

                                Dim myMatrix3 As New Matrix3(Matrix.OffsetX, Matrix.OffsetY, scaleX, scaleY, 0.0)
                                ' The rotation was already applied above, so this Matrix3 carries
                                ' only offset and scale, with an angle of 0.
                                pt = myMatrix3.ConvertPoint(pt)

                            End If

                        End If
                        If Not Document.Rotation = 0 Then
                            ' Document.Rotation is in radians here. The point is turned about the
                            ' document's rotation null point, converted to CAD coordinates.
                            pt = Math.RotateVector(Document.TransformPointCAD(Document.RotationNullPoint), pt, Document.Rotation)
                        End If

                        testscreenpoint = Me.Document.TransformPoint(pt)
                    End If

                    ' Outside printing, text is skipped unless tHeight × scaleX × DpiScale is
                    ' above 5.5. Example: a height of 4 and scale 1 at DpiScale 1.25 gives 5.0, so
                    ' the text is skipped; at DpiScale 1.5 it gives 6.0, so the text is drawn.
                    If Document.IsPrinting Or ((tHeight * scaleX * ntr.DpiScale) > 5.5) Then
                        ' Each read of ScaledFont disposes the previous font, so gFont stays valid
                        ' only until the next read.
                        gFont = Me.ScaledFont


                        pLastScreenPoint = testscreenpoint

                        If Me.pCADBounds Is Nothing Then
                            ' The bounds are measured once, from the first line at its first
                            ' visible draw. Moving, zooming or changing the font does not refresh
                            ' them; only the Text and CadBounds setters reset the cache.
                            pCADBounds = CalculateCADBounds(ntr, testscreenpoint.X, testscreenpoint.Y, gFont, txt(0), orientation, Me.WidthFactor)
                        End If

                        Dim scPoint As PointF = testscreenpoint
                        ' Only the insertion point is tested, and it must lie strictly inside the
                        ' viewport. Text whose start lies outside is not drawn even if part of it
                        ' would be visible.
                        If Document.IsPrinting Or (scPoint.X > Document.ViewPortScreen.Left AndAlso scPoint.X < Document.ViewPortScreen.Right _
                            AndAlso testscreenpoint.Y > Document.ViewPortScreen.Bottom AndAlso testscreenpoint.Y < Document.ViewPortScreen.Top) Then
                            ntr.DrawString(txt(0), gFont, Me.Color, scPoint,
                                             orientation, scaleX, scaleY, Me.UpsideDown,
                                             Me.Backwards, Me.WidthFactor, False, Nothing)

                        End If


                    End If

                End If


            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' This shifts a screen base point by the measured bounds according to Alignment. Only
        ''' BaseRight, MiddleCenter, MiddleLeft and MiddleRight move the point. Example:
        ''' MiddleCenter with bounds of 40×10 at (100,50) gives (80,45).
        ''' </summary>
        Private Function CorrectBasePointFromAlign(basePoint As PointF, bounds As RectangleF) As PointF
            Dim pt As PointF
            pt = New PointF(basePoint.X, basePoint.Y)

            Select Case Me.Alignment
                Case TextAlign.BaseAlign
                Case TextAlign.BaseCenter
                Case TextAlign.BaseFit
                Case TextAlign.BaseLeft
                Case TextAlign.BaseMid
                Case TextAlign.BaseRight
                    pt.X += bounds.Width
                Case TextAlign.BottomAlign
                Case TextAlign.BottomCenter
                Case TextAlign.BottomFit
                Case TextAlign.BottomLeft
                Case TextAlign.BottomMid
                Case TextAlign.BottomRight
                Case TextAlign.MiddleAlign
                Case TextAlign.MiddleCenter
                    pt.X -= bounds.Width / 2
                    pt.Y -= bounds.Height / 2
                Case TextAlign.MiddleFit
                Case TextAlign.MiddleLeft
                    pt.Y -= bounds.Height / 2
                Case TextAlign.MiddleMid
                Case TextAlign.MiddleRight
                    pt.X -= bounds.Width
                    pt.Y -= bounds.Height / 2
                Case TextAlign.TopAlign
                Case TextAlign.TopCenter
                Case TextAlign.TopFit
                Case TextAlign.TopMid
                Case TextAlign.TopRight


            End Select

            Return pt
        End Function

        Protected Function GetTextToDraw() As String()
            ' This is a one-element array, used as-is when no line break is found.
            Dim txt(0) As String
            Dim data As String
            data = pText
            If data Is Nothing Then data = ""
            data = ReplaceAcadSonderZeichen(data)
            ' A literal backslash-n is checked before CRLF, so when both are present only the
            ' backslash-n is split. Because "|" is used as the split marker, any "|" already in
            ' the text also starts a new entry. Empty entries are dropped.
            If data.Contains("\n") Then
                txt = data.Replace("\n", "|").Split("|".ToCharArray, System.StringSplitOptions.RemoveEmptyEntries)
            ElseIf data.Contains(vbCrLf) Then
                txt = data.Replace(vbCrLf, "|").Split("|".ToCharArray, System.StringSplitOptions.RemoveEmptyEntries)
            Else
                txt(0) = data
            End If
            Return txt
        End Function
        Protected Function CalculateCADBounds(ntr As NativeTextRenderer, x As Double, y As Double, font As Font, str As String, Optional rotation As Double = 0, Optional breite As Double = 0) As TORTERIORectangle

            Dim ptTL, ptBR As PointF
            Dim size As Size
            ' The rotation is rounded to whole degrees. The result is an axis-aligned box from the
            ' top-left corner at (x,y).
            size = ntr.MeasureString(str, font, CInt(rotation), breite)
            ptTL = New PointF(CSng(x), CSng(y))
            ptBR = New PointF(ptTL.X + size.Width, ptTL.Y + size.Height)

            ' The bounds are stored in CAD coordinates so the cache stays valid after panning or
            ' zooming; GetBounds maps them back to screen.
            Return New TORTERIORectangle(Me.Document.TransformPointCAD(ptTL), Me.Document.TransformPointCAD(ptBR))
        End Function

        Public Overrides Function GetBounds() As System.Drawing.RectangleF
            Dim result As RectangleF


            If pCADBounds IsNot Nothing Then
                ' The location is mapped as a point and the size as distances, using the current
                ' view.
                result = New RectangleF(Document.TransformPoint(pCADBounds.Location), New SizeF(CSng(Document.TransformDist2d(pCADBounds.Width)), CSng(Document.TransformDist2d(pCADBounds.Heigth))))
            Else
                result = New RectangleF()
            End If

            Return result
        End Function

        Private Function ReplaceAcadSonderZeichen(text As String) As String
            Dim result As String = text
            Try
                ' AutoCAD %% codes are replaced with their symbols; upper- and lower-case forms
                ' are both handled.
                result = result.Replace("%%D", "°") 'Grad
                result = result.Replace("%%d", "°") 'Grad

                result = result.Replace("%%C", "Ø") 'Durchmesser
                result = result.Replace("%%c", "Ø") 'Durchmesser

                result = result.Replace("%%P", "±")    'Plus/Minus
                result = result.Replace("%%p", "±")    'Plus/Minus

            Catch ex As Exception

            End Try
            Return result
        End Function
#Region "Member Functions"
        ''' <summary>
        ''' Function returns true if x and y is in the object
        ''' </summary>
        ''' <param name="Point">x and y Coordinate</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Overrides Function PointInObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            Dim result As Boolean = False
            Dim spt As PointF
            Dim ssize As SizeF
            With Me
                ' Without a Graph to measure with, the result is always False.
                If Document.Graph IsNot Nothing Then
                    spt = Document.TransformPoint(Me)
                    ' The tested point is turned about the text's screen position by pRot degrees,
                    ' so the check below can use an axis-aligned rectangle.
                    Point = Math.RotateVector(TORTERIOPoint.FromPointF(spt), Point, pRot * System.Math.PI / 180)
                    Dim myFont As Font = Me.ScaledFont
                    If myFont IsNot Nothing Then
                        Try
                            ' This measures the whole pText, unlike Draw, which shows only the
                            ' first line. If measuring fails, the size stays zero and only the
                            ' exact screen point matches.
                            ssize = Document.Graph.MeasureString(pText, myFont)
                        Catch ex As Exception

                        End Try
                        ' The hit area runs right and down from the screen point by the measured
                        ' size.
                        If Point.X >= spt.X AndAlso Point.X <= spt.X + ssize.Width AndAlso Point.Y >= spt.Y AndAlso Point.Y <= spt.Y + ssize.Height Then result = True
                    End If
                End If
            End With
            Return result
        End Function
        Public Overrides Function PointOnObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Integer
            Return -1
        End Function
        ''' <summary>
        ''' No value is assigned, so VB returns False: area selection never picks this text through
        ''' this method.
        ''' </summary>
        Public Overrides Function AreaIntersects(area() As TORTERIOGeometrics.TORTERIOPoint) As Boolean
        End Function

#End Region
        Public Overrides Sub DeselectMe()
            ' The grip key is Name & "STXT_0". The grip and selection changes are bracketed by
            ' SuspendAE and ResumeAE before subscribers are told.
            Document.SuspendAE()
            Document.GripPoints.Remove(Me.Name & "STXT_" & 0)
            pSelected = False
            Document.RemoveSelectedObject(Me, False)
            Document.ResumeAE()
            Document.NotifySelectionChangedSubscribers()
            ' A parent polyline is flagged for redraw on deselect, and the flag is cleared again
            ' in SelectMe.
            If Parent IsNot Nothing AndAlso TypeOf Parent Is ISHGPolyLine Then
                CType(Parent, ISHGPolyLine).M_Redraw = True
            End If

        End Sub
        Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
            Document.SuspendAE()
            ' An existing grip under this key means the text is already selected, and nothing
            ' happens. When ShowGripPoints is off no grip is stored, so repeated calls add the
            ' text to the selection again each time.
            If Document.GripPoints(Me.Name & "STXT_" & 0) Is Nothing Then
                ' The grip sits at X,Y with index -1 and takes the object's read-only flag.
                If ShowGripPoints Then Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOGeometrics.TORTERIOPoint(Me.X, Me.Y, 0), Me.Document, -1, Me, Me.pIsReadonly), Me.Name & "STXT_" & 0)
                Document.Add2SelectedObject(Me, False, MultiSelect)
                Me.pSelected = True
                Document.NotifySelectionChangedSubscribers()
            End If
            Document.ResumeAE()
            If Parent IsNot Nothing AndAlso TypeOf Parent Is ISHGPolyLine Then
                CType(Parent, ISHGPolyLine).M_Redraw = False
            End If
        End Sub
        ''' <summary>
        ''' Function adds Item to ChildList
        ''' </summary>
        ''' <param name="Child">Child to be added</param>
        ''' <remarks></remarks>
        Public Overrides Sub AddChild(Child As ISHGBase)
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub
        ''' <summary>
        ''' Function removes Item to ChildList
        ''' </summary>
        ''' <param name="Child">Child to be removed</param>
        ''' <remarks></remarks>
        Public Overrides Sub RemoveChild(Child As ISHGBase)
            pChilds.Remove(Child.Name)
            SetAEInfo()
        End Sub
        Public Overrides Sub UpdateChilds()
            ' This only records the change; there is no child geometry to refresh.
            SetAEInfo()
        End Sub
        ''' <summary>
        ''' Function sets Move Delta
        ''' </summary>
        ''' <param name="Point">Delta</param>
        ''' <remarks></remarks>
        Public Overrides Sub MoveDelta(Point As TORTERIOGeometrics.TORTERIOPoint)
            pMoveDelta = Point
            Document.NotifySubscribers(Nothing, Nothing)
        End Sub
        ''' <summary>
        ''' Function ends Moving and resets pMoveDelta
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub MoveEnd()
            ' MoveDelta must have been called first, because pMoveDelta is read without a Nothing
            ' check. The backing fields are changed directly, bypassing the X and Y setters.
            pX += pMoveDelta.X
            pY += pMoveDelta.Y
            pMoveDelta = Nothing
        End Sub
        Public Overrides Sub RotateDelta(radDegree As Double)
            ' The stored value is added to the orientation (in degrees) on each Draw until
            ' RotateEnd.
            pRotateDelta = radDegree
        End Sub
        Public Overrides Sub RotateEnd(abort As Boolean)
            If abort = False Then
                ' Example: Rotation 30 with a delta of 10 becomes 20. The preview drew at -30+10 =
                ' -20, which equals -Rotation after the commit, so the text does not jump.
                Rotation = Rotation - pRotateDelta
            End If
            pRotateDelta = 0
        End Sub

#Region "Font Serialization"

        ''' <summary>
        ''' 0 - Bold
        ''' 1 - FontFamilyName
        ''' 2 - Height
        ''' 3 - IsSystemFont
        ''' 4 - Italic
        ''' 5 - Name
        ''' 6 - Size
        ''' 7 - SizeInPoints
        ''' 8 - Strikeout
        ''' 9 - SystemFontName
        ''' 10 - Underline
        ''' 11 - style
        ''' </summary>
        ''' <remarks></remarks>
        Protected Function Font2Str() As String
            ' Twelve values are written, each followed by ";", so the split in Str2Font yields 13
            ' parts. Numbers use the current culture, both here and when CSng reads them back. VB
            ' turns Style into its number.
            Dim splitter As String = ";"
            pFontStr = ""
            pFontStr &= pFont.Bold & splitter
            pFontStr &= pFont.FontFamily.Name & splitter
            pFontStr &= pFont.Height & splitter
            pFontStr &= pFont.IsSystemFont & splitter
            pFontStr &= pFont.Italic & splitter
            pFontStr &= pFont.Name & splitter
            pFontStr &= pFont.Size & splitter
            pFontStr &= pFont.SizeInPoints & splitter
            pFontStr &= pFont.Strikeout & splitter
            pFontStr &= pFont.SystemFontName & splitter
            pFontStr &= pFont.Underline & splitter
            pFontStr &= pFont.Style & splitter
            Return pFontStr
        End Function
        Protected Function Str2Font() As Font
            Dim result As Font

            Dim srtArr() As String
            Dim fname As String = ""
            Dim fsize As String = ""
            Dim fstyle As FontStyle = FontStyle.Regular
            Dim tt As Date = Now
            ' Only parts 1, 6 and 11 are read: family name, size and style.
            If pFontStr.Length > 0 Then
                srtArr = pFontStr.Split(";"c)
                fname = srtArr(1)
                fsize = srtArr(6)
                ' The "0" prefix makes an empty field mean Regular. Example: Bold|Italic was
                ' written as "3", which is read back as "03", giving 3.
                fstyle = CInt("0" & srtArr(11))

                ' Only family, size and style are restored; the other saved fields are not used.
                result = New Font(fname, CSng(fsize), fstyle)
            Else
                ' This is the fallback when no font string was saved.
                result = New Font("Arial", 12S)
            End If
            Return result
        End Function
#End Region
#Region "Serialization Function"

        Public Sub New(info As SerializationInfo, context As StreamingContext)
            SetObjectDataInternal(info, context)
        End Sub
        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            ' pFontStr is refreshed from the live Font before the base class writes the fields;
            ' pFont must not be Nothing at this point.
            Me.Font2Str()
            GetObjectDataInternal(info, context)
        End Sub


        Public Overridable Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
            If pLayer IsNot Nothing Then
                LayerName = pLayer.Name
            End If
            ' The Font is rebuilt only after the whole graph has been restored, using the saved
            ' pFontStr.
            pFont = Str2Font()

        End Sub

#End Region
#Region "ICopyAble"

        Public Overrides Function Copy() As Object
            ' The copy is created through the document with an empty name, Me as the insertion
            ' point and the same text.
            Dim Result As ISHGSingleText = pDocument.AddSingleText("", Me, pText)

            ' The Font and AlignmentPoint references are shared with the original. pFontStr, the
            ' bounds cache and the text type are not copied; the bounds are rebuilt on the first
            ' draw.
            Result.pFont = pFont
            Result.pCadHeight = pCadHeight
            Result.pRot = pRot
            Result.pTextHeight = pTextHeight
            Result.pWidthFactor = pWidthFactor
            Result.pUpsideDown = pUpsideDown
            Result.pBackwards = pBackwards
            Result.pAlignment = pAlignment
            Result.pAlignmentPoint = pAlignmentPoint
            Result.pAcadBound = pAcadBound
            ' Attached objects are copied through their own ICopyAble.Copy rather than shared.
            Result.pAttachedObjects = CType(pAttachedObjects, ICopyAble).Copy

            Return Result

        End Function
#End Region

    End Class
End Namespace
