Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

Public Class LoadingAdorner
    Inherits Adorner

#Region "MEMBER"

    Protected ReadOnly m_loadingGrid As LoadingGrid

#End Region
#Region "PROPERTIES"
#Region "DP: IsLoading"

    Private Shared m_AdornerLayerDict As New Dictionary(Of UIElement, LoadingAdorner)

    Public Shared ReadOnly IsLoadingProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("IsLoading", GetType(Boolean), GetType(LoadingAdorner), _
            New PropertyMetadata(False, New PropertyChangedCallback(AddressOf OnIsLoadingChanged)))

    Public Shared Function GetIsLoading(ByVal obj As System.Windows.DependencyObject) As Boolean
        Return CType(obj.GetValue(IsLoadingProperty), Boolean)
    End Function

    Public Shared Sub SetIsLoading(ByVal obj As System.Windows.DependencyObject, ByVal value As Boolean)
        obj.SetValue(IsLoadingProperty, value)
    End Sub

#End Region
#Region "DP: IsLoadingMsg"
    Public Shared ReadOnly IsLoadingMsgProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("IsLoadingMsg", GetType(String), GetType(LoadingAdorner), _
            New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnIsLoadingMsgChanged)))

    Public Shared Function GetIsLoadingMsg(ByVal obj As System.Windows.DependencyObject) As String
        Return CType(obj.GetValue(IsLoadingMsgProperty), String)
    End Function

    Public Shared Sub SetIsLoadingMsg(ByVal obj As System.Windows.DependencyObject, ByVal value As String)
        obj.SetValue(IsLoadingMsgProperty, value)
    End Sub

#End Region

    Protected Overrides ReadOnly Property VisualChildrenCount As Integer
        Get
            Return 1
        End Get
    End Property
#End Region
#Region "EVENTS"
#End Region
#Region "EVENT HANDLER"
    Private Shared Sub OnIsLoadingChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim UIElement As UIElement = TryCast(d, UIElement)
        If Not UIElement Is Nothing Then
            Dim Layer As System.Windows.Documents.AdornerLayer = System.Windows.Documents.AdornerLayer.GetAdornerLayer(UIElement)
            If Not Layer Is Nothing Then
                If CBool(e.NewValue) Then
                    If Not m_AdornerLayerDict.ContainsKey(UIElement) Then
                        m_AdornerLayerDict.Add(UIElement, New LoadingAdorner(UIElement))
                        Layer.Add(m_AdornerLayerDict(UIElement))
                    End If
                    m_AdornerLayerDict(UIElement).m_loadingGrid.SetLoadingMsg(GetIsLoadingMsg(UIElement))
                    m_AdornerLayerDict(UIElement).Visibility = Visibility.Visible
                Else
                    If m_AdornerLayerDict.ContainsKey(UIElement) Then
                        m_AdornerLayerDict(UIElement).Visibility = Visibility.Hidden
                    End If

                End If
            End If
        End If
    End Sub

    Private Shared Sub OnIsLoadingMsgChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim UIElement As UIElement = TryCast(d, UIElement)
        If Not UIElement Is Nothing Then
            If m_AdornerLayerDict.ContainsKey(UIElement) Then
                m_AdornerLayerDict(UIElement).m_loadingGrid.SetLoadingMsg(GetIsLoadingMsg(UIElement))
            End If
        End If
    End Sub

#End Region
#Region "CONSTRUCTOR"

    Public Sub New(ByVal adornedElement As UIElement)
        MyBase.New(adornedElement)

        ' I'm making the adorner initially invisible. You may
        ' not need this, depending on your use-case
        Visibility = Visibility.Collapsed

        VerticalAlignment = Windows.VerticalAlignment.Stretch
        HorizontalAlignment = Windows.HorizontalAlignment.Stretch

        ' The LoadingGrid (which resides in the Theme, and can
        ' be customised to suit your needs)
        m_loadingGrid = New LoadingGrid() With {.HorizontalAlignment = Windows.HorizontalAlignment.Stretch, .VerticalAlignment = Windows.VerticalAlignment.Stretch}
        Me.AddVisualChild(m_loadingGrid)
        Me.AddLogicalChild(m_loadingGrid)

    End Sub

#End Region
#Region "METHODEN"
    Protected Overrides Function GetVisualChild(index As Integer) As Media.Visual
        Return m_loadingGrid
    End Function

    Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
        m_loadingGrid.Arrange(New Rect(New Point(0, 0), finalSize))
        Return MyBase.ArrangeOverride(finalSize)
    End Function
#End Region
#Region "OPERATORS"
#End Region
#Region "EVENTARGS"
#End Region
#Region "COMPARER CLASS"
#End Region
End Class
