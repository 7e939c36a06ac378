' A serializable, mutable point with X, Y, Z and a rotation, shown through overridable properties
' grouped for a property grid. The = and <> operators compare X, Y and Z by value; rotation, Tag
' and TempDbl take no part. Converting to and from PointF keeps only X and Y.
Imports System.Drawing
Imports System.ComponentModel

Namespace TORTERIOGeometrics
    <Serializable()>
    Public Class TORTERIOPoint
        ''' <summary>
        ''' Coordinates that a constructor does not receive stay at 0.
        ''' </summary>
        Protected pX, pY, pZ As Double
        Protected pRot As Double
        Public Sub New()

        End Sub
        Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double, Rotation As Double)
            pX = X
            pY = Y
            pZ = Z
            pRot = Rotation
        End Sub
        Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
            pX = X
            pY = Y
            pZ = Z
        End Sub
        Public Sub New(ByVal X As Double, ByVal Y As Double)
            pX = X
            pY = Y
        End Sub
        ''' <summary>
        ''' DisplayName and Category set how the value appears in a property grid; Overridable lets
        ''' derived points intercept reads and writes.
        ''' </summary>
        <DisplayName("X")>
        <Category("Geometrie")>
        Public Overridable Property X As Double
            Get
                X = pX
            End Get
            Set(ByVal value As Double)
                pX = value
            End Set
        End Property
        <DisplayName("Y")>
        <Category("Geometrie")>
        Public Overridable Property Y As Double
            Get
                Y = pY
            End Get
            Set(ByVal value As Double)
                pY = value
            End Set
        End Property

        <DisplayName("Z")>
        <Category("Geometrie")>
        Public Overridable Property Z As Double
            Get
                Z = pZ
            End Get
            Set(ByVal value As Double)
                pZ = value
            End Set
        End Property
        <DisplayName("Rotation")>
        <Category("Geometrie")>
        Public Overridable Property Rotation As Double
            Get
                Rotation = pRot
            End Get
            Set(ByVal value As Double)
                pRot = value
            End Set
        End Property
        ''' <summary>
        ''' Narrows both values from Double to Single; Z and rotation are lost.
        ''' </summary>
        Public Function ToPointF() As PointF
            Return New PointF(Me.pX, Me.Y)
        End Function
        ''' <summary>
        ''' The result always has Z and rotation at 0.
        ''' </summary>
        Public Shared Function FromPointF(ByVal Point As PointF) As TORTERIOPoint
            Return New TORTERIOPoint(Point.X, Point.Y, 0)
        End Function

        ''' <summary>
        ''' Both Nothing gives True and exactly one Nothing gives False. Otherwise the comparison is
        ''' exact, so values such as 0.1 + 0.2 and 0.3 count as different.
        ''' </summary>
        Public Shared Operator =(p1 As TORTERIOPoint, p2 As TORTERIOPoint) As Boolean
            If p1 Is Nothing OrElse p2 Is Nothing Then Return p1 Is p2
            Return p1.X = p2.X AndAlso p1.Y = p2.Y AndAlso p1.Z = p2.Z
        End Operator
        ''' <summary>
        ''' Mirrors =, including its Nothing cases, so the two operators never agree.
        ''' </summary>
        Public Shared Operator <>(p1 As TORTERIOPoint, p2 As TORTERIOPoint) As Boolean
            If p1 Is Nothing OrElse p2 Is Nothing Then Return p1 IsNot p2
            Return p1.X <> p2.X OrElse p1.Y <> p2.Y OrElse p1.Z <> p2.Z
        End Operator
        ''' <summary>
        ''' A caller's object (e.g. the owner of a grip point) and a scratch value for calculations
        ''' (e.g. an angle); neither takes part in equality or conversion.
        ''' </summary>
        <Browsable(False)>
        Public Property Tag As Object
        <Browsable(False)>
        Public Property TempDbl As Double
        ''' <summary>
        ''' Shows only X and Y, so points differing in Z print the same.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "{ X: " & X & " Y: " & Y & " }"
        End Function
    End Class

End Namespace
