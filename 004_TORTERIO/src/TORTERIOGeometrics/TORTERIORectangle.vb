' An axis-aligned rectangle stored as a lower-left and an upper-right TORTERIOPoint. The edge
' properties read and write those points' coordinates directly. Corners are never reordered, so
' Width and Heigth turn negative when the given corners are swapped. Constructors that take points
' keep the caller's instances, so changes on either side are shared. Both array methods build new
' points, in order from lower-left through lower-right and upper-right to upper-left.
Namespace TORTERIOGeometrics
    <Serializable()>
    Public Class TORTERIORectangle
        ''' <summary>
        ''' Left and Bottom come from pLL, Right and Top from pUR.
        ''' </summary>
        Private pLL, pUR As TORTERIOPoint
        Public Property Left As Double
            Get
                Return Me.pLL.X
            End Get
            Set(ByVal value As Double)
                Me.pLL.X = value
            End Set
        End Property
        Public Property Bottom As Double
            Get
                Return Me.pLL.Y
            End Get
            Set(ByVal value As Double)
                Me.pLL.Y = value
            End Set
        End Property

        Public Property Right As Double
            Get
                Return Me.pUR.X
            End Get
            Set(ByVal value As Double)
                Me.pUR.X = value
            End Set
        End Property
        Public Property Top As Double
            Get
                Return Me.pUR.Y
            End Get
            Set(ByVal value As Double)
                Me.pUR.Y = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the stored point itself, so changing its X moves Left. Assigning replaces only
        ''' the lower-left corner, which also changes the size.
        ''' </summary>
        Public Property Location As TORTERIOPoint
            Get
                Return Me.pLL
            End Get
            Set(value As TORTERIOPoint)
                Me.pLL = value
            End Set
        End Property

        Public Property LocationTop As TORTERIOPoint
            Get
                Return Me.pUR
            End Get
            Set(value As TORTERIOPoint)
                Me.pUR = value
            End Set
        End Property

        ''' <summary>
        ''' Example: corners (2,1) and (5,4) give Width 3 and Heigth 3.
        ''' </summary>
        Public ReadOnly Property Width As Double
            Get
                Width = Me.pUR.X - Me.pLL.X
            End Get

        End Property

        Public ReadOnly Property Heigth As Double
            Get
                Heigth = Me.pUR.Y - Me.pLL.Y
            End Get

        End Property
        Public Sub New()
            pLL = New TORTERIOPoint()
            pUR = New TORTERIOPoint()
        End Sub
        ''' <summary>
        ''' Values are stored as given: x1 = 5 and x2 = 2 give Width -3.
        ''' </summary>
        Public Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
            pLL = New TORTERIOPoint()
            pUR = New TORTERIOPoint()
            pLL.X = x1
            pLL.Y = y1
            pUR.X = x2
            pUR.Y = y2
        End Sub

        ''' <summary>
        ''' Erstellt ein neues Rechteck aus zwei bestimmenden Punkten.
        ''' </summary>
        ''' <param name="p1">Punkt 1</param>
        ''' <param name="p2">Punkt 2</param>
        Public Sub New(ByVal p1 As TORTERIOPoint, ByVal p2 As TORTERIOPoint)
            ' Stores the points themselves, not copies.
            pLL = p1
            pUR = p2
        End Sub

        Public Sub New(p1 As TORTERIOPoint, width As Double, height As Double)
            pLL = p1
            ' Example: p1 at (2,1) with width 3 and height 4 gives an upper corner at (5,5) with Z
            ' 0. Moving p1 later shifts Left and Bottom but not Right and Top.
            pUR = New TORTERIOPoint(p1.X + width, p1.Y + height)
        End Sub

        ''' <summary>
        ''' Gibt ein Rectangle als 4 x 2 Punkte Array zurück.
        ''' </summary>
        ''' <returns>TORTERIOPoint[4][2]</returns>
        Public Function ToLineArray() As TORTERIOPoint()()
            ' Four edges as start and end pairs: bottom, right, top, left. Each edge ends where
            ' the next begins, so the outline is closed.
            Dim lines As TORTERIOPoint()() = New TORTERIOPoint(3)() {}

            lines(0) = {New TORTERIOPoint(Left, Bottom), New TORTERIOPoint(Right, Bottom)}
            lines(1) = {New TORTERIOPoint(Right, Bottom), New TORTERIOPoint(Right, Top)}
            lines(2) = {New TORTERIOPoint(Right, Top), New TORTERIOPoint(Left, Top)}
            lines(3) = {New TORTERIOPoint(Left, Top), New TORTERIOPoint(Left, Bottom)}

            Return lines
        End Function


        ''' <summary>
        ''' Gibt ein Rectangle als 4 Punkte Array zurück.
        ''' </summary>
        ''' <returns>TORTERIOPoint[4]</returns>
        Public Function ToPointArray() As TORTERIOPoint()
            ' New points with Z and rotation at 0, so changing them leaves the rectangle
            ' unchanged.
            ToPointArray = {
                                New TORTERIOPoint(Left, Bottom),
                                New TORTERIOPoint(Right, Bottom),
                                New TORTERIOPoint(Right, Top),
                                New TORTERIOPoint(Left, Top)
                           }

            Return ToPointArray
        End Function
    End Class
End Namespace
