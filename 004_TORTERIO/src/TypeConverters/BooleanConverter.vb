' Converts Boolean property values to and from the two fixed German words in pYes and pNo, so a
' property grid shows and accepts those words instead of True and False. Text is compared against
' the two words; any other source type goes to the base TypeConverter. GetStandardValues offers
' True and False, which the grid turns into the two words through ConvertTo.
Imports System.ComponentModel
Imports System.Globalization

Namespace TypeConverters
''' <summary>
''' A converter class for boolean values ("yes"/"no")
''' </summary>
''' <remarks>used for Property window in current windows language</remarks>
Public Class BooleanConverter
    Inherits TypeConverter

    ''' <summary>
    ''' Shared and fixed, whatever culture the grid passes in.
    ''' </summary>
    Private Shared pYes As String = "Ja"
    Private Shared pNo As String = "Nein"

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

            If CType(value, String) = pYes Then
                Return True
            ElseIf CType(value, String) = pNo Then
                Return False
            Else
                ' Any other text, including an empty string, raises a plain Exception instead of
                ' falling back to the base converter.
                Throw New Exception("Values must be " & pYes & " or " & pNo)
            End If

        End If

        Return MyBase.ConvertFrom(context, culture, value)

    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object

        If destinationType Is GetType(String) Then
            ' CBool accepts anything convertible to Boolean, so True gives pYes and False gives
            ' pNo.
            Return IIf(CBool(value), pYes, pNo)
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)

    End Function

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

        ' The array order is the dropdown order, True first.
        Dim standardValues() As Boolean = {True, False}

        Return New StandardValuesCollection(standardValues)

    End Function

End Class
End Namespace
