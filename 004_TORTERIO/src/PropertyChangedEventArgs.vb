''' <summary>
''' Carries one property change as event data: the Properties object involved, the key that changed,
''' and its old and new values. All of these are fixed at construction and exposed read-only.
''' </summary>
Public Class PropertyChangedEventArgs
    Inherits EventArgs

    Private m_properties As Properties
    Private m_key As String
    Private m_newValue As Object
    Private m_oldValue As Object

    Public ReadOnly Property Properties() As Properties
        Get
            Return m_properties
        End Get
    End Property

    Public ReadOnly Property Key() As String
        Get
            Return m_key
        End Get
    End Property

    Public ReadOnly Property NewValue() As Object
        Get
            Return m_newValue
        End Get
    End Property

    Public ReadOnly Property OldValue() As Object
        Get
            Return m_oldValue
        End Get
    End Property

    ''' <summary>
    ''' The old value comes before the new value in the parameter list. Passing them in the other
    ''' order at a call site would report the change backwards without any error.
    ''' </summary>
    Public Sub New(ByVal properties As Properties, ByVal key As String, ByVal oldValue As Object, ByVal newValue As Object)

        m_properties = properties
        m_key = key
        m_oldValue = oldValue
        m_newValue = newValue
    End Sub

End Class
