' Shows a multi-line string property in a property grid as an expandable node whose children are
' its lines, each a read-only entry named by its position. GetProperties splits the string at the
' delimiter, CR LF unless the constructor is given another, and wraps each non-empty piece in the
' nested descriptor, which only hands back its stored text. String conversion passes values
' through unchanged, so the parent row shows the whole string.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Forms

Namespace TypeConverters
''' <summary>
''' Type converter for all String fields. Makes the lines selectable.
''' </summary>
Public Class ExpandableStringToArrayConverter
    Inherits ExpandableObjectConverter

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The delimiter may be several characters long; it is replaced by a single CR before
    ''' splitting.
    ''' </summary>
    Public Sub New(ByVal delimiter As String)
        m_Delimiter = delimiter
    End Sub

    Private m_Delimiter As String = vbCrLf

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        Return sourceType Is GetType(String)

    End Function

    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        Return destinationType Is GetType(String)

    End Function

    Public Overrides Function GetProperties(ByVal context As ITypeDescriptorContext, _
       ByVal value As Object, ByVal attributes As Attribute()) As PropertyDescriptorCollection

        Try
            Dim strValue As String = CStr(value)
            If Not strValue = String.Empty Then
                Dim retList As New List(Of ExpandableStringToArrayPropertyDescriptor)
                ' The delimiter becomes CR, then the text is split on CR with empty pieces
                ' dropped; e.g. "a" & vbCrLf & vbCrLf & "b" gives "a" and "b". A lone CR in the
                ' text also splits, whatever the delimiter.
                For Each item As String In strValue.Replace(m_Delimiter, vbCr).Split(vbCr.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    ' The name is the count before adding plus one, so children are numbered 1, 2,
                    ' ... with no gaps for dropped empty pieces; each keeps the whole original
                    ' value as its component.
                    retList.Add(New ExpandableStringToArrayPropertyDescriptor((retList.Count + 1).ToString, item, value))

                Next
                ' True makes the returned collection read-only.
                Return New PropertyDescriptorCollection(retList.ToArray, True)
            End If
        Catch ex As Exception
        End Try


        ' An empty or Nothing value, or any exception while splitting, gives Nothing, so the node
        ' has no children.
        Return Nothing

    End Function




    ''' <summary>
    ''' Describes one line; GetValue ignores the component it is given and returns the text captured
    ''' at creation.
    ''' </summary>
    Private Class ExpandableStringToArrayPropertyDescriptor
        Inherits PropertyDescriptor

        Public Sub New(ByVal name As String, ByVal value As String, ByVal component As Object)
            MyBase.New(name, Nothing)
            m_Value = value
            m_Component = component
        End Sub
        Private m_Value As String
        Private m_Component As Object

        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return False

        End Function

        ''' <summary>
        ''' Reports the type of the whole value passed in at creation, not of the line.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentType() As System.Type
            Get
                Return m_Component.GetType

            End Get
        End Property

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return m_Value

        End Function

        ''' <summary>
        ''' Read-only, so the grid does not edit the line and ResetValue and SetValue can stay
        ''' empty.
        ''' </summary>
        Public Overrides ReadOnly Property IsReadOnly() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType() As System.Type
            Get
                Return GetType(String)
            End Get
        End Property

        Public Overrides Sub ResetValue(ByVal component As Object)

        End Sub

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)

        End Sub

        ''' <summary>
        ''' With no Return statement this gives False.
        ''' </summary>
        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean

        End Function
    End Class

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

        Return MyBase.GetStandardValues(context)

    End Function
    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object

        ' Strings pass through as they are.
        If TypeOf value Is String Then Return value
        Return MyBase.ConvertFrom(context, culture, value)

    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object

        ' Returns the value unchanged whatever destination type is asked for, so the parent row
        ' shows the raw string with its line breaks.
        Return value

    End Function

End Class
End Namespace
