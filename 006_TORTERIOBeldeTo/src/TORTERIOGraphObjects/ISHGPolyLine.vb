' Represents a polyline or polygon as an array of CAD vertices and handles its drawing, hit
' testing, selection grips, interactive creation and moving inside a document. Draw maps the
' vertices to screen space through ApplyMatrix and the document transform, adding any pending move
' delta, or uses screen points captured by FixedScreen. Creation runs BeginDraw, then
' SetCurrentPoint and AddPoint while the last element serves as the moving point, then EndDraw
' trims that point. Measurement labels for area, cumulative lengths and segment lengths are
' separate text objects registered in the document's GraphObjects and tracked with per-label
' offsets. GenerateMeasuringObjects builds these labels and GetOffsetPnts records how far they sit
' from their anchors. Most property setters store a value and ask document subscribers to redraw,
' and the measurement switches also rebuild the affected labels.
Imports TORTERIO.BeldeTo.Math
Imports TORTERIO.TORTERIOCollections
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports TORTERIO.TORTERIOGeometrics


Namespace TORTERIOGraphObjects
    ''' <summary>
    ''' Grafischer Polygonzug
    ''' </summary>
    <Serializable()> _
    Public Class ISHGPolyLine
        Inherits ISHGBase
        Implements System.Runtime.Serialization.ISerializable, System.Runtime.Serialization.IDeserializationCallback
        Implements ISnapPointPopulate

        ''' <summary>
        ''' Vertices in CAD coordinates. A closed polygon stores no repeated closing vertex; the
        ''' last-to-first segment is implied wherever Closed is checked. While interactive drawing
        ''' is active, the last element is the moving point that SetCurrentPoint replaces.
        ''' </summary>
        Private pPoints As TORTERIOGeometrics.TORTERIOPoint()
        ''' <summary>
        ''' On by default, but Draw fills only closed objects with more than two points.
        ''' </summary>
        Private pFilled As Boolean = True
        Private pClosed As Boolean = False
        ''' <summary>
        ''' True from BeginDraw until EndDraw. While it is set, Draw strokes open lines even for a
        ''' closed object and skips the fill.
        ''' </summary>
        Private pBeginDraw As Boolean = False
        ''' <summary>
        ''' Screen coordinates captured when FixedScreen is switched on. In fixed-screen mode Draw,
        ''' PointInObject and SelectMe use these instead of pPoints, and switching FixedScreen off
        ''' converts them back into pPoints.
        ''' </summary>
        Private pScreenPoints As PointF()
        ''' <summary>
        ''' Annotation points; element 0 backs the AnnotationPoint property.
        ''' </summary>
        Private pAnnoPoints As ArrayList
        ''' <summary>
        ''' Master switch for label maintenance. While it is false, GenerateMeasuringObjects does
        ''' nothing and the labels already in the document stay as they are.
        ''' </summary>
        Private pM_Redraw As Boolean = True
        Private pM_Show As Boolean = False
        ''' <summary>
        ''' Flags that choose which label groups GenerateMeasuringObjects builds: segment lengths at
        ''' segment midpoints, a total at the last vertex, cumulative lengths at each segment end,
        ''' and the area. The total and cumulative flags share one label group.
        ''' </summary>
        Private pM_SingleLengths As Boolean = False
        Private pM_GesLength As Boolean = False
        Private pM_PointLengths As Boolean = False
        ''' <summary>
        ''' Stays true only for a closed object: the M_Area setter forces it to false when open, and
        ''' the Closed setter copies the closed state into it.
        ''' </summary>
        Private pM_Area As Boolean = False
        ''' <summary>
        ''' Label groups and their offset groups, each keyed by label name. A label group holds the
        ''' text objects that are also registered in the document's GraphObjects. An offset group
        ''' holds one ISHGPoint per label, whose X and Y give the label's displacement from its
        ''' anchor. Clearing a label group leaves its offsets in place, so a label recreated under
        ''' the same name returns to the same displacement.
        ''' </summary>
        Private pM_PntObjects As TORTERIOHashArrayList
        Private pM_PntObjOffsets As TORTERIOHashArrayList
        Private pM_LineObjects As TORTERIOHashArrayList
        Private pM_LineObjOffsets As TORTERIOHashArrayList
        Private pM_AreaObjects As TORTERIOHashArrayList
        Private pM_AreaObjOffsets As TORTERIOHashArrayList
        ''' <summary>
        ''' Custom numeric format strings handed to Format together with the scaled value; for
        ''' example 12.345 with "#0.00" gives "12.35", with the decimal separator taken from the
        ''' current culture.
        ''' </summary>
        Private pM_AreaFormat As String = "#0.00 m²"
        Private pM_PntLenFormat As String = "#0.00"
        Private pM_LineLenFormat As String = "#0.00"
        Private pM_GesLenFormat As String = "#0.00"
        ''' <summary>
        ''' Per-group text styles. Each Faktor multiplies the measured value before it is formatted,
        ''' so a factor of 100 turns a length of 2.5 into "250.00" with the default format.
        ''' </summary>
        Private pM_PntColor As Color = Color.FromArgb(255, 0, 128, 255)
        Private pM_PntAlpha As Short = 255
        Private pM_PntFont As Font = New Font("Arial Black", 12, FontStyle.Regular)
        Private pM_PntFaktor As Double = 1
        Private pM_LineColor As Color = Color.FromArgb(255, 0, 128, 255)
        Private pM_LineAlpha As Short = 255
        Private pM_LineFont As Font = New Font("Arial Black", 12, FontStyle.Regular)
        Private pM_LineFaktor As Double = 1
        Private pM_AreaColor As Color = Color.FromArgb(-16744384)
        Private pM_AreaAlpha As Short = 255
        Private pM_AreaFont As Font = New Font("Arial Black", 12, FontStyle.Regular)
        Private pM_AreaFaktor As Double = 1
        Private pM_GesLenColor As Color = Color.Red
        Private pM_GesLenAlpha As Short = 255
        Private pM_GesLenFont As Font = New Font("Arial Black", 12, FontStyle.Bold)
        Private pM_GesLenFaktor As Double = 1
        ''' <summary>
        ''' Not serialized. GetAnnPnt creates it when it is missing and clears it on each
        ''' recomputation.
        ''' </summary>
        <NonSerialized()> _
        Public AnnoPoints As ArrayList
        ''' <summary>
        ''' Reusable output buffer for ApplyMatrix. It is not serialized, so it is rebuilt on first
        ''' use after loading.
        ''' </summary>
        <NonSerialized()> _
        Private pMatrixTransformedPoints As TORTERIOGeometrics.TORTERIOPoint()

        <ComponentModel.DisplayName("Geschlossen"), ComponentModel.Category("Polygoninfo"), TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))> _
        Public Property Closed() As Boolean
            Get
                Return pClosed
            End Get
            Set(ByVal Value As Boolean)
                pClosed = Value
                Me.SetAEInfo()
                Me.Document.NotifySubscribers(Nothing, New TORTERIODocuments.RequestRedrawEventArgs("Poly Prop Closed Set"))
                ' Opening or closing adds or removes the closing segment, so all three label
                ' groups are rebuilt. The area flag follows the closed state.
                Me.pM_Area = Value
                Me.GenerateMeasuringObjects(True, True, True)
            End Set
        End Property
        ''' <summary>
        ''' Only changes how Draw fills closed polygons. The labels do not depend on it, so nothing
        ''' is regenerated.
        ''' </summary>
        <ComponentModel.DisplayName("Gefüllt"), ComponentModel.Category("Polygoninfo"), TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))> _
        Public Property Filled() As Boolean
            Get
                Return pFilled
            End Get
            Set(ByVal Value As Boolean)
                pFilled = Value
                Me.SetAEInfo()
                Me.Document.NotifySubscribers(Nothing, New TORTERIODocuments.RequestRedrawEventArgs("Poly Prop Filled Set"))
            End Set
        End Property
        ''' <summary>
        ''' The array reference is stored as given, so later changes to the caller's array show up
        ''' here. Labels are not rebuilt in this setter; GenerateMeasuringObjects must run
        ''' afterwards for lengths and area to match the new vertices.
        ''' </summary>
        <ComponentModel.Browsable(False)> _
        Public Property Points() As TORTERIOGeometrics.TORTERIOPoint()
            Get
                Return pPoints
            End Get
            Set(ByVal Value As TORTERIOGeometrics.TORTERIOPoint())
                Me.SetAEInfo()
                pPoints = Value
                Me.Document.NotifySubscribers(Nothing, New TORTERIODocuments.RequestRedrawEventArgs("Poly Prop Points Set"))
            End Set
        End Property


        ''' <summary>
        ''' Reads element 0 of the annotation list, or Nothing when the list is missing or empty.
        ''' Setting creates the list on demand and replaces only element 0, leaving any further
        ''' annotation points intact.
        ''' </summary>
        <ComponentModel.Browsable(False)> _
       Public Property AnnotationPoint() As TORTERIOGeometrics.TORTERIOPoint
            Get
                If pAnnoPoints IsNot Nothing AndAlso pAnnoPoints.Count > 0 Then
                    Return DirectCast(pAnnoPoints(0), TORTERIOGeometrics.TORTERIOPoint)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal Value As TORTERIOGeometrics.TORTERIOPoint)
                If pAnnoPoints Is Nothing Then
                    pAnnoPoints = New ArrayList
                End If
                If pAnnoPoints.Count = 0 Then
                    pAnnoPoints.Add(Value)
                Else
                    pAnnoPoints(0) = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Exposes the list itself rather than a copy; replacing it also changes what
        ''' AnnotationPoint reads.
        ''' </summary>
        <ComponentModel.Browsable(False)> _
        Public Property AnnotationPoints() As ArrayList
            Get
                Return pAnnoPoints
            End Get
            Set(ByVal Value As ArrayList)
                pAnnoPoints = Value
            End Set
        End Property

        <ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property GraphObjectType() As BeldeTo.GraphObjectType
            Get
                Return BeldeTo.GraphObjectType.PolyLine
            End Get
        End Property

        ''' <summary>
        ''' Turning this on first records how far each existing label sits from its anchor
        ''' (GetOffsetPnts), so the next regeneration puts the labels back at those displacements.
        ''' Turning it off only stops regeneration.
        ''' </summary>
        <ComponentModel.Browsable(False)> _
        Public Property M_Redraw() As Boolean
            Get
                Return Me.pM_Redraw
            End Get
            Set(ByVal Value As Boolean)
                Me.pM_Redraw = Value
                If Value Then
                    Me.GetOffsetPnts()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Rebuilds all three label groups. When switched off, the clearing step removes every
        ''' label and nothing is rebuilt. The notification comes after the rebuild so that the
        ''' redraw sees the new labels.
        ''' </summary>
        <ComponentModel.DisplayName("Messwerte anzeigen"), ComponentModel.Category("Messen-Allgemein"), TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))> _
        Public Property M_Show() As Boolean
            Get
                Return Me.pM_Show
            End Get
            Set(ByVal Value As Boolean)
                Me.pM_Show = Value
                Me.GenerateMeasuringObjects(True, True, True)
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        ''' <summary>
        ''' Rebuilds only the segment-length group. Switching it off clears that group and leaves
        ''' the other labels alone.
        ''' </summary>
        <ComponentModel.DisplayName("Einzellängen"), ComponentModel.Category("Messen-Allgemein"), TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))> _
        Public Property M_SingleLengths() As Boolean
            Get
                Return Me.pM_SingleLengths
            End Get
            Set(ByVal Value As Boolean)
                Me.pM_SingleLengths = Value
                Me.GenerateMeasuringObjects(False, False, True)
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        ''' <summary>
        ''' The total and the cumulative lengths share the _PntLen_ labels, so both flags rebuild
        ''' that one group.
        ''' </summary>
        <ComponentModel.DisplayName("Gesamtlänge"), ComponentModel.Category("Messen-Allgemein"), TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))> _
        Public Property M_GesLength() As Boolean
            Get
                Return Me.pM_GesLength
            End Get
            Set(ByVal Value As Boolean)
                Me.pM_GesLength = Value
                Me.GenerateMeasuringObjects(False, True, False)
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        ''' <summary>
        ''' With only M_GesLength on, the rebuilt group holds a single label at the last segment
        ''' end; with this flag on, it holds one label per segment end.
        ''' </summary>
        <ComponentModel.DisplayName("Abschnittlängen"), ComponentModel.Category("Messen-Allgemein"), TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))> _
        Public Property M_PointLengths() As Boolean
            Get
                Return Me.pM_PointLengths
            End Get
            Set(ByVal Value As Boolean)
                Me.pM_PointLengths = Value
                Me.GenerateMeasuringObjects(False, True, False)
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        ''' <summary>
        ''' An open polyline has no area, so the flag is forced to false unless Closed is set. Only
        ''' the area group is rebuilt.
        ''' </summary>
        <ComponentModel.DisplayName("Fläche"), ComponentModel.Category("Messen-Allgemein"), TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))> _
        Public Property M_Area() As Boolean
            Get
                Return Me.pM_Area
            End Get
            Set(ByVal Value As Boolean)
                If pClosed Then
                    Me.pM_Area = Value
                Else
                    Me.pM_Area = False
                End If

                Me.GenerateMeasuringObjects(True, False, False)
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property

        ''' <summary>
        ''' Style setters like this one only store the value and request a redraw. Labels that
        ''' already exist keep their old text, format, font, color, alpha and factor until the next
        ''' GenerateMeasuringObjects call rewrites them.
        ''' </summary>
        <ComponentModel.DisplayName("Format"), ComponentModel.Category("Messen-Fläche")> _
         Public Property M_AreaFormat() As String
            Get
                Return Me.pM_AreaFormat
            End Get
            Set(ByVal Value As String)
                Me.pM_AreaFormat = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Format"), ComponentModel.Category("Messen-Abschnittslängen")> _
        Public Property M_PntLenFormat() As String
            Get
                Return Me.pM_PntLenFormat
            End Get
            Set(ByVal Value As String)
                Me.pM_PntLenFormat = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Format"), ComponentModel.Category("Messen-Gesamtlänge")> _
        Public Property M_GEsLenFormat() As String
            Get
                Return Me.pM_GesLenFormat
            End Get
            Set(ByVal Value As String)
                Me.pM_GesLenFormat = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Format"), ComponentModel.Category("Messen-Einzellängen")> _
        Public Property M_LineLenFormat() As String
            Get
                Return Me.pM_LineLenFormat
            End Get
            Set(ByVal Value As String)
                Me.pM_LineLenFormat = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Schriftart"), ComponentModel.Category("Messen-Fläche")> _
        Public Property M_AreaFont() As Font
            Get
                Return Me.pM_AreaFont
            End Get
            Set(ByVal Value As Font)
                Me.pM_AreaFont = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Schriftart"), ComponentModel.Category("Messen-Abschnittslängen")> _
        Public Property M_PntFont() As Font
            Get
                Return Me.pM_PntFont
            End Get
            Set(ByVal Value As Font)
                Me.pM_PntFont = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Schriftart"), ComponentModel.Category("Messen-Gesamtlänge")> _
        Public Property M_GesLenFont() As Font
            Get
                Return Me.pM_GesLenFont
            End Get
            Set(ByVal Value As Font)
                Me.pM_GesLenFont = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Schriftart"), ComponentModel.Category("Messen-Einzellängen")> _
        Public Property M_LineFont() As Font
            Get
                Return Me.pM_LineFont
            End Get
            Set(ByVal Value As Font)
                Me.pM_LineFont = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property

        ''' <summary>
        ''' Color and alpha are stored separately, and both are passed to each label of the group
        ''' when it is rebuilt.
        ''' </summary>
        <ComponentModel.DisplayName("Farbe"), ComponentModel.Category("Messen-Fläche")> _
        Public Property M_AreaColor() As Color
            Get
                Return Me.pM_AreaColor
            End Get
            Set(ByVal Value As Color)
                Me.pM_AreaColor = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Farbe"), ComponentModel.Category("Messen-Abschnittslängen")> _
        Public Property M_PntColor() As Color
            Get
                Return Me.pM_PntColor
            End Get
            Set(ByVal Value As Color)
                Me.pM_PntColor = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Farbe"), ComponentModel.Category("Messen-Gesamtlänge")> _
        Public Property M_GesLenColor() As Color
            Get
                Return Me.pM_GesLenColor
            End Get
            Set(ByVal Value As Color)
                Me.pM_GesLenColor = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Farbe"), ComponentModel.Category("Messen-Einzellängen")> _
        Public Property M_LineColor() As Color
            Get
                Return Me.pM_LineColor
            End Get
            Set(ByVal Value As Color)
                Me.pM_LineColor = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property

        ''' <summary>
        ''' Stored as given, with no range check here, and copied to each label of this group during
        ''' generation.
        ''' </summary>
        <ComponentModel.DisplayName("Alpha"), ComponentModel.Category("Messen-Fläche")> _
       Public Property M_AreaAlpha() As Short
            Get
                Return Me.pM_AreaAlpha
            End Get
            Set(ByVal Value As Short)
                Me.pM_AreaAlpha = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Alpha"), ComponentModel.Category("Messen-Abschnittslängen")> _
        Public Property M_PntAlpha() As Short
            Get
                Return Me.pM_PntAlpha
            End Get
            Set(ByVal Value As Short)
                Me.pM_PntAlpha = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Alpha"), ComponentModel.Category("Messen-Gesamtlänge")> _
        Public Property M_GesLenAlpha() As Short
            Get
                Return Me.pM_GesLenAlpha
            End Get
            Set(ByVal Value As Short)
                Me.pM_GesLenAlpha = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Alpha"), ComponentModel.Category("Messen-Einzellängen")> _
        Public Property M_LineAlpha() As Short
            Get
                Return Me.pM_LineAlpha
            End Get
            Set(ByVal Value As Short)
                Me.pM_LineAlpha = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property

        ''' <summary>
        ''' Applies only to the final total label. The cumulative labels before it use M_PntFaktor
        ''' on the same running sum, so the two can differ; for example, a sum of 10 with a factor
        ''' of 0.001 shows "0.01".
        ''' </summary>
        <ComponentModel.DisplayName("Längenfaktor"), ComponentModel.Category("Messen-Gesamtlänge")> _
        Public Property M_GesLenFaktor() As Double
            Get
                Return Me.pM_GesLenFaktor
            End Get
            Set(ByVal Value As Double)
                Me.pM_GesLenFaktor = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Faktor"), ComponentModel.Category("Messen-Abschnittslängen")> _
        Public Property M_PntFaktor() As Double
            Get
                Return Me.pM_PntFaktor
            End Get
            Set(ByVal Value As Double)
                Me.pM_PntFaktor = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Faktor"), ComponentModel.Category("Messen-Fläche")> _
        Public Property M_AreaFaktor() As Double
            Get
                Return Me.pM_AreaFaktor
            End Get
            Set(ByVal Value As Double)
                Me.pM_AreaFaktor = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property
        <ComponentModel.DisplayName("Faktor"), ComponentModel.Category("Messen-Einzellängen")> _
        Public Property M_LineFaktor() As Double
            Get
                Return Me.pM_LineFaktor
            End Get
            Set(ByVal Value As Double)
                Me.pM_LineFaktor = Value
                Me.Document.NotifySubscribers(Nothing, Nothing)
            End Set
        End Property

        <ComponentModel.DisplayName("Fläche"), ComponentModel.Category("Geometrie")> _
        Public ReadOnly Property Area() As Double
            Get
                ' Only a closed polygon has an area; the open case returns 0 without reading the
                ' points. The vertices are copied into an ArrayList because CalcArea takes one.
                If pClosed Then
                    Dim pntar As New ArrayList
                    For i As Integer = 0 To Me.pPoints.Length - 1
                        pntar.Add(Me.pPoints(i))
                    Next
                    Return TORTERIO.BeldeTo.Math.Math.CalcArea(pntar)
                Else
                    Return 0.0
                End If
            End Get
        End Property

        <ComponentModel.DisplayName("Umfang/Länge"), ComponentModel.Category("Geometrie")> _
         Public ReadOnly Property Perimeter() As Double
            Get
                Dim per As Double = 0.0
                ' Sums the distances between consecutive vertices, and for a closed object the
                ' last iteration adds the closing segment. Example: the unit square
                ' (0,0),(1,0),(1,1),(0,1) gives 3 when open and 4 when closed. Fewer than two
                ' points give 0.
                If pPoints IsNot Nothing AndAlso pPoints.Length > 1 Then
                    For i As Integer = 0 To Me.pPoints.Length - 2
                        per += GetDist2d(pPoints(i), pPoints(i + 1))
                        If pClosed AndAlso i = pPoints.Length - 2 Then
                            per += GetDist2d(pPoints(i + 1), pPoints(0))
                        End If
                    Next
                End If
                Return per
            End Get
        End Property

        ''' <summary>
        ''' Switching on takes a snapshot of the current CAD points as screen points. Switching off
        ''' maps the possibly edited screen points back into pPoints. Both conversions run before
        ''' the flag changes, and both are skipped when there is no document.
        ''' </summary>
        Public Overrides Property FixedScreen() As Boolean
            Get
                Return pFixedScreen
            End Get
            Set(ByVal Value As Boolean)
                If Value Then
                    If Me.pDocument IsNot Nothing Then
                        pScreenPoints = Me.pDocument.TransformPoints(pPoints)
                    End If
                Else
                    If Me.pDocument IsNot Nothing Then
                        pPoints = Me.pDocument.TransformPointsCAD(pScreenPoints)
                    End If
                End If
                Me.SetAEInfo()
                pFixedScreen = Value
            End Set
        End Property

        ''' <summary>
        ''' Each constructor passes "POLY" to the base. None of them builds labels, so with
        ''' ShowMeasure set the labels appear only once GenerateMeasuringObjects is called.
        ''' </summary>
        Public Sub New(ByVal Name As String)
            MyBase.New(Name, "POLY")
        End Sub
        Public Sub New(ByVal Name As String, ByVal Points As TORTERIOGeometrics.TORTERIOPoint(), Optional ByVal ShowMeasure As Boolean = False)
            MyBase.New(Name, "POLY")
            Me.pPoints = Points
            Me.pM_Show = ShowMeasure
        End Sub
        Public Sub New(ByVal Name As String, ByVal Points As TORTERIOGeometrics.TORTERIOPoint(), ByVal AnnoPoint As TORTERIOGeometrics.TORTERIOPoint)
            MyBase.New(Name, "POLY")
            Me.pPoints = Points
            Me.pM_Show = False
            Me.pAnnoPoints = New ArrayList
            pAnnoPoints.Add(AnnoPoint)
        End Sub
        Public Sub New(ByVal Name As String, ByVal Points As TORTERIOGeometrics.TORTERIOPoint(), ByVal ShowMeasure As Boolean, ByVal AnnoPoint As TORTERIOGeometrics.TORTERIOPoint)
            MyBase.New(Name, "POLY")
            Me.pPoints = Points
            Me.pM_Show = ShowMeasure
            Me.pAnnoPoints = New ArrayList
            pAnnoPoints.Add(AnnoPoint)
        End Sub
        ''' <summary>
        ''' The given ArrayList is kept by reference as the annotation list.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Points As TORTERIOGeometrics.TORTERIOPoint(), ByVal AnnoPoints As ArrayList)
            MyBase.New(Name, "POLY")
            Me.pPoints = Points
            Me.pM_Show = False
            Me.pAnnoPoints = AnnoPoints
        End Sub
        Public Sub New(ByVal Name As String, ByVal Points As TORTERIOGeometrics.TORTERIOPoint(), ByVal ShowMeasure As Boolean, ByVal AnnoPoints As ArrayList)
            MyBase.New(Name, "POLY")
            Me.pPoints = Points
            Me.pM_Show = ShowMeasure
            Me.pAnnoPoints = AnnoPoints
        End Sub

        ''' <summary>
        ''' Draws the shape in screen space. It uses the matrix-transformed CAD points, shifted by
        ''' the move-preview delta when one is set, or the captured screen points in fixed-screen
        ''' mode. Closed objects outside drawing mode are optionally filled and then outlined;
        ''' everything else is drawn as open lines. Any exception is swallowed, so a bad state
        ''' leaves the shape undrawn instead of raising an error.
        ''' </summary>
        Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics)
            Try
                Dim Filled As Boolean = Me.pFilled
                ' Two points enclose no area, so a two-point object is never filled even when
                ' pFilled is set.
                If Filled AndAlso Points.Length = 2 Then Filled = False
                ' Assigns a constant layer name when no layer is attached, before the frozen and
                ' plotable checks read Layer.
                If Me.Layer Is Nothing Then
                    Me.LayerName = "TORTERIO"
                End If
                ' Nothing is drawn on a frozen or non-plotable layer.
                If Not Me.Layer.Frozen And Me.LayerPlotable Then
                    If Me.Document.Graph IsNot Nothing Then
                        If pPoints Is Nothing Then
                            Exit Sub
                        End If
                        'Transformationsmatrix anwenden
                        Dim points As TORTERIOGeometrics.TORTERIOPoint() = Me.ApplyMatrix(Me.pPoints)
                        ' The points array may be the shared ApplyMatrix buffer, so it is only
                        ' used within this call.
                        Dim scrpnts As PointF()
                        ' Fixed-screen mode ignores both the matrix and the move delta and draws
                        ' the captured screen points as they are.
                        If pFixedScreen Then
                            scrpnts = pScreenPoints
                        Else
                            ' During a move preview the delta is added to new point objects while
                            ' pPoints stays unchanged until MoveEnd. Example: vertex (10,5) with
                            ' delta (2,-1) is drawn at the screen position of (12,4).
                            If pMoveDelta Is Nothing Then
                                scrpnts = Me.Document.TransformPoints(points)
                            Else
                                Dim movedPoints(points.Length - 1) As TORTERIOGeometrics.TORTERIOPoint
                                For i As Integer = 0 To points.Length - 1
                                    movedPoints(i) = New TORTERIOGeometrics.TORTERIOPoint(points(i).X + Me.pMoveDelta.X, points(i).Y + Me.pMoveDelta.Y)
                                Next
                                scrpnts = Me.Document.TransformPoints(movedPoints)
                            End If
                        End If
                        Dim pn As Pen = Me.Document.BrushManager.GetPenForElement(Me)
                        ' A LineWidth of -1 with a positive CAD width means a width in drawing
                        ' units. It is scaled by the matrix X scale and converted to a screen
                        ' distance. Example: a CAD width of 0.5 with ScaleX 2 passes 1.0 to
                        ' TransformDist2d. Any other positive LineWidth gives a 1-pixel pen.
                        If Me.LineWidth = -1 AndAlso Me.LineWidthCAD > 0 Then
                            pn.Width = CSng(Me.Document.TransformDist2d(Me.LineWidthCAD * If(Me.Matrix IsNot Nothing, Me.Matrix.ScaleX, 1.0)))
                        ElseIf Me.LineWidth > 0 Then
                            pn.Width = 1
                        End If

                        ' A closed object outside drawing mode is drawn as a polygon. During
                        ' drawing, or when the object is open, only the connecting lines are
                        ' drawn, so no closing segment appears.
                        If scrpnts.Length > 0 AndAlso Not Me.pBeginDraw AndAlso Me.pClosed Then
                            If Filled AndAlso Not Me.pBeginDraw Then
                                Dim b As Brush = Me.Document.BrushManager.GetBrushForElement(Me)
                                Dim ownBrush As Boolean = False
                                ' When the area, cumulative and segment labels are all enabled,
                                ' the fill uses a light grey brush created here and disposed right
                                ' after. The element brush from the manager is not disposed.
                                If Filled And Me.M_Area And Me.M_PointLengths And Me.M_SingleLengths Then
                                    b = New SolidBrush(Color.FromArgb(230, 230, 230))
                                    ownBrush = True
                                End If
                                g.FillPolygon(b, scrpnts)
                                If ownBrush Then b.Dispose()

                            End If
                            g.DrawPolygon(Me.Document.BrushManager.GetPenForElement(Me), scrpnts)
                        Else
                            Try
                                ' DrawLines throws for fewer than two points; that error is
                                ' swallowed here.
                                g.DrawLines(pn, scrpnts)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Without a matrix, or with an identity matrix, the input array is returned as it is.
        ''' Otherwise the coordinates are always read from pPoints and written into the
        ''' pMatrixTransformedPoints buffer. That buffer is sized to pPoints when it is first allocated or the point count changes, and
        ''' overwritten on every call. Callers must not keep the returned array across calls.
        ''' </summary>
        Protected Overloads Overrides Function ApplyMatrix(ByVal points As TORTERIOGeometrics.TORTERIOPoint()) As TORTERIOGeometrics.TORTERIOPoint()
            If Me.Matrix IsNot Nothing AndAlso Not Me.Matrix.IsIdentity Then
                If pMatrixTransformedPoints Is Nothing OrElse pMatrixTransformedPoints.Length <> Me.pPoints.Length Then
                    ReDim pMatrixTransformedPoints(0 To Me.pPoints.Length - 1)
                End If
                For i As Integer = 0 To pMatrixTransformedPoints.Length - 1
                    If pMatrixTransformedPoints(i) Is Nothing Then
                        pMatrixTransformedPoints(i) = New TORTERIOGeometrics.TORTERIOPoint
                    End If
                    pMatrixTransformedPoints(i).X = pPoints(i).X
                    pMatrixTransformedPoints(i).Y = pPoints(i).Y
                    Me.Matrix.ConvertCoords(pMatrixTransformedPoints(i).X, pMatrixTransformedPoints(i).Y)
                Next
                Return pMatrixTransformedPoints
            End If
            Return points
        End Function

        ''' <summary>
        ''' Maintains the measurement labels as ISHGText objects in the document. The three flags
        ''' choose which groups are removed first, and a switched-off M_Show removes every group
        ''' regardless of the flags. Rebuilding then creates or updates labels only for the enabled
        ''' measurements, reusing labels found by name along with their stored offsets. Document
        ''' notifications are suppressed throughout, and the previous suppression state is restored
        ''' at the end, also after a swallowed exception.
        ''' </summary>
        Public Sub GenerateMeasuringObjects(ByVal RegenArea As Boolean, ByVal RegenPntLens As Boolean, ByVal RegenLineLens As Boolean)
            ' Saves the caller's suppression state so that a nested call does not switch
            ' notifications back on too early.
            Dim bold As Boolean = Me.pDocument.DropNotifySubscribers
            Try
                Me.pDocument.DropNotifySubscribers = True
                If Me.pM_Redraw Then
                    ' Removal takes the labels out of the document and empties the tracking list,
                    ' but keeps the offset lists, so recreated labels return to their earlier
                    ' displacement.
                    If Me.pM_Show = False OrElse RegenArea Then
                        If Not Me.pM_AreaObjects Is Nothing Then
                            For Each label As ISHGText In Me.pM_AreaObjects
                                Me.pDocument.GraphObjects.Remove(label.Name)
                            Next
                            Me.pM_AreaObjects.Clear()
                        End If
                    End If
                    If Me.pM_Show = False OrElse RegenPntLens Then
                        If Not Me.pM_PntObjects Is Nothing Then
                            For Each label As ISHGText In Me.pM_PntObjects
                                Me.pDocument.GraphObjects.Remove(label.Name)
                            Next
                            Me.pM_PntObjects.Clear()
                        End If
                    End If
                    If Me.pM_Show = False OrElse RegenLineLens Then
                        If Not Me.pM_LineObjects Is Nothing Then
                            For Each label As ISHGText In Me.pM_LineObjects
                                Me.pDocument.GraphObjects.Remove(label.Name)
                            Next
                            Me.pM_LineObjects.Clear()
                        End If
                    End If

                    ' Nothing is built while measurements are hidden or when there are no
                    ' vertices.
                    If Me.pM_Show AndAlso Me.pPoints IsNot Nothing Then
                        If Me.pM_Area Then
                            Dim txt As ISHGText
                            ' The area label is looked up in the document only if the group list
                            ' exists. After a clear the list is empty but still present, so the
                            ' lookup still runs.
                            If Not Me.pM_AreaObjects Is Nothing Then
                                'pName + "_Area" ist der Name des Textes
                                txt = Me.pDocument.GraphObjects(Me.Name + "_Area")
                            Else
                                txt = Nothing
                            End If
                            If Not txt Is Nothing Then
                                ' An existing area label gets fresh text and moves to the
                                ' annotation point. A missing annotation point comes back as an
                                ' empty PointF, which is (0,0).
                                txt.Text = Format(Me.Area * Me.pM_AreaFaktor, Me.pM_AreaFormat)
                                Dim offset As ISHGPoint = Me.pM_AreaObjOffsets(Me.Name + "_Area")
                                Dim annopnt As PointF = Me.GetAnnPntF()
                                txt.X = annopnt.X
                                txt.Y = annopnt.Y
                            Else
                                ' A new area label starts at the first vertex and goes into a
                                ' fresh group list. A zero offset is registered only when none is
                                ' already stored under this name.
                                Me.pM_AreaObjects = New TORTERIOHashArrayList
                                If Me.pM_AreaObjOffsets Is Nothing Then
                                    Me.pM_AreaObjOffsets = New TORTERIOHashArrayList
                                End If
                                Dim offset As ISHGPoint = Me.pM_AreaObjOffsets(Me.Name + "_Area")

                                txt = New ISHGText(Me.pName + "_Area", New TORTERIOGeometrics.TORTERIOPoint(Me.pPoints(0).X, Me.pPoints(0).Y, 0, 0), Format(Me.Area * Me.pM_AreaFaktor, Me.pM_AreaFormat))

                                txt.Document = Me.pDocument
                                txt.LayerName = Me.pLayerName
                                txt.Parent = Me
                                ' The text rotation is the negated document rotation, converted
                                ' from radians to degrees, so it runs opposite to the view
                                ' rotation.
                                txt.Rotation = Math.RadToDegree(-Document.Rotation)
                                Me.pDocument.GraphObjects.Add(txt, txt.Name)
                                Me.pM_AreaObjects.Add(txt, txt.Name)

                                Dim offs As New ISHGPoint(txt.Name)
                                offs.X = 0
                                offs.Y = 0
                                offs.Z = 0
                                If offset Is Nothing Then
                                    Me.pM_AreaObjOffsets.Add(offs, offs.Name)
                                End If
                            End If
                            ' Style is reapplied on every rebuild, so style changes reach existing
                            ' labels at this point.
                            txt.Color = Me.pM_AreaColor
                            txt.Alpha = Me.pM_AreaAlpha
                            txt.Font = Me.pM_AreaFont
                        End If
                        ' Cumulative lengths. The loop runs over the segments up to index n-2 when
                        ' open and n-1 when closed, and the last closed segment wraps to vertex 0.
                        ' Example, closed unit square: labels _PntLen_1 to _PntLen_4 at vertices
                        ' 1, 2, 3 and 0 with running sums 1, 2, 3 and 4, the last formatted as the
                        ' total. Open, the same points give three labels, the last showing 3.
                        If Me.pM_PointLengths OrElse Me.pM_GesLength Then
                            Dim txt As ISHGText
                            Dim offset As ISHGPoint
                            Dim ges As Double = 0
                            If Me.pM_PntObjects Is Nothing Then
                                Me.pM_PntObjects = New TORTERIOHashArrayList
                            End If
                            If Me.pM_PntObjOffsets Is Nothing Then
                                Me.pM_PntObjOffsets = New TORTERIOHashArrayList
                            End If
                            For i As Integer = 0 To Me.pPoints.Length - IIf(Me.pClosed, 1, 2)
                                ges += Math.GetDist2d(Me.pPoints(i), Me.pPoints(IIf(i = Me.pPoints.Length - 1, 0, i + 1)))
                                ' With only M_GesLength set, a label is made just for the final
                                ' segment, but ges still accumulates over every segment before it.
                                If Me.pM_PointLengths OrElse (i = Me.pPoints.Length - IIf(Me.pClosed, 1, 2) AndAlso Me.pM_GesLength) Then
                                    ' Labels are found in the document by name, so a label still
                                    ' present from before is updated in place instead of
                                    ' duplicated.
                                    txt = Me.pDocument.GraphObjects(Me.pName + "_PntLen_" + ((i + 1).ToString()))
                                    If Not txt Is Nothing Then
                                        offset = Me.pM_PntObjOffsets(Me.pName + "_PntLen_" + ((i + 1).ToString()))
                                        If offset Is Nothing Then
                                            offset = New ISHGPoint(txt.Name)
                                            offset.X = 0
                                            offset.Y = 0
                                            offset.Z = 0
                                            Me.pM_PntObjOffsets.Add(offset, offset.Name)
                                        End If
                                        ' The anchor is the segment's end vertex, and the stored
                                        ' offset moves the label away from it.
                                        txt.X = Me.pPoints(IIf(i = Me.pPoints.Length - 1, 0, i + 1)).X + offset.X
                                        txt.Y = Me.pPoints(IIf(i = Me.pPoints.Length - 1, 0, i + 1)).Y + offset.Y

                                        txt.Rotation = Math.RadToDegree(-Document.Rotation)
                                        ' The last label shows the total using the total-length
                                        ' factor and format. All other labels apply the cumulative
                                        ' settings to the same running sum.
                                        If i = Me.pPoints.Length - IIf(Me.pClosed, 1, 2) Then
                                            txt.Text = Format(ges * Me.pM_GesLenFaktor, Me.pM_GesLenFormat)
                                        Else
                                            txt.Text = Format(ges * Me.pM_PntFaktor, Me.pM_PntLenFormat)
                                        End If
                                    Else
                                        ' A new label is named by segment number starting at 1 and
                                        ' placed at the end vertex. Its first text already follows
                                        ' the choice between total and cumulative.
                                        txt = New ISHGText(Me.pName + "_PntLen_" + ((i + 1).ToString()), New TORTERIOGeometrics.TORTERIOPoint(Me.pPoints(IIf(i = Me.pPoints.Length - 1, 0, i + 1)).X, Me.pPoints(IIf(i = Me.pPoints.Length - 1, 0, IIf(i = Me.pPoints.Length - 1, 0, i + 1))).Y, 0, 0), If(i = Me.pPoints.Length - IIf(Me.pClosed, 1, 2), Format(ges * Me.pM_GesLenFaktor, Me.pM_GesLenFormat), Format(ges * Me.pM_PntFaktor, Me.pM_PntLenFormat)))

                                        offset = Me.pM_PntObjOffsets(Me.pName + "_PntLen_" + ((i + 1).ToString()))
                                        If offset Is Nothing Then
                                            offset = New ISHGPoint(txt.Name)
                                            offset.X = 0
                                            offset.Y = 0
                                            offset.Z = 0
                                            Me.pM_PntObjOffsets.Add(offset, offset.Name)
                                        End If


                                        txt.X = Me.pPoints(IIf(i = Me.pPoints.Length - 1, 0, i + 1)).X + offset.X
                                        txt.Y = Me.pPoints(IIf(i = Me.pPoints.Length - 1, 0, i + 1)).Y + offset.Y
                                        txt.Document = Me.pDocument
                                        txt.Parent = Me
                                        txt.LayerName = Me.pLayerName
                                        Me.pDocument.GraphObjects.Add(txt, txt.Name)
                                        Me.pM_PntObjects.Add(txt, txt.Name)
                                    End If
                                    ' The final label gets the total-length styling and the rest
                                    ' get the cumulative styling.
                                    If i = Me.pPoints.Length - IIf(Me.pClosed, 1, 2) Then
                                        txt.Color = Me.pM_GesLenColor
                                        txt.Alpha = Me.pM_GesLenAlpha
                                        txt.Font = Me.pM_GesLenFont
                                    Else
                                        txt.Color = Me.pM_PntColor
                                        txt.Alpha = Me.pM_PntAlpha
                                        txt.Font = Me.pM_PntFont
                                    End If
                                End If
                            Next
                        End If
                        ' Segment lengths: one label per segment, placed at its midpoint and
                        ' rotated to the segment angle. Example: the segment (0,0)-(4,0) gives a
                        ' label at (2,0) with rotation 0 and text "4.00" at factor 1. For a closed
                        ' object, index n-1 labels the closing segment back to vertex 0.
                        If Me.pM_SingleLengths Then
                            Dim txt As ISHGText
                            Dim offset As ISHGPoint
                            If Me.pM_LineObjects Is Nothing Then
                                Me.pM_LineObjects = New TORTERIOHashArrayList
                            End If
                            If Me.pM_LineObjOffsets Is Nothing Then
                                Me.pM_LineObjOffsets = New TORTERIOHashArrayList
                            End If
                            For i As Integer = 0 To Me.pPoints.Length - IIf(Me.pClosed, 1, 2)

                                Dim mittelpunkt As TORTERIOGeometrics.TORTERIOPoint = Math.GetMidPoint(Me.pPoints(i), Me.pPoints(IIf(i = Me.pPoints.Length - 1, 0, i + 1)))
                                Dim winkel As Double = Math.RadToDegree(Math.AngleFromXAxis(Me.pPoints(i), Me.pPoints(IIf(i = Me.pPoints.Length - 1, 0, i + 1))))

                                ' Reuses a label found under the same name, and creates and
                                ' registers one only when none exists.
                                txt = Me.pDocument.GraphObjects(Me.pName + "_LineLen_" + ((i + 1).ToString()))
                                If txt Is Nothing Then
                                    txt = New ISHGText(Me.pName + "_LineLen_" + ((i + 1).ToString()), New TORTERIOGeometrics.TORTERIOPoint(mittelpunkt.X, mittelpunkt.Y, 0, winkel), Format(Math.GetDist2d(Me.pPoints(i), Me.pPoints(IIf(i = Me.pPoints.Length - 1, 0, i + 1))) * Me.pM_LineFaktor, Me.pM_LineLenFormat))

                                    txt.Document = Me.pDocument
                                    txt.LayerName = Me.pLayerName
                                    txt.Parent = Me
                                    Me.pDocument.GraphObjects.Add(txt, txt.Name)
                                    Me.pM_LineObjects.Add(txt, txt.Name)
                                End If

                                offset = Me.pM_LineObjOffsets(Me.pName + "_LineLen_" + ((i + 1).ToString()))
                                If offset Is Nothing Then
                                    offset = New ISHGPoint(txt.Name)
                                    offset.X = 0
                                    offset.Y = 0
                                    offset.Z = 0
                                    Me.pM_LineObjOffsets.Add(offset, offset.Name)
                                End If
                                ' Text, rotation, style and position are rewritten on every pass,
                                ' including for reused labels.
                                txt.Text = Format(Math.GetDist2d(Me.pPoints(i), Me.pPoints(IIf(i = Me.pPoints.Length - 1, 0, i + 1))) * Me.pM_LineFaktor, Me.pM_LineLenFormat)

                                txt.Rotation = winkel

                                txt.Color = Me.pM_LineColor
                                txt.Alpha = Me.pM_LineAlpha
                                txt.Font = Me.pM_LineFont

                                ' The position is the midpoint plus the stored offset. A new
                                ' offset is zero, so a new label sits exactly on the midpoint.
                                txt.X = mittelpunkt.X + offset.X
                                txt.Y = mittelpunkt.Y + offset.Y

                            Next
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
            ' This runs after the Try block, so the saved suppression state is restored in every
            ' case.
            Me.pDocument.DropNotifySubscribers = bold
        End Sub

        ''' <summary>
        ''' Records each existing label's displacement from the anchor that GenerateMeasuringObjects
        ''' uses. The anchors are vertex 0 for the area group, the end vertex of segment i for
        ''' cumulative labels and the midpoint of segment i for segment labels, where i is the
        ''' label's position in its list. The displacement is written into the offset object stored
        ''' under the label name.
        ''' </summary>
        Private Sub GetOffsetPnts()
            Dim txt As ISHGText
            Dim pnt As TORTERIOGeometrics.TORTERIOPoint
            Dim offset As ISHGPoint
            Dim label As ISHGText
            If Me.pDocument Is Nothing Then
                Exit Sub
            End If
            Dim i As Integer = 0
            If Me.pM_AreaObjects IsNot Nothing Then
                For Each label In Me.pM_AreaObjects
                    ' Area labels that are no longer in the document are skipped.
                    If pDocument.GraphObjects.ContainsKey(label.Name) Then
                        txt = Me.pDocument.GraphObjects(label.Name)
                        pnt = Me.pPoints(0)
                        offset = Me.pM_AreaObjOffsets(label.Name)
                        offset.X = txt.X - pnt.X
                        offset.Y = txt.Y - pnt.Y
                    End If
                Next
            End If

            If Me.pM_PntObjects IsNot Nothing Then
                For i = 0 To Me.pM_PntObjects.Count - 1
                    label = Me.pM_PntObjects(i)
                    txt = Me.pDocument.GraphObjects(label.Name)
                    pnt = Me.pPoints(IIf(i = Me.pPoints.Length - 1, 0, i + 1))
                    offset = Me.pM_PntObjOffsets(label.Name)
                    offset.X = txt.X - pnt.X
                    offset.Y = txt.Y - pnt.Y
                Next
            End If


            If Me.pM_LineObjects IsNot Nothing Then
                For i = 0 To Me.pM_LineObjects.Count - 1
                    label = Me.pM_LineObjects(i)
                    txt = Me.pDocument.GraphObjects(label.Name)
                    pnt = Math.GetMidPoint(Me.pPoints(i), Me.pPoints(IIf(i = Me.pPoints.Length - 1, 0, IIf(i = Me.pPoints.Length - 1, 0, i + 1))))
                    offset = Me.pM_LineObjOffsets(label.Name)
                    offset.X = txt.X - pnt.X
                    offset.Y = txt.Y - pnt.Y
                Next
            End If
        End Sub

        ''' <summary>
        ''' Removes every label group from the document and empties the tracking lists, while the
        ''' offsets remain. Unlike the clearing inside GenerateMeasuringObjects, this ignores
        ''' M_Redraw and M_Show.
        ''' </summary>
        Private Sub RemoveMeasuringObjs()
            If Not Me.pM_AreaObjects Is Nothing Then
                For Each label As ISHGText In Me.pM_AreaObjects
                    Me.pDocument.GraphObjects.Remove(label.Name)
                Next
                Me.pM_AreaObjects.Clear()
            End If
            If Not Me.pM_PntObjects Is Nothing Then
                For Each label As ISHGText In Me.pM_PntObjects
                    Me.pDocument.GraphObjects.Remove(label.Name)
                Next
                Me.pM_PntObjects.Clear()
            End If
            If Not Me.pM_LineObjects Is Nothing Then
                For Each label As ISHGText In Me.pM_LineObjects
                    Me.pDocument.GraphObjects.Remove(label.Name)
                Next
                Me.pM_LineObjects.Clear()
            End If
        End Sub

        ''' <summary>
        ''' Hit test. With more than two points, a closed object is tested for containment and an
        ''' open one only through PointOnObject. One or two points also fall back to PointOnObject,
        ''' and an empty array is never hit. PointOnObject in this class returns -1, so those paths
        ''' yield False here.
        ''' </summary>
        Public Overrides Function PointInObject(ByVal Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            If Me.pPoints.Length > 2 Then
                Dim reg As Region
                Dim types As Byte() = New Byte(Me.pPoints.GetUpperBound(0)) {}
                If Not Me.Closed Then
                    If Not Me.PointOnObject(Point) < 0 Then
                        PointInObject = True
                    End If
                Else
                    If pFixedScreen Then
                        Dim screenPoints As PointF() = Me.pScreenPoints
                        ' In fixed-screen mode a locked layer makes the object impossible to hit;
                        ' the CAD branch has no such check.
                        If Me.pLayer IsNot Nothing AndAlso Me.pLayer.Locked Then
                            Return False
                        End If
                        Dim path As GraphicsPath
                        ' Every path point gets type 1, a line point in GDI+, which gives a
                        ' polygon region over the screen points. Point is tested as given, in
                        ' screen coordinates.
                        For i As Integer = 0 To types.GetUpperBound(0)
                            types(i) = 1
                        Next
                        path = New GraphicsPath(screenPoints, types)
                        reg = New Region(path)
                        PointInObject = reg.IsVisible(Point.ToPointF)
                        reg.Dispose()
                        path.Dispose()
                        ' A point outside the filled region can still count as a hit on the
                        ' outline through PointOnObject.
                        If Not PointInObject Then
                            PointInObject = Me.PointOnObject(Point) >= 0
                        End If
                    Else
                        ' Point arrives in screen coordinates and is converted to CAD before the
                        ' containment test. PointInArea must return exactly 1 for the point to
                        ' count as inside.
                        Dim pnt As TORTERIOGeometrics.TORTERIOPoint = Me.Document.TransformPointCAD(Point)
                        If Not pnt Is Nothing AndAlso TORTERIO.BeldeTo.Math.Math.PointInArea(pnt, pPoints) = 1 Then
                            PointInObject = True
                        End If
                    End If
                End If
            ElseIf Me.pPoints.Length > 0 Then
                Dim fpf As Integer = Me.PointOnObject(Point)
                PointInObject = Me.PointOnObject(Point) >= 0
                Exit Function
            Else
                Return False
            End If
        End Function

        Public Overrides Function PointOnObject(ByVal Point As TORTERIOGeometrics.TORTERIOPoint) As Integer
            Return -1
        End Function

        ''' <summary>
        ''' Reports an intersection when IntersectionAreaWithArea returns at least one point;
        ''' Nothing or an empty list means none.
        ''' </summary>
        Public Overrides Function AreaIntersects(ByVal area() As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            Dim pntl As List(Of TORTERIOGeometrics.TORTERIOPoint) = TORTERIO.BeldeTo.Math.Math.IntersectionAreaWithArea(area, Me.Points)
            If pntl Is Nothing OrElse pntl.Count <= 0 Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Starts interactive drawing with two references to the same start point. Element 0 stays
        ''' in place, and element 1 is the moving point that SetCurrentPoint replaces. Any previous
        ''' vertices are discarded.
        ''' </summary>
        Public Function BeginDraw(ByVal Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            ReDim Me.pPoints(1)
            Me.pPoints(0) = Point
            Me.pPoints(1) = Point
            Me.pBeginDraw = True
        End Function

        ''' <summary>
        ''' Replaces the last element, the moving point, and asks for a redraw, while earlier
        ''' vertices stay in place.
        ''' </summary>
        Public Sub SetCurrentPoint(ByVal Point As TORTERIOGeometrics.TORTERIOPoint)
            Me.pPoints(Me.pPoints.GetUpperBound(0)) = Point
            Me.Document.NotifySubscribers(Nothing, New TORTERIODocuments.RequestRedrawEventArgs("Poly Setcurrentpoint"))
        End Sub

        ''' <summary>
        ''' Pins the moving point at Point and opens a new moving slot at the same position.
        ''' Example: [A, moving] becomes [A, C, C] after AddPoint(C), and SetCurrentPoint then
        ''' replaces only the last C.
        ''' </summary>
        Public Sub AddPoint(ByVal Point As TORTERIOGeometrics.TORTERIOPoint)
            'Array um eins erweitern:
            ReDim Preserve Me.pPoints(Me.pPoints.GetUpperBound(0) + 1)
            'Vorletzten und letzten Punkt auf den neuen setzen
            Me.pPoints(Me.pPoints.GetUpperBound(0) - 1) = Point
            Me.pPoints(Me.pPoints.GetUpperBound(0)) = Point
            'neuzeichnen:
            Me.Document.NotifySubscribers(Nothing, New TORTERIODocuments.RequestRedrawEventArgs("Poly AddPoint"))
            Me.GenerateMeasuringObjects(True, True, True)
        End Sub

        ''' <summary>
        ''' Finishes drawing. It drops the trailing moving point, then also drops the last vertex if
        ''' it compares equal to the first, so a loop clicked back to its start is stored without a
        ''' duplicate. Example: [A, B, C, A, moving] becomes [A, B, C]. Closed is not changed here.
        ''' </summary>
        Public Function EndDraw() As Boolean
            Me.pBeginDraw = False
            ' A one-element array is left as it is instead of being shrunk to nothing.
            If Me.pPoints.GetUpperBound(0) > 0 Then
                ReDim Preserve Me.pPoints(Me.pPoints.GetUpperBound(0) - 1)
            End If
            If Me.Points.Length > 1 Then
                If Me.Points(0) = Me.Points(Me.Points.Length - 1) Then
                    ReDim Preserve Me.pPoints(Me.pPoints.Length - 2)
                End If
            End If
            'neuzeichnen:
            Me.Document.NotifySubscribers(Nothing, New TORTERIODocuments.RequestRedrawEventArgs("Poly Enddraw"))
            Me.GenerateMeasuringObjects(True, True, True)
            Me.SetAEInfo()
        End Function

        ''' <summary>
        ''' Removes the grip points keyed by name plus "GPP_" plus vertex index. The selection state
        ''' and the selection notification change only when the document has a grip collection.
        ''' SuspendAE and ResumeAE bracket every path.
        ''' </summary>
        Public Overrides Sub DeselectMe()
            Me.Document.SuspendAE()
            If Me.pPoints IsNot Nothing Then
                If Me.Document.GripPoints IsNot Nothing Then
                    For i As Integer = 0 To pPoints.GetUpperBound(0)
                        Me.Document.GripPoints.Remove(Me.Name & "GPP_" & i)
                    Next
                    Me.pSelected = False
                    Me.Document.RemoveSelectedObject(Me, False)
                    Me.Document.NotifySelectionChangedSubscribers()
                End If
            End If
            Me.Document.ResumeAE()
        End Sub

        ''' <summary>
        ''' Adds one grip per vertex unless one with that key already exists. In fixed-screen mode
        ''' the grips come from the captured screen points and are flagged fixed-screen. Otherwise
        ''' each grip is built on the vertex object itself, whose Tag is set to "POLY". The object
        ''' is registered as selected even when grips are hidden.
        ''' </summary>
        Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
            Me.Document.SuspendAE()
            If Me.pPoints IsNot Nothing Then
                If ShowGripPoints Then
                    For i As Integer = 0 To pPoints.GetUpperBound(0)
                        If Me.Document.GripPoints(Me.Name & "GPP_" & i) Is Nothing Then
                            If pFixedScreen Then
                                Me.Document.GripPoints.Add(New ISHGGripPoint(TORTERIOGeometrics.TORTERIOPoint.FromPointF(pScreenPoints(i)), Me.Document, i, Me, pIsReadonly), Me.Name & "GPP_" & i)
                                CType(pDocument.GripPoints(Name & "GPP_" & i), ISHGGripPoint).FixedScreen = pFixedScreen
                            Else
                                Me.pPoints(i).Tag = "POLY"
                                Me.Document.GripPoints.Add(New ISHGGripPoint(Me.pPoints(i), Me.Document, i, Me, pIsReadonly), Me.Name & "GPP_" & i)
                            End If
                        End If
                    Next
                End If
                Me.Document.Add2SelectedObject(Me, False, MultiSelect)
                Me.pSelected = True
                Me.Document.NotifySelectionChangedSubscribers()
            End If
            Me.Document.ResumeAE()
        End Sub

        ''' <summary>
        ''' Axis-aligned bounds of the untransformed CAD points, with no matrix or move delta
        ''' applied. Example: (1,2) and (4,0) give x 1, y 0, width 3, height 2. The values are
        ''' narrowed to Single by RectangleF, and any exception returns an empty rectangle.
        ''' </summary>
        Public Overrides Function GetBounds() As System.Drawing.RectangleF
            Try
                Dim xmax, ymax As Double
                Dim xmin, ymin As Double
                xmax = Double.MinValue
                ymax = Double.MinValue
                xmin = Double.MaxValue
                ymin = Double.MaxValue
                For Each pnt As TORTERIOGeometrics.TORTERIOPoint In Me.pPoints
                    If pnt.X > xmax Then
                        xmax = pnt.X
                    End If
                    If pnt.Y > ymax Then
                        ymax = pnt.Y
                    End If
                    If pnt.X < xmin Then
                        xmin = pnt.X
                    End If
                    If pnt.Y < ymin Then
                        ymin = pnt.Y
                    End If
                Next
                Return New RectangleF(xmin, ymin, xmax - xmin, ymax - ymin)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Children are recorded by name only, with the name serving as both value and key.
        ''' </summary>
        Public Overrides Sub AddChild(ByVal Child As ISHGBase)
            If Me.pChilds Is Nothing Then
                Me.pChilds = New TORTERIOHashArrayList
            End If
            Me.pChilds.Add(Child.Name, Child.Name)
            Me.SetAEInfo()
        End Sub

        Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)
            Me.pChilds.Remove(Child.Name)
            Me.SetAEInfo()
        End Sub

        Public Overrides Sub UpdateChilds()
            Me.SetAEInfo()
        End Sub

        ''' <summary>
        ''' Stores a preview offset that Draw applies. pPoints stays untouched until MoveEnd commits
        ''' the offset or MoveCancel drops it.
        ''' </summary>
        Public Overrides Sub MoveDelta(ByVal Point As TORTERIOGeometrics.TORTERIOPoint)
            Me.pMoveDelta = Point
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Sub
        ''' <summary>
        ''' Drops the preview without requesting a redraw.
        ''' </summary>
        Public Sub MoveCancel()
            pMoveDelta = Nothing
        End Sub

        ''' <summary>
        ''' Commits the preview by building new point objects shifted by the delta; without a delta
        ''' the points are rebuilt unshifted. The array is replaced rather than edited in place, and
        ''' the delta is cleared. Labels are not regenerated here.
        ''' </summary>
        Public Overrides Sub MoveEnd()
            'Punkten die Delta-Werte addieren, Delta-Werte auf Null setzen
            Dim nP(0 To Me.pPoints.Length - 1) As TORTERIOGeometrics.TORTERIOPoint
            If pMoveDelta Is Nothing Then
                pMoveDelta = New TORTERIOGeometrics.TORTERIOPoint(0, 0)
            End If
            For i As Integer = 0 To Me.pPoints.Length - 1
                nP(i) = New TORTERIOGeometrics.TORTERIOPoint(Me.pPoints(i).X + Me.pMoveDelta.X, Me.pPoints(i).Y + Me.pMoveDelta.Y)
            Next
            Me.pPoints = nP
            pMoveDelta = Nothing
        End Sub
        Public Overrides Sub RotateDelta(ByVal radDegree As Double)
        End Sub
        Public Overrides Sub RotateEnd(ByVal abort As Boolean)
        End Sub
        ''' <summary>
        ''' Removes all labels through the document's RemoveGraphObject, while the tracking lists
        ''' keep their entries. Errors are swallowed.
        ''' </summary>
        Public Overrides Sub CleanAbort()
            Try
                If Not Me.pM_PntObjects Is Nothing Then
                    For Each gbase As ISHGBase In Me.pM_PntObjects
                        Me.pDocument.RemoveGraphObject(gbase)
                    Next
                End If

                If Not Me.pM_LineObjects Is Nothing Then
                    For Each gbase As ISHGBase In Me.pM_LineObjects
                        Me.pDocument.RemoveGraphObject(gbase)
                    Next
                End If

                If Not Me.pM_AreaObjects Is Nothing Then
                    For Each gbase As ISHGBase In Me.pM_AreaObjects
                        Me.pDocument.RemoveGraphObject(gbase)
                    Next
                End If
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Removes the labels and detaches the parent. The Finally block runs base disposal even if
        ''' that fails.
        ''' </summary>
        Public Overrides Sub Dispose()
            Try
                Me.RemoveMeasuringObjs()
                Me.Parent = Nothing
            Finally
                MyBase.Dispose()
                Me.Finalize()
            End Try
        End Sub

        ''' <summary>
        ''' Finds an interior point for the area label. The Static cache is per instance and is
        ''' recomputed on every call, unless the object is read-only and a point was already found.
        ''' For each edge, including the closing one, the code probes from the edge midpoint in both
        ''' normal directions. It intersects the probes with the polygon and takes the point halfway
        ''' between the edge midpoint and the hit as a candidate.
        ''' </summary>
        Function GetAnnPnt() As TORTERIOGeometrics.TORTERIOPoint
            Static annopnt As TORTERIOGeometrics.TORTERIOPoint = Nothing
            If Not Me.pIsReadonly OrElse annopnt Is Nothing Then
                If Me.AnnoPoints Is Nothing Then
                    Me.AnnoPoints = New ArrayList
                End If
                Dim pntl As New Generic.List(Of TORTERIOGeometrics.TORTERIOPoint)
                Dim extents As TORTERIOGeometrics.TORTERIOPoint() = Me.Extends

                ' Using the bounding-box diagonal as the probe length means a probe cannot stop
                ' short of the far side of the box.
                Dim objectdiag As Double = GetDist2d(extents(0), extents(1))
                Dim mpnt As TORTERIOGeometrics.TORTERIOPoint
                Dim winkel As Double
                Dim npnt As TORTERIOGeometrics.TORTERIOPoint
                Dim ppnt As TORTERIOGeometrics.TORTERIOPoint
                Dim narea(1) As TORTERIOGeometrics.TORTERIOPoint
                For i As Integer = 0 To Me.Points.Length - 1
                    mpnt = GetMidPoint(Me.Points(i), Me.Points((i + 1) Mod Me.Points.Length))
                    winkel = AngleFromXAxis(Me.Points(i), Me.Points((i + 1) Mod Me.Points.Length))
                    npnt = PointNormalDist(mpnt, winkel, objectdiag)
                    ppnt = PointNormalDist(mpnt, winkel + System.Math.PI, objectdiag)
                    narea(0) = mpnt : narea(1) = ppnt
                    ppnt = IntersectionWithArea(narea, Me.Points)
                    narea(0) = mpnt : narea(1) = npnt
                    npnt = IntersectionWithArea(narea, Me.Points)
                    ' With a hit on one side only, the candidate lies halfway to that hit. With no
                    ' hit at all, the edge gives no candidate.
                    If ppnt Is Nothing AndAlso Not npnt Is Nothing Then
                        mpnt = GetMidPoint(mpnt, npnt)
                    ElseIf Not ppnt Is Nothing AndAlso npnt Is Nothing Then
                        mpnt = GetMidPoint(mpnt, ppnt)

                    ElseIf ppnt Is Nothing AndAlso npnt Is Nothing Then
                        mpnt = Nothing
                    Else
                        ' With hits on both sides, any halfway point outside the polygon
                        ' (PointInArea 0) is dropped, and of the survivors the one closer to the
                        ' edge midpoint wins.
                        Dim mpnt1 As TORTERIOGeometrics.TORTERIOPoint = GetMidPoint(mpnt, npnt)
                        If Not mpnt1 Is Nothing AndAlso PointInArea(mpnt1, Me.Points) = 0 Then
                            mpnt1 = Nothing
                        End If
                        Dim mpnt2 As TORTERIOGeometrics.TORTERIOPoint = GetMidPoint(mpnt, ppnt)
                        If Not mpnt2 Is Nothing AndAlso PointInArea(mpnt2, Me.Points) = 0 Then
                            mpnt2 = Nothing
                        End If
                        If mpnt1 Is Nothing AndAlso mpnt2 Is Nothing Then
                            mpnt = Nothing
                        ElseIf mpnt1 Is Nothing AndAlso Not mpnt2 Is Nothing Then
                            mpnt = mpnt2
                        ElseIf mpnt2 Is Nothing AndAlso Not mpnt1 Is Nothing Then
                            mpnt = mpnt1
                        ElseIf GetDist2d(mpnt, mpnt1) < GetDist2d(mpnt, mpnt2) Then
                            mpnt = mpnt1
                        Else
                            mpnt = mpnt2
                        End If
                    End If
                    If Not mpnt Is Nothing Then
                        pntl.Add(mpnt)
                    End If
                Next

                Dim bstbew As Double = 0
                Dim bstpnt As TORTERIOGeometrics.TORTERIOPoint = Nothing
                Dim bewertung As Double

                Dim pntls As New Generic.List(Of TORTERIOGeometrics.TORTERIOPoint)
                Me.AnnoPoints.Clear()


                ' Pre-filters the candidates by GetPntBewertung against 90% of the best score seen
                ' so far. The threshold rises as the loop goes on, so earlier candidates can stay
                ' in. Example: scores 5, 10 and 8 keep the first two, because 8 is below 0.9 x 10
                ' = 9. A first candidate scoring 0 or less is dropped.
                For Each pnt In pntl
                    bewertung = GetPntBewertung(pnt, Me.Points)
                    If bewertung > 0.9 * bstbew Then
                        pntls.Add(pnt)
                        If bewertung > bstbew Then
                            bstbew = bewertung
                        End If
                    End If
                Next
                bstbew = 0
                ' A single survivor is taken as it is. Otherwise GetPntBewertung3 with parameter
                ' 40 decides, and if no survivor scores above 0 the result is Nothing.
                If pntls.Count = 1 Then
                    annopnt = pntls(0)
                Else
                    For Each pnt In pntls
                        bewertung = GetPntBewertung3(pnt, Me.Points, 40)
                        If bewertung > bstbew Then
                            bstpnt = pnt
                            bstbew = bewertung
                        End If
                    Next
                    annopnt = bstpnt
                End If
            End If
            Return annopnt
        End Function

        ''' <summary>
        ''' Nothing from GetAnnPnt becomes the default PointF, (0,0).
        ''' </summary>
        Public Function GetAnnPntF() As System.Drawing.PointF
            Dim pnt As TORTERIOGeometrics.TORTERIOPoint = Me.GetAnnPnt
            If Not pnt Is Nothing Then
                Return pnt.ToPointF
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns [min corner, max corner] of the points. With no points, the corners stay at
        ''' Double.MaxValue and Double.MinValue.
        ''' </summary>
        Function Extends() As TORTERIOGeometrics.TORTERIOPoint()
            Dim pmin As New TORTERIOGeometrics.TORTERIOPoint(Double.MaxValue, Double.MaxValue)
            Dim pmax As New TORTERIOGeometrics.TORTERIOPoint(Double.MinValue, Double.MinValue)
            For Each pnt As TORTERIOGeometrics.TORTERIOPoint In Me.Points
                If pnt.X < pmin.X Then
                    pmin.X = pnt.X
                End If
                If pnt.Y < pmin.Y Then
                    pmin.Y = pnt.Y
                End If
                If pnt.X > pmax.X Then
                    pmax.X = pnt.X
                End If
                If pnt.Y > pmax.Y Then
                    pmax.Y = pnt.Y
                End If
            Next

            Dim retpnts(1) As TORTERIOGeometrics.TORTERIOPoint
            retpnts(0) = pmin
            retpnts(1) = pmax
            Return retpnts
        End Function

        ''' <summary>
        ''' Creates the copy through the document, with an empty name and this object's point array.
        ''' Only the fill, closed state, layer name and a copy of the attached objects are set here;
        ''' the measurement settings keep whatever the new object starts with.
        ''' </summary>
        Public Overrides Function Copy() As Object
            Dim nPolyLine As ISHGPolyLine = pDocument.AddPolyLine("", pPoints)
            nPolyLine.pFilled = pFilled
            nPolyLine.pClosed = pClosed
            nPolyLine.LayerName = pLayerName
            If Me.pAttachedObjects IsNot Nothing Then
                nPolyLine.AttachedObjects = CType(Me.pAttachedObjects, ICopyAble).Copy
            End If

            Return nPolyLine
        End Function

        ''' <summary>
        ''' Returns all Icons within the chamber.
        ''' </summary>
        Public Function GetChilds() As Generic.List(Of ISHGBase)
            ' Static local: the hierarchy setting is read once per instance from the property
            ' service, with False as the default, and later changes are not seen by that instance.
            ' When the setting is off, an empty list is returned.
            Static mb_hierarchie As Boolean = PropertyService.Get(Of Boolean)("RKVView.Core.EnableGraphicalHierachie", False)

            If mb_hierarchie Then
                Dim retlst As New Generic.List(Of ISHGBase)
                Try
                    If Document IsNot Nothing AndAlso Document.GraphObjects IsNot Nothing Then
                        ' Icons count as children when PointInArea reports 1 against the
                        ' untransformed vertices. Any exception ends the scan and returns the
                        ' icons found so far.
                        For Each dum As ISHGBase In Document.GraphObjects
                            If TypeOf dum Is ISHGIcon Then
                                If Math.PointInArea(dum, pPoints) = 1 Then
                                    retlst.Add(dum)
                                End If
                            End If
                        Next
                    End If
                Catch
                End Try

                Return retlst
            Else
                Return New Generic.List(Of ISHGBase)
            End If
        End Function

        ''' <summary>
        ''' Returns the segements of the polyline.
        ''' </summary>
        Function GetSegments() As Generic.List(Of TORTERIOSegment)
            ' Pairs each vertex with the next one, and adds the closing last-to-first pair only
            ' when Closed. Example: three points give two segments when open and three when
            ' closed; a single closed point gives one zero-length segment.
            Dim Retour As New Generic.List(Of TORTERIOSegment)

            If Points IsNot Nothing AndAlso Points.Length > 0 Then
                For i As Integer = 0 To Points.Length - 1
                    Dim StartPoint As TORTERIOPoint = Points(i)
                    Dim EndPoint As TORTERIOPoint = Nothing

                    If i = Points.Length - 1 AndAlso Me.Closed Then
                        EndPoint = Points(0)
                    ElseIf i < Points.Length - 1 Then
                        EndPoint = Points(i + 1)
                    End If

                    If EndPoint IsNot Nothing Then
                        Retour.Add(New TORTERIOSegment(StartPoint, EndPoint))
                    End If
                Next
            End If

            Return Retour
        End Function
        Function GetSegmentPoints() As Generic.List(Of Tuple(Of TORTERIOPoint, TORTERIOPoint))
            ' Uses the same pairing as GetSegments and returns the pairs as tuples.
            Dim Retour As New Generic.List(Of Tuple(Of TORTERIOPoint, TORTERIOPoint))

            If Points IsNot Nothing AndAlso Points.Length > 0 Then
                For i As Integer = 0 To Points.Length - 1
                    Dim StartPoint As TORTERIOPoint = Points(i)
                    Dim EndPoint As TORTERIOPoint = Nothing

                    If i = Points.Length - 1 AndAlso Me.Closed Then
                        EndPoint = Points(0)
                    ElseIf i < Points.Length - 1 Then
                        EndPoint = Points(i + 1)
                    End If

                    If EndPoint IsNot Nothing Then
                        Retour.Add(New Tuple(Of TORTERIOPoint, TORTERIOPoint)(StartPoint, EndPoint))
                    End If
                Next
            End If

            Return Retour
        End Function

#Region "Serialization"
        ''' <summary>
        ''' Plain holder for a segment's end points; the parameterless constructor leaves both
        ''' Nothing.
        ''' </summary>
        Public Class TORTERIOSegment
            Public Property Point0 As TORTERIOPoint
            Public Property Point1 As TORTERIOPoint

            Sub New()

            End Sub
            Sub New(point0 As TORTERIOPoint, point1 As TORTERIOPoint)
                Me.Point0 = point0
                Me.Point1 = point1
            End Sub
        End Class

        ''' <summary>
        ''' Deserialization constructor: the fields are restored by SetObjectDataInternal. An
        ''' identity matrix is replaced by Nothing, so ApplyMatrix and Draw take their matrix-free
        ''' paths, and LayerName is then resynced from the restored layer. Non-serialized fields
        ''' such as the ApplyMatrix buffer start empty.
        ''' </summary>
        Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New()
            Me.SetObjectDataInternal(info, context)
            If Me.Matrix IsNot Nothing AndAlso Me.Matrix.IsIdentity Then
                Me.Matrix = Nothing
            End If
            If Me.pLayer IsNot Nothing Then
                LayerName = Me.pLayer.Name
            End If
        End Sub
        Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
            Me.GetObjectDataInternal(info, context)
        End Sub
        ''' <summary>
        ''' Resyncs LayerName after the whole object graph has been deserialized, when the restored
        ''' layer is available.
        ''' </summary>
        Public Overridable Sub OnDeserialization(ByVal sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization
            If Me.pLayer IsNot Nothing Then
                LayerName = Me.pLayer.Name
            End If
        End Sub

        ''' <summary>
        ''' Shared across all instances. GetClassTypeInfos replaces it completely with the fields of
        ''' whatever runtime type calls it.
        ''' </summary>
        <NonSerialized()> _
        Private Shared m_TypeFieldInfo As Dictionary(Of String, Reflection.FieldInfo)
        ''' <summary>
        ''' Gets the class fields.
        ''' </summary>
        Private Sub GetClassTypeInfos()
            'Holt Typinformationen die nur 1x gehlt werden müssen  ab.
            Dim tp As Type = Me.GetType

            ' GetFields with these flags returns the instance fields of the runtime type; private
            ' fields declared only in base classes are not included. Fields marked NonSerialized
            ' are left out of the dictionary.
            Dim FInfs As Reflection.FieldInfo() = tp.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            m_TypeFieldInfo = New Dictionary(Of String, Reflection.FieldInfo)

            For i As Integer = 0 To FInfs.Length - 1
                If FInfs(i).IsNotSerialized = False Then m_TypeFieldInfo.Add(FInfs(i).Name, FInfs(i))
            Next

        End Sub
#End Region
#Region "SnapPointPopulate"
        ''' <summary>
        ''' Offers the vertex nearest to Point as a snap candidate, together with its distance, when
        ''' the layer exists and is not frozen. Ties go to the lower index, because only a strictly
        ''' smaller distance replaces the best. Example: Point (1,1) with vertices (0,0) and (2,2)
        ''' picks vertex 0. With no vertices nothing is added, and errors are swallowed.
        ''' </summary>
        Public Sub PopulateSnapPoint(Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
            Try
                If Me.Layer IsNot Nothing AndAlso Not Me.Layer.Frozen Then
                    Dim index As Integer = -1
                    Dim minDist As Double = Double.MaxValue
                    For i As Integer = 0 To Me.pPoints.Length - 1
                        Dim Dist As Double = Math.GetDist2d(Point, Me.pPoints(i))
                        If Dist < minDist Then
                            minDist = Dist
                            index = i
                        End If
                    Next
                    If index >= 0 Then
                        Dim seglength As Double = -1
                        If index > 0 Then
                            seglength = Math.GetDist2d(Me.pPoints(index), Me.pPoints(index - 1))
                        End If
                        Me.Document.SnapPoints.Add(New ISHGSnapPoint(Me.pPoints(index), minDist, BeldeTo.TORTERIODocuments.ISHGDocument.SnapModeEnum.PolyLine, Me.Document))
                    End If
                End If
            Catch
            End Try
        End Sub
#End Region

    End Class
End Namespace
