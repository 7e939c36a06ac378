Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports TORTERIO.BeldeTo.Win32
Imports TORTERIO.BeldeTo.Win32.GDI
Imports TORTERIO.BeldeTo.Win32.StructFonts
Imports TORTERIO.BeldeTo.Win32.User32
Imports System.IO

''' <summary>
''' Draws an enhanced metafile onto a Graphics in one of two ways. GDI can play the records on the
''' device context, or the class can parse the records itself and replay a subset of them with GDI+
''' calls. In the GDI+ path, state such as created objects, the current selections and the world
''' transform carries from each record to the later ones.
''' </summary>
Public Class MetaFileDrawing
    ''' <summary>
    ''' Size in bytes of the type and size fields at the start of every EMF record. Parameter
    ''' buffers begin after them, so handler offsets are relative to that point, and offsets counted
    ''' from the record start (offString, offBitsInfo, offBits) have 8 subtracted.
    ''' </summary>
    Const hOffset As Byte = 8
    'debug aid: outlines each text's box and marks it with placeholder strings
    Const drawTextDebug As Boolean = False
    ''' <summary>
    ''' Set only by the GDI+ branch of DrawMetafile2; every record handler draws through it.
    ''' </summary>
    Private m_Graphics As Graphics
    Private m_FillMode As FillMode
    ''' <summary>
    ''' World transform built from EmfModifyWorldTransform records. It is applied by hand to each
    ''' point, not set on m_Graphics.
    ''' </summary>
    Private m_Matrix As New Matrix
    Private m_Brush As Brush
    Private m_Pen As Pen
    Private m_Font As EmfFont
    ''' <summary>
    ''' Object-table index of the selected brush, pen or font, so DeleteObject can clear the
    ''' selection. -1 marks a stock or empty selection.
    ''' </summary>
    Private m_SelectedBrushId As Integer
    Private m_SelectedPenId As Integer
    Private m_SelectedFontId As Integer

    ''' <summary>
    ''' Maps an EMF object index to the Pen, SolidBrush or EmfFont created for it. While an index is
    ''' present, later creations with the same index are ignored until DeleteObject removes it.
    ''' </summary>
    Private m_ObjectTable As New Dictionary(Of Integer, Object)
    Private m_Records As New List(Of EmfRecord)
    ''' <summary>
    ''' Collects each record type that EnumerateMetaRecords does not handle; the stored value is
    ''' always 0.
    ''' </summary>
    Private m_RecordTypes As New Dictionary(Of EmfPlusRecordType, Integer)


    <DllImport("gdi32.dll")> Private Shared Function GetEnhMetaFile(ByVal lpszMetaFile As String) As IntPtr
    End Function
    <DllImport("gdi32.dll")> Private Shared Function DeleteEnhMetaFile(ByVal hemf As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Shared because the native callback is Shared. It is reset before each enumeration so that
    ''' only the first EMR_RECTANGLE of that pass is skipped.
    ''' </summary>
    Private Shared m_FirstRect As Boolean

    ''' <summary>
    ''' When drawTiles &gt; 1, each file in the metafile's folder whose lowercased name matches
    ''' "*_?_?.emf" is drawn as one cell of a drawTiles by drawTiles grid inside rect. Otherwise the
    ''' single file is played into rect.
    ''' </summary>
    Public Sub DrawMetafile(ByVal g As Graphics, ByVal rect As RectangleF, ByVal paperSize As SizeF, ByVal metaFilePath As String, ByVal drawGDI As Boolean, Optional ByVal drawTiles As Integer = 0)

        Dim saveMetaHeader As Boolean = True
        'maak bestand met '_' en _"filenumber".emf voor tile aan

        If drawTiles > 1 Then
            Dim files As String() = System.IO.Directory.GetFiles(Path.GetDirectoryName(metaFilePath))

            ' Example: rect 0..1000 wide with drawTiles 2 gives tileWidth 500.
            Dim tileWidth As Double = (rect.Right - rect.Left) / drawTiles
            Dim tileHeight As Double = (rect.Bottom - rect.Top) / drawTiles
            Dim overLapx As Double = 0
            Dim overLapY As Double = 0

            Dim metaFileWidth As Double = 0
            Dim metaFileHeight As Double = 0

            For Each filePath In files
                ' Each ? matches any one character, so a name like "plan_1_2.emf" matches; the two
                ' characters are read back as row and column below.
                If filePath.ToLower() Like "*_?_?" & ".emf" Then
                    'get width heigth filesled from size met 2dakje
                    If saveMetaHeader = True Then
                        saveMetaHeader = False
                        Dim tileMetaFile As New Metafile(filePath)
                        metaFileWidth = (tileMetaFile.Width / tileMetaFile.HorizontalResolution) * 10
                        metaFileHeight = (tileMetaFile.Height / tileMetaFile.VerticalResolution) * 10
                        tileMetaFile.Dispose()
                        tileMetaFile = Nothing
                    End If

                    ' For "plan_1_2" the last three characters are "1_2", giving tileXnumber 1 and
                    ' tileYnumber 2. A non-digit in either place makes CInt throw.
                    Dim numberTilestring As String = Right(Path.GetFileNameWithoutExtension(filePath), 3)
                    Dim tileXnumber As Integer = CInt(Left(numberTilestring, 1))
                    Dim tileYnumber As Integer = CInt(Right(numberTilestring, 1))
                    Dim metaBounds = New RectangleF
                    ' tileYnumber picks the column and tileXnumber the row. Example: Left 0,
                    ' tileWidth 500, tileYnumber 2 gives X 1000, since both overlaps are 0.
                    metaBounds.X = rect.Left + tileWidth * tileYnumber - (overLapx / drawTiles) * tileYnumber
                    metaBounds.Y = rect.Top + tileHeight * tileXnumber - (overLapY / 1) * tileXnumber
                    ' Each tile is enlarged by this fixed factor, so it reaches past its cell into
                    ' the neighbouring cells.
                    metaBounds.Width = tileWidth * 1.137
                    metaBounds.Height = tileHeight * 1.137

                    EnumMetafileNative(filePath, metaBounds, g)


                End If

            Next
        Else

            EnumMetafileNative(metaFilePath, rect, g)

        End If

    End Sub
    ''' <summary>
    ''' Opens the file through GDI, converts rect to device pixels and enumerates every record
    ''' through NativeEnumMetafileCallback on the Graphics' HDC. rect is scaled by DpiX/100 on all
    ''' four edges; for example, 100 at 96 dpi becomes 96.
    ''' </summary>
    Private Sub EnumMetafileNative(metaFile As String, rect As RectangleF, g As Graphics)
        Dim handle As IntPtr = GetEnhMetaFile(metaFile)
        Dim bounds As New Win32.RECT
        bounds.Left = CInt(rect.Left * (g.DpiX / 100))
        bounds.Top = CInt(rect.Top * (g.DpiX / 100))
        bounds.Right = CInt(rect.Right * (g.DpiX / 100))
        bounds.Bottom = CInt(rect.Bottom * (g.DpiX / 100))
        ' While the HDC is held, no GDI+ drawing may use g until ReleaseHdc below.
        Dim hdc As IntPtr = g.GetHdc
        ' The local keeps the delegate alive for the duration of the EnumEnhMetaFile call.
        Dim callback As EnhMetaFileProc = AddressOf NativeEnumMetafileCallback
        ' EnumEnhMetaFile takes the bounds by pointer, so the RECT is copied to unmanaged memory
        ' and freed right after the call.
        Dim ptr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(Of Win32.RECT)(bounds))
        Marshal.StructureToPtr(Of Win32.RECT)(bounds, ptr, True)
        m_FirstRect = True 'have to set because when testing metafile and file was imported from library the first record is rectangle and therefore not drawn
        Dim success As Boolean = EnumEnhMetaFile(hdc, handle, callback, IntPtr.Zero, ptr)
        Dim lasterror As Integer = Marshal.GetLastWin32Error()
        Marshal.FreeHGlobal(ptr)
        g.ReleaseHdc(hdc)
        ' Releases the GDI metafile handle opened above.
        DeleteEnhMetaFile(handle)

    End Sub

    ''' <summary>
    ''' Returns 1 so that enumeration continues. While m_FirstRect is set, the first EMR_RECTANGLE
    ''' (type 43) is skipped. Every other record is played with the handle table lpht.
    ''' </summary>
    Public Shared Function NativeEnumMetafileCallback(hdc As IntPtr, lpht As IntPtr, <Runtime.InteropServices.InAttribute> ByRef lpmr As ENHMETARECORD, hHandles As Integer, data As IntPtr) As Integer
        If lpmr.iType = 43 AndAlso m_FirstRect Then 'EMR_RECTANGLE
            m_FirstRect = False
        Else
            PlayEnhMetaFileRecord(hdc, lpht, lpmr, CUInt(hHandles))
        End If

        Return 1
    End Function

    ''' <summary>
    ''' get records from metafile and draw same as when drawing original files -> microsoft.emf when drawGDI = true means records are not looped from the beginning now
    ''' draw in source file is correct ( in graphicPad with specified size)
    ''' </summary>
    Public Sub DrawMetafile2(ByVal g As Graphics, ByVal rect As RectangleF, ByVal paperSize As SizeF, ByVal metaFilePath As String, ByVal drawGDI As Boolean)
        ' drawGDI decides the buffer kind: the GDI path needs whole records to rewrite a file,
        ' while the GDI+ path needs only the parameters.
        ReadMetaFile(metaFilePath, drawGDI)

        If drawGDI Then


            'create temp emffile to check if the rect in file is not used and no bounds have to be used 
            Dim metaFilePathdirectory As String = Path.Combine(Path.GetDirectoryName(metaFilePath), "tempwRect.emf")
            If File.Exists(metaFilePathdirectory) Then
                File.Delete(metaFilePathdirectory)
            End If
            ' Records are written back in file order without the EmfRectangle ones. The header,
            ' being the first record, lands at offset 0.
            Using fstream As FileStream = New FileStream(metaFilePathdirectory, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                For Each r As EmfRecord In m_Records
                    If r.RecordType <> EmfPlusRecordType.EmfRectangle Then
                        fstream.Write(r.BufferAll, 0, r.BufferAll.Length)

                    End If
                Next
                'the header's byte and record counts (nBytes, nRecords) follow the records written
                fstream.Position = 48
                fstream.Write(BitConverter.GetBytes(CInt(fstream.Length)), 0, 4)
                ' Example: 10 records of which 2 are rectangles gives nRecords 8.
                fstream.Write(BitConverter.GetBytes(m_Records.FindAll(Function(x) x.RecordType <> EmfPlusRecordType.EmfRectangle).Count), 0, 4)

            End Using
            ' Unlike EnumMetafileNative, rect is used here as device coordinates with no DPI
            ' scaling. One unit is added to width and height before truncating to Integer.
            Dim bounds As New Rectangle(CInt(rect.X), CInt(rect.Y), CInt(rect.Width + 1), CInt(rect.Height + 1))
            Dim handle As IntPtr = GetEnhMetaFile(metaFilePathdirectory)
            Dim header As ENHMETAHEADER = GetMetaHeader(handle)
            Dim hdc As IntPtr = g.GetHdc
            Dim myRect As Win32.RECT
            myRect.Left = bounds.Left
            myRect.Top = bounds.Top
            myRect.Right = bounds.Right
            myRect.Bottom = bounds.Bottom


            ' PlayEnhMetaFile stretches the picture to fit myRect.
            PlayEnhMetaFile(hdc, handle, myRect)
            g.ReleaseHdc(hdc)
            DeleteEnhMetaFile(handle)
        Else
            ' GDI+ replay: a page transform maps metafile units onto rect, then the parsed records
            ' are drawn.
            m_Graphics = g
            Dim curTransform As Matrix = g.Transform.Clone
            ' Example: DpiX 96, rect.Width 800, paperSize.Width 1600 gives 100/96*0.5 ≈ 0.521.
            Dim scaleX As Double = 100 / g.DpiX * (rect.Width / paperSize.Width)
            Dim scaleY As Double = 100 / g.DpiY * (rect.Height / paperSize.Height)

            m_Graphics.ScaleTransform(CSng(scaleX), CSng(scaleY))
            ' TranslateTransform prepends by default, so the offset is applied before the scale
            ' and must be divided by it. With rect.X 50 and scaleX 0.5 it translates by 100, which
            ' after scaling lands at 50.
            m_Graphics.TranslateTransform(CSng(rect.X / scaleX), CSng(rect.Y / scaleY))
            m_Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
            m_Graphics.InterpolationMode = Drawing2D.InterpolationMode.Default

            EnumerateMetaRecords()

            ' Only the transform is restored; SmoothingMode and InterpolationMode remain as set
            ' above.
            g.Transform = curTransform
        End If
    End Sub
    Private Function GetMetaHeader(handle As IntPtr) As ENHMETAHEADER
        Dim rv As New ENHMETAHEADER

        ' Asks GDI for at most 100 bytes of the header; fields beyond those keep their defaults.
        GetEnhMetaFileHeader(handle, 100, rv)

        Return rv
    End Function
    ''' <summary>
    ''' Replaces m_Records by walking the file record by record, advancing by each record's size
    ''' field. The walk stops when a size is negative or runs past the end of the stream, when a
    ''' size is 0 (that record is still added), or at the end of the stream.
    ''' </summary>
    Private Sub ReadMetaFile(metaFilePath As String, createExtendedBuffer As Boolean)
        Using sr As New FileStream(metaFilePath, FileMode.Open, FileAccess.Read)
            m_Records = New List(Of EmfRecord)
            Dim index As Integer = 0
            Do
                ' Each EMF record starts with its type, followed by its total size in bytes.
                Dim m_Type As Integer = EmfRecord.GetInt32(sr, index)
                Dim m_Size As Integer = EmfRecord.GetInt32(sr, index + 4)
                If m_Size < 0 OrElse m_Size > sr.Length - index Then Exit Do

                Dim m_Buffer() As Byte = Nothing
                Dim m_completeBuffer() As Byte = Nothing

                If Not createExtendedBuffer Then
                    ' The record's parameters, after its 8-byte type/size header, for the record
                    ' handlers.
                    m_Buffer = New Byte(System.Math.Max(m_Size - hOffset, 0) - 1) {}
                    sr.Position = index + hOffset
                    sr.Read(m_Buffer, 0, m_Buffer.Length)
                Else
                    m_completeBuffer = New Byte(m_Size - 1) {}
                    sr.Position = index
                    sr.Read(m_completeBuffer, 0, m_Size)

                End If
                m_Records.Add(New EmfRecord(m_Type, m_Buffer, m_completeBuffer, index))
                m_completeBuffer = Nothing
                ' A zero size would never advance index, so the loop ends here.
                If m_Size = 0 Then Exit Do
                index += m_Size
            Loop While index < sr.Length

        End Using
    End Sub

    ''' <summary>
    ''' Records are handled in file order. Creation, selection and transform records change the
    ''' state that later drawing records use, so their order matters.
    ''' </summary>
    Private Sub EnumerateMetaRecords()
        For Each r As EmfRecord In m_Records
            Select Case r.RecordType
                Case EmfPlusRecordType.EmfSetPolyFillMode
                    m_FillMode = GetPolyFillMode(r.Buffer)
                Case EmfPlusRecordType.EmfDeleteObject
                    DeleteObject(r.Buffer)
                Case EmfPlusRecordType.EmfSelectObject
                    SelectObject(r.Buffer)
                Case EmfPlusRecordType.EmfCreateBrushIndirect
                    GetBrush(r.Buffer)
                Case EmfPlusRecordType.EmfExtCreatePen
                    GetPenEx(r.Buffer)
                Case EmfPlusRecordType.EmfCreatePen
                    GetPen(r.Buffer)
                Case EmfPlusRecordType.EmfModifyWorldTransform
                    ' the XFORM is followed by iMode; 1 (MWT_IDENTITY) resets the transform
                    m_Matrix = If(EmfRecord.GetInt32(r.Buffer, 24) = 1, New Matrix, GetWorldTransform(r.Buffer, m_Matrix))
                ' The fill rule is fixed to Winding here. The outline is drawn only when no brush
                ' is selected.
                Case EmfPlusRecordType.EmfPolygon16
                    Dim p As PointF() = GetPointsPoly(r.Buffer, m_Matrix)
                    If m_Brush IsNot Nothing Then
                        m_Graphics.FillPolygon(m_Brush, p, FillMode.Winding)
                    ElseIf m_Pen IsNot Nothing Then
                        m_Graphics.DrawLines(m_Pen, p)
                    End If
                Case EmfPlusRecordType.EmfPolyPolyline16
                    If m_Pen IsNot Nothing Then
                        Dim pp As List(Of PointF()) = GetPointsPolyPoly(r.Buffer, m_Matrix)

                        For Each parr As PointF() In pp
                            m_Graphics.DrawLines(m_Pen, parr)
                        Next
                    End If
                Case EmfPlusRecordType.EmfSetDIBitsToDevice
                    DrawBitMap(r.Buffer)
                Case EmfPlusRecordType.EmfExtCreateFontIndirect
                    GetFont(r)
                Case EmfPlusRecordType.EmfExtTextOutW
                    DrawTextOutW(r.Buffer)
                Case EmfPlusRecordType.EmfSetTextAlign
                    GetTextAlign(r.Buffer)
                Case Else
                    If Not m_RecordTypes.ContainsKey(r.RecordType) Then
                        m_RecordTypes.Add(r.RecordType, 0)
                    End If
            End Select
        Next

    End Sub

    Private Function GetPolyFillMode(data As Byte()) As FillMode
        ' 1 (ALTERNATE) gives Alternate; any other value gives Winding.
        Return If(data(0) = 1, FillMode.Alternate, FillMode.Winding)
    End Function

    ''' <summary>
    ''' EMR_EXTCREATEPEN parameters: ihPen at 0, then four bitmap fields, then the pen style at 20,
    ''' width at 24, brush style at 28, colour at 32 and hatch at 36. A new Pen is returned even
    ''' when ihPen is already in the table.
    ''' </summary>
    Private Function GetPenEx(data As Byte()) As Pen
        Dim ihPen As Integer = EmfRecord.GetInt32(data, 0)
        Dim penStyle As UInteger = EmfRecord.GetUInt32(data, 20)
        Dim penWidth As UInteger = EmfRecord.GetUInt32(data, 24)
        Dim penHatchType As UInteger = EmfRecord.GetUInt32(data, 28)

        ' A COLORREF stores red, green and blue in its low three bytes, which is the argument
        ' order of FromArgb; alpha is left opaque.
        Dim penColor = Color.FromArgb(data(32), data(33), data(34))
        Dim hs = CType(CInt(EmfRecord.GetUInt32(data, 36)), HatchStyle)

        Dim p As New Pen(penColor, penWidth)

        If Not m_ObjectTable.ContainsKey(ihPen) Then
            m_ObjectTable.Add(ihPen, p)
        End If
        Return p

    End Function

    ''' <summary>
    ''' EMR_CREATEPEN parameters: ihPen at 0, style at 4, width from the x of the POINT at 8, and
    ''' colour at 16.
    ''' </summary>
    Private Function GetPen(data As Byte()) As Pen
        Dim ihPen As Integer = EmfRecord.GetInt32(data, 0)

        Dim penStyle As UInteger = EmfRecord.GetUInt32(data, 4)
        Dim penWidth As UInteger = EmfRecord.GetUInt32(data, 8)
        Dim penColor = Color.FromArgb(data(16), data(17), data(18))

        Dim p As New Pen(penColor, penWidth)

        If Not m_ObjectTable.ContainsKey(ihPen) Then
            m_ObjectTable.Add(ihPen, p)
        End If
        Return p

    End Function
    ''' <summary>
    ''' EMR_CREATEBRUSHINDIRECT parameters: ihBrush at 0 and colour at 8. The brush style at 4 is
    ''' not read, so every brush is solid.
    ''' </summary>
    Private Function GetBrush(data As Byte()) As Brush
        Dim ihBrush As Integer = EmfRecord.GetInt32(data, 0)

        Dim brushColor = Color.FromArgb(data(8), data(9), data(10))

        Dim b As New SolidBrush(brushColor)

        If Not m_ObjectTable.ContainsKey(ihBrush) Then
            m_ObjectTable.Add(ihBrush, b)
        End If
        Return b
    End Function

    ''' <summary>
    ''' EmfFont parses the record, and its ihFont becomes the table key.
    ''' </summary>
    Private Sub GetFont(record As EmfRecord)

        Dim f As New EmfFont(CUInt(record.RecordType), record.Buffer, 0)
        If Not m_ObjectTable.ContainsKey(f.ihFont) Then
            m_ObjectTable.Add(f.ihFont, f)
        End If
    End Sub

    ''' <summary>
    ''' The parameters start with a 16-byte bounds rectangle. The value at 16 is passed on as
    ''' graphicsMode, followed by the x and y scales, and the EMRTEXT block begins at 28.
    ''' </summary>
    Private Sub DrawTextOutW(data As Byte())

        Dim fOptions As UInteger = CUInt(EmfRecord.GetInt32(data, 16))
        Dim exScale As Single = BitConverter.ToSingle(data, 20)
        Dim eyScale As Single = BitConverter.ToSingle(data, 24)

        Dim textData(data.Length - 28 - 1) As Byte

        Array.Copy(data, 28, textData, 0, data.Length - 28)
        DrawEmrString(textData, exScale, eyScale, fOptions)
    End Sub

    ''' <summary>
    ''' EMRTEXT: reference point at 0 and 4, character count at 8, and at 12 the string offset
    ''' counted from the record start. Subtracting the 28 bytes before EMRTEXT and the 8-byte header
    ''' maps it into data; for example, offString 76 gives index 40. Each UTF-16 character takes 2
    ''' bytes.
    ''' </summary>
    Private Sub DrawEmrString(data As Byte(), exScale As Single, eyScale As Single, graphicsMode As UInteger)
        Dim p As New PointF
        p.X = EmfRecord.GetInt32(data, 0)
        p.Y = EmfRecord.GetInt32(data, 4)
        Dim nChars As UInteger = CUInt(EmfRecord.GetInt32(data, 8))
        Dim offString As UInteger = CUInt(EmfRecord.GetInt32(data, 12))

        Dim s As String = Encoding.GetEncoding("UTF-16LE").GetString(data, CInt(CLng(offString) - 28 - 8), CInt(CLng(nChars) * 2))


        If m_Font IsNot Nothing Then
            Dim stdFont As Font = m_Font.GetFont(m_Font.EMSize)

            Dim fsize = m_Graphics.MeasureString(s, stdFont, New SizeF(Single.MaxValue, Single.MaxValue), StringFormat.GenericTypographic, 0, -1)
            ' Both width and height are scaled by exScale/10. Example: measured 200×50 with
            ' exScale 20 gives 400×100.
            Dim bounds = New SizeF(fsize.Width * (exScale / 10), fsize.Height * (exScale / 10))

            Dim rect As New RectangleF
            rect.X = p.X
            rect.Y = p.Y

            rect.Width = bounds.Width
            rect.Height = bounds.Height

            ' Rescales the font so its width matches rect.Width. Example: 400/200 = 2 with Size 12
            ' gives 24.
            Dim newEMsize = (rect.Width / fsize.Width) * m_Font.Size
            Dim newFont As Font = m_Font.GetFont(newEMsize)
            Dim ascent As Integer = newFont.FontFamily.GetCellAscent(newFont.Style)
            Dim descent As Integer = newFont.FontFamily.GetCellDescent(newFont.Style)
            Dim lineSpacing As Integer = ascent + descent

            ' Moves the box up so the text's baseline sits at the reference point. Example: height
            ' 100, ascent 80, descent 20 gives Y = p.Y - 100 + 20 = p.Y - 80.
            rect.Y = rect.Y - rect.Height + rect.Height / lineSpacing * descent

            If drawTextDebug Then m_Graphics.DrawRectangle(Pens.Red, rect.X, rect.Y, rect.Width, rect.Height)
            ' Text is drawn only while a brush is selected, and the brush supplies its colour.
            If m_Brush IsNot Nothing Then
                Dim cTrans As Matrix = Nothing
                ' The font's Orientation is negated and applied as a rotation around the box's
                ' top-left corner. The previous transform is saved in cTrans and restored after
                ' drawing.
                If m_Font.Orientation <> 0 Then

                    cTrans = m_Graphics.Transform.Clone

                    Dim myMat As Matrix = m_Graphics.Transform.Clone
                    myMat.RotateAt(-m_Font.Orientation, New PointF(rect.X, rect.Y))
                    m_Graphics.Transform = myMat
                End If
                m_Graphics.DrawString(s, newFont, m_Brush, rect.X, rect.Y, StringFormat.GenericTypographic)
                If drawTextDebug Then m_Graphics.DrawString("xxxx", New Font("Arial", 120), Brushes.Green, p)
                If drawTextDebug Then m_Graphics.DrawString("xxxx", newFont, Brushes.Yellow, rect.X, rect.Y, StringFormat.GenericTypographic)

                If m_Font.Orientation <> 0 Then

                    m_Graphics.Transform = cTrans
                End If

            End If

        End If
    End Sub

    Private Sub GetTextAlign(data As Byte())
        Dim mode As UInteger = EmfRecord.GetUInt32(data, 0)
        Dim s = Hex(mode)
    End Sub

    ''' <summary>
    ''' EMR_POLYGON16: point count at 16 and 16-bit x,y pairs from 20. i steps through byte offsets
    ''' 4 at a time. Each point is mapped as x' = m11·x + m21·y + dx. Example: scale 2, offset 10
    ''' maps (3,4) to (16,18).
    ''' </summary>
    Private Function GetPointsPoly(data As Byte(), ma As Matrix) As PointF()
        Dim count = CInt(EmfRecord.GetUInt32(data, 16))
        Dim rv = New PointF(count - 1) {}

        Dim i As Integer = 0
        Dim p As PointF
        While i <= count * 4 - 1
            Dim x As Single = EmfRecord.GetInt16(data, 20 + i)
            Dim y As Single = EmfRecord.GetInt16(data, 20 + i + 2)
            If ma Is Nothing Then
                p.X = x
                p.Y = y
            Else
                p.X = ma.Elements(0) * x + ma.Elements(2) * y + ma.Elements(4)
                p.Y = ma.Elements(1) * x + ma.Elements(3) * y + ma.Elements(5)
            End If

            ' i is always a multiple of 4, so i/4 is an exact point index.
            rv(CInt(i / 4)) = p
            i += 4
        End While

        Return rv
    End Function

    ''' <summary>
    ''' EMR_POLYPOLYLINE16: number of polylines at 16, total points at 20, per-polyline counts from
    ''' 24, and the points right after the counts. Example: 2 polylines put the points at 32.
    ''' </summary>
    Private Function GetPointsPolyPoly(data As Byte(), ma As Matrix) As List(Of PointF())
        Dim rv As New List(Of PointF())
        Dim nPolys As UInteger = EmfRecord.GetUInt32(data, 16)
        Dim cPoints As UInteger = EmfRecord.GetUInt32(data, 20)
        Dim offset As Integer = 24
        '--- offset to points
        Dim offsetPoints As Integer = CInt(offset + 4 * nPolys)
        For i As Integer = 0 To nPolys - 1
            '--- number of points in polygon
            Dim cpPoly As Integer = CInt(EmfRecord.GetUInt32(data, offset + i * 4))
            Dim plist As PointF() = New PointF(cpPoly - 1) {}
            For v As Integer = 0 To cpPoly - 1
                Dim x As Single = EmfRecord.GetInt16(data, CInt(offsetPoints + v * 4))
                Dim y As Single = EmfRecord.GetInt16(data, CInt(offsetPoints + v * 4 + 2))
                Dim p As PointF
                If ma Is Nothing Then
                    p.X = x
                    p.Y = y
                Else
                    p.X = ma.Elements(0) * x + ma.Elements(2) * y + ma.Elements(4)
                    p.Y = ma.Elements(1) * x + ma.Elements(3) * y + ma.Elements(5)
                End If
                plist(v) = p
            Next
            rv.Add(plist)
            '--- points of the next polygon follow directly
            offsetPoints += cpPoly * 4

        Next
        Return rv
    End Function

    ''' <summary>
    ''' Reads the six XFORM floats. Prepend multiplies as oldma × ma, so points pass through the
    ''' previous transform first and then the new one.
    ''' </summary>
    Private Function GetWorldTransform(data As Byte(), oldma As Matrix) As Matrix

        Dim m11 = BitConverter.ToSingle(data, 0)
        Dim m12 = BitConverter.ToSingle(data, 4)
        Dim m21 = BitConverter.ToSingle(data, 8)
        Dim m22 = BitConverter.ToSingle(data, 12)
        Dim elOffX = BitConverter.ToSingle(data, 16)
        Dim elOffY = BitConverter.ToSingle(data, 20)
        Dim ma = New Matrix(m11, m12, m21, m22, elOffX, elOffY)
        ma.Multiply(oldma, MatrixOrder.Prepend)

        Return ma
    End Function
    ''' <summary>
    ''' EMR_SETDIBITSTODEVICE: the offsets to BITMAPINFO and to the pixels count from the record
    ''' start, so 8 is subtracted. cScans rows are rebuilt pixel by pixel and stretched to
    ''' cxSrc×cySrc at the destination.
    ''' </summary>
    Private Sub DrawBitMap(data As Byte())
        Dim src = GetRectangleL(data, 0)

        Dim xDest As Integer = EmfRecord.GetInt32(data, 16)
        Dim yDest As Integer = EmfRecord.GetInt32(data, 20)
        Dim xSrc As Integer = EmfRecord.GetInt32(data, 24)
        Dim ySrc As Integer = EmfRecord.GetInt32(data, 28)
        Dim cxSrc As Integer = EmfRecord.GetInt32(data, 32)
        Dim cySrc As Integer = EmfRecord.GetInt32(data, 36)
        Dim offBitsInfo As UInteger = EmfRecord.GetUInt32(data, 40)
        Dim cbBitsInfo As UInteger = EmfRecord.GetUInt32(data, 44)
        Dim offBits As UInteger = EmfRecord.GetUInt32(data, 48)
        Dim cbBits As UInteger = EmfRecord.GetUInt32(data, 52)
        Dim iUsage As UInteger = EmfRecord.GetUInt32(data, 56)
        Dim iStartScan As UInteger = EmfRecord.GetUInt32(data, 60)
        Dim cScans As UInteger = EmfRecord.GetUInt32(data, 64)

        'get information
        Dim bitMapInfo(cbBitsInfo - 1) As Byte
        Array.Copy(data, offBitsInfo - 8, bitMapInfo, 0, cbBitsInfo)
        Dim biSize As UInteger = EmfRecord.GetUInt32(bitMapInfo, 0)
        Dim biWidth As Integer = EmfRecord.GetInt32(bitMapInfo, 4)
        Dim biHeight As Integer = EmfRecord.GetInt32(bitMapInfo, 8)
        Dim biPlanes As UInt16 = EmfRecord.GetUInt16(bitMapInfo, 12)
        Dim biBitCount As UInt16 = EmfRecord.GetUInt16(bitMapInfo, 14)
        Dim biCompression As DIBCompressions = CType(EmfRecord.GetUInt32(bitMapInfo, 16), DIBCompressions)
        Dim biSizeImage As UInteger = EmfRecord.GetUInt32(bitMapInfo, 20)
        Dim biXPelsPerMeter As Integer = EmfRecord.GetInt32(bitMapInfo, 24)
        Dim biYPelsPerMeter As Integer = EmfRecord.GetInt32(bitMapInfo, 28)
        Dim biClrUsed As UInteger = EmfRecord.GetUInt32(bitMapInfo, 32)
        Dim biClrImportant As UInteger = EmfRecord.GetUInt32(bitMapInfo, 36)

        'create bitmap from bytes
        Dim bm As New Bitmap(System.Math.Abs(biWidth), System.Math.Abs(biHeight))
        Dim bitsStart As Integer = CInt(offBits - 8)
        'each row holds biBitCount bits a pixel and is padded to whole 4-byte words
        Dim stride As Integer = ((biWidth * biBitCount + 31) \ 32) * 4
        For y As Integer = 0 To cScans - 1
            For x As Integer = 0 To biWidth - 1
                ' * binds tighter than \, so the byte offset is (x*biBitCount)\8; at 24 bits, x=3
                ' gives 9.
                Dim startIdx As Integer = bitsStart + y * stride + x * biBitCount \ 8
                ' The three bytes are read in blue, green, red order.
                Dim pixelColor = Color.FromArgb(data(startIdx + 2), data(startIdx + 1), data(startIdx))
                ' A positive biHeight means rows are stored bottom-up. With biHeight 4, file row 0
                ' becomes bitmap row 3.
                bm.SetPixel(x, If(biHeight > 0, biHeight - 1 - y, y), pixelColor)
            Next
        Next
        m_Graphics.DrawImage(bm, xDest, yDest, cxSrc, cySrc)
    End Sub

    Private Function GetRectangleL(data As Byte(), startindex As Integer) As Rectangle
        Dim l As Integer = EmfRecord.GetInt32(data, startindex)
        Dim t As Integer = EmfRecord.GetInt32(data, startindex + 4)
        Dim r As Integer = EmfRecord.GetInt32(data, startindex + 8)
        Dim b As Integer = EmfRecord.GetInt32(data, startindex + 12)
        ' Converts edges to a size. Example: 10,20,110,70 gives width 100 and height 50.
        Return New Rectangle(l, t, r - l, b - t)
    End Function

    ''' <summary>
    ''' Unknown indices are ignored. Removing an index lets a later creation reuse it, and a
    ''' selection pointing at it is cleared.
    ''' </summary>
    Private Sub DeleteObject(data As Byte())
        Dim ihObject As Integer = EmfRecord.GetInt32(data, 0)
        If Me.m_ObjectTable.ContainsKey(ihObject) Then
            m_ObjectTable.Remove(ihObject)
            If Me.m_SelectedBrushId = ihObject Then
                m_Brush = Nothing
                m_SelectedBrushId = -1
            End If

            If m_SelectedPenId = ihObject Then
                m_Pen = Nothing
                m_SelectedPenId = -1
            End If

            If m_SelectedFontId = ihObject Then
                m_Font = Nothing
                m_SelectedFontId = -1
            End If
        End If
    End Sub

    Private Sub SelectObject(data As Byte())
        Dim ihObject As UInteger = EmfRecord.GetUInt32(data, 0)

        ' Stock objects have the high bit set; the masked value's hex form is "80000000" only in
        ' that case. Example: &H80000005 gives "80000005", which matches NULL_BRUSH. Unlisted
        ' stock objects leave the selection unchanged.
        If Hex(ihObject And &H80000000) = "80000000" Then
            Dim strObj As String = Hex(ihObject)
            If strObj = StockObjects.NULL_BRUSH Then
                m_Brush = Nothing
                m_SelectedBrushId = -1
            ElseIf strObj = StockObjects.NULL_PEN Then
                m_Pen = Nothing
                m_SelectedPenId = -1
            ElseIf strObj = StockObjects.WHITE_BRUSH Then
                m_Brush = Brushes.White
            ElseIf strObj = StockObjects.WHITE_PEN Then
                m_Pen = Pens.White
                m_SelectedPenId = -1
            ElseIf strObj = StockObjects.BLACK_PEN Then
                m_Pen = Pens.Black
                m_SelectedPenId = -1
            ElseIf strObj = StockObjects.BLACK_BRUSH Then
                m_Brush = Brushes.Black
                m_SelectedBrushId = -1
            Else
                Debug.Print("")
            End If

        Else

            ' The stored object's type decides whether the brush, the pen or the font slot is
            ' replaced.
            If m_ObjectTable.ContainsKey(CInt(ihObject)) Then
                Dim selected As Object = m_ObjectTable(CInt(ihObject))
                If TypeOf selected Is SolidBrush Then
                    m_Brush = CType(m_ObjectTable(CInt(ihObject)), Brush)
                    m_SelectedBrushId = CInt(ihObject)
                ElseIf TypeOf selected Is Pen Then
                    m_Pen = CType(m_ObjectTable(CInt(ihObject)), Pen)
                    m_SelectedPenId = CInt(ihObject)
                ElseIf TypeOf selected Is EmfFont Then
                    m_Font = CType(m_ObjectTable(CInt(ihObject)), EmfFont)
                    m_SelectedFontId = CInt(ihObject)
                End If
            End If
        End If

    End Sub
End Class
