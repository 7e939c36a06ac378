' Implements a free-standing text graph object that holds text, a font, a CAD height and a
' rotation. It draws itself on a Graphics in document coordinates, hit-tests points, joins the
' selection through a single grip point and supports two-phase moves. The Font, Text, Scaled and
' CadHeight setters call SetAEInfo and Document.NotifySubscribers, so they need Document to be
' set. When Scaled is True, the drawing font is sized from CadHeight through the document
' transform and cached; otherwise the user font is used as is. Font is not serializable, so it is
' flattened into a string before saving and rebuilt in the deserialization callback.
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOGeometrics
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports TORTERIO.BeldeTo.Math
Imports System.Runtime.Serialization
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOCollections
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Reflection
Imports System.Windows.Forms
Imports TORTERIO.UIEditors
Imports TORTERIO.References


Namespace TORTERIOGraphObjects
<Serializable()> _
Public Class ISHGText
    Inherits ISHGBase
    Implements ISerializable, IDeserializationCallback
#Region "Properties"

    <DisplayName("Schriftart"), Category("Textinfo")> Public Property Font() As System.Drawing.Font
        Get
            Return pFont
        End Get
        Set(ByVal Value As System.Drawing.Font)
            pFont = Value
            SetAEInfo()
            Document.NotifySubscribers()
        End Set
    End Property

    <DisplayName("Text"), Category("Textinfo"), Editor(GetType(LongTextEditorClass), GetType(System.Drawing.Design.UITypeEditor))> Public Property Text() As String
        Get
            Return pText
        End Get
        Set(ByVal Value As String)
            pText = Value
            SetAEInfo()
            Document.NotifySubscribers()
        End Set
    End Property

    <DisplayName("Skalieren"), Category("Textinfo"), TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))> Public Property Scaled() As Boolean
        Get
            Return pScaled
        End Get
        Set(ByVal Value As Boolean)
            pScaled = Value
            SetAEInfo()
            Document.NotifySubscribers()
        End Set

    End Property

    ''' <summary>
    ''' Values of zero or below are silently ignored, which keeps the height that feeds the scaled
    ''' font size positive.
    ''' </summary>
    <DisplayName("CAD Texthöhe"), Category("Textinfo")> Public Property CadHeight() As Double
        Get
            Return pCadHeight
        End Get
        Set(ByVal Value As Double)
            If Value > 0 Then
                pCadHeight = Value
                SetAEInfo()
                Document.NotifySubscribers()
            End If
        End Set
    End Property

    <Browsable(False)> Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
        Get
            Return GraphObjectType.Text
        End Get
    End Property

