' Converts a rectangle to and from text of four semicolon-separated numbers for a property grid,
' with the expandable base showing its members. ConvertFrom passes the four parts, as Double and
' in order, to the four-argument constructor; ConvertTo writes Location X and Y, then LocationTop
' X and Y. Nothing and empty text map to a default rectangle, and a Nothing value maps to an empty
' string.
Imports System.ComponentModel
Imports System.Globalization

Namespace TypeConverters
''' <summary>
''' A converter class for TORTERIORectangle values (x/y/width/height)
''' </summary>
''' <remarks>used for Property window in current windows language</remarks>
Public Class TORTERIORectangleConverter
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
        ' Nothing and empty text both give a rectangle from the parameterless constructor.
        If value Is Nothing Then
            Return New TORTERIOGeometrics.TORTERIORectangle
        End If

        If value.GetType Is GetType(String) Then

            If CStr(value).Length = 0 Then
                Return New TORTERIOGeometrics.TORTERIORectangle
            End If

            Try
                ' Needs at least four parts, read with the current culture; e.g. "0; 0; 10; 5"
                ' passes 0, 0, 10 and 5. Extra parts are ignored, while fewer or non-numeric parts
                ' end in the ArgumentException.
                Dim temp() As String = CStr(value).Split(";"c)
                Return New TORTERIOGeometrics.TORTERIORectangle(CDbl(temp(0)), CDbl(temp(1)), CDbl(temp(2)), CDbl(temp(3)))


            Catch ex As Exception
                Throw New ArgumentException("Eingabe ist ungültig! (TORTERIORectangle)")
            End Try

        End If

        Return MyBase.ConvertFrom(context, culture, value)

    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        ' Any non-Nothing value is formatted here whatever destinationType asks for; e.g. Location
        ' (1, 2) and LocationTop (11, 7.5) give "1.0; 2.0; 11.0; 7.5" with the current culture's
        ' decimal sign.
        If value IsNot Nothing Then

            ' Exact type comparison, so a subclass of the rectangle type is rejected too.
            If value.GetType IsNot GetType(TORTERIOGeometrics.TORTERIORectangle) Then
                Throw New ArgumentException("Ungültiges Rechteck!")
            End If

            Dim pt As TORTERIOGeometrics.TORTERIORectangle = CType(value, TORTERIOGeometrics.TORTERIORectangle)
            Return String.Format("{0}; {1}; {2}; {3}", Format(pt.Location.X, "0.0"), Format(pt.Location.Y, "0.0"), Format(pt.LocationTop.X, "0.0"), Format(pt.LocationTop.Y, "0.0"))

        ElseIf destinationType Is GetType(String) Then

            ' A Nothing value becomes an empty string, which ConvertFrom reads back as a default
            ' rectangle.
            If value Is Nothing Then Return String.Empty

            Dim pt As TORTERIOGeometrics.TORTERIORectangle = CType(value, TORTERIOGeometrics.TORTERIORectangle)
            Return String.Format("{0}; {1}; {2}; {3}", Format(pt.Location.X, "0.#"), Format(pt.Location.Y, "0.00"), pt.LocationTop.X, pt.LocationTop.Y)


        End If

        ' Reached for Nothing with a destination other than String.
        Return MyBase.ConvertTo(context, culture, value, destinationType)

    End Function

End Class
End Namespace
