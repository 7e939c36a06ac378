''' <summary>
''' A PropertyGrid that takes its colours and font from a TORTERIO_Theme, by default the shared
''' Theming.CurrentTheme read on first access and then kept. SetDefaultSettings maps the theme onto
''' the grid's areas. BackColorDark goes to the outer back colour and the line colour.
''' BackColorLight goes to the view and help panes and their borders. TextColor goes to all text. It
''' runs in the constructor, whenever Theme is assigned, and again on HandleCreated after the native
''' window gets the explorer visual style.
''' </summary>
Public Class TORTERIO_PropertyGrid
    Inherits System.Windows.Forms.PropertyGrid
    Implements IISH_Control

    'Theme can be locally changed by defining it here
    Private m_Theme As TORTERIO_Theming.TORTERIO_Theme
    Public Property Theme As TORTERIO_Theming.TORTERIO_Theme Implements IISH_Control.Theme
        Get
            If m_Theme Is Nothing Then m_Theme = TORTERIO_Theming.Theming.CurrentTheme
            Return m_Theme
        End Get
        Set(value As TORTERIO_Theming.TORTERIO_Theme)
            m_Theme = value
            SetDefaultSettings()
        End Set
    End Property


#Region " Default Settings "
    Public Sub New()
        SetDefaultSettings()
    End Sub
    Private Sub SetDefaultSettings() Implements IISH_Control.SetDefaultSettings
        Dim bLight = Theme.BackColorDark
        Dim textColor = Theme.TextColor
        Dim lightColor = Theme.BackColorLight
        Dim defaultFont = Theme.DefaultFont

        BackColor = bLight
        CategoryForeColor = textColor
        LineColor = bLight
        Font = defaultFont

        ViewBackColor = lightColor
        ViewBorderColor = lightColor
        ViewForeColor = textColor

        HelpBackColor = lightColor
        HelpForeColor = textColor
        HelpBorderColor = lightColor

        DrawFlatToolbar = True
    End Sub

#End Region

#Region " Events "

    Private Sub TORTERIO_PropertyGrid_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated

        TORTERIO_Theming.Theming.SetWindowTheme(Handle, "explorer", Nothing)
        SetDefaultSettings()
    End Sub



#End Region


End Class
