Namespace Global.TORTERIO.TORTERIOCollections
    ''' <summary>
    ''' Ordered list whose entries are also reached by a string key. Enumerating yields the values in
    ''' insertion order; an unknown key or index reads as Nothing.
    ''' </summary>
    <Serializable()>
    Public Class TORTERIOHashArrayList
        Implements IEnumerable

        Private pKeys As New List(Of String)
        Private pValues As New Hashtable

        ''' <summary>Set False by callers when the draw order must be rebuilt.</summary>
        Public Property Sorted As Boolean

        Public Sub Add(ByVal value As Object, ByVal key As String)
            pValues.Add(key, value)
            pKeys.Add(key)
            Sorted = False
        End Sub

        Public Sub Remove(ByVal key As String)
            If key IsNot Nothing AndAlso pValues.ContainsKey(key) Then
                pValues.Remove(key)
                pKeys.Remove(key)
            End If
        End Sub

        Public Sub ChangeKey(ByVal oldKey As String, ByVal newKey As String)
            If pValues.ContainsKey(newKey) Then Throw New ArgumentException("Key exists: " & newKey)
            Dim value As Object = pValues(oldKey)
            pValues.Remove(oldKey)
            pValues.Add(newKey, value)
            pKeys(pKeys.IndexOf(oldKey)) = newKey
        End Sub

        Public Sub Clear()
            pValues.Clear()
            pKeys.Clear()
        End Sub

        Public Function ContainsKey(ByVal key As String) As Boolean
            Return key IsNot Nothing AndAlso pValues.ContainsKey(key)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return pKeys.Count
            End Get
        End Property

        Public ReadOnly Property Keys As List(Of String)
            Get
                Return pKeys
            End Get
        End Property

        Default Public Property Item(ByVal key As String) As Object
            Get
                If key Is Nothing Then Return Nothing
                Return pValues(key)
            End Get
            Set(ByVal value As Object)
                If Not pValues.ContainsKey(key) Then pKeys.Add(key)
                pValues(key) = value
            End Set
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                If index < 0 OrElse index >= pKeys.Count Then Return Nothing
                Return pValues(pKeys(index))
            End Get
        End Property

        Public Function ToArray() As Object()
            Return pKeys.Select(Function(k) pValues(k)).ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return ToArray().GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' String-to-string dictionary whose indexer reads an unknown key as Nothing.
    ''' </summary>
    <Serializable()>
    Public Class TORTERIOStringDictonary
        Inherits Dictionary(Of String, String)

        Public Sub New()
        End Sub

        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        Default Public Shadows Property Item(ByVal key As String) As String
            Get
                Dim value As String = Nothing
                TryGetValue(key, value)
                Return value
            End Get
            Set(ByVal value As String)
                MyBase.Item(key) = value
            End Set
        End Property
    End Class
End Namespace
