' Draws and measures text through the GDI device context of a System.Drawing Graphics, with
' control over DPI, map-mode correction, scaling, rotation and mirroring. The constructor takes
' the Graphics' HDC and prepares it with MM_TEXT, advanced graphics mode for world transforms and
' baseline alignment. Dispose must be called to hand the HDC back; until then the Graphics itself
' cannot be drawn on. Fonts are built with CreateFont at a height from GetFontSize, which searches
' for the em size whose letter A is as tall as the requested size, and the found height is cached
' per font description in a dictionary shared by all instances. DrawString records the text as a
' path at a large size, flattens it to polygons and fills them through a world transform that
' scales, rotates and mirrors them into place.
Imports System.Runtime.InteropServices

Public NotInheritable Class NativeTextRenderer
  Implements IDisposable

  ''' <summary>
  ''' Kept so that Dispose can release _hdc to the same Graphics it came from.
  ''' </summary>
  Private ReadOnly _g As Graphics
  ''' <summary>
  ''' Device context taken from _g in the constructor and used by every GDI call here. Dispose sets
  ''' it to IntPtr.Zero, so a second Dispose does nothing.
  ''' </summary>
  Private _hdc As IntPtr


  Private pMapMode As MapModes = MapModes.MM_TEXT
  ''' <summary>
  ''' These factors multiply point coordinates in both draw methods, and DrawString_Org also divides
  ''' its scale by them. GetHFont multiplies font heights by pMapModeCorrectionX as well. The
  ''' default of 1 leaves values unchanged.
  ''' </summary>
  Private pMapModeCorrectionX As Double = 1
  Private pMapModeCorrectionY As Double = 1
  ''' <summary>
  ''' Chooses the divisor in DpiScale: 100 when printing, 96 otherwise.
  ''' </summary>
  Private pIsPrinting As Boolean

  Private Const DPI_1_96 As Single = 1.0F / 96.0F
  Private Const DPI_1_72 As Single = 1.0F / 72.0F
  Private Const DPI_1_100 As Single = 1.0F / 100.0F

#Region " winapi constants "
  Private Const TA_BASELINE As Integer = &H18
  Private Const TA_BOTTOM As Integer = &H8
  Private Const TA_CENTER As Integer = &H6
  Private Const TA_LEFT As Integer = &H0
  Private Const TA_NOUPDATECP As Integer = &H0
  Private Const TA_RIGHT As Integer = &H2
  Private Const TA_TOP As Integer = &H0
  Private Const TA_UPDATECP As Integer = &H1
  Private Const TA_RTLREADING = &H100

  ''' <summary>
  ''' SetWorldTransform only has an effect in this advanced graphics mode, which the constructor
  ''' switches on.
  ''' </summary>
  Private Const GM_ADVANCED As Int32 = 2

  Private Const OUT_DEFAULT_PRECIS As Int32 = 0
  Private Const OUT_TT_PRECIS As Int32 = 4

  Private Const CLIP_DEFAULT_PRECIS As Int32 = &H0

  Private Const DEFAULT_QUALITY As Int32 = 0
  Private Const DRAFT_QUALITY As Int32 = 1
  Private Const PROOF_QUALITY As Int32 = 2
  Private Const NONANTIALIASED_QUALITY As Int32 = 3
  Private Const ANTIALIASED_QUALITY As Int32 = 4
  Private Const CLEARTYPE_QUALITY As Int32 = 5
  Private Const CLEARTYPE_NATURAL_QUALITY As Int32 = 6

  Private Const VARIABLE_PITCH As Int32 = &H2
  Private Const FF_SWISS As Int32 = &H20

#End Region

#Region " winapi functions "

  <DllImport("gdi32.dll")>
  Private Shared Function MoveToEx(hdc As IntPtr, X As Int32, Y As Int32, lpPoint As IntPtr) As Boolean
  End Function

  <DllImport("gdi32.dll")>
  Private Shared Function LineTo(hdc As IntPtr, nXEnd As Int32, nYEnd As Int32) As Boolean
  End Function

  ''' <summary>
  ''' len is a count of UTF-16 characters, which callers pass as str.Length.
  ''' </summary>
  <DllImport("gdi32.dll", EntryPoint:="TextOutW")>
  Private Shared Function TextOut(
          hdc As IntPtr, x As Int32, y As Int32, <MarshalAs(UnmanagedType.LPWStr)> str As String, len As Int32) _
          As Boolean
  End Function

  Private Declare Function CreateFont Lib "gdi32" Alias "CreateFontA" (
  ByVal nHeight As Integer,
  ByVal nWidth As Integer,
  ByVal nEscapement As Integer,
  ByVal nOrientation As Integer,
  ByVal fnWeight As Integer,
  ByVal fdwItalic As UInteger,
  ByVal fdwUnderline As UInteger,
  ByVal fdwStrikeOut As UInteger,
  ByVal fdwCharSet As Integer,
  ByVal fdwOutputPrecision As UInteger,
  ByVal fdwClipPrecision As UInteger,
  ByVal fdwQuality As UInteger,
  ByVal fdwPitchAndFamily As UInteger,
  ByVal lpszFace As String) As IntPtr

  <DllImport("gdi32.dll")>
  Private Shared Function SetBkMode(hdc As IntPtr, mode As Int32) As Int32
  End Function

  <DllImport("gdi32.dll")>
  Private Shared Function SelectObject(hdc As IntPtr, hgdiObj As IntPtr) As Int32
  End Function

  <DllImport("gdi32.dll")>
  Private Shared Function SetTextColor(hdc As IntPtr, color As Int32) As Int32
  End Function

  ''' <summary>
  ''' Fills size with the extent of str in the font currently selected in hdc, in logical units.
  ''' </summary>
  <DllImport("gdi32.dll", EntryPoint:="GetTextExtentPoint32W")>
  Private Shared Function GetTextExtentPoint32(
          hdc As IntPtr,
          <MarshalAs(UnmanagedType.LPWStr)> str As String,
          len As Int32,
          ByRef size As Size) _
          As Int32
  End Function

  <DllImport("gdi32.dll")>
  Private Shared Function SelectClipRgn(hdc As IntPtr, hrgn As IntPtr) As Int32
  End Function

  <DllImport("gdi32.dll")>
  Private Shared Function DeleteObject(hObject As IntPtr) As Boolean
  End Function

  'Set a world-space-to-page-space mapping by specifying an affine transform
  Declare Function SetWorldTransform Lib "gdi32" (hDC As IntPtr, ByRef lpXform As XFORM) As Integer

  <DllImport("gdi32.dll")>
  Public Shared Function SetTextAlign(hDC As IntPtr, fMode As UInteger) As UInteger
  End Function

  <DllImport("gdi32.dll")>
  Public Shared Function SetGraphicsMode(hDC As IntPtr, iMode As Integer) As Integer
  End Function

  <DllImport("gdi32.dll")>
  Private Shared Function SetMapMode(hdc As IntPtr, fnMapMode As Integer) As Integer
  End Function
  ' note: I added fnMapMode As Integer because the API call requires a Long.
  ' As an Enumeration could changed in the future this is safer and behaves the same
  ' as it currently does. 

  <DllImport("Gdi32.dll", CharSet:=CharSet.Auto)>
  Private Shared Function GetTextMetrics(ByVal hdc As IntPtr,
   ByRef lptm As TEXTMETRIC) As Boolean
  End Function

  <DllImport("gdi32.dll")>
  Private Shared Function LPtoDP(hdc As IntPtr, <[In], Out> lpPoints As Point(), nCount As Int32) As _
      Boolean
  End Function

  <DllImport("gdi32.dll")>
  Private Shared Function SetWindowExtEx(hdc As IntPtr,
  nXExtent As Int32, nYExtent As Int32, lpSize As IntPtr) As Boolean
  End Function

  <DllImport("gdi32.dll")>
  Private Shared Function SetViewportExtEx(hdc As IntPtr,
  nXExtent As Int32, nYExtent As Int32, lpSize As IntPtr) As Boolean
  End Function

  <DllImport("gdi32.dll")>
  Private Shared Function ModifyWorldTransform(hdc As IntPtr, <[In]> ByRef lpXform As XFORM,
  iMode As UInt32) As Boolean
  End Function


#End Region

#Region " enum/struct "
  ''' <summary>
  ''' Same field order as the GDI XFORM and as Matrix.Elements (m11, m12, m21, m22, dx, dy). A point
  ''' therefore maps to x' = x*eM11 + y*eM21 + eDx and y' = x*eM12 + y*eM22 + eDy.
  ''' </summary>
  Public Structure XFORM
    Public eM11 As Single
    Public eM12 As Single
    Public eM21 As Single
    Public eM22 As Single
    Public eDx As Single
    Public eDy As Single

    Public Sub New(eM11 As Single, eM12 As Single, eM21 As Single, eM22 As Single, eDx As Single, eDy As Single)
      Me.eM11 = eM11
      Me.eM12 = eM12
      Me.eM21 = eM21
      Me.eM22 = eM22
      Me.eDx = eDx
      Me.eDy = eDy
    End Sub

    Public Sub New(m As Drawing2D.Matrix)
      Me.New(m.Elements(0), m.Elements(1), m.Elements(2), m.Elements(3), m.Elements(4), m.Elements(5))
    End Sub

    ''' <summary>
    ''' Both conversions copy the six elements in the same order, so an XFORM and a Matrix describe
    ''' the same transform.
    ''' </summary>
    Public Shared Widening Operator CType(xf As XFORM) As System.Drawing.Drawing2D.Matrix
      Return New Drawing2D.Matrix(xf.eM11, xf.eM12, xf.eM21, xf.eM22, xf.eDx, xf.eDy)
    End Operator

    Public Shared Widening Operator CType(m As System.Drawing.Drawing2D.Matrix) As XFORM
      Dim a = m.Elements()
      Return New XFORM(a(0), a(1), a(2), a(3), a(4), a(5))
    End Operator
  End Structure

  Public Enum MapModes
    MM_TEXT = 1
    MM_LOMETRIC = 2
    MM_HIMETRIC = 3
    MM_LOENGLISH = 4
    MM_HIENGLISH = 5
    MM_TWIPS = 6
    MM_ISOTROPIC = 7
    MM_ANISOTROPIC = 8
  End Enum

  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
  Public Structure TEXTMETRIC
    Public tmHeight As Integer
    Public tmAscent As Integer
    Public tmDescent As Integer
    Public tmInternalLeading As Integer
    Public tmExternalLeading As Integer
    Public tmAveCharWidth As Integer
    Public tmMaxCharWidth As Integer
    Public tmWeight As Integer
    Public tmOverhang As Integer
    Public tmDigitizedAspectX As Integer
    Public tmDigitizedAspectY As Integer
    Public tmFirstChar As Char
    Public tmLastChar As Char
    Public tmDefaultChar As Char
    Public tmBreakChar As Char
    Public tmItalic As Byte
    Public tmUnderlined As Byte
    Public tmStruckOut As Byte
    Public tmPitchAndFamily As Byte
    Public tmCharSet As Byte
  End Structure

  Public Class PolyData
    Public Property Points As Win32.POINT()

    Public Property PointCounts As Integer()
  End Class

#End Region

#Region " public properties "

  ''' <summary>
  ''' Holds the GetFontSize result, keyed by GetFontDefAsString and shared by every instance.
  ''' Entries are added on first use and never removed, so each family/size/bold/italic combination
  ''' is measured once per process.
  ''' </summary>
  Private Shared pFontHeightDic As New Dictionary(Of String, Double)

  ''' <summary>
  ''' Identity transform built from a new Matrix. DrawString sets it after filling the text so that
  ''' later GDI calls draw unscaled.
  ''' </summary>
  Private Shared ReadOnly XFormIdentity As New XFORM(New Drawing2D.Matrix())

  Public Property MapMode As MapModes
    Get
      Return Me.pMapMode
    End Get
    Set
      ' The value goes to GDI at once, so the device context follows this property; the
      ' constructor uses this setter to put MM_TEXT in place.
      Me.pMapMode = Value
      SetMapMode(Me._hdc, CInt(Value))

    End Set
  End Property

  Public Property MapModeCorrectionX As Double
    Get
      Return Me.pMapModeCorrectionX
    End Get
    Set
      Me.pMapModeCorrectionX = Value
    End Set
  End Property

  Public Property MapModeCorrectionY As Double
    Get
      Return Me.pMapModeCorrectionY
    End Get
    Set
      Me.pMapModeCorrectionY = Value
    End Set
  End Property

  Public ReadOnly Property DpiScale As Single
    Get
      Const LOGPIXELSX As Integer = 88
      ' Example: a 120 dpi screen gives 120/96 = 1.25, and a 600 dpi printer gives 600/100 = 6.
      ' DrawString multiplies its scales and positions by this factor.
      Return Win32.GDI.GetDeviceCaps(Me._hdc, LOGPIXELSX) * If(Me.pIsPrinting, DPI_1_100, DPI_1_96)
    End Get
  End Property

