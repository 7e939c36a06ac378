Namespace XMLStructure

    ''' <summary>
    ''' The project the host application has opened; the host sets ActiveProject and its
    ''' DefaultDataSource.
    ''' </summary>
    Public Class XMLProject

        Public Shared Property ActiveProject As XMLProject

        Public Property DefaultDataSource As TORTERIODataSource

    End Class

End Namespace
