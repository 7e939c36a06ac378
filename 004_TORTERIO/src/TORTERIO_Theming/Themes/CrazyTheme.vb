' Fills every TORTERIO_Theme field with a variant palette: dark-gray light background, white text,
' light-green accent and pure indicator colours. Only base values are literal. Every
' section-specific field (ATV, data quality, DGV, ADGV) is copied from a base field or from a
' field set before it.
Namespace TORTERIO_Theming.Themes
    Public Class CrazyTheme
        Inherits TORTERIO_Theme

        Public Sub New()
            SetThemeValues()
        End Sub

        ''' <summary>
        ''' Order matters here. Each copy reads a field already assigned above. Color is a
        ''' structure, so later changes to AccentColor would not reach AccentColorATV. The font
        ''' fields all refer to the two Font objects created here.
        ''' </summary>
        Public Sub SetThemeValues()
            BackColorLight = Color.DarkGray
            BackColorDark = Color.FromArgb(245, 246, 246)
            BackColorDark2 = Color.FromArgb(241, 241, 242)
            TextColor = Color.White
            TextColorHeader = Color.White
            DefaultFont = New Font("Arial", 9)
            DefaultFontHeader = New Font("Arial", 9, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
            AccentColor = Color.LightGreen
            AccentColorBabyLight = Color.FromArgb(240, 246, 255)
            MouseoverColor = Color.FromArgb(82, 154, 255)
            TextHighlightColor = Color.White
            ' InfoColor copies AccentColorBabyLight, here (240, 246, 255).
            InfoColor = AccentColorBabyLight 'Notiz, Info
            LinkColor = Color.FromArgb(0, 0, 255)
            SelectedLinkColor = Color.White
            VisitedLinkColor = Color.FromArgb(128, 0, 128)
            ActiveLinkColor = Color.FromArgb(255, 0, 0)

            PersAusgetretenColor = Color.FromArgb(237, 205, 207)
            PersPensionColor = Color.FromArgb(202, 237, 233)
            PersNormalColor = Color.FromArgb(220, 244, 191)
            PersAbwesendColor = Color.FromArgb(245, 246, 246)

            IndicatorColorOrange = Color.Orange
            IndicatorColorRed = Color.Red
            IndicatorColorGreen = Color.Green

            'ATV
            AccentColorATV = AccentColor

            'DataQualityManagement
            AccentColorDataQualityManagement = AccentColor
            AccentColorBabyLightDataQualityManagement = AccentColorBabyLight
            TextColorDataQualityManagement = TextColor
            DefaultFontDataQualityManagement = DefaultFont
            DefaultFontHeaderDataQualityManagement = DefaultFontHeader
            ' A fixed White, not BackColorLight, which is DarkGray in this theme.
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