#End Region

#Region " public methods "
  Sub New(g As Graphics, isPrinting As Boolean)
    Me._g = g
    Me._hdc = g.GetHdc
    Me.pIsPrinting = isPrinting

    SetBkMode(Me._hdc, 1)

    Me.MapMode = MapModes.MM_TEXT

    ' Must come before any SetWorldTransform call in the draw methods.
    SetGraphicsMode(Me._hdc, GM_ADVANCED)
    ' From here on, the y passed to TextOut is a baseline unless SetTextAlignTopLeft is called.
    Me.SetTextAlignBaseline()

  End Sub

  Private Function ConvertPixelToTwips(lngPixel As Single, blnHorizontal As Boolean, gr As Graphics) As Single
    If blnHorizontal Then
      Return lngPixel * 1440 / gr.DpiX
    Else
      Return lngPixel * 1440 / gr.DpiY
    End If
  End Function

  Public Function MeasureString(
  str As String,
  font As Font,
  Optional ByVal rotation As Integer = 0,
  Optional ByVal breitenFaktor As Double = 1) _
      As Size

    Dim result As New Size
    ' The rotation is negated before GetHFont turns it into tenths of a degree for the escapement,
    ' so 30 becomes -300.
    Dim sz As Integer = -rotation
    Dim hFont As IntPtr

    Dim resultFontHeight As Single = 0

    hFont = Me.GetHFont(font, sz, resultFontHeight)
    result = Me.MeasureString(str, hFont)
    ' The font is created for this one measurement and deleted at once. Only the width is then
    ' stretched by breitenFaktor: 100 wide with 1.5 becomes 150, and the height is unchanged.
    DeleteObject(hFont)
    result.Width = CInt(result.Width * breitenFaktor)

    Return result
  End Function

  Public Function MeasureString(str As String, hFont As IntPtr) As Size
    Dim result As New Size

    ' SelectObject returns the font that was selected before, which is kept so it can be put back.
    Dim alteSchriftart As Integer = SelectObject(Me._hdc, hFont)
    result = Me.MeasureString(str)
    ' The previous font is reselected; hFont stays with the caller, who deletes it.
    SelectObject(Me._hdc, alteSchriftart)
    Return result
  End Function

  Public Function MeasureString(str As String) As Size
    Dim result As New Size

    ' Measures with whatever font is currently selected in _hdc. A Nothing str throws at
    ' str.Length.
    GetTextExtentPoint32(Me._hdc, str, str.Length, result)
    Return result

  End Function

  Public Sub SetTextAlignTopLeft()
    ' TA_TOP, TA_LEFT and TA_NOUPDATECP are all 0, so TextOut's point becomes the upper-left
    ' corner of the text and the current position is not updated.
    SetTextAlign(Me._hdc, TA_TOP Or TA_LEFT Or TA_NOUPDATECP)
  End Sub

  Public Sub SetTextAlignBaseline()
    ' Only TA_BASELINE adds bits, so TextOut's y lies on the text baseline.
    SetTextAlign(Me._hdc, TA_BASELINE Or TA_LEFT Or TA_NOUPDATECP)
  End Sub

  ''' <summary>
  ''' Draws str with TextOut in a font from GetHFont, scaled by a world transform that also carries
  ''' breitenFaktor in x and DpiScale in both axes. Text whose font.Size*scaleX is 4 or less is not
  ''' drawn.
  ''' </summary>
  Public Sub DrawString_Org(
  str As String,
  font As Font,
  color As Color,
  point As PointF,
  Optional ByVal rotation As Double = 0,
  Optional ByVal scaleX As Double = 1,
  Optional ByVal scaleY As Double = 1,
  Optional ByVal flipX As Boolean = False,
  Optional ByVal flipY As Boolean = False,
  Optional ByVal breitenFaktor As Double = 1,
  Optional ByVal shadow As Boolean = False,
  Optional ByVal shadowColor As Color = Nothing)
    Dim dpiScaleFac As Single = Me.DpiScale
    If (font.Size * scaleX > 4) Then
      Dim newPoint As New PointF(
         point.X * Me.pMapModeCorrectionX,
         point.Y * Me.pMapModeCorrectionY)

      Dim matrix As New Drawing2D.Matrix()

      Dim realHeight As Single = 1
      Dim lastRealFontHeight As Single = 0

      Dim hFont As IntPtr

      hFont = Me.GetHFont(font, 0, lastRealFontHeight)

      matrix.Scale(
        CSng(scaleX * breitenFaktor * realHeight * dpiScaleFac / Me.pMapModeCorrectionX),
        CSng(scaleY * realHeight * dpiScaleFac / Me.pMapModeCorrectionY),
        Drawing2D.MatrixOrder.Append)

      Dim xf As New XFORM(matrix)

      ' Same mirroring as in DrawString, applied around newPoint.
      If flipY Then
        With xf
          .eM22 *= -1
          .eDy += newPoint.Y * 2
        End With

      End If

      If flipX Then
        With xf
          .eM11 *= -1
          .eDx += newPoint.X * 2
        End With

      End If


      SetWorldTransform(Me._hdc, xf)

      Dim alteSchriftart As Integer
      alteSchriftart = SelectObject(Me._hdc, hFont)

      If shadow Then
        ' A shadowColor left at Nothing, which is an empty Color, is drawn in white.
        If shadowColor = Nothing Then shadowColor = Color.White
        SetTextColor(shadowColor)
        TextOut(Me._hdc,
                CInt(newPoint.X / scaleX + MapModeCorrectionX),
                CInt(newPoint.Y / scaleY + MapModeCorrectionX),
                str, str.Length)
      End If

      SetTextColor(color)
      TextOut(Me._hdc,
          CInt(newPoint.X / scaleX / breitenFaktor / realHeight * Me.pMapModeCorrectionX),
          CInt(newPoint.Y / scaleY / realHeight * Me.pMapModeCorrectionY),
          str, str.Length)

      ' The transform is reset and the old font reselected before the font handle is deleted.
      SetWorldTransform(Me._hdc, New XFORM(New Drawing2D.Matrix))
      SelectObject(Me._hdc, alteSchriftart)

      DeleteObject(hFont)

    End If
  End Sub

  ''' <summary>
  ''' Fills the outline of str in color, with its baseline origin at point, scaled and rotated by
  ''' rotation degrees about that point, and optionally mirrored. Text with
  ''' font.Size*scaleX*DpiScale of 5 or less is skipped. A 5 pt font at scale 1 on a 96 dpi screen
  ''' gives 5 and is skipped, while on a 600 dpi printer it gives 30 and is drawn.
  ''' </summary>
  Public Sub DrawString(
  str As String,
  font As Font,
  color As Color,
  point As PointF,
  Optional ByVal rotation As Double = 0,
  Optional ByVal scaleX As Double = 1,
  Optional ByVal scaleY As Double = 1,
  Optional ByVal flipX As Boolean = False,
  Optional ByVal flipY As Boolean = False,
  Optional ByVal breitenFaktor As Double = 1,
  Optional ByVal shadow As Boolean = False,
  Optional ByVal shadowColor As Color = Nothing)

    ' ============== Variante 2015-07-23 ===============================
    Dim dpiScaleFac As Single = Me.DpiScale          ''' Ratio: 1/96 oder 1/100 berücksichtigen (da wird in Pixeln gerechnet)
    If Not (font.Size * scaleX * dpiScaleFac > 5) Then
      Exit Sub
    End If

    ' A zero scaleX has already failed the size check above. A zero scaleY or breitenFaktor would
    ' divide by zero in the TextOut coordinates, so each falls back to 1.
    If scaleX = 0 Then scaleX = 1
    If scaleY = 0 Then scaleY = 1
    If breitenFaktor = 0 Then breitenFaktor = 1

    ' From here on, scales and newPoint are in device pixels: at DpiScale 1.25 with no map-mode
    ' correction, a point of (100, 40) becomes (125, 50).
    scaleX *= dpiScaleFac
    scaleY *= dpiScaleFac

    Dim newPoint As New PointF(point.X * Me.pMapModeCorrectionX * dpiScaleFac,
         point.Y * Me.pMapModeCorrectionY * dpiScaleFac)

    Dim hFont As IntPtr
    Dim realFontHeight As Single = 0

    ' The outline is taken at 200 pt and shrunk by factorHeight through the transform, so rounding
    ' to integer path points stays small relative to the glyphs. For example, a 10 pt font gives a
    ' factorHeight of 0.05.
    Dim sizeFont As New Font(font.FontFamily, 200, font.Style)
    Dim factorHeight As Single = font.Size / sizeFont.Size
    hFont = Me.GetHFont(sizeFont, 0, realFontHeight)
    ' The large font stays selected while the path is recorded, and is only swapped back at the
    ' end after the polygons are drawn.
    Dim alteSchriftart As Integer = SelectObject(Me._hdc, hFont)

    Dim matrix As New Drawing2D.Matrix()
    ' Append order means the matrix first scales about the origin, then rotates by rotation
    ' degrees about newPoint.
    matrix.Scale(CSng(scaleX * breitenFaktor * factorHeight), CSng(scaleY * factorHeight), Drawing2D.MatrixOrder.Append)
    matrix.RotateAt(CType(rotation, Single), New PointF(newPoint.X, newPoint.Y), Drawing2D.MatrixOrder.Append)

    Dim xf As New XFORM(matrix)

    ' With rotation 0, mirroring negates the y scale and adds 2*newPoint.Y, so y maps to
    ' 2*newPoint.Y minus its scaled value. At scale 1, a point 10 above newPoint ends up 10 below
    ' it. flipX does the same in x.
    If flipY Then
      With xf
        .eM22 *= -1
        .eDy += newPoint.Y * 2
      End With
    End If
    If flipX Then
      With xf
        .eM11 *= -1
        .eDx += newPoint.X * 2
      End With
    End If

    ' TextOut between BeginPath and EndPath paints nothing and only records glyph outlines.
    ' FlattenPath then turns curves into straight segments so that each figure can be drawn as a
    ' polygon.
    Win32.GDI.BeginPath(Me._hdc)
    ' These coordinates are divided by the total scale so that the transform maps the text origin
    ' back onto newPoint. With newPoint.X 100, scaleX 1, breitenFaktor 1 and factorHeight 0.05,
    ' TextOut gets 2000, which the 0.05 scale returns to 100.
    TextOut(Me._hdc,
      CInt(newPoint.X / scaleX / breitenFaktor / factorHeight),
      CInt(newPoint.Y / scaleY / factorHeight),
      str, str.Length)
    Win32.GDI.EndPath(Me._hdc)
    Win32.GDI.FlattenPath(Me._hdc)

    ' Called first with no buffers to get the number of path points, then again to fill arrays of
    ' that size. An empty path, such as for an empty string, skips the drawing.
    Dim pointsCount As Integer = Win32.GDI.GetPath(Me._hdc, Nothing, Nothing, 0)
    If (pointsCount > 0) Then
      Dim points(pointsCount - 1) As Win32.POINT
      Dim polycodes(pointsCount - 1) As Byte
      Win32.GDI.GetPath(Me._hdc, points, polycodes, pointsCount)

      Dim pointsInCurrentPoly As Integer = 0
      Dim polyCounts As New List(Of Integer)

      ' A figure ends at a point whose type code is 3, and its count includes that point. A
      ' sequence with 3 at the fourth point and again three points later gives counts 4 and 3.
      ' Points after the last 3 are not counted, so PolyPolygon leaves them out.
      For i As Integer = 0 To points.Length - 1

        If polycodes(i) = 3 Then
          polyCounts.Add(pointsInCurrentPoly + 1)
          pointsInCurrentPoly = 0
        Else
          pointsInCurrentPoly += 1
        End If

      Next

      ' The transform is set only after the path has been read, so the points come back unscaled
      ' at the 200 pt size and PolyPolygon scales, rotates and mirrors them through xf.
      SetWorldTransform(Me._hdc, xf)

      ' The brush fills the glyph interiors and the 1-wide pen outlines them, both in color. Both
      ' are created for this call and deleted below.
      Dim br As IntPtr = Me.CreateBrush(color)
      Dim pn As IntPtr = Me.CreatePen(color)

      Dim oldBrush As IntPtr = Win32.GDI.SelectObject(Me._hdc, br)
      Dim oldPen As IntPtr = Win32.GDI.SelectObject(Me._hdc, pn)

      Win32.GDI.PolyPolygon(Me._hdc, points, polyCounts.ToArray, polyCounts.Count)

      ' The previous brush and pen are reselected before DeleteObject, as for the font below.
      Win32.GDI.SelectObject(Me._hdc, oldBrush)
      Win32.GDI.SelectObject(Me._hdc, oldPen)
      Win32.GDI.DeleteObject(br)
      Win32.GDI.DeleteObject(pn)

      SetWorldTransform(Me._hdc, XFormIdentity)
    End If

    ' This runs even when the path was empty, so the font is always put back and deleted.
    SelectObject(Me._hdc, alteSchriftart)

    DeleteObject(hFont)

    ' #################### ENDE Variante 2015-07-23 ########################

  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Hands the HDC back to the Graphics, which can then be drawn on again; only the first call
    ' does this.
    If Me._hdc <> IntPtr.Zero Then
      Me._g.ReleaseHdc(Me._hdc)
      Me._hdc = IntPtr.Zero
    End If
  End Sub

