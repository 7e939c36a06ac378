Imports System.Windows.Forms

Public Class TORTERIO_TabControl
    Inherits TabControl
    Implements IISH_Control

    Private m_ImageListSize As Size
    ' The list this control built last; only this one is disposed when it is rebuilt.
    Private m_OwnImageList As ImageList

#Region "TORTERIO_Theme"
    Private m_Theme As TORTERIO_Theming.TORTERIO_Theme
    Public Property Theme As TORTERIO_Theming.TORTERIO_Theme Implements IISH_Control.Theme
        Get
            If m_Theme Is Nothing Then
                m_Theme = TORTERIO_Theming.Theming.CurrentTheme
            End If
            Return m_Theme
        End Get
        Set(value As TORTERIO_Theming.TORTERIO_Theme)
            m_Theme = value
            ' The theme is not read here. Setting it only rebuilds the icon list, dropping icons
            ' added through AddIconToList.
            TORTERIO_CreateImageListIcons()
        End Set
    End Property
#End Region


    Sub New()
        MyBase.New
        ' Standartwerte setzen
        ' * Größe: 16x16
        m_ImageListSize = New Size(16, 16)

        TORTERIO_CreateImageListIcons()

    End Sub

    Sub New(iconSize As Size)
        ' Me.New first builds a 16x16 list, which is then rebuilt at the requested size.
        Me.New
        ' einstellbare Größe
        m_ImageListSize = iconSize

        TORTERIO_CreateImageListIcons()
    End Sub

    ''' <summary>
    ''' Each call creates a fresh ImageList holding only the built-in icon under the key
    ''' "AI_Content_Changed", replacing the previous list; a list this control built is disposed.
    ''' </summary>
    Private Sub TORTERIO_CreateImageListIcons() Implements IISH_Control.SetDefaultSettings
        Dim imageList As New ImageList

        imageList.ImageSize = m_ImageListSize
        imageList.ColorDepth = ColorDepth.Depth32Bit

        imageList.Images.Add("AI_Content_Changed", My.Resources.Resources.AI_ContentChanged)

        Me.ImageList = imageList
        If m_OwnImageList IsNot Nothing Then m_OwnImageList.Dispose()
        m_OwnImageList = imageList
    End Sub

    ''' <summary>
    ''' The list is only built when the handle is created if none exists yet, so icons added before that are kept.
    ''' </summary>
    Private Sub TORTERIO_PropertyGrid_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
        TORTERIO_Theming.Theming.SetWindowTheme(Handle, "explorer", Nothing)
        If ImageList Is Nothing Then TORTERIO_CreateImageListIcons()
    End Sub

    ''' <summary>
    ''' Adds an icon to the ImageList.
    ''' </summary>
    ''' <param name="key">Key for the icon</param>
    ''' <param name="symbol">Icon <see cref="Icon"/> </param>
    Public Sub AddIconToList(key As String, symbol As Icon)
        ' Uses whatever ImageList is current. A later rebuild removes the icon again.
        ImageList.Images.Add(key, symbol)
    End Sub

End Class
