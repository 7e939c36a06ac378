' TORTERIO.Wpf.Controls.VTreeView: the host's lazy tree model (nodes with check boxes, expand on
' demand). Missing from the code base; written from its callers in Begehung.Core.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace Global.TORTERIO.Wpf.Controls.VTreeView
    Public Class IsCheckedChangedEventArgs
        Inherits EventArgs
        Public Property TreeNode As TreeNode
    End Class

    Public Class SelectedNodeChangedEventArgs
        Inherits EventArgs
        Public Property TreeNode As TreeNode
    End Class

    ''' <summary>A node; its children are made by UpdateChildren when it is first expanded.</summary>
    Public Class TreeNode
        Implements System.ComponentModel.INotifyPropertyChanged
        Public Delegate Sub NodeIsCheckedChangedEventHandler(sender As Object, e As IsCheckedChangedEventArgs)
        Public Event NodeIsCheckedChanged As NodeIsCheckedChangedEventHandler
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected m_Children As List(Of TreeNode)
        Private m_IsExpanded, m_IsChecked As Boolean
        Public Property Parent As TreeNode
        Public Property TreeData As TreeData
        Public Property Name As String
        Public Property CheckBoxVisibility As Visibility = Visibility.Collapsed

        Public Sub New(parent As TreeNode)
            Me.Parent = parent
            If parent IsNot Nothing Then TreeData = parent.TreeData
        End Sub

        Public ReadOnly Property Children As List(Of TreeNode)
            Get
                If m_Children Is Nothing Then UpdateChildren()
                Return If(m_Children, New List(Of TreeNode))
            End Get
        End Property

        Public Overridable ReadOnly Property HasChildren As Boolean
            Get
                Return Children.Count > 0
            End Get
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return m_IsExpanded
            End Get
            Set(value As Boolean)
                m_IsExpanded = value
                OnPropertyChanged("IsExpanded")
                If TreeData IsNot Nothing Then TreeData.RaiseNodeExpanded(Me)
            End Set
        End Property

        Public Property IsChecked As Boolean
            Get
                Return m_IsChecked
            End Get
            Set(value As Boolean)
                If m_IsChecked = value Then Return
                m_IsChecked = value
                OnPropertyChanged("IsChecked")
                RaiseEvent NodeIsCheckedChanged(Me, New IsCheckedChangedEventArgs With {.TreeNode = Me})
            End Set
        End Property

        Public Overridable Sub UpdateChildren()
            UpdateChildrenGeneric(Of TreeNode)()
        End Sub

        ''' <summary>Base: starts an empty child list; subclasses fill it with nodes of type T.</summary>
        Protected Overridable Sub UpdateChildrenGeneric(Of T As TreeNode)()
            m_Children = New List(Of TreeNode)
        End Sub

        Protected Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        End Sub
    End Class

    ''' <summary>The roots of a tree and the expand notification of all its nodes.</summary>
    Public Class TreeData
        Public Class NodeExpandedChanagedEventArgs
            Inherits EventArgs
            Public Property TN As TreeNode
        End Class
        Public Delegate Sub NodeExpandedChanagedEventHandler(sender As Object, e As NodeExpandedChanagedEventArgs)
        Public Event NodeExpandedChanaged As NodeExpandedChanagedEventHandler

        Public ReadOnly Property Items As New ObservableCollection(Of TreeNode)

        Public Sub ClearAll()
            Items.Clear()
        End Sub

        Public Sub AddRootItem(node As TreeNode)
            node.TreeData = Me
            Items.Add(node)
        End Sub

        ''' <summary>Makes the children of an expanded node take its check state.</summary>
        Public Sub UpdateChildren(node As TreeNode)
            If Not node.IsExpanded Then Return
            For Each child In node.Children
                If node.IsChecked Then child.IsChecked = True
                UpdateChildren(child)
            Next
        End Sub

        Friend Sub RaiseNodeExpanded(node As TreeNode)
            RaiseEvent NodeExpandedChanaged(Me, New NodeExpandedChanagedEventArgs With {.TN = node})
        End Sub
    End Class
End Namespace
