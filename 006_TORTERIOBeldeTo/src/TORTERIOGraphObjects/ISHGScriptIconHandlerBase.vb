' Defines the operations every script-icon handler must implement, plus a shared registry that
' maps handler names to handler instances. Each operation receives the icon it acts on, so one
' registered handler can serve many icons. GetHandler returns the handler registered under a key
' and otherwise falls back to a default bitmap handler, which it creates and registers the first
' time it is needed.
Imports System.Drawing
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.BeldeTo.Math
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOObjectLibrary

Namespace TORTERIOGraphObjects

    Public MustInherit Class ISHGScriptIconHandlerBase

        Public Property Name As String
        Public Property DisplayName As String

        Public MustOverride Sub Draw(g As Graphics, icon As ISHGScriptIcon)
        Public MustOverride Function GetBounds(icon As ISHGScriptIcon) As RectangleF
        Public MustOverride Function PointInObject(Point As TORTERIOPoint, icon As ISHGScriptIcon) As Boolean
        Public MustOverride Function PointOnObject(Point As TORTERIOPoint, icon As ISHGScriptIcon) As Integer
        Public MustOverride Function AreaIntersects(area As TORTERIOPoint(), icon As ISHGScriptIcon) As Boolean
        Public MustOverride Sub DeselectMe(icon As ISHGScriptIcon)
        Public MustOverride Sub SelectMe(icon As ISHGScriptIcon, Optional MultiSelect As Boolean = False)
        Public MustOverride Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOPoint, icon As ISHGScriptIcon)
        Public MustOverride Sub PopulateSnapPoint(Point As TORTERIOPoint, icon As ISHGScriptIcon)

        Public Sub New(name As String, displayName As String)
            Me.Name = name
            Me.DisplayName = displayName
        End Sub

    End Class

    Public Class ISHGScriptIconManager

        Public Const DefaultHandlerKey As String = "DefaultScriptIconHandler"
        Public Const DefaultHandlerDisplayName As String = "Standarddarsteller"

        ''' <summary>
        ''' Shared by all callers; it stays Nothing until RegisteredHandler is first read, which
        ''' creates it.
        ''' </summary>
        Protected Shared m_Handler As Dictionary(Of String, ISHGScriptIconHandlerBase)

        Public Shared ReadOnly Property RegisteredHandler As Dictionary(Of String, ISHGScriptIconHandlerBase)
            Get
                If m_Handler Is Nothing Then
                    m_Handler = New Dictionary(Of String, ISHGScriptIconHandlerBase)
                End If
                Return m_Handler
            End Get
        End Property

        Public Shared Function GetHandler(key As String) As ISHGScriptIconHandlerBase
            ' An empty or unknown key yields the default handler. If another handler was already
            ' registered under DefaultHandlerKey, that one is returned and no default is created.
            If key <> String.Empty AndAlso RegisteredHandler.ContainsKey(key) Then
                Return RegisteredHandler(key)
            Else
                If Not RegisteredHandler.ContainsKey(DefaultHandlerKey) Then
                    RegisterHandler(New ISHGScriptIconDefaultHandler(DefaultHandlerKey, DefaultHandlerDisplayName))
                End If
                Return RegisteredHandler(DefaultHandlerKey)
            End If
        End Function

        ''' <summary>
        ''' The handler's Name at registration time becomes its key, and a later handler with the
        ''' same Name replaces the earlier one.
        ''' </summary>
        Public Shared Sub RegisterHandler(handler As ISHGScriptIconHandlerBase)
            If RegisteredHandler.ContainsKey(handler.Name) Then
                RegisteredHandler(handler.Name) = handler
            Else
                RegisteredHandler.Add(handler.Name, handler)
            End If
        End Sub

        ''' <summary>
        ''' Removes whatever is registered under the handler's Name, even when that is a different
        ''' instance.
        ''' </summary>
        Public Shared Sub UnRegisterHandler(handler As ISHGScriptIconHandlerBase)
            If RegisteredHandler.ContainsKey(handler.Name) Then
                RegisteredHandler.Remove(handler.Name)
            End If

        End Sub

    End Class

End Namespace
