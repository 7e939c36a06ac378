' The palette used when no other theme is chosen, because Theming.CurrentTheme creates this class
' on first read. Base colours and two Arial 9 fonts are set literally, and section fields are
' copied from them in order.
Namespace TORTERIO_Theming.Themes
    Public Class DefaultTheme
        Inherits TORTERIO_Theme
        Public Sub New()
            SetThemeValues()
        End Sub

        ''' <summary>
        ''' Can be called again to reset every field. Each call creates new Font objects, and all
        ''' font fields then point at those two instances.
        ''' </summary>
        Public Sub SetThemeValues()
            BackColorLight = Color.White
            BackColorDark = Color.FromArgb(245, 246, 246)
            BackColorDark2 = Color.FromArgb(241, 241, 242)
            TextColor = Color.FromArgb(35, 31, 32)
            TextColorHeader = Color.White
            DefaultFont = New Font("Arial", 9)
            DefaultFontHeader = New Font("Arial", 9, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
            AccentColor = Color.FromArgb(31, 121, 255)
            AccentColorBabyLight = Color.FromArgb(240, 246, 255)
            MouseoverColor = Color.FromArgb(82, 154, 255)
            TextHighlightColor = Color.White
            InfoColor = AccentColorBabyLight 'Notiz, Info
            LinkColor = Color.FromArgb(0, 0, 255)
            SelectedLinkColor = Color.White
            VisitedLinkColor = Color.FromArgb(128, 0, 128)
            ActiveLinkColor = Color.FromArgb(255, 0, 0)

            PersAusgetretenColor = Color.FromArgb(237, 205, 207)
            PersPensionColor = Color.FromArgb(202, 237, 233)
            PersNormalColor = Color.FromArgb(220, 244, 191)
            PersAbwesendColor = Color.FromArgb(245, 246, 246)

            IndicatorColorOrange = Color.FromArgb(250, 219, 172)
            ' The red and green indicators reuse the Pers colours, giving (237, 205, 207) and
            ' (220, 244, 191), not pure red and green.
            IndicatorColorRed = PersAusgetretenColor
            IndicatorColorGreen = PersNormalColor

            'ATV
            AccentColorATV = AccentColor

            'DataQualityManagement
            AccentColorDataQualityManagement = AccentColor
            AccentColorBabyLightDataQualityManagement = AccentColorBabyLight
            TextColorDataQualityManagement = TextColor
            DefaultFontDataQualityManagement = DefaultFont
            DefaultFontHeaderDataQualityManagement = DefaultFontHeader
            BackColorLightDataQualityManagement = Color.White
            HighlightColorDataQualityManagement = AccentColor

            'DGV Legacy
            AccentColorDGV = BackColorDark2
            AccentColorBabyLightDGV = BackColorDark
            TextColorDGV = TextColor
            TextColorHeaderDGV = TextColor
            DefaultFontDGV = DefaultFont
            DefaultFontHeaderDGV = DefaultFontHeader
            BackColorLightDGV = BackColorLight
            HighlightColorDGV = AccentColor
            TextHighlightColorDGV = TextHighlightColor

            ' Alternative Skin
            AccentColorADGV = AccentColorDGV
            AccentColorBabyLightADGV = AccentColorBabyLightDGV
            TextColorADGV = TextColorDGV
            TextColorHeaderADGV = TextColorHeaderDGV
            DefaultFontADGV = DefaultFontDGV
            DefaultFontHeaderADGV = DefaultFontHeaderDGV
            BackColorLightADGV = BackColorLightDGV
            HighlightColorADGV = HighlightColorDGV
            TextHighlightColorADGV = TextHighlightColorDGV
        End Sub
    End Class
End Namespace
