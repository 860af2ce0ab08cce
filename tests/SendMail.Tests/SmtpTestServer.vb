Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

''' <summary>A small SMTP server on 127.0.0.1 for the tests: plain, STARTTLS or TLS from the first byte,
''' AUTH LOGIN, and a mode that refuses every recipient. It keeps what it receives.</summary>
Public Class SmtpTestServer
    Implements IDisposable

    ''' <summary>
    ''' One message per DATA command. Tls, User and Password belong to the session and carry over to
    ''' later messages on the same connection.
    ''' </summary>
    Public Class Received
        Public From As String
        Public Recipients As New List(Of String)
        Public Data As String
        Public User As String
        Public Password As String
        Public Tls As Boolean
    End Class

    ''' <summary>
    ''' The server thread adds to this list under SyncLock Messages. The tests read it after Run has
    ''' returned.
    ''' </summary>
    Public ReadOnly Messages As New List(Of Received)
    ''' <summary>
    ''' RefuseRecipients is read at each RCPT, so setting it after construction, as a With
    ''' initializer does, still applies to the first client.
    ''' </summary>
    Public Property RefuseRecipients As Boolean
    Private ReadOnly listener As TcpListener
    Private ReadOnly certificate As X509Certificate2
    Private ReadOnly tlsFromStart As Boolean

    Public Sub New(port As Integer, Optional certificate As X509Certificate2 = Nothing, Optional tlsFromStart As Boolean = False)
        Me.certificate = certificate
        Me.tlsFromStart = tlsFromStart
        listener = New TcpListener(IPAddress.Loopback, port)
        ' ReuseAddress lets a new server bind a port that an earlier test's server has just
        ' closed. Ports 18025 and 18027 are used by several tests.
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        ' The thread is a background thread, so it never keeps the test process alive.
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Serve()
        Do
            Dim client As TcpClient
            Try
                ' listener.Stop in Dispose makes AcceptTcpClient throw, which ends the serve loop.
                client = listener.AcceptTcpClient()
            Catch ex As Exception
                Return ' stopped
            End Try
            Try
                ' A client that stays silent for 20 s makes ReadLine throw. The catch below drops
                ' that client and the server goes back to accepting.
                client.ReceiveTimeout = 20000
                Session(client.GetStream())
            Catch ex As Exception
                ' the client hung up or the handshake failed: wait for the next one
            Finally
                client.Close()
            End Try
        Loop
    End Sub

    Private Function Secure(stream As Stream) As Stream
        Dim ssl As New SslStream(stream)
        ' The handshake asks for no client certificate, allows TLS 1.0 to 1.2 and skips revocation
        ' checks.
        ssl.AuthenticateAsServer(certificate, False, SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12, False)
        Return ssl
    End Function

    Private Sub Session(stream As Stream)
        Dim got As New Received With {.Tls = tlsFromStart}
        If tlsFromStart Then stream = Secure(stream)
        Dim reader As New StreamReader(stream, Encoding.UTF8)
        Dim reply = Sub(text As String)
                        Dim bytes = Encoding.ASCII.GetBytes(text & vbCrLf)
                        stream.Write(bytes, 0, bytes.Length)
                        stream.Flush()
                    End Sub
        Dim ask = Function(text As String)
                      reply(text)
                      Return reader.ReadLine()
                  End Function
        Dim decode = Function(text As String) Encoding.UTF8.GetString(Convert.FromBase64String(text))
        reply("220 localhost test server")
        Do
            Dim line = reader.ReadLine()
            If line Is Nothing Then Return
            Dim parts = line.Split(" "c)
            Select Case parts(0).ToUpperInvariant()
                Case "EHLO"
                    ' STARTTLS is offered only when a certificate exists and the session is not
                    ' yet encrypted. A session that started with TLS never advertises it.
                    If certificate IsNot Nothing AndAlso Not got.Tls Then reply("250-STARTTLS")
                    reply("250-AUTH LOGIN")
                    reply("250 localhost")
                Case "STARTTLS"
                    reply("220 ready to start TLS")
                    stream = Secure(stream)
                    ' The old reader may hold buffered bytes from the plain stream, so a new
                    ' reader over the TLS stream is needed.
                    reader = New StreamReader(stream, Encoding.UTF8)
                    got.Tls = True
                Case "AUTH"
                    ' "AUTH LOGIN <base64>" carries the user in parts(2); otherwise the server
                    ' asks for it with a 334 challenge. The password always comes after a second
                    ' 334.
                    got.User = decode(If(parts.Length > 2, parts(2), ask("334 VXNlcm5hbWU6")))
                    got.Password = decode(ask("334 UGFzc3dvcmQ6"))
                    reply("235 2.7.0 Authentication successful")
                Case "MAIL"
                    got.From = line.Substring(line.IndexOf(":"c) + 1).Trim()
                    reply("250 OK")
                Case "RCPT"
                    If RefuseRecipients Then
                        reply("550 5.7.1 Recipient refused")
                    Else
                        got.Recipients.Add(line.Substring(line.IndexOf(":"c) + 1).Trim())
                        reply("250 OK")
                    End If
                Case "DATA"
                    Dim data As New StringBuilder
                    Dim text = ask("354 End data with <CR><LF>.<CR><LF>")
                    ' Reading stops at a lone "." or when the client hangs up. A line starting
                    ' ".." loses one dot, which undoes SMTP dot-stuffing.
                    While text IsNot Nothing AndAlso text <> "."
                        data.AppendLine(If(text.StartsWith(".."), text.Substring(1), text))
                        text = reader.ReadLine()
                    End While
                    got.Data = data.ToString()
                    SyncLock Messages
                        Messages.Add(got)
                    End SyncLock
                    ' The next message in the same session starts empty but keeps the TLS flag and
                    ' the credentials.
                    got = New Received With {.Tls = got.Tls, .User = got.User, .Password = got.Password}
                    reply("250 OK queued")
                Case "QUIT"
                    reply("221 bye")
                    Return
                Case Else
                    ' Other commands, such as HELO, RSET or NOOP, are simply acknowledged.
                    reply("250 OK")
            End Select
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
