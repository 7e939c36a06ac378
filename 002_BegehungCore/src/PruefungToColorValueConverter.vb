' Picks a row background brush from a DataRowView: white by default, light salmon when Schaeden is
' true, and otherwise light green when geprueft is true. A color configured under the key rowcolor
' for the row's DRINGLICHKEIT lookup entry overrides both. The lookup table is loaded from the
' database on first use and cached in this converter instance; if the load returns no rows, the
' cache stays empty and the load is tried again on later calls.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports TORTERIO.BLL

Public Class PruefungToColorValueConverter
    Implements IValueConverter

    ''' <summary>
    ''' Maps each DRINGLICHKEIT ID to its parsed configuration pairs; for duplicate IDs the first
    ''' row wins.
    ''' </summary>
    Private m_LookupDringlichkeiten As Dictionary(Of String, Dictionary(Of String, String))

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim color As SolidColorBrush = Brushes.White
        If value IsNot Nothing AndAlso TypeOf value Is DataRowView Then
            Dim drv As DataRowView = value
            If m_LookupDringlichkeiten Is Nothing AndAlso DBLayer.DataSource IsNot Nothing Then
                Using dt As DataTable = TORTERIO.BLL.FMBegehung.SelectLookupValues(DBLayer.DataSource, "Begehung", "Dringlichkeiten", "ID,CONFIG")
                    If dt?.Rows.Count > 0 Then
                        m_LookupDringlichkeiten = New Dictionary(Of String, Dictionary(Of String, String))
                        For Each row In dt.Rows
                            If Not m_LookupDringlichkeiten.ContainsKey(row("ID").ToString) Then
                                m_LookupDringlichkeiten.Add(row("ID").ToString, FMBegehung.GetRgLookupConfig(row("CONFIG").ToString))
                            End If
                        Next
                    End If
                End Using
            End If

            If CBool(drv("Schaeden")) Then
                color = Brushes.LightSalmon
            ElseIf CBool(drv("geprueft")) Then
                color = Brushes.LightGreen
            End If

            If m_LookupDringlichkeiten?.ContainsKey(drv("DRINGLICHKEIT").ToString) AndAlso
                    m_LookupDringlichkeiten?(drv("DRINGLICHKEIT").ToString)?.ContainsKey("rowcolor") Then
                Dim rowcolor As String = m_LookupDringlichkeiten(drv("DRINGLICHKEIT").ToString)("rowcolor")
                Try
                    ' A missing hash is added so a bare hex value such as FF0000 parses; an
                    ' unparsable color leaves the earlier brush in place because the exception is
                    ' swallowed.
                    If Not rowcolor.StartsWith("#") Then
                        rowcolor = "#" & rowcolor
                    End If

                    Dim c = ColorConverter.ConvertFromString(rowcolor)
                    If c IsNot Nothing Then
                        color = New SolidColorBrush(c)
                    End If
                Catch ex As Exception

                End Try
            End If
        End If
        Return color
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
