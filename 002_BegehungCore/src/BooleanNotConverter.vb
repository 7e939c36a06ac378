' Inverts a bound boolean in both directions, so a binding can show the opposite of a flag and
' write the opposite back to its source.
Imports System.Globalization
Imports System.Windows.Data

Public Class BooleanNotConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return Not value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Not value
    End Function
End Class
