' Represents one element under a section as a tree node, built through a chain of constructors
' where each overload delegates to the previous one and then sets one more field. The longest
' overload handles link elements by redirecting ElemHistId to the link id and keeping the
' element's own id in OriginalElemHistId. The Icon getter chooses a packed resource path from
' RGElementType and, for some types, FK_ElementTyp. Loaded bitmaps are cached in a dictionary
' shared by all instances and keyed by relative path.
Imports DOX.Framework.Core.Interfaces
Imports DOX.Framework.Core
Imports DOX.Framework.Core.Classes
Imports TORTERIO.BLL.FMBegehung
Imports TORTERIO.BLL.FMBegehung.Interfaces
Public Class RundgangElement
    Inherits RundgangBase

#Region " Properties"

    Public Property AbschnId() As Guid
    Public Property ElemHistId() As Guid
    Public Property Bezeichnung() As String
    ''' <summary>
    ''' Together with FK_ElementTyp this decides which icon the node shows.
    ''' </summary>
    Public Property RGElementType As DBLayer.RGElementType
    Public Property FK_ElementTyp() As String
    Public Property FK_ElementId() As String
    Public Property FK_ElementTemplUID() As Guid
    Public Property ElemLinkId() As Guid
    ''' <summary>
    ''' Filled only when ElemHistId was redirected to the link id; otherwise it stays Guid.Empty.
    ''' </summary>
    Public Property OriginalElemHistId() As Guid

#End Region

