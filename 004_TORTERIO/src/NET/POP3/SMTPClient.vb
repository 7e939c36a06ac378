Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Data

Namespace NET.POP3
    Public Class SMTPClient
        ''' <summary>
        ''' One TCP socket is shared by every command; Connect closes and replaces it, because a
        ''' closed Socket cannot be reconnected.
        ''' </summary>
        Protected sockSMTP As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Protected m_Port As Short = 25
        ''' <summary>
        ''' Endpoint Connect dials. It is Nothing until a server address is set through the property
        ''' or the three-argument constructor, so Connect and RemoteServerAddress need one of those
        ''' first.
        ''' </summary>
        Protected m_Remote As IPEndPoint
        Protected m_User, m_Pass As String
        ''' <summary>
        ''' When True, SendCommand pauses one second between sending and reading, so that more of a
        ''' multi-part reply has arrived before its single Receive call.
        ''' </summary>
        Protected m_WaitBeforeReceive As Boolean
        Protected Const BufferLength As Short = 1024
        Protected Const ProductInformation As String = "QMailClient.SMTPClient Library 0.9.3"

        ''' <summary>
        ''' Resolves the host name through DNS and keeps only the first address returned, paired
        ''' with the port in m_Port at that moment.
        ''' </summary>
        Public Property RemoteServerAddress As String
            Get
                Return m_Remote.Address.ToString
            End Get
            Set(value As String)
                Try
                    m_Remote = New IPEndPoint(Dns.GetHostEntry(value).AddressList(0), m_Port)
                Catch ex As Exception
                    Throw New Exception("Invalid server address" + vbCrLf + ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Changing the port also updates an existing endpoint, so the address and the port can be
        ''' set in either order.
        ''' </summary>
        Public Property RemoteServerPort As Short
            Get
                Return m_Port
            End Get
            Set(value As Short)
                m_Port = value
                If m_Remote IsNot Nothing Then m_Remote.Port = m_Port
            End Set
        End Property

        Public Property UserName As String
            Get
                Return m_User
            End Get
            Set(value As String)
                m_User = value
            End Set
        End Property

        Public Property Password As String
            Get
                Return m_Pass
            End Get
            Set(value As String)
                m_Pass = value
            End Set
        End Property

        Public Property IncreaseNetworkCompatible As Boolean
            Get
                Return m_WaitBeforeReceive
            End Get
            Set(value As Boolean)
                m_WaitBeforeReceive = value
            End Set
        End Property

        ''' <summary>
        ''' Mirrors Socket.Connected, which reports the state as of the socket's last send or
        ''' receive rather than probing the server.
        ''' </summary>
        Public ReadOnly Property Statue As ConnectionState
            Get
                If sockSMTP.Connected Then
                    Return ConnectionState.Open
                Else
                    Return ConnectionState.Closed
                End If
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(UserName As String, Password As String)
            Me.m_User = UserName
            Me.m_Pass = Password
        End Sub

        ''' <summary>
        ''' The chosen port goes only into the endpoint; m_Port keeps its value, so RemoteServerPort
        ''' still reads 25 here.
        ''' </summary>
        Public Sub New(RemoteServer As String, UserName As String, Password As String, Optional RemoteServerPort As Short = 25)
            Try
                m_Remote = New IPEndPoint(Dns.GetHostEntry(RemoteServer).AddressList(0), RemoteServerPort)
            Catch ex As Exception
                Throw New Exception("Invalid server address" + vbCrLf + ex.Message)
            End Try
            Me.m_User = UserName
            Me.m_Pass = Password
        End Sub

        ''' <summary>
        ''' RSET tells the server to drop the current transaction; SendMail calls it before giving
        ''' up so that the connection can carry another message.
        ''' </summary>
        Public Sub Reset()
            SendCommand("RSET")
        End Sub

        ''' <summary>
        ''' Runs one SMTP transaction: MAIL FROM, one RCPT TO per address in To, Cc and Bcc, then
        ''' DATA and the encoded message. Returns 1 when the message is accepted and 0 when the
        ''' server rejects the body. A rejected sender, recipient or DATA command raises an
        ''' exception after a reset.
        ''' </summary>
        Public Function SendMail(MailToSend As EMail) As Short
            Dim index As Integer
            ' Addresses are separated by semicolons; "a@x; ;b@y" splits into three parts, and the
            ' blank middle part is skipped in the loop.
            Dim Repertoire() As String = MailToSend.To.Split(";")
            Dim answer() As Byte, messageText As String
            ' A CR or LF inside an address would end the command line early and let the remaining
            ' text reach the server as a further command, so such addresses are refused before
            ' anything is sent.
            If ContainsLineBreak(MailToSend.From) Then
                Throw New Exception("Invalid MailFrom address")
            End If
            answer = SendCommand("MAIL FROM:<" + MailToSend.From.Trim() + ">")
            If CorrectedResponse(answer) = False Then
                Me.Reset()
                Throw New Exception("Invalid MailFrom address")
            End If

            For index = 0 To Repertoire.Length - 1
                If Repertoire(index).Trim() = "" Then Continue For
                If ContainsLineBreak(Repertoire(index)) Then
                    Me.Reset()
                    Throw New Exception("Invalid MailTo address or MailTo address not allowed")
                End If
                answer = SendCommand("RCPT TO:<" + Repertoire(index).Trim() + ">")
                messageText = ""
                If CorrectedResponse(answer) = False Then
                    Me.Reset()
                    Throw New Exception("Invalid MailTo address or MailTo address not allowed")
                End If
            Next index

            If MailToSend.Cc <> "" Then
                Dim copies() As String = MailToSend.Cc.Split(";")
                For index = 0 To copies.Length - 1
                    If copies(index).Trim() = "" Then Continue For
                    If ContainsLineBreak(copies(index)) Then
                        Me.Reset()
                        Throw New Exception("Invalid MailCc address")
                    End If
                    answer = SendCommand("RCPT TO:<" + copies(index).Trim() + ">")
                    messageText = ""
                    If CorrectedResponse(answer) = False Then
                        Me.Reset()
                        Throw New Exception("Invalid MailCc address")
                    End If
                Next index
            End If

            If MailToSend.Bcc <> "" Then
                Dim bcopies() As String = MailToSend.Bcc.Split(";")
                For index = 0 To bcopies.Length - 1
                    If bcopies(index).Trim() = "" Then Continue For
                    If ContainsLineBreak(bcopies(index)) Then
                        Me.Reset()
                        Throw New Exception("Invalid MailBcc address")
                    End If
                    answer = SendCommand("RCPT TO:<" + bcopies(index).Trim() + ">")
                    messageText = ""
                    If CorrectedResponse(answer) = False Then
                        Me.Reset()
                        Throw New Exception("Invalid MailBcc address")
                    End If
                Next index
            End If

            answer = Me.SendCommand("DATA")
            messageText = ""
            If CorrectedResponse(answer) = True Then
                ' The header is added and the mail encoded only after the server accepts DATA, so
                ' SourceCode holds the final text.
                MailToSend.AddCustomHeaderField("SMTP-Client", ProductInformation)
                MailToSend.EncodeMail()
                ' SendCommand appends CRLF, so the text ends with CRLF "." CRLF, the SMTP
                ' end-of-data marker.
                answer = Me.SendCommand(MailToSend.SourceCode + vbCrLf + ".")
                messageText = ""
                If CorrectedResponse(answer) = True Then
                    Return 1
                Else
                    Me.Reset()
                    Return 0
                End If
            Else
                Me.Reset()
                Throw New Exception("Server refuse data")
            End If
        End Function

        ''' <summary>
        ''' The socket is closed only when the server acknowledges QUIT; on a negative reply it
        ''' stays open, and CloseForcedly can drop it.
        ''' </summary>
        Public Function Quit() As Boolean
            Dim answer() As Byte, messageText As String
            answer = Me.SendCommand("QUIT")
            messageText = ""
            If CorrectedResponse(answer) = True Then
                Me.sockSMTP.Close()
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' AUTH LOGIN exchange: the replies to EHLO and AUTH LOGIN go unchecked, then the user name
        ''' and the password are each sent Base64-encoded, for example "ab" as "YWI=". When the
        ''' socket is not connected, nothing is sent and the function returns False.
        ''' </summary>
        Public Function AuthLogin() As Boolean
            Dim answer() As Byte, messageText As String
            If sockSMTP.Connected Then
                Dim tmp() As Byte = SendCommand("EHLO " + RemoteServerAddress)
                tmp = SendCommand("AUTH LOGIN")
                answer = SendCommand(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Me.UserName)))
                messageText = ""
                If CorrectedResponse(answer) = True Then
                    answer = SendCommand(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Me.Password)))
                    messageText = ""
                    If CorrectedResponse(answer) = True Then
                        Return True
                    Else
                        Me.Reset()
                        Return False
                    End If
                Else
                    Me.Reset()
                    Return False
                End If
            End If
        End Function

        Public Function AuthLogin(UserName As String, Password As String) As Boolean
            Me.UserName = UserName
            Me.Password = Password
            Return Me.AuthLogin()
        End Function

        Public Sub CloseForcedly()
            Me.sockSMTP.Close()
        End Sub

        ''' <summary>
        ''' Nothing counts as free of line breaks here; the callers' own Trim calls on such a value
        ''' are not protected by this check.
        ''' </summary>
        Private Shared Function ContainsLineBreak(value As String) As Boolean
            Return value IsNot Nothing AndAlso value.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}) >= 0
        End Function

        ''' <summary>
        ''' The array bounds make this 1025 bytes, while Array.Clear below wipes the first 1024. The
        ''' array is reused by every command.
        ''' </summary>
        Private bufferReceive(BufferLength) As Byte
        Private bufferSend() As Byte
        ''' <summary>
        ''' Sends one CRLF-terminated ASCII line and does a single Receive. It returns the shared
        ''' buffer itself, so the next command overwrites a reply the caller still holds. Any socket
        ''' failure is rethrown with a fixed prefix.
        ''' </summary>
        Private Function SendCommand(Command As String) As Byte()
            Try
                bufferSend = Encoding.ASCII.GetBytes(Command + vbCrLf)
                Me.sockSMTP.Send(bufferSend)
                If Me.m_WaitBeforeReceive Then Thread.Sleep(1000)
                Array.Clear(bufferReceive, 0, BufferLength)
                Me.sockSMTP.Receive(bufferReceive)
                Return bufferReceive
            Catch ex As Exception
                Throw New Exception("Error In Sending Command To Server:" + vbCrLf + ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Looks only at the first character of the reply code. 1xx, 2xx and 3xx count as success
        ''' and 4xx or 5xx as failure. Any other first byte, such as the zero byte left when nothing
        ''' arrived, falls through to the default False.
        ''' </summary>
        Private Function CorrectedResponse(ReceivedBytes() As Byte, Optional ByRef Message As String = "") As Boolean
            Dim responseText As String = Encoding.ASCII.GetString(ReceivedBytes)
            Message = responseText
            Dim head As String = responseText.Substring(0, 1)

            If head = "1" OrElse head = "2" OrElse head = "3" Then
                Return True
            ElseIf head = "4" OrElse head = "5" Then
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns at once if the socket is already connected. Otherwise it opens a fresh socket,
        ''' reads the server greeting into the buffer without checking it, and sends HELO with the
        ''' resolved IP address, also without checking the reply. On failure the new socket is
        ''' closed before the exception is rethrown.
        ''' </summary>
        Public Function Connect() As Boolean
            Try
                If Me.sockSMTP.Connected Then Return True
                Me.sockSMTP.Close()
                Me.sockSMTP = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                Me.sockSMTP.Connect(Me.m_Remote)
                If Me.sockSMTP.Connected Then
                    Me.sockSMTP.Receive(bufferReceive)
                    SendCommand("HELO " + RemoteServerAddress)
                    Return True
                Else
                    Return False

                End If
            Catch ex As Exception
                Me.sockSMTP.Close()
                Throw New Exception("Failed to Connect Host:" + vbCrLf + ex.Message)
            End Try
        End Function
    End Class
End Namespace
