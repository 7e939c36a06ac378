' A StringDictionary that also keeps each added pair in a list, so attributes can be read by key
' or, through the Integer indexer, by position in the order they were added.
Imports System.Collections.Specialized

Namespace XMLTools
  Public Class XmlAttributes
    Inherits StringDictionary
    Dim internalCopyAttributes As List(Of XmlAttribute) = New List(Of XmlAttribute)

    Public Overrides Sub Add(key As String, value As String)
      MyBase.Add(key, value)
      ' MyBase.Add runs first and throws ArgumentException on a duplicate key, compared
      ' case-insensitively by StringDictionary, so a failed Add never reaches the list.
      internalCopyAttributes.Add(New XmlAttribute With {.Name = key, .Value = value})
    End Sub

    Default Public Overloads Overrides Property Item(ByVal key As String) As String
      Get
        Return MyBase.Item(key)
      End Get
      Set(ByVal value As String)
        MyBase.Item(key) = value
      End Set
    End Property

    Default Public Overloads Property Item(ByVal index As Integer) As XmlAttribute
      Get
        Return internalCopyAttributes.Item(index)
      End Get
      Set(ByVal value As XmlAttribute)
        Throw New NotImplementedException
      End Set
    End Property

    Public Overrides Sub Clear()
      Throw New NotImplementedException
    End Sub

    Public Overrides Sub CopyTo(array As Array, index As Integer)
      Throw New NotImplementedException
    End Sub

    Public Overrides Sub Remove(key As String)
      Throw New NotImplementedException
    End Sub
  End Class
End Namespace