#Region " Constructors"

    Public Sub New(ByVal rgId As System.Guid, ByVal abschnId As System.Guid, _
       ByVal elemHistId As System.Guid, ByVal name As String, ByVal rgElementType As DBLayer.RGElementType,
       ByVal elTyp As String, ByVal elId As String, ByVal contentFrame As String, ByVal isDeleted As Boolean, ByVal isBewertet As Boolean, Parent As RundgangBase, isRelevant As Boolean)
        ' The base receives rgId, Nothing and the parent; name then serves as Header, Bezeichnung
        ' and the default Sort key.
        MyBase.New(rgId, Nothing, Parent)
        Me.ElemHistId = elemHistId
        Me.Header = name
        Me.Bezeichnung = name
        Me.RGElementType = rgElementType
        Me.AbschnId = abschnId
        Me.FK_ElementId = elId
        Me.FK_ElementTyp = elTyp
        Me.ContentFrame = contentFrame
        Me.IsDeleted = isDeleted
        Me.IsBewertet = isBewertet
        Me.Sort = name
        Me.IsRelevant = isRelevant
    End Sub

    Public Sub New(ByVal rgId As System.Guid, ByVal abschnId As System.Guid, _
       ByVal elemHistId As System.Guid, ByVal name As String, ByVal rgElementType As DBLayer.RGElementType,
       ByVal elTyp As String, ByVal elId As String, ByVal contentFrame As String, ByVal isDeleted As Boolean, ByVal isBewertet As Boolean, ByVal elTemplUID As Guid, Parent As RundgangBase, isRelevant As Boolean)
        Me.New(rgId, abschnId, elemHistId, name, rgElementType, elTyp, elId, contentFrame, isDeleted, isBewertet, Parent, isRelevant)
        ' Set after delegation, so every longer overload also carries the template UID.
        Me.FK_ElementTemplUID = elTemplUID
    End Sub

    Public Sub New(ByVal rgId As Guid, ByVal abschnId As Guid, ByVal elemHistId As Guid, ByVal name As String, rgElementType As DBLayer.RGElementType,
       ByVal elTyp As String, ByVal elId As String, ByVal contentFrame As String, ByVal isDeleted As Boolean, ByVal isBewertet As Boolean, ByVal elTemplUID As Guid, ByVal Sort As String, Parent As RundgangBase, isRelevant As Boolean)

        Me.New(rgId, abschnId, elemHistId, name, rgElementType, elTyp, elId, contentFrame, isDeleted, isBewertet, elTemplUID, Parent, isRelevant)
        ' Replaces the default Sort, which is the name, set earlier in the chain.
        Me.Sort = Sort
    End Sub

    Public Sub New(ByVal rgId As Guid, ByVal abschnId As Guid, ByVal elemHistId As Guid, ByVal name As String, ByVal rgElementType As DBLayer.RGElementType, _
       ByVal elTyp As String, ByVal elId As String, ByVal contentFrame As String, ByVal isDeleted As Boolean, ByVal isBewertet As Boolean, ByVal elTemplUID As Guid, ByVal Sort As String, ByVal ElemLinkId As Guid, Parent As RundgangBase, isRelevant As Boolean)

        Me.New(rgId, abschnId, elemHistId, name, rgElementType, elTyp, elId, contentFrame, isDeleted, isBewertet, elTemplUID, Sort, Parent, isRelevant)
        Me.ElemLinkId = ElemLinkId
        ' For a link element with ElemHistId A and ElemLinkId B, the result is ElemHistId B and
        ' OriginalElemHistId A. Other element types, or an empty link id, keep A and only store B
        ' in ElemLinkId.
        If rgElementType = DBLayer.RGElementType.LINKElement AndAlso Me.ElemLinkId <> Guid.Empty Then
            Me.OriginalElemHistId = Me.ElemHistId
            Me.ElemHistId = Me.ElemLinkId
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The getter always reports Visible; a value passed to the setter is handed to the base but
    ''' never returned here.
    ''' </summary>
    Public Overrides Property IconVisibility() As Windows.Visibility
        Get
            Return Windows.Visibility.Visible
        End Get
        Set(ByVal value As Windows.Visibility)
            MyBase.IconVisibility = value
        End Set
    End Property

    ''' <summary>
    ''' Shared by all instances, so a path already loaded is reused instead of creating a new
    ''' BitmapImage.
    ''' </summary>
    Private Shared Property Icons As New Dictionary(Of String, System.Windows.Media.Imaging.BitmapImage)
    Public Overrides Property Icon() As System.Windows.Media.ImageSource
        Get
            ' An icon set explicitly through the setter takes precedence over the type-based
            ' choice.
            If Not MyBase.Icon Is Nothing Then
                Return MyBase.Icon
            End If

            Dim BaseUri As String = "pack://application:,,,/Begehung.Core;component/Resources/"
            Dim lieg As String = "fms/lieg.png"
            Dim obj As String = "fms/objekt.png"
            Dim gesch As String = "fms/gesch.bmp"
            Dim raum As String = "fms/raum.png"

            Dim appspaceBMP As String = "dox/appspace.png"
            Dim elemBMP As String = "dox/element.png"
            Dim maintBMP As String = "dox/maintain.png"

            Dim astBMP As String = "ast/ast.png"

            Dim IconUri As String = Nothing
            Select Case Me.RGElementType
                Case DBLayer.RGElementType.FMSClass
                    Select Case Me.FK_ElementTyp
                        ' IconUri stays Nothing here, so no icon is returned.
                        Case "0"
                            'untyped (fehler in refobj)
                        Case "2"
                            IconUri = lieg
                        Case "3"
                            IconUri = obj
                        Case "4"
                            IconUri = gesch
                    End Select
                Case DBLayer.RGElementType.DOXAPPSPACE
                    IconUri = appspaceBMP
                Case DBLayer.RGElementType.DOXElem
                    IconUri = elemBMP
                Case DBLayer.RGElementType.DOXMT
                    IconUri = maintBMP
                Case DBLayer.RGElementType.RKVElem
                    Select Case Me.FK_ElementTyp
                        ' Only this value gets the room icon; every other RKVElem type yields no
                        ' icon.
                        Case "49" ' StandardclassID_717
                            IconUri = raum
                    End Select
                Case DBLayer.RGElementType.FLKat
                    IconUri = astBMP
            End Select

            ' VB treats Nothing as equal to String.Empty in string comparison, so an unmatched
            ' type skips this block.
            If IconUri <> String.Empty Then
                If Not Icons.ContainsKey(IconUri) Then
                    ' Builds an absolute pack URI, for example BaseUri followed by
                    ' "dox/element.png" for a DOXElem node.
                    Dim tmp = New System.Windows.Media.Imaging.BitmapImage(New Uri(BaseUri & IconUri, UriKind.Absolute))
                    Icons.Add(IconUri, tmp)
                End If
                Return Icons.Item(IconUri)
            End If
            ' Reached when no type or subtype matched.
            Return Nothing
        End Get
        Set(ByVal value As System.Windows.Media.ImageSource)
            MyBase.Icon = value
        End Set
    End Property

End Class
