' Gives a string property a dropdown of allowed values taken from StdValues, one
' semicolon-separated list. The list must be set on the converter instance before the grid asks
' for standard values; GetStandardValues splits it anew on each call when the grid passes a
' context with an instance.
Imports System.ComponentModel

Namespace TypeConverters
''' <summary>
''' PropertyGrid dropdown for a ; separated string for allowed values
''' </summary>
Public Class StringSepSelectConverter
    Inherits System.ComponentModel.StringConverter

    ''' <summary>
    ''' Held unsplit; splitting happens in GetStandardValues.
    ''' </summary>
    Private pValues As String
    Public Property StdValues() As String
        Get
            Return pValues
        End Get
        Set(ByVal Value As String)

            pValues = Value

        End Set
    End Property

    ''' <summary>
    ''' GetStandardValuesExclusive is not overridden, so the base default of False applies and typed
    ''' text outside the list is still accepted.
    ''' </summary>
    Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean

        Return True

    End Function

    Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection

        Dim strDescriptions() As String
        Dim retValues As System.ComponentModel.TypeConverter.StandardValuesCollection = Nothing

        If context IsNot Nothing AndAlso (Not context.Instance Is Nothing) Then

            If pValues IsNot Nothing AndAlso pValues.Length > 0 Then

                ' Empty pieces are kept and nothing is trimmed; e.g. "a;;b" gives "a", "" and "b",
                ' and "a; b" gives "a" and " b".
                strDescriptions = pValues.Split(";"c)

                retValues = New System.ComponentModel.TypeConverter.StandardValuesCollection(strDescriptions)

            Else

                ' A Nothing or empty list yields Nothing, so no dropdown entries.
                retValues = Nothing

            End If

        Else

            ' With no context or instance the StringConverter base decides.
            retValues = MyBase.GetStandardValues(context)

        End If

        Return retValues

    End Function

End Class
End Namespace
