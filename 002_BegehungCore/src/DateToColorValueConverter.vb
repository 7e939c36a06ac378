' Chooses a background brush from how soon a due date arrives, where the date comes from the first
' bound value as a 14-character string. Dates at or before now give light coral, under 21 days
' light salmon, and under 90 days light goldenrod. Later or missing dates give Nothing, unless the
' parameter reads isselected, which gives a fixed selection color.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports TORTERIO.BLL

Public Class DateToColorValueConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim color As SolidColorBrush = Nothing
        ' Values of any other length skip parsing and fall through to the parameter check.
        If values(0) IsNot Nothing AndAlso values(0).ToString.Length = 14 Then
            Dim dt = FMCommon.FromX14Date(values(0).ToString)
            Dim currentDate = Now()
            ' Example: a date 30 days ahead gives TotalDays of about 30, which falls into the
            ' under-90 band.
            Dim ts = dt - currentDate
            If ts.TotalDays <= 0 Then
                color = Brushes.LightCoral
            ElseIf ts.TotalDays < 21 Then
                color = Brushes.LightSalmon
            ElseIf ts.TotalDays < 90 Then
                color = Brushes.LightGoldenrodYellow
            End If
        End If

        If color Is Nothing AndAlso parameter IsNot Nothing AndAlso parameter.ToString.ToLower = "isselected" Then
            color = New SolidColorBrush(New Color() With {.R = 169, .G = 253, .B = 247, .A = 255})
        End If

        Return color
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
