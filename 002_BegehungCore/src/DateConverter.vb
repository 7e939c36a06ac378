' Formats DateTime values for display, using the converter parameter as the format string when one
' is given and day.month.year hour:minute otherwise; any other value shows as an empty string, and
' converting back is not supported.
Imports System.Windows.Data

Public Class DateConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        If TypeOf (value) Is DateTime Then
            Dim str As String = "dd.MM.yyyy HH:mm"
            If parameter <> String.Empty Then str = parameter
            Return Format(value, str)
        End If

        Return ""

    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
