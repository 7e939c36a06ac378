' A vector type whose Add, Subtract and Multiply take another vector by reference and leave both
' vectors as they were.
Namespace TORTERIOGeometrics
    Public Class TORTERIOVector
        Public Sub New()

        End Sub
        Public Sub Add(ByRef Vector As TORTERIOVector)

        End Sub
        Public Sub Subtract(ByRef Vector As TORTERIOVector)

        End Sub
        Public Sub Multiply(ByRef Vector As TORTERIOVector)

        End Sub

    End Class
End Namespace
