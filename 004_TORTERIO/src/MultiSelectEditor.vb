''' <summary>
''' Shows AllItems as checkable tree nodes and returns the ticked ones as a semicolon-joined string
''' through SelectedItems. The selection is kept in a StringDictionary, so membership is
''' case-insensitive and duplicates collapse. AllItems and SelectedItems must be set before Load,
''' because the Load handler builds the nodes and their check marks only once. Later mouse clicks on
''' nodes add or remove entries in the same dictionary, and the SelectedItems getter reads from it.
''' </summary>
Public Class MultiSelectEditor

    Private pSelectedItems As String
    Private pAllItems() As String
    Private pSelectedItemsDict As New Collections.Specialized.StringDictionary

#Region "Properties"

    Property SelectedItems() As String
        Get
            ' With an empty dictionary this declares Keys(0 To -1), a zero-length array, so the
            ' getter returns an empty string.
            Dim Keys(0 To pSelectedItemsDict.Count - 1) As String

            pSelectedItemsDict.Values.CopyTo(Keys, 0)
            ' StringDictionary stores keys in lower case, so the values hold each item as given;
            ' the joined string comes back in no fixed order.
            pSelectedItems = String.Join(";", Keys)
            Return pSelectedItems
        End Get
        Set(ByVal value As String)
            Dim Items() As String

            pSelectedItems = value
            pSelectedItemsDict.Clear()
            If Not String.IsNullOrEmpty(pSelectedItems) Then
                Items = pSelectedItems.Split(";")
                For Each Item As String In Items
                    ' Duplicates are dropped case-insensitively and the first spelling is kept:
                    ' "A;b;a" stores A and b.
                    If Not pSelectedItemsDict.ContainsKey(Item) Then
                        pSelectedItemsDict.Add(Item, Item)
                    End If
                Next
            End If
        End Set
    End Property

    Property AllItems() As String()
        Get
            Return pAllItems

        End Get
        Set(ByVal value As String())
            pAllItems = value
        End Set
    End Property


#End Region

#Region "Common"

    Private Sub MultiSelectEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If pAllItems IsNot Nothing Then
            For Each Item As String In pAllItems
                trvValues.Nodes.Add(Item).Checked = pSelectedItemsDict.ContainsKey(Item)
            Next
        End If

    End Sub

    Private Sub trvValues_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles trvValues.NodeMouseClick

        If e.Node.Checked AndAlso Not pSelectedItemsDict.ContainsKey(e.Node.Text) Then
            pSelectedItemsDict.Add(e.Node.Text, e.Node.Text)
        ElseIf Not e.Node.Checked AndAlso pSelectedItemsDict.ContainsKey(e.Node.Text) Then
            pSelectedItemsDict.Remove(e.Node.Text)
        End If

    End Sub

#End Region

End Class