#End Region

#Region " private methods "

  Private Sub DebugDrawCross(hdc As IntPtr, x As Int32, y As Int32, col As Color)
    Dim halfLength As Integer = CInt(15 * Me.pMapModeCorrectionX)
    Dim halfWidth As Integer = 2
    Me.DrawLine(hdc, x - halfLength, y, x + halfLength, y, col, halfWidth)
    Me.DrawLine(hdc, x, y + halfLength, x, y - halfLength, col, halfWidth)
  End Sub


  Private Sub DrawLine(hdc As IntPtr, x1 As Int32, y1 As Int32, x2 As Int32, y2 As Int32, color As Color, width As Int32)
  End Sub

  ''' <summary>
  ''' Builds a GDI font whose character height is the cached GetFontSize result times
  ''' pMapModeCorrectionX, with rotation turned into an escapement in tenths of a degree.
  ''' resultFontHeight receives the same negative height that is passed to CreateFont. On any
  ''' exception the error is logged with the font description and a zero handle is returned.
  ''' </summary>
  Private Function GetHFont(ByRef font As Font, rotation As Integer, ByRef resultFontHeight As Single) As IntPtr
    Dim result As IntPtr
    Dim addinfo As String = ""

    Try

      Dim xwidth As Double = 0

      addinfo = Me.GetFontDefAsString(font)

      Dim realHeight As Single

      ' Only the first request for a description pays for the iterative GetFontSize search; later
      ' ones read the stored value.
      If Not pFontHeightDic.ContainsKey(addinfo) Then
        realHeight = GetFontSize(font)
        pFontHeightDic.Add(addinfo, realHeight)
      Else
        realHeight = CType(pFontHeightDic(addinfo), Single)

      End If

      realHeight = CSng(realHeight * Me.pMapModeCorrectionX)

      Dim escapement As Double = rotation * 10

      ' A negative height asks GDI to match the character height rather than the cell height. A
      ' cached 14.3 gives -14.3, which CreateFont rounds to -14.
      resultFontHeight = -realHeight

      result = Me.CreateFont(font, -realHeight, xwidth, escapement)

    Catch ex As Exception
      LogHandler.LogError(GetType(NativeTextRenderer), "Error while get hFont from font." & vbNewLine & addinfo, ex)
    End Try

    Return result
  End Function

  ''' <summary>
  ''' Returns the em size at which the letter A, as measured by GetCharHeight, is as tall as
  ''' font.Size. Each pass scales the size by target over measured: size 10 measuring 7 becomes
  ''' about 14.29 and is measured again. The loop stops within 0.001, or after at most nine
  ''' corrections because counter starts at 1 and must stay below 10.
  ''' </summary>
  Public Shared Function GetFontSize(font As Font) As Single
    Dim manipulatedFont = font
    Dim resultSize As Single = font.Size
    Dim lastGetFontHeight As Double = 0
    Dim factor As Double = 0
    Dim counter As Integer = 1

    lastGetFontHeight = GetCharHeight(manipulatedFont, "A")

    ' ============== Variante 2015-07-23 ===============================
    While ((System.Math.Abs(font.Size - lastGetFontHeight) > 0.001) And counter < 10)

      factor = font.Size / lastGetFontHeight

      resultSize = CType(resultSize * factor, Single)
      manipulatedFont = New Font(font.FontFamily.Name, resultSize, font.Style)
      lastGetFontHeight = GetCharHeight(manipulatedFont, "A")

      counter += 1

    End While

    ' Debug output only: the requested and found sizes, tab-separated, with dots replaced by
    ' commas.
    Debug.Print(Replace(font.Size.ToString() & vbTab & resultSize.ToString(), ".", ","))
    Return resultSize
  End Function

  'Calculate the height in pixels of the measureChar, 
  'making no differentiation between upper- and lowercase letters.
  Public Shared Function GetCharHeight(font As Font, measureChar As String) As Double
    Dim gp As New Drawing2D.GraphicsPath()
    Dim bounds As RectangleF
    Dim top As Single = Single.MinValue

    ' The height is in the same units as font.Size, because the em size goes straight to
    ' AddString. GenericTypographic leaves out the default layout padding, and the bounds cover
    ' only the glyph outline.
    gp.AddString(measureChar, font.FontFamily, font.Style, font.Size, New Point(0, 0), StringFormat.GenericTypographic)
    bounds = gp.GetBounds()

    gp.Dispose()

    Return bounds.Height
  End Function

  ''' <summary>
  ''' Weight comes from font.Bold alone, as 400 or 700. Escapement and orientation both take
  ''' rotation, a width of 0 lets GDI pick a width for the height, and the face is the family name.
  ''' </summary>
  Private Function CreateFont(font As Font, height As Double, Optional ByVal width As Double = 0,
                              Optional ByVal rotation As Double = 0) As IntPtr

    Dim boldness As Integer = 400

    If font.Bold Then
      boldness = 700
    End If

    Return CreateFont(CInt(height), CInt(width), CInt(rotation), CInt(rotation), boldness, font.Italic, font.Underline,
            font.Strikeout, font.GdiCharSet, OUT_DEFAULT_PRECIS, CLIP_DEFAULT_PRECIS, DEFAULT_QUALITY,
            0, font.FontFamily.Name)

  End Function

  Private Sub SetTextColor(color As Color)
    ' Packs the color as a GDI COLORREF with red in the low byte and blue in the third byte,
    ' dropping alpha. Pure red (255, 0, 0) gives &HFF.
    Dim ci As Int32 = (color.B And 255) << 16 Or (color.G And 255) << 8 Or color.R
    SetTextColor(Me._hdc, ci)
  End Sub

  Private Function CreateBrush(color As Color) As IntPtr
    ' Same COLORREF packing as SetTextColor.
    Dim ci As Int32 = (color.B And 255) << 16 Or (color.G And 255) << 8 Or color.R
    Return Win32.GDI.CreateSolidBrush(ci)
  End Function

  Private Function CreatePen(color As Color) As IntPtr
    ' Same COLORREF packing as SetTextColor.
    Dim ci As Int32 = (color.B And 255) << 16 Or (color.G And 255) << 8 Or color.R
    Return Win32.GDI.CreatePen(0, 1, ci)
  End Function

  Private Function GetTextMetrics(hFont As IntPtr) As TEXTMETRIC
    Dim result As New TEXTMETRIC

    Dim alteSchriftart As Integer = SelectObject(Me._hdc, hFont)
    GetTextMetrics(Me._hdc, result)
    SelectObject(Me._hdc, alteSchriftart)

    Return result
  End Function

  Private Function GetTextMetrics(font As Font, height As Double, Optional ByVal width As Double = 0,
                                  Optional ByVal rotation As Double = 0) _
      As TEXTMETRIC

    Dim hFont As IntPtr
    Dim result As TEXTMETRIC

    hFont = Me.CreateFont(font, height, width, rotation)
    result = Me.GetTextMetrics(hFont)
    DeleteObject(hFont)

    Return result
  End Function


  Private Function GetFontDefAsString(font As Font) As String
    ' Cache key for pFontHeightDic. Underline, strikeout and other style bits are not part of it,
    ' so fonts that differ only in those share one height. The size text follows the current
    ' culture, for example 10.5 or 10,5.
    Return font.FontFamily.Name & "/" & font.Size.ToString() & "/" & font.Bold.ToString() & "/" & font.Italic.ToString()
  End Function

  Private Function GetFontDefAsStringWithoutHeight(font As Font) As String
    Return font.FontFamily.Name & "/" & font.Bold.ToString() & "/" & font.Italic.ToString()
  End Function

#End Region

End Class


''' <summary>
''' Serializable pair of a key and base64 text with no behaviour of its own; nothing in this file
''' reads it.
''' </summary>
<Serializable>
Public Class RefImage
  Public Key As String ' Eindeutiger Dateiname
  Public Image64 As String ' Base 64 String für Bilddaten
End Class
