' Holds the application-wide theme and the native calls that style controls. CurrentTheme hands
' out one shared TORTERIO_Theme, creating a DefaultTheme on first read. Themed controls copy that
' reference into their own field on first use. TORTERIO_Theme is a plain bag of public colour and
' font fields that subclasses fill. The P/Invoke declarations expose uxtheme and user32 functions,
' and SetWindowTheme is the one the themed controls call once their handle exists.
Imports System.Runtime.InteropServices

Namespace TORTERIO_Theming
    Public Class Theming
        Private Shared m_CurrentTheme As TORTERIO_Theme
        ''' <summary>
        ''' Assigning Nothing makes the next read create a fresh DefaultTheme. Controls that already
        ''' read the old value keep it.
        ''' </summary>
        Public Shared Property CurrentTheme() As TORTERIO_Theme
            Get
                If m_CurrentTheme Is Nothing Then m_CurrentTheme = New Themes.DefaultTheme
                Return m_CurrentTheme
            End Get
            Set(value As TORTERIO_Theme)
                m_CurrentTheme = value
            End Set
        End Property

        ''' <summary>
        ''' Names to pass as pszSubAppName to SetWindowTheme; the controls pass the literal
        ''' "explorer", equal to Explorer.
        ''' </summary>
        Public Class SubAppName
            Public Const Explorer As String = "explorer"
            Public Const ListView As String = "listview"
            Public Const Button As String = "button"
            Public Const ComboBox As String = "combobox"
            Public Const Treeview As String = "treeview"
            Public Const Progress As String = "progress"
            Public Const Edit As String = "edit"
            Public Const Header As String = "header"
        End Class

        ''' <summary>
        ''' Returns an HRESULT, which the shown callers ignore. Passing Nothing as pszSubIdList
        ''' leaves the ID list unset.
        ''' </summary>
        <DllImport("uxtheme.dll", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
        Public Shared Function SetWindowTheme(hwnd As IntPtr, pszSubAppName As String, pszSubIdList As String) As Integer : End Function


        ''' <summary>
        ''' Bound by ordinal, not by name, so the entry is found by number in uxtheme.dll.
        ''' SetLastError lets Marshal.GetLastWin32Error report failures after the call.
        ''' </summary>
        <DllImport("uxtheme.dll", EntryPoint:="#135", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Public Shared Function SetPreferredAppMode(preferredAppMode As Integer) As Integer
        End Function

        <DllImport("uxtheme.dll", EntryPoint:="#136", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Public Shared Sub FlushMenuThemes()
        End Sub

        ''' <summary>
        ''' Values to pass as msg and wParam/lParam to SendMessage below; this class never sends
        ''' them itself.
        ''' </summary>
        Public Const TVM_SETEXTENDEDSTYLE As Integer = 4396
        Public Const TVM_GETEXTENDEDSTYLE As Integer = 4397
        Public Const TVS_EX_DOUBLEBUFFER As Integer = 4

        <DllImport("USER32.DLL", CharSet:=CharSet.Auto)>
        Public Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        End Function
    End Class



    ''' <summary>
    ''' No defaults are set here, so until a subclass fills them, Color fields are Color.Empty and
    ''' Font fields are Nothing.
    ''' </summary>
    Public Class TORTERIO_Theme
        ' ======================================================================================
        '  Farben
        ' ======================================================================================
        Public BackColorLight As Color
        Public BackColorDark As Color
        Public BackColorDark2 As Color
        Public TextColor As Color
        Public TextColorHeader As Color

        Public DefaultFont As Font
        Public DefaultFontHeader As Font

        Public AccentColor As Color ' Highlight Color
        Public AccentColorBabyLight As Color 'Highlight Light

        Public MouseoverColor As Color
        Public TextHighlightColor As Color
        Public InfoColor As Color 'Notiz, Info

        Public LinkColor As Color
        Public SelectedLinkColor As Color
        Public VisitedLinkColor As Color
        Public ActiveLinkColor As Color

        Public PersAusgetretenColor As Color
        Public PersPensionColor As Color
        Public PersNormalColor As Color
        Public PersAbwesendColor As Color

        Public IndicatorColorOrange As Color
        Public IndicatorColorRed As Color
        Public IndicatorColorGreen As Color


        '-----------------------------------
        'ATV
        '----------
        Public AccentColorATV As Color 'wie Accent

        '-----------------------------------
        'Daten Qualitätsmanagement
        '----------
        Public AccentColorDataQualityManagement As Color
        Public AccentColorBabyLightDataQualityManagement As Color
        Public TextColorDataQualityManagement As Color
        Public DefaultFontDataQualityManagement As Font
        Public DefaultFontHeaderDataQualityManagement As Font
        Public BackColorLightDataQualityManagement As Color
        Public HighlightColorDataQualityManagement As Color

        '-----------------------------------
        'TORTERIO_Datagridview  aka "DGV"  (Altes System, nicht verwenden!)
        '----------
        Public AccentColorDGV As Color 'Highlight Color
        Public AccentColorBabyLightDGV As Color 'Highlight Light
        Public TextColorDGV As Color
        Public TextColorHeaderDGV As Color
        Public DefaultFontDGV As Font
        Public DefaultFontHeaderDGV As Font
        Public BackColorLightDGV As Color
        Public HighlightColorDGV As Color
        Public TextHighlightColorDGV As Color


        '-----------------------------------
        'TORTERIO_Datagridview neu als ListView "ADGV"
        '----------
        Public AccentColorADGV As Color 'Highlight Color
        Public AccentColorBabyLightADGV As Color 'Highlight Light
        Public TextColorADGV As Color
        Public TextColorHeaderADGV As Color
        Public DefaultFontADGV As Font
        Public DefaultFontHeaderADGV As Font
        Public BackColorLightADGV As Color
        Public HighlightColorADGV As Color
        Public TextHighlightColorADGV As Color

    End Class
End Namespace
