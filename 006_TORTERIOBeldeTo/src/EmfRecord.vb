Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' One record of an enhanced metafile: Buffer holds the parameters after the 8-byte type/size
''' header, BufferAll the whole record.
''' </summary>
Public Class EmfRecord
    Public ReadOnly Property RecordType As EmfPlusRecordType
    Public ReadOnly Property Buffer As Byte()
    Public ReadOnly Property BufferAll As Byte()
    Public ReadOnly Property Index As Integer

    Public Sub New(ByVal type As Integer, ByVal buffer As Byte(), ByVal fullBuffer As Byte(), ByVal index As Integer)
        RecordType = CType(type, EmfPlusRecordType)
        Me.Buffer = buffer
        BufferAll = fullBuffer
        Me.Index = index
    End Sub

    Public Shared Function GetInt32(ByVal stream As Stream, ByVal offset As Integer) As Integer
        Dim b(3) As Byte
        stream.Position = offset
        If stream.Read(b, 0, 4) < 4 Then Return -1
        Return BitConverter.ToInt32(b, 0)
    End Function

    Public Shared Function GetInt16(ByVal data As Byte(), ByVal offset As Integer) As Short
        Return BitConverter.ToInt16(data, offset)
    End Function

    Public Shared Function GetUInt16(ByVal data As Byte(), ByVal offset As Integer) As UShort
        Return BitConverter.ToUInt16(data, offset)
    End Function

    Public Shared Function GetInt32(ByVal data As Byte(), ByVal offset As Integer) As Integer
        Return BitConverter.ToInt32(data, offset)
    End Function

    Public Shared Function GetUInt32(ByVal data As Byte(), ByVal offset As Integer) As UInteger
        Return BitConverter.ToUInt32(data, offset)
    End Function
End Class

''' <summary>
''' Logical font of an EMR_EXTCREATEFONTINDIRECTW record: ihFont, then LOGFONTW (height, width,
''' escapement, orientation, weight, italic, underline, strike-out, …, face name).
''' </summary>
Public Class EmfFont
    Public ReadOnly Property ihFont As Integer
    Public ReadOnly Property EMSize As Single
    ''' <summary>Orientation in degrees (LOGFONT stores tenths).</summary>
    Public ReadOnly Property Orientation As Single
    Public ReadOnly Property FaceName As String
    Public ReadOnly Property Style As FontStyle

    Public ReadOnly Property Size As Single
        Get
            Return EMSize
        End Get
    End Property

    Public Sub New(ByVal type As UInteger, ByVal buffer As Byte(), ByVal offset As Integer)
        ihFont = EmfRecord.GetInt32(buffer, offset)
        EMSize = System.Math.Abs(EmfRecord.GetInt32(buffer, offset + 4))
        Orientation = EmfRecord.GetInt32(buffer, offset + 16) / 10.0F
        Dim weight As Integer = EmfRecord.GetInt32(buffer, offset + 20)
        If weight >= 700 Then Style = Style Or FontStyle.Bold
        If buffer(offset + 24) <> 0 Then Style = Style Or FontStyle.Italic
        If buffer(offset + 25) <> 0 Then Style = Style Or FontStyle.Underline
        If buffer(offset + 26) <> 0 Then Style = Style Or FontStyle.Strikeout
        FaceName = System.Text.Encoding.Unicode.GetString(buffer, offset + 32, System.Math.Min(64, buffer.Length - offset - 32)).Split(ChrW(0))(0)
    End Sub

    Public Function GetFont(ByVal emSize As Single) As Font
        Return New Font(If(FaceName = "", "Arial", FaceName), System.Math.Max(emSize, 1.0F), Style, GraphicsUnit.Pixel)
    End Function
End Class
