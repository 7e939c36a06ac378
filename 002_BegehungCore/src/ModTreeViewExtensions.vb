Imports System.Windows
Imports System.Windows.Controls

Public Module ModTreeViewExtensions

    ''' <summary>
    ''' Checks the top level first, then descends depth-first. Only generated containers are found,
    ''' so collapsed or virtualized nodes yield Nothing.
    ''' </summary>
    Function ContainerFromItem(ByVal treeView As TreeView, ByVal item As Object) As TreeViewItem
        ' CType throws if the generated container is not a TreeViewItem, but a missing container
        ' casts to Nothing and falls through to the nested search.
        Dim treeViewItem = CType(treeView.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
        If Not treeViewItem Is Nothing Then Return treeViewItem
        Return ContainerFromItem(treeView.ItemContainerGenerator, treeView.Items, item)
    End Function

    ''' <summary>
    ''' Scans one level. Each item's container comes from the parent generator, and that container's
    ''' own generator is asked about the target, so the target is found among the item's direct
    ''' children.
    ''' </summary>
    Private Function ContainerFromItem(ByVal parentItemContainerGenerator As ItemContainerGenerator, ByVal itemCollection As ItemCollection, ByVal item As Object) As TreeViewItem
        For Each curItem In itemCollection
            Dim parentContainer As TreeViewItem = CType(parentItemContainerGenerator.ContainerFromItem(curItem), TreeViewItem)
            ' Items without a generated container are skipped, and their subtrees are not
            ' searched.
            If Not parentContainer Is Nothing Then
                ' Direct children of the current item are checked before its deeper subtree, and
                ' that whole subtree is searched before the next sibling, so the first match in
                ' this order wins.
                Dim containerThatWeAreLookingFor As TreeViewItem = CType(parentContainer.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
                If Not containerThatWeAreLookingFor Is Nothing Then Return containerThatWeAreLookingFor
                Dim recursionResult = ContainerFromItem(parentContainer.ItemContainerGenerator, parentContainer.Items, item)
                If Not recursionResult Is Nothing Then Return recursionResult
            End If
        Next
        ' Nothing means no generated container at this level or below held the item.
        Return Nothing
    End Function

    ''' <summary>
    ''' Mirrors ContainerFromItem: top level first, then each child level depth-first, returning
    ''' Nothing when no level matches.
    ''' </summary>
    Function ItemFromContainer(ByVal treeView As TreeView, ByVal container As TreeViewItem) As Object
        Dim treeViewItem As Object = treeView.ItemContainerGenerator.ItemFromContainer(container)
        ' WPF's ItemFromContainer returns DependencyProperty.UnsetValue, not Nothing, when the
        ' container belongs to another generator, so both count as no match.
        If Not treeViewItem Is Nothing AndAlso treeViewItem IsNot DependencyProperty.UnsetValue Then Return treeViewItem
        Return ItemFromContainer(treeView.ItemContainerGenerator, treeView.Items, container)
    End Function

    Private Function ItemFromContainer(ByVal parentItemContainerGenerator As ItemContainerGenerator, ByVal itemCollection As ItemCollection, ByVal container As TreeViewItem) As Object
        For Each curItem In itemCollection
            Dim parentContainer As TreeViewItem = CType(parentItemContainerGenerator.ContainerFromItem(curItem), TreeViewItem)
            If Not parentContainer Is Nothing Then
                ' The child generator maps the container back to its item, which is UnsetValue
                ' when the container is not one of this item's children.
                Dim item As Object = parentContainer.ItemContainerGenerator.ItemFromContainer(container)
                If Not item Is Nothing AndAlso item IsNot DependencyProperty.UnsetValue Then
                    Return item
                End If
                Dim recursionResult = ItemFromContainer(parentContainer.ItemContainerGenerator, parentContainer.Items, container)
                ' The recursion returns only a real item or Nothing, never UnsetValue, so checking
                ' for Nothing suffices.
                If Not recursionResult Is Nothing
                    Return recursionResult
                End If
            End If
        Next
        ' Callers get Nothing, never UnsetValue, when no level owns the container.
        Return Nothing
    End Function

End Module
