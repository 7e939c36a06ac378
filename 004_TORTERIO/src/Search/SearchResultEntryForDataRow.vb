' Wraps one DataRow as a search result entry: Data exposes the row, GetValue reads a cell by
' column name, and elements given at construction are exposed through AssociatedElements. Each
' instance gets a new random Guid as its Id.
Imports System.Data
Imports Microsoft.VisualBasic

Namespace Search

    ''' <summary>
    ''' Enthält einen Datensatz.<br/> 
    ''' Stellt die Datenzeile als Eigenschaft Data bereit.
    ''' </summary>
    Public Class SearchResultEntryForDataRow
        Implements ISearchResultEntry

        Public ReadOnly Property Id As Guid Implements ISearchResultEntry.Id
            Get
                Return m_Id
            End Get
        End Property
        ''' <summary>
        ''' The Guid is created per instance, so two entries built from the same row still have
        ''' different Ids.
        ''' </summary>
        Private m_Id As Guid = Guid.NewGuid

        Public ReadOnly Property AssociatedElements As IEnumerable(Of IAttachedBase) Implements ISearchResultEntry.AssociatedElements
            Get
                Return m_Elements
            End Get
        End Property

        Public ReadOnly Property Data As Object Implements ISearchResultEntry.Data
            Get
                Return m_Data
            End Get
        End Property

        Private m_Data As DataRow

        Private m_Elements As New List(Of IAttachedBase)

        Public Function GetValue(ByVal Column As ISearchResultColumn) As Object Implements ISearchResultEntry.GetValue
            ' The lookup uses the column's Name; the DataRow indexer throws ArgumentException when
            ' the row's table has no column of that name.
            Return m_Data(Column.Name)
        End Function
        Public Function GetValue(ByVal ColumnName As String) As Object Implements ISearchResultEntry.GetValue
            Return m_Data(ColumnName)
        End Function

        Public Sub New(ByVal Data As DataRow)
            m_Data = Data
        End Sub

        Public Sub New(ByVal Data As DataRow, ByVal ParamArray AttachedElements() As IAttachedBase)
            m_Data = Data
            ' A null or empty array leaves the list empty; null items inside a non-empty array are
            ' added as they are.
            If Not AttachedElements Is Nothing AndAlso AttachedElements.Length > 0 Then
                For Each elem In AttachedElements
                    m_Elements.Add(elem)
                Next
            End If
        End Sub
    End Class
End Namespace
