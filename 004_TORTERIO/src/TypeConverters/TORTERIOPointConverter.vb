' Converts a point with X and Y to and from text of the form "x; y" for a property grid, while the
' expandable base lets the grid show its members. Parsing splits at semicolons and reads the first
' two parts as Double; formatting writes both coordinates with one decimal, and a Nothing value
' becomes an empty string.
Imports System.ComponentModel
Imports System.Globalization

Namespace TypeConverters
''' <summary>
''' A converter class for TORTERIOPoint values (x/y)
''' </summary>
''' <remarks>used for Property window in current windows language</remarks>
Public Class TORTERIOPointConverter
    Inherits ExpandableObjectConverter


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
        ' Nothing and empty text both give a point from the parameterless constructor.
        If value Is Nothing Then
            Return New TORTERIOGeometrics.TORTERIOPoint
        End If

        If value.GetType Is GetType(String) Then

            If CStr(value).Length = 0 Then
                Return New TORTERIOGeometrics.TORTERIOPoint
            End If

            Try
                ' CDbl uses the current culture and accepts the space after the semicolon; e.g.
                ' "3; 4" gives X 3 and Y 4. Extra parts are ignored, while fewer than two or
                ' non-numeric parts end in the ArgumentException.
                Dim temp() As String = CStr(value).Split(";"c)
                Return New TORTERIOGeometrics.TORTERIOPoint(CDbl(temp(0)), CDbl(temp(1)))


            Catch ex As Exception
                Throw New ArgumentException("Eingabe ist ungültig! (TORTERIOPoint)")
            End Try

        End If

        Return MyBase.ConvertFrom(context, culture, value)

    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        ' Any non-Nothing value is formatted here whatever destinationType asks for; e.g. X 3 and
        ' Y 4.2 give "3.0; 4.2" with the current culture's decimal sign.
        If value IsNot Nothing Then

            ' Exact type comparison, so a subclass of the point type is rejected too.
            If value.GetType IsNot GetType(TORTERIOGeometrics.TORTERIOPoint) Then
                Throw New ArgumentException("Ungültiger Punkt!")
            End If

            Dim pt As TORTERIOGeometrics.TORTERIOPoint = CType(value, TORTERIOGeometrics.TORTERIOPoint)
            Return String.Format("{0}; {1}", Format(pt.X, "0.0"), Format(pt.Y, "0.0"))

        ElseIf destinationType Is GetType(String) Then

            ' A Nothing value becomes an empty string, which ConvertFrom reads back as a default
            ' point.
            If value Is Nothing Then Return String.Empty

            Dim pt As TORTERIOGeometrics.TORTERIOPoint = CType(value, TORTERIOGeometrics.TORTERIOPoint)
            Return String.Format("{0}; {1}", Format(pt.X, "0.#"), Format(pt.Y, "0.00"))


        End If

        ' Reached for Nothing with a destination other than String.
        Return MyBase.ConvertTo(context, culture, value, destinationType)

    End Function

End Class
End Namespace
