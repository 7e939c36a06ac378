' Places a script-driven icon in the drawing and hands almost all of its behaviour to a handler.
' Drawing, bounds, hit testing, selection, grip moves and snap points all go to the handler that
' ISHGScriptIconManager returns for the current ScriptName. The icon itself holds only its
' position, two scale factors and an AppSpaceUID. Moves are two-step: MoveDelta stores a pending
' offset and MoveEnd adds it to X and Y. Serialization runs through the base class helpers, and
' OnDeserialization then copies the restored layer's name into LayerName.
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.BeldeTo.Base
Imports System.Runtime.Serialization
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects
    <System.SerializableAttribute()>
    Public Class ISHGScriptIcon
        Inherits ISHGBase
        Implements ISerializable
        Implements IDeserializationCallback
        Implements IGripPointMove
        Implements ISnapPointPopulate

#Region "Variablen"
        ''' <summary>
        ''' Both scale factors start at 1.0; their setters also clear Matrix.
        ''' </summary>
        Private pScaleX As Double = 1.0
        Private pScaleY As Double = 1.0
        <NonSerialized>
        Private Shared m_TypeFieldInfo As Dictionary(Of String, System.Reflection.FieldInfo)

#End Region
        Public Property ScriptName As String
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property ScreenPoint As TORTERIOPoint
            Get
                Return pScreenPoint
            End Get
        End Property
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property ScriptHandler As ISHGScriptIconHandlerBase
            Get
                ' The handler is looked up again on every read, with no caching, so changing
                ' ScriptName switches all delegated behaviour at once.
                Return ISHGScriptIconManager.GetHandler(ScriptName)
            End Get
        End Property
        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return GraphObjectType.ScriptIcon
            End Get
        End Property
        <System.ComponentModel.DisplayName("Skalierung X"), System.ComponentModel.Category("Geometrie")>
        Public Property ScaleX As Double
            Get
                Return pScaleX
            End Get
            Set(value As Double)
                pScaleX = value
                ' Matrix is cleared so the object does not keep a transform that was set before
                ' the scale changed.
                Me.Matrix = Nothing
            End Set
        End Property
        <System.ComponentModel.DisplayName("Skalierung Y"), System.ComponentModel.Category("Geometrie")>
        Public Property ScaleY As Double
            Get
                Return pScaleY
            End Get
            Set(value As Double)
                pScaleY = value
                Me.Matrix = Nothing
            End Set
        End Property
        Public Property AppSpaceUID As Guid
#Region "Constructor"
        Public Sub New()
            ' ScriptName is left unset here, so ScriptHandler looks up a handler with Nothing
            ' until ScriptName is assigned.
            MyBase.New("", "SCRIPTICON")
        End Sub
        Public Sub New(sriptName As String)
            MyBase.New("", "SCRIPTICON")
            Me.ScriptName = sriptName
        End Sub
        Public Sub New(Name As String, Point As TORTERIOPoint)
            MyBase.New(Name, "SCRIPTICON")
            ' Z is copied as well, but ScriptName stays unset in this overload.
            X = Point.X
            Y = Point.Y
            Z = Point.Z
        End Sub
        Public Sub New(Name As String, Point As TORTERIOPoint, scriptName As String)
            MyBase.New(Name, "SCRIPTICON")
            X = Point.X
            Y = Point.Y
            Z = Point.Z
            Me.ScriptName = scriptName
        End Sub
#End Region

#Region "Function"
        Public Overrides Sub Draw(g As Graphics)
            Me.ScriptHandler.Draw(g, Me)
        End Sub
        Public Overrides Function GetBounds() As RectangleF
            Return Me.ScriptHandler.GetBounds(Me)
        End Function
        Public Overrides Function PointInObject(Point As TORTERIOPoint) As Boolean
            Return Me.ScriptHandler.PointInObject(Point, Me)
        End Function
        Public Overrides Function PointOnObject(Point As TORTERIOPoint) As Integer
            Return ScriptHandler.PointOnObject(Point, Me)
        End Function

        Public Overrides Function AreaIntersects(area() As TORTERIOPoint) As Boolean
            Return ScriptHandler.AreaIntersects(area, Me)
        End Function

        Public Overrides Sub DeselectMe()
            ScriptHandler.DeselectMe(Me)
        End Sub

        Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
            Me.ScriptHandler.SelectMe(Me, MultiSelect)
        End Sub

        Public Overrides Sub AddChild(Child As ISHGBase)
            ' Children are stored with their name as both key and value, and the change is then
            ' recorded with SetAEInfo.
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub RemoveChild(Child As ISHGBase)
            pChilds.Remove(Child.Name)
            SetAEInfo()
        End Sub

        ''' <summary>
        ''' Left empty, so there is nothing to refresh for children.
        ''' </summary>
        Public Overrides Sub UpdateChilds()
        End Sub
        Public Overrides Sub MoveDelta(Point As TORTERIOPoint)
            ' Only the pending offset is stored here; the position changes later, in MoveEnd.
            pMoveDelta = Point
            Document.NotifySubscribers(Nothing, Nothing)
        End Sub
        Public Overrides Sub MoveEnd()
            ' As in SingleText, X and Y are moved by the delta here.
            If pMoveDelta IsNot Nothing Then
                X += pMoveDelta.X
                Y += pMoveDelta.Y
            End If
            pMoveDelta = Nothing
        End Sub
        ''' <summary>
        ''' Rotation is not supported: both rotate hooks ignore their input.
        ''' </summary>
        Public Overrides Sub RotateDelta(radDegree As Double)
        End Sub
        Public Overrides Sub RotateEnd(abort As Boolean)
        End Sub

        Public Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
            Me.ScriptHandler.MoveGripPoint(GripPoint, Point, Me)
        End Sub
        Public Overrides Function Copy() As Object
            ' The copy is created through the document, so it is registered there like any new
            ' icon. It is built from X and Y only, so Z starts fresh; CopyBase then carries over
            ' the base properties.
            Dim Result As ISHGScriptIcon = Me.Document.AddScriptIcon(Me.Name, New TORTERIOPoint(Me.X, Me.Y), Me.ScriptName)
            CopyBase(Result)
            Return Result
        End Function
        Public Sub PopulateSnapPoint(Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
            Me.ScriptHandler.PopulateSnapPoint(Point, Me)
        End Sub
        Public Sub SetSelection(selected As Boolean)
            ' Only the flag changes; no grip points are added and the document is not told, unlike
            ' SelectMe.
            pSelected = selected
        End Sub
        ''' <summary>
        ''' Function Adds Me to SelectedObject
        ''' </summary>
        ''' <param name="icon"></param>
        ''' <param name="notify">Notify Document</param>
        ''' <param name="multiSelect"></param>
        ''' <remarks></remarks>
        Public Sub Add2SelectedObject(icon As ISHGScriptIcon, Optional notify As Boolean = True, Optional multiSelect As Boolean = False)
            ' The icon passed in goes to the document, which need not be Me.
            Document.Add2SelectedObject(icon, notify, multiSelect)
        End Sub
        ''' <summary>
        ''' Function removes me from the object
        ''' </summary>
        ''' <param name="icon"></param>
        ''' <param name="notify">Notify Document</param>
        ''' <remarks></remarks>
        Public Sub RemoveSelectedObject(icon As ISHGScriptIcon, Optional notify As Boolean = True)
            Document.RemoveSelectedObject(icon, notify)
        End Sub

#End Region
#Region "ISerialize"
        Public Sub New(info As SerializationInfo, context As StreamingContext)
            ' This is the deserialization constructor; all field restoring happens in the base
            ' helper.
            SetObjectDataInternal(info, context)
        End Sub

        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            GetObjectDataInternal(info, context)
        End Sub
        Public Overridable Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
            ' This runs after the whole object graph is rebuilt, so the layer reference is
            ' available to refresh LayerName.
            If pLayer IsNot Nothing Then
                LayerName = pLayer.Name
            End If
        End Sub
#End Region




    End Class
End Namespace
