Imports TORTERIO.TORTERIOGeometrics

''' <summary>Kind of a graph object, as each object reports through GraphObjectType.</summary>
Public Enum GraphObjectType
    Arc
    Attribute
    Circle
    Ellipse
    EllipticalArc
    GroupDefinition
    GroupInstance
    Hatch
    Icon
    Linie
    PolyLine
    ScriptIcon
    SingleText
    Text
    View
End Enum

''' <summary>Text alignment of single texts (base line, bottom, middle, top × horizontal mode).</summary>
Public Enum TextAlign
    BaseLeft
    BaseAlign
    BaseCenter
    BaseFit
    BaseMid
    BaseRight
    BottomAlign
    BottomCenter
    BottomFit
    BottomLeft
    BottomMid
    BottomRight
    MiddleAlign
    MiddleCenter
    MiddleFit
    MiddleLeft
    MiddleMid
    MiddleRight
    TopAlign
    TopCenter
    TopFit
    TopMid
    TopRight
End Enum

''' <summary>What to do with a layer when graphics are imported from another document.</summary>
Public Enum LayerImportActionEnum
    None
End Enum

''' <summary>A point that carries a name, used as keyed offset of measuring texts.</summary>
<Serializable()>
Public Class ISHGPoint
    Inherits TORTERIOPoint

    Public Property Name As String

    Public Sub New(ByVal Name As String)
        MyBase.New()
        Me.Name = Name
    End Sub
End Class

''' <summary>
''' Placement of block elements: a point is scaled, turned counter-clockwise by RotateAngle
''' (degrees) and then moved by the offset.
''' </summary>
<Serializable()>
Public Class Matrix3
    Public ReadOnly Property OffsetX As Double
    Public ReadOnly Property OffsetY As Double
    Public ReadOnly Property ScaleX As Double
    Public ReadOnly Property ScaleY As Double
    Public ReadOnly Property RotateAngle As Double

    Public Sub New(ByVal offsetX As Double, ByVal offsetY As Double, ByVal scaleX As Double, ByVal scaleY As Double, ByVal rotateAngle As Double)
        Me.OffsetX = offsetX
        Me.OffsetY = offsetY
        Me.ScaleX = scaleX
        Me.ScaleY = scaleY
        Me.RotateAngle = rotateAngle
    End Sub

    Public Function IsIdentity() As Boolean
        Return OffsetX = 0 AndAlso OffsetY = 0 AndAlso ScaleX = 1 AndAlso ScaleY = 1 AndAlso RotateAngle = 0
    End Function

    Public Function ConvertPoint(ByVal pt As TORTERIOPoint) As TORTERIOPoint
        Dim rad As Double = RotateAngle * System.Math.PI / 180
        Dim sx As Double = pt.X * ScaleX
        Dim sy As Double = pt.Y * ScaleY
        Return New TORTERIOPoint(OffsetX + sx * System.Math.Cos(rad) - sy * System.Math.Sin(rad),
                                 OffsetY + sx * System.Math.Sin(rad) + sy * System.Math.Cos(rad), pt.Z, pt.Rotation)
    End Function

    ''' <summary>Converts the coordinate pair in place.</summary>
    Public Sub ConvertCoords(ByRef x As Double, ByRef y As Double)
        Dim p As TORTERIOPoint = ConvertPoint(New TORTERIOPoint(x, y))
        x = p.X
        y = p.Y
    End Sub

    Public Function ConvertPoints(ByVal pts() As TORTERIOPoint) As TORTERIOPoint()
        If pts Is Nothing Then Return Nothing
        Return pts.Select(Function(p) If(p Is Nothing, Nothing, ConvertPoint(p))).ToArray()
    End Function
End Class

''' <summary>
''' Maps a CAD rectangle (cadP1, cadP2) onto a screen rectangle (scrP1, scrP2) axis by axis, so
''' cadP1 lands on scrP1 and cadP2 on scrP2.
''' </summary>
Public Class TransformMatrix
    Private pCad1 As TORTERIOPoint
    Private pScr1 As PointF
    Private pSx, pSy As Double

    Public Sub New(ByVal cadP1 As TORTERIOPoint, ByVal cadP2 As TORTERIOPoint, ByVal scrP1 As PointF, ByVal scrP2 As PointF)
        pCad1 = cadP1
        pScr1 = scrP1
        pSx = If(cadP2.X = cadP1.X, 1, (scrP2.X - scrP1.X) / (cadP2.X - cadP1.X))
        pSy = If(cadP2.Y = cadP1.Y, 1, (scrP2.Y - scrP1.Y) / (cadP2.Y - cadP1.Y))
    End Sub

    Public Function TransformPoint(ByVal pt As TORTERIOPoint) As PointF
        Return New PointF(CSng(pScr1.X + (pt.X - pCad1.X) * pSx), CSng(pScr1.Y + (pt.Y - pCad1.Y) * pSy))
    End Function

    Public Function TransformPointCAD(ByVal pt As PointF) As TORTERIOPoint
        Return New TORTERIOPoint(pCad1.X + (pt.X - pScr1.X) / pSx, pCad1.Y + (pt.Y - pScr1.Y) / pSy, 0)
    End Function

    ''' <summary>Screen distance p1→p2 in CAD units per axis; the sign follows the screen delta.</summary>
    Public Function TransformDist2d(ByVal p1 As PointF, ByVal p2 As PointF) As PointF
        Return New PointF(CSng((p2.X - p1.X) / System.Math.Abs(pSx)), CSng((p2.Y - p1.Y) / System.Math.Abs(pSy)))
    End Function
End Class

Namespace TORTERIOGraphObjects
    ''' <summary>Objects whose grip points move parts of them.</summary>
    Public Interface IGripPointMove
        Sub MoveGripPoint(ByVal GripPoint As ISHGGripPoint, ByVal Point As TORTERIOPoint)
    End Interface

    ''' <summary>Objects that offer snap points near a given point to the document's SnapPoints.</summary>
    Public Interface ISnapPointPopulate
        Sub PopulateSnapPoint(ByVal Point As TORTERIOPoint)
    End Interface
End Namespace
