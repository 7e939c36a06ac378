Imports System.Runtime.InteropServices

Namespace Win32
    <StructLayout(LayoutKind.Sequential)>
    Public Structure POINT
        Public X As Integer
        Public Y As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure SIZE
        Public cx As Integer
        Public cy As Integer
    End Structure

    ''' <summary>Header of one enhanced-metafile record (the parameters follow in memory).</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure ENHMETARECORD
        Public iType As UInteger
        Public nSize As UInteger
        Public dParm As UInteger
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure ENHMETAHEADER
        Public iType As UInteger
        Public nSize As UInteger
        Public rclBounds As RECT
        Public rclFrame As RECT
        Public dSignature As UInteger
        Public nVersion As UInteger
        Public nBytes As UInteger
        Public nRecords As UInteger
        Public nHandles As UShort
        Public sReserved As UShort
        Public nDescription As UInteger
        Public offDescription As UInteger
        Public nPalEntries As UInteger
        Public szlDevice As SIZE
        Public szlMillimeters As SIZE
        Public cbPixelFormat As UInteger
        Public offPixelFormat As UInteger
        Public bOpenGL As UInteger
        Public szlMicrometers As SIZE
    End Structure

    Public Enum DIBCompressions As UInteger
        BI_RGB = 0
        BI_RLE8 = 1
        BI_RLE4 = 2
        BI_BITFIELDS = 3
        BI_JPEG = 4
        BI_PNG = 5
    End Enum

    Public Delegate Function EnhMetaFileProc(hdc As IntPtr, lpht As IntPtr, <[In]> ByRef lpmr As ENHMETARECORD, hHandles As Integer, data As IntPtr) As Integer

    ''' <summary>The gdi32 functions the text renderer and the metafile drawing call.</summary>
    Public Module GDI
        <DllImport("gdi32.dll")> Public Function BeginPath(hdc As IntPtr) As Boolean
        End Function
        <DllImport("gdi32.dll")> Public Function EndPath(hdc As IntPtr) As Boolean
        End Function
        <DllImport("gdi32.dll")> Public Function FlattenPath(hdc As IntPtr) As Boolean
        End Function
        <DllImport("gdi32.dll")> Public Function GetPath(hdc As IntPtr, <Out> lpPoints As POINT(), <Out> lpTypes As Byte(), nSize As Integer) As Integer
        End Function
        <DllImport("gdi32.dll")> Public Function PolyPolygon(hdc As IntPtr, lpPoints As POINT(), lpPolyCounts As Integer(), nCount As Integer) As Boolean
        End Function
        <DllImport("gdi32.dll")> Public Function SelectObject(hdc As IntPtr, hgdiobj As IntPtr) As IntPtr
        End Function
        <DllImport("gdi32.dll")> Public Function DeleteObject(hObject As IntPtr) As Boolean
        End Function
        <DllImport("gdi32.dll")> Public Function CreatePen(fnPenStyle As Integer, nWidth As Integer, crColor As Integer) As IntPtr
        End Function
        <DllImport("gdi32.dll")> Public Function CreateSolidBrush(crColor As Integer) As IntPtr
        End Function
        <DllImport("gdi32.dll")> Public Function GetDeviceCaps(hdc As IntPtr, nIndex As Integer) As Integer
        End Function
        <DllImport("gdi32.dll", SetLastError:=True)> Public Function EnumEnhMetaFile(hdc As IntPtr, hemf As IntPtr, lpEnhMetaFunc As EnhMetaFileProc, lpData As IntPtr, lpRect As IntPtr) As Boolean
        End Function
        <DllImport("gdi32.dll")> Public Function GetEnhMetaFileHeader(hemf As IntPtr, cbBuffer As UInteger, ByRef lpemh As ENHMETAHEADER) As UInteger
        End Function
        <DllImport("gdi32.dll")> Public Function PlayEnhMetaFile(hdc As IntPtr, hemf As IntPtr, ByRef lpRect As RECT) As Boolean
        End Function
        <DllImport("gdi32.dll")> Public Function PlayEnhMetaFileRecord(hdc As IntPtr, lpHandletable As IntPtr, ByRef lpEnhMetaRecord As ENHMETARECORD, nHandles As UInteger) As Boolean
        End Function
    End Module
End Namespace
