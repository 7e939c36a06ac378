' Maps an integer style value of 0 or 1 to and from the two German words in pMenu and pButtons for
' a property grid. Text is compared against the two words and becomes 0 or 1; GetStandardValues
' offers 0 and 1, which the grid shows as the words through ConvertTo.
Imports System.ComponentModel
Imports System.Globalization

Namespace TypeConverters
''' <summary>
''' type converter for the dialogstyle property of the report viewer dialog
''' </summary>
''' <remarks>used for Property window in current windows language</remarks>
Public Class ReportWindowStyleConverter
    Inherits TypeConverter

    ''' <summary>
    ''' 0 is shown as pMenu; every other integer is shown as pButtons.
    ''' </summary>
    Private Shared pMenu As String = "Menü"
    Private Shared pButtons As String = "Schaltflächen"

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean

        If sourceType Is GetType(String) Then
            Return True
        End If

        Return MyBase.CanConvertFrom(context, sourceType)

    End Function

    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean

        If destinationType Is GetType(String) Then
            Return True
        End If

        Return MyBase.CanConvertTo(context, destinationType)

    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object

        If value.GetType() Is GetType(String) Then

            If CType(value, String) = pMenu Then
                ' The result is a boxed Integer.
                Return 0
            ElseIf CType(value, String) = pButtons Then
                Return 1
            Else
                ' Any other text, including an empty string, raises a plain Exception.
                Throw New Exception("Values must be " & pMenu & " or " & pButtons)
            End If

        End If

        Return MyBase.ConvertFrom(context, culture, value)

    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object

        If destinationType Is GetType(String) Then
            ' Only 0 maps to pMenu; e.g. 1 or 2 both show as pButtons, and CInt throws for a value
            ' it cannot convert.
            Return IIf(CInt(value) = 0, pMenu, pButtons)
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)

    End Function

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

        ' The array order is the dropdown order, 0 first.
        Dim standardValues() As Integer = {0, 1}

        Return New StandardValuesCollection(standardValues)

    End Function

End Class
End Namespace
