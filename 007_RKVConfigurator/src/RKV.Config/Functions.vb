Namespace Global.RKV.Config

    ''' <summary>
    ''' Paths of the configuration the program works on: the ConfigDB folder, the image folder and the chosen
    ''' configuration database. FMain sets them; ucConfigMain shows the database DBPath names.
    ''' </summary>
    Public Class Functions

        Public Shared DBFolder As String = String.Empty
        Public Shared ImgPath As String = String.Empty

        Private Shared m_DBPath As String = String.Empty
        Public Shared Event DBPathChanged()

        Public Shared Property DBPath() As String
            Get
                Return m_DBPath
            End Get
            Set(ByVal value As String)
                m_DBPath = value
                RaiseEvent DBPathChanged()
            End Set
        End Property

    End Class

End Namespace
