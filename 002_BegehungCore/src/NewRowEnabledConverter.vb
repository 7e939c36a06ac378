' Returns True only for a DataRowView that is not a new row still being added, so a control bound
' to it stays disabled for added rows and for values that are not rows; converting back is not
' supported.
Imports System.Globalization
Imports System.Windows.Data

Public Class NewRowEnabledConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is DataRowView AndAlso Not DirectCast(value, DataRowView).IsNew Then
            Return True
        End If
        Return False
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
