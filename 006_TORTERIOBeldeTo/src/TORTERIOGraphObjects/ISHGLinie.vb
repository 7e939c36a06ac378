' Draws a line segment between two points with the pen that the document's BrushManager gives this
' element. Both end points first pass through the base ApplyMatrix and then the document's screen
' transform. Selecting adds the object to SelectedObjects under its Name and, if enabled, adds two
' grips keyed Name & "_LINE_START" and Name & "_LINE_END"; DeselectMe removes the same keys.
' MoveDelta stores a preview offset and asks for a repaint, and MoveEnd clears it without changing
' either end point.
Namespace TORTERIOGraphObjects
    <Serializable()> _
    Public Class ISHGLinie
        Inherits ISHGBase

#Region "Variablen"
        ''' <summary>
        ''' The end points are held by reference, and the grips in SelectMe are built from these
        ''' same objects.
        ''' </summary>
        Private pStartPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
        Private pEndPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
#End Region

#Region "Properties"
        Public Property StartPoint() As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            Get
                Return pStartPoint
            End Get
            Set(ByVal Value As TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
                pStartPoint = Value
            End Set
        End Property

        Public Property EndPoint() As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            Get
                Return pEndPoint
            End Get
            Set(ByVal Value As TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
                pEndPoint = Value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.Linie
            End Get
        End Property

#End Region

#Region "Draw"
        Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics)
            Try
                ' Nothing is drawn without a Graph, and a line without a layer counts as unfrozen.
                If Document.Graph IsNot Nothing Then
                    If Layer Is Nothing OrElse Layer.Frozen = False Then
                        Dim pTemp(1) As System.Drawing.PointF
                        Dim tmpArr() As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = {pStartPoint, pEndPoint}
                        ' The matrix is applied to both points before the screen transform, so a
                        ' rotated or scaled parent affects the line too.
                        tmpArr = ApplyMatrix(tmpArr)

                        pTemp(0) = Document.TransformPoint(tmpArr(0))
                        pTemp(1) = Document.TransformPoint(tmpArr(1))
                        ' Any exception from the transforms or the pen lookup is swallowed, and
                        ' the line is then simply not drawn.
                        g.DrawLine(Document.BrushManager.GetPenForElement(Me), pTemp(0), pTemp(1))
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub
#End Region

#Region "Hitpoint"
        ''' <summary>
        ''' With no Return, VB yields the default False for every point.
        ''' </summary>
        Public Overrides Function PointInObject(ByVal Point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Boolean
        End Function

        Public Overrides Function PointOnObject(ByVal Point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Integer

            Return -1


        End Function
#End Region

#Region "Area"
        ''' <summary>
        ''' Returns the default False for every area.
        ''' </summary>
        Public Overrides Function AreaIntersects(ByVal area() As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Boolean

        End Function
#End Region

#Region "Constructor"
        Public Sub New()
            MyBase.New("", "LINE")
        End Sub
        Public Sub New(ByVal Name As String)
            MyBase.New(Name, "LINE")
        End Sub

        Public Sub New(ByVal Name As String, ByVal StartPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, ByVal EndPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
            MyBase.New(Name, "LINE")
            pStartPoint = StartPoint
            pEndPoint = EndPoint
        End Sub
#End Region

#Region "Select/Deselect"
        Public Overrides Sub DeselectMe()
            ' Grips and selection entry go, as SelectMe registered them.
            Document.GripPoints.Remove(Me.Name & "_LINE_START")
            Document.GripPoints.Remove(Me.Name & "_LINE_END")
            ' SelectedObjects is keyed by Name, the same key that SelectMe checks with
            ' ContainsKey.
            Document.SelectedObjects.Remove(Name)
            pSelected = False
            Document.NotifySelectionChangedSubscribers()
        End Sub

        Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
            ' Membership in SelectedObjects is the guard, so a repeated call adds no duplicate
            ' grips.
            If Not Document.SelectedObjects.ContainsKey(Name) Then
                If ShowGripPoints Then
                    Document.GripPoints.Add(New ISHGGripPoint(Me.StartPoint, Document, -1, Me, pIsReadonly), Me.Name & "_LINE_START")
                    Document.GripPoints.Add(New ISHGGripPoint(Me.EndPoint, Document, -1, Me, pIsReadonly), Me.Name & "_LINE_END")
                End If
                Document.Add2SelectedObject(Me, , MultiSelect)
                pSelected = True
                Document.NotifySelectionChangedSubscribers()
            End If
        End Sub
#End Region

#Region "GetBounds"
        ''' <summary>
        ''' Returns the default RectangleF, with all four fields zero.
        ''' </summary>
        Public Overrides Function GetBounds() As Drawing.RectangleF

        End Function
#End Region

#Region "Childs"
        Public Overrides Sub AddChild(ByVal Child As ISHGBase)
            ' Unlike ISHGIcon.AddChild, this does not call SetAEInfo.
            pChilds.Add(Child.Name, Child.Name)
        End Sub
        Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)
            pChilds.Remove(Child.Name)
        End Sub

        Public Overrides Sub UpdateChilds()
        End Sub
#End Region

#Region "Move"
        Public Overrides Sub MoveDelta(ByVal Point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
            pMoveDelta = Point
            Document.NotifySubscribers(Drawing.RectangleF.Empty)
        End Sub

        Public Overrides Sub MoveEnd()
            ' Only drops the preview offset; StartPoint and EndPoint keep their values.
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

        Public Overrides Function Copy() As Object
            Dim lineCopy As ISHGLinie
            ' The copy gets a name derived by CopyName and the same end-point objects.
            lineCopy = Document.AddLine(CopyName(Name, 0), StartPoint, EndPoint)
            'also copy the attached objects
            CopyBase(lineCopy)
            Return lineCopy
        End Function

    End Class
End Namespace
