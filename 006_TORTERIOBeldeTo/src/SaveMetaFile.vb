Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Writes a GDI+ Metafile to disk as raw enhanced-metafile bytes.
''' </summary>
Public Class SaveMetaFile
    Public Declare Function DeleteEnhMetaFile Lib "gdi32" (ByVal hemf As Integer) As Integer
    Public Declare Function GetEnhMetaFileBits Lib "gdi32" (ByVal hemf As System.IntPtr, ByVal cbBuffer As Integer, ByVal lpbBuffer As Byte()) As Integer
    Public Sub SaveMetafile(ByVal metaimage As Metafile, ByVal path As String)
        Dim buffer(10000) As Byte
        Dim hEmf As System.IntPtr = metaimage.GetHenhmetafile()
        ' A call with a null buffer returns the number of bytes needed; the second call fills the
        ' buffer.
        Dim bufferSize As Integer = GetEnhMetaFileBits(hEmf, 0, Nothing)
        ' ReDim with bufferSize makes bufferSize + 1 bytes; only bufferSize of them are written.
        ReDim buffer(bufferSize)

        ' A result of zero or less means failure. The handle is released before throwing.
        If GetEnhMetaFileBits(hEmf, bufferSize, buffer) <= 0 Then
            DeleteEnhMetaFile(hEmf.ToInt32)
            Throw New SystemException("DoTheTrick.GetEnhMetaFileBits")
        End If
        DeleteEnhMetaFile(hEmf.ToInt32)
        ' Deleting first is needed because FileMode.CreateNew throws when the file exists.
        If File.Exists(path) Then
            File.Delete(path)
        End If
        Using fstream As New FileStream(path, FileMode.CreateNew, FileAccess.ReadWrite)
            fstream.Write(buffer, 0, bufferSize)
        End Using
    End Sub
End Class
''' <summary>
''' Hex strings of the stock-object indices with their high bit set, as they appear in selection
''' records. SelectObject compares them against Hex() of the record value.
''' </summary>
Public Structure StockObjects

    Dim i As Integer
    Public Shared WHITE_BRUSH As String = "80000000"
    Public Shared LTGRAY_BRUSH As String = "80000001"
    Public Shared GRAY_BRUSH As String = "80000002"
    Public Shared DKGRAY_BRUSH As String = "80000003"
    Public Shared BLACK_BRUSH As String = "80000004"
    Public Shared NULL_BRUSH As String = "80000005"
    Public Shared WHITE_PEN As String = "80000006"
    Public Shared BLACK_PEN As String = "80000007"
    Public Shared NULL_PEN As String = "80000008"
    Public Shared OEM_FIXED_FONT As String = "8000000A"
    Public Shared ANSI_FIXED_FONT As String = "8000000B"
    Public Shared ANSI_VAR_FONT As String = "8000000C"
    Public Shared SYSTEM_FONT As String = "8000000D"
    Public Shared DEVICE_DEFAULT_FONT As String = "8000000E"
    Public Shared DEFAULT_PALETTE As String = "8000000F"
    Public Shared SYSTEM_FIXED_FONT As String = "80000010"
    Public Shared DEFAULT_GUI_FONT As String = "80000011"
    Public Shared DC_BRUSH As String = "80000012"
    Public Shared DC_PEN As String = "80000013"

End Structure
