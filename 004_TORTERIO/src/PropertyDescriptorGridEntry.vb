' Wraps any object and reads or writes its non-public instance field named propertyInfo through
' reflection, exposing that field as a PropertyDescriptor.
Imports System.Reflection
Imports System.ComponentModel

Public Class PropertyDescriptorGridEntry
    Private m_Entry As Object
    Public Sub New(ByVal GridEntry As Object)
        m_Entry = GridEntry
    End Sub
    Public Property PropertyInfo() As PropertyDescriptor
        Get
            ' InvokeMember throws MissingFieldException when the wrapped type has no such field;
            ' the returned Object is converted to PropertyDescriptor.
            Return m_Entry.GetType.InvokeMember("propertyInfo", _
                BindingFlags.GetField Or BindingFlags.NonPublic Or BindingFlags.Instance, _
                Nothing, _
                m_Entry, _
                Nothing)
        End Get
        Set(ByVal value As PropertyDescriptor)
            m_Entry.GetType.InvokeMember("propertyInfo", _
                BindingFlags.SetField Or BindingFlags.NonPublic Or BindingFlags.Instance, _
                Nothing, _
                m_Entry, _
                New Object() {value})
        End Set
    End Property
End Class
