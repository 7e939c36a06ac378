Imports System.Text

Namespace NET.POP3
    ''' <summary>
    ''' A mail for SMTPClient.SendMail. Addresses are ";"-separated. EncodeMail builds SourceCode:
    ''' the headers and the UTF-8 body in Base64, so the text SMTPClient sends stays ASCII.
    ''' </summary>
    Public Class EMail
        Public Property [To] As String = ""
        Public Property From As String = ""
        Public Property Cc As String = ""
        Public Property Bcc As String = ""
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Private m_SourceCode As String = ""
        Private m_CustomHeaders As New List(Of KeyValuePair(Of String, String))

        Public ReadOnly Property SourceCode As String
            Get
                Return m_SourceCode
            End Get
        End Property

        Public Sub AddCustomHeaderField(ByVal name As String, ByVal value As String)
            m_CustomHeaders.Add(New KeyValuePair(Of String, String)(name, value))
        End Sub

        Public Sub EncodeMail()
            Dim sb As New StringBuilder()
            sb.Append("From: ").Append(From).Append(vbCrLf)
            sb.Append("To: ").Append([To].Replace(";", ", ")).Append(vbCrLf)
            If Cc <> "" Then sb.Append("Cc: ").Append(Cc.Replace(";", ", ")).Append(vbCrLf)
            sb.Append("Subject: ").Append(EncodeHeader(Subject)).Append(vbCrLf)
            sb.Append("Date: ").Append(DateTime.Now.ToString("ddd, dd MMM yyyy HH:mm:ss ", Globalization.CultureInfo.InvariantCulture)).Append(DateTime.Now.ToString("zzz").Replace(":", "")).Append(vbCrLf)
            sb.Append("MIME-Version: 1.0").Append(vbCrLf)
            sb.Append("Content-Type: text/plain; charset=utf-8").Append(vbCrLf)
            sb.Append("Content-Transfer-Encoding: base64").Append(vbCrLf)
            For Each header In m_CustomHeaders
                sb.Append(header.Key).Append(": ").Append(EncodeHeader(header.Value)).Append(vbCrLf)
            Next
            sb.Append(vbCrLf)
            Dim encoded As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(If(Me.Body, "")))
            For i As Integer = 0 To encoded.Length - 1 Step 76
                sb.Append(encoded.Substring(i, Math.Min(76, encoded.Length - i))).Append(vbCrLf)
            Next
            m_SourceCode = sb.ToString().TrimEnd(ControlChars.Cr, ControlChars.Lf)
        End Sub

        Private Shared Function EncodeHeader(ByVal value As String) As String
            If value Is Nothing Then Return ""
            If value.All(Function(c) AscW(c) >= 32 AndAlso AscW(c) < 127) Then Return value
            Return "=?utf-8?B?" & Convert.ToBase64String(Encoding.UTF8.GetBytes(value)) & "?="
        End Function
    End Class
End Namespace
