' A plain holder of a name, a tag object, a link string and a command object that implements
' IExternalLink. All state is set through properties after the parameterless constructor.
Namespace Search

    Public Class ag
        Implements IExternalLink

        Private m_Name As String
        Private m_Tag As Object
        Private m_Link As String
        Private m_ElementCommand As Object

        Public Sub New()
            REM nix
        End Sub

        ''' <summary>
        ''' ExternalLink belongs to the class alone and is not mapped to an interface member, so
        ''' code holding only an IExternalLink reference can't reach it.
        ''' </summary>
        Public Property ExternalLink() As String
            Get
                Return m_Link
            End Get
            Set(ByVal value As String)
                m_Link = value
            End Set
        End Property

        Public Property Name() As String Implements IExternalLink.Name
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
            End Set
        End Property

        Public Property Tag() As Object Implements IExternalLink.Tag
            Get
                Return m_Tag
            End Get
            Set(ByVal Value As Object)
                m_Tag = Value
            End Set
        End Property

        ''' <summary>
        ''' Maps to IAttachedBase.ElementCommand, so instances can stand in wherever IAttachedBase
        ''' is expected, for example in a search result entry's AssociatedElements.
        ''' </summary>
        Public Property ElementCommand() As Object Implements IAttachedBase.ElementCommand
            Get
                'Über diese Komponente kann in die Anwendung eingegriffen werden. 
                Return m_ElementCommand
            End Get
            Set(ByVal Value As Object)
                m_ElementCommand = Value
            End Set
        End Property


    End Class


End Namespace