#End Region
#Region "private Variablen"

    Private pText As String

    ''' <summary>
    ''' Not serialized: GetObjectData stores it as pFontStr and OnDeserialization rebuilds it. Right
    ''' after the deserializing constructor it therefore still holds this Arial 12 default.
    ''' </summary>
    <NonSerialized()> Private pFont As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Regular)
    ''' <summary>
    ''' Semicolon-separated snapshot of pFont written by Font2Str. Str2Font reads back only the
    ''' family name, the size and the style.
    ''' </summary>
    Private pFontStr As String = ""
    <NonSerialized()> Private Shared m_TypeFieldInfo As Dictionary(Of String, System.Reflection.FieldInfo)

    Private pCadHeight As Double = 1
    Private pScaled As Boolean = False
    ''' <summary>
    ''' Cache for the scaled font. It is rebuilt only when the computed size, family or style changes.
    ''' </summary>
    <NonSerialized()> Private pScaledFont As Font

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New("", "TEXT")
        pText = "Text123"
    End Sub

    Public Sub New(ByVal Point As TORTERIOPoint, ByVal Text As String)
        MyBase.new("", "TEXT")
        Me.pText = Text
        Me.X = Point.X
        Me.Y = Point.Y
    End Sub

    Public Sub New(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Text As String)
        MyBase.New(Name, "TEXT")
        Me.pText = Text
        Me.X = Point.X
        Me.Y = Point.Y
    End Sub

#End Region

    Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics)

        ' Draws only on layers that are not frozen and are plottable.
        If Not Layer.Frozen And LayerPlotable Then

            If Not g Is Nothing Then
                Dim basePoint As PointF
                ' During a move preview the text is drawn at its position plus the pending delta,
                ' while X and Y stay unchanged.
                If pMoveDelta Is Nothing Then
                    basePoint = Document.TransformPoint(Me)
                Else
                    basePoint = Document.TransformPoint(New TORTERIOPoint(X + pMoveDelta.X, Y + pMoveDelta.Y))
                End If

                Dim col As Color
                ' A Nothing colour (Color.Empty) means the layer colour is used, and an alpha of
                ' -1 likewise means the layer alpha is used. Selected text is always drawn fully
                ' opaque.
                If Me.pColor = Nothing Then
                    col = Layer.Color
                Else
                    col = pColor
                End If
                Dim alpha As Int16
                If pAlpha = -1 Then
                    alpha = Layer.Alpha
                Else
                    alpha = pAlpha
                End If
                If Me.pSelected Then
                    alpha = 255
                End If
                Dim myCol As Color = Color.FromArgb(alpha, col)

                ' Both matrices are clones, so rotating TrNew leaves the saved transform untouched
                ' for the restore after drawing.
                Dim TrOld As System.Drawing.Drawing2D.Matrix = g.Transform.Clone

                Dim TrNew As System.Drawing.Drawing2D.Matrix = g.Transform.Clone
                ' Rotates around the base point by the negated readable angle.
                TrNew.RotateAt(-Rot_TextLesb, basePoint)
                g.Transform = TrNew
                Dim sa As String() = New String(0) {}
                Dim drawFont As System.Drawing.Font = Nothing
                ' Line breaks are the two-character sequence backslash-n, not a newline character.
                ' They become | and are split with empty lines dropped, so a | already in the text
                ' also starts a new line, and "A\n\nB" gives two lines.
                If pText.Contains("\n") Then
                    sa = pText.Replace("\n", "|").Split("|".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                Else
                    sa(0) = pText
                End If
                drawFont = ScaledFont
                ' ScaledFont is Nothing when the scaled size is 2 or less, and in that case
                ' nothing is drawn.
                If Not drawFont Is Nothing Then
                    ' The height is measured once for the whole text and reused for every line.
                    ' Each following line moves down by that height minus 3 pixels; with a height
                    ' of 20, the third line (l = 2) sits 34 below the base point.
                    Dim size As SizeF = g.MeasureString(pText, drawFont)
                    For l As Integer = 0 To sa.Length - 1
                        ' Literal backslash-t sequences become real tab characters.
                        sa(l) = sa(l).Replace("\t", vbTab)
                        Using textBrush As New SolidBrush(myCol)
                            g.DrawString(sa(l), drawFont, textBrush, basePoint.X, basePoint.Y + (l * size.Height) - (l * 3))
                        End Using
                    Next
                End If
                g.ResetTransform()
                g.Transform = TrOld

            End If

        End If

    End Sub
    ''' <summary>
    ''' Keeps text readable. The angle plus the document rotation in degrees is normalised into
    ''' 0..360, and inside the open range 90..270 the text is flipped by 180. For example, pRot 100
    ''' with no document rotation returns -80, while pRot -30 normalises to 330 and returns -30. The
    ''' result is the object's own angle and does not include the document rotation.
    ''' </summary>
    Public Function Rot_TextLesb() As Single
        'Text vorne positionieren
        Dim rot As Double
        rot = (((pRot + Math.Math.RadToDegree(Document.Rotation)) Mod 360) + 360) Mod 360
        If rot > 90 AndAlso rot < 270 Then
            Return CSng(pRot - 180)
        Else
            Return CSng(pRot)
        End If

    End Function
    ''' <summary>
    ''' Returns pFont when scaling is off. When scaling is on, CadHeight is mapped to a device size
    ''' and rounded by CInt, which uses banker's rounding, so 2.5 becomes 2. Sizes of 2 or less
    ''' return Nothing; a height mapped to 8.4 gives size 8.
    ''' </summary>
    Private ReadOnly Property ScaledFont() As Font
        Get
            If pScaled Then
                Dim size As Integer = CInt(Document.TransformDist2d(pCadHeight))
                If size > 2 Then
                    ' Rebuilds the cache when the size, family or style differs. The previous font
                    ' is disposed first, so a font returned earlier is disposed once a rebuild
                    ' happens.
                    If pScaledFont Is Nothing OrElse pScaledFont.Size <> size OrElse pScaledFont.FontFamily.Name <> pFont.FontFamily.Name OrElse pScaledFont.Style <> pFont.Style Then
                        If pScaledFont IsNot Nothing Then pScaledFont.Dispose()
                        pScaledFont = New Font(pFont.FontFamily.Name, size, pFont.Style)
                    End If
                    Return pScaledFont
                End If
            Else
                Return pFont
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Hit test that needs Document.Graph for measuring. The query point is rotated back about the
    ''' base point by the readable angle in radians, so an axis-aligned box can be used: it starts
    ''' at the base point and extends right by the measured width and down by the measured height.
    ''' </summary>
    Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
        Dim back As Boolean = False

        If Not document.Graph Is Nothing Then

            Dim basePoint As PointF = Document.TransformPoint(Me)

            'TORTERIOPoint mit Rotationswinkel zurückrechnen
            Point = Math.Math.RotateVector(TORTERIOPoint.FromPointF(basePoint), Point, Rot_TextLesb() * System.Math.PI / 180.0)

            Dim measureFont As Font = ScaledFont

            If Not measureFont Is Nothing Then
                Dim size As SizeF
                ' If measuring throws, size stays zero and only the exact base point can hit.
                Try
                    size = document.Graph.MeasureString(pText, measureFont)
                Catch ex As Exception

                End Try
                If Point.X >= basePoint.X AndAlso Point.X <= basePoint.X + size.Width AndAlso Point.Y >= basePoint.Y AndAlso Point.Y <= basePoint.Y + size.Height Then
                    back = True
                End If
            End If
        End If
        Return back
    End Function

    ''' <summary>
    ''' Returns -1 for every point.
    ''' </summary>
    Public Overrides Function PointOnObject(ByVal Point As TORTERIOPoint) As Integer
        Return -1
    End Function

    ''' <summary>
    ''' The empty body returns False, so area selection never matches text.
    ''' </summary>
    Public Overrides Function AreaIntersects(ByVal area As TORTERIOPoint()) As Boolean

    End Function

    ''' <summary>
    ''' Reverses SelectMe: it removes the grip stored under Name &amp; "TXT_0" and clears the flag
    ''' and the selection while AE updates are suspended. Selection subscribers are notified before
    ''' AE resumes, and a parent polyline gets M_Redraw set to True.
    ''' </summary>
    Public Overrides Sub DeselectMe()
        Document.SuspendAE()
        Document.GripPoints.Remove(Me.Name & "TXT_" & CStr(0))
        pSelected = False
        Document.RemoveSelectedObject(Me)
        Document.ResumeAE()
        Document.NotifySelectionChangedSubscribers()
        If Not Parent Is Nothing AndAlso TypeOf Parent Is ISHGPolyLine Then
            DirectCast(Parent, ISHGPolyLine).M_Redraw = True
        End If
    End Sub
    Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
        Document.SuspendAE()
        ' The grip key doubles as the already-selected check. When ShowGripPoints is False no grip
        ' is stored, so this block runs again on every call. The grip sits at the text's X and Y
        ' with Z set to 0 and carries the object's read-only flag.
        If Document.GripPoints.Item(Me.Name & "TXT_" & CStr(0)) Is Nothing Then
            If ShowGripPoints Then
                Document.GripPoints.Add(New ISHGGripPoint((New TORTERIOPoint(X, Y, 0)), Document, -1, Me, pIsReadonly), Me.Name & "TXT_" & CStr(0))
            End If
            Document.Add2SelectedObject(Me, , MultiSelect)
            pSelected = True
            Document.NotifySelectionChangedSubscribers()
        End If
        Document.ResumeAE()
        If Not Parent Is Nothing AndAlso TypeOf Parent Is ISHGPolyLine Then
            DirectCast(Parent, ISHGPolyLine).M_Redraw = False
        End If
    End Sub

    ''' <summary>
    ''' Returns RectangleF.Empty whether or not a document is attached.
    ''' </summary>
    Public Overrides Function GetBounds() As System.Drawing.RectangleF
        Dim p As New RectangleF

        If Not Document Is Nothing Then
            Return RectangleF.Empty
        Else
            Return RectangleF.Empty
        End If
    End Function

    Public Overrides Sub AddChild(ByVal Child As ISHGBase)
        ' Children are recorded by name only, with the child's name used as both key and value.
        pChilds.Add(Child.Name, Child.Name)
        SetAEInfo()
    End Sub

    Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)
        pChilds.Remove(Child.Name)
        SetAEInfo()
    End Sub

    Public Overrides Sub UpdateChilds()
        SetAEInfo()
    End Sub

    ''' <summary>
    ''' Starts or updates a move preview, and Draw applies the delta until MoveEnd commits it.
    ''' </summary>
    Public Overrides Sub MoveDelta(ByVal Point As TORTERIOPoint)
        pMoveDelta = Point
        Document.NotifySubscribers()
    End Sub
    ''' <summary>
    ''' Needs a prior MoveDelta. The delta is added to the stored coordinates and then cleared, so
    ''' Draw returns to the plain position.
    ''' </summary>
    Public Overrides Sub MoveEnd()
        Me.pX += pMoveDelta.X
        Me.pY += pMoveDelta.Y
        pMoveDelta = Nothing
    End Sub

    ''' <summary>
    ''' Neither RotateDelta nor RotateEnd changes the object.
    ''' </summary>
    Public Overrides Sub RotateDelta(ByVal radDegree As Double)
    End Sub

    Public Overrides Sub RotateEnd(ByVal abort As Boolean)
    End Sub

#Region "IDeserializationCallback"


    ''' <summary>
    ''' Writes twelve fields, each ending in a semicolon, so splitting gives thirteen entries with
    ''' an empty last one. Str2Font reads index 1 for the family name, 6 for the size and 11 for the
    ''' style. CStr of the FontStyle enum writes its numeric value, so bold italic gives 3.
    ''' </summary>
    Private Function Font2Str() As String
        pFontStr = ""
        pFontStr &= CStr(pFont.Bold) & ";"
        pFontStr &= pFont.FontFamily.Name & ";"
        pFontStr &= CStr(pFont.Height) & ";"
        pFontStr &= CStr(pFont.IsSystemFont) & ";"
        pFontStr &= CStr(pFont.Italic) & ";"
        pFontStr &= pFont.Name & ";"
        pFontStr &= CStr(pFont.Size) & ";"
        pFontStr &= CStr(pFont.SizeInPoints) & ";"
        pFontStr &= CStr(pFont.Strikeout) & ";"
        pFontStr &= pFont.SystemFontName & ";"
        pFontStr &= CStr(pFont.Underline) & ";"
        pFontStr &= CStr(pFont.Style) & ";"
        Return pFontStr
    End Function

    ''' <summary>
    ''' Size is written with the current culture's decimal separator and read with either a comma or a dot.
    ''' </summary>
    Private Function Str2Font() As System.Drawing.Font
        Dim style As System.Drawing.FontStyle
        If pFontStr.Length > 0 Then
            Dim flds() As String = pFontStr.Split(";")
            Dim Name As String = flds(1)
            Dim Size As String = flds(6)
            style = FontStyle.Regular
            ' The leading "0" lets an empty field convert to 0 (Regular); "3" becomes "03" and
            ' converts to 3.
            style = CInt("0" & flds(11))
            Dim ff As System.Drawing.Font
            ff = New System.Drawing.Font(Name, Single.Parse(Size.Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture), style)
            Return ff
        Else
            ' Without a stored string the font falls back to Arial 12.
            Return New Font("Arial", 12)
        End If
    End Function

    ''' <summary>
    ''' Only restores stored fields; pFont is rebuilt later in OnDeserialization.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New()
        Me.SetObjectDataInternal(info, context)
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' Font2Str must run first so that pFontStr reflects the current font when the fields are
        ' written.
        Font2Str()
        Me.GetObjectDataInternal(info, context)
    End Sub

    ''' <summary>
    ''' Resyncs LayerName from the restored layer and rebuilds pFont from pFontStr.
    ''' </summary>
    Public Overridable Sub OnDeserialization(ByVal sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization
        If pLayer IsNot Nothing Then
            LayerName = pLayer.Name
        End If
        pFont = Str2Font()
    End Sub

#End Region

    ''' <summary>
    ''' Creates the copy through the document's AddText at this object's position and then copies
    ''' the style fields directly, skipping setter notifications. The Font instance is shared with
    ''' the original rather than cloned, and attached objects are copied through ICopyAble.
    ''' </summary>
    Public Overrides Function Copy() As Object
        Dim neu As ISHGText
        neu = pDocument.AddText("", DirectCast(Me, TORTERIOPoint), pText)
        neu.pFont = pFont
        neu.pCadHeight = pCadHeight
        neu.pScaled = pScaled
        neu.pRot = pRot
        neu.pAttachedObjects = CType(pAttachedObjects, ICopyAble).Copy
        Return neu
    End Function


End Class
End Namespace
