Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports Xunit

''' <summary>Makes a self-signed certificate for localhost with openssl and trusts it the way Mono trusts
''' certificates (cert-sync into the user store), in a folder of its own that the program gets as XDG_CONFIG_HOME.</summary>
Public Class TlsFixture
    Implements IDisposable

    ''' <summary>
    ''' The GUID in "N" format is 32 hex digits without hyphens, so each fixture gets a folder of
    ''' its own under the temp path.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "sendmail-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Certificate As X509Certificate2

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' The certificate is self-signed, for CN and subjectAltName localhost, so a client that
        ' checks the host name "localhost" accepts it. -nodes leaves the key unencrypted, and the
        ' certificate is valid for two days.
        Tool("openssl", "req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=localhost -addext subjectAltName=DNS:localhost -keyout key.pem -out cert.pem")
        ' The key and certificate are packed into cert.pfx with password "test", the one used on
        ' the load below. The SHA1/3DES protection is asked for explicitly instead of being left
        ' to openssl.
        Tool("openssl", "pkcs12 -export -in cert.pem -inkey key.pem -out cert.pfx -passout pass:test -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1")
        ' Because XDG_CONFIG_HOME points at Folder, cert-sync writes the user trust store inside
        ' the folder. The program runs later with the same XDG_CONFIG_HOME, so it trusts this
        ' certificate.
        Tool("cert-sync", "--user cert.pem")
        ' The certificate is loaded from the pfx together with its private key, which the test
        ' SMTP server needs to act as the TLS server.
        Certificate = New X509Certificate2(Path.Combine(Folder, "cert.pfx"), "test")
    End Sub

    Private Sub Tool(name As String, arguments As String)
        ' Tools run in Folder, so the relative file names key.pem, cert.pem and cert.pfx all land
        ' there.
        Dim info As New ProcessStartInfo(name, arguments) With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("XDG_CONFIG_HOME") = Folder
        Using p = Process.Start(info)
            ' Standard error is read asynchronously while standard output is drained, so neither
            ' pipe can fill up and stall the tool. The error text is then available for the
            ' exception.
            Dim err = p.StandardError.ReadToEndAsync()
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' A non-zero exit fails the fixture, and with it every test in the class, showing the
            ' tool's error output.
            If p.ExitCode <> 0 Then Throw New InvalidOperationException(name & " failed: " & err.Result)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes the keys, the pfx and the trust store written by cert-sync.
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>Runs SendMail.exe under Mono against the test SMTP server on 127.0.0.1 (ports 18025-18029).</summary>
Public Class SendMailTests
    Implements IClassFixture(Of TlsFixture)

    Private ReadOnly tls As TlsFixture
    ''' <summary>
    ''' This sender carries a display name. The server still sees only the bracketed address in MAIL
    ''' FROM.
    ''' </summary>
    Private ReadOnly sender As String = "Mittente Prova <mittente@example.it>"

    Public Sub New(tls As TlsFixture)
        Me.tls = tls
    End Sub

    ''' <summary>
    ''' Returns what xdotool prints. For "search" that is one window id per line, empty when nothing
    ''' matches.
    ''' </summary>
    Private Function Xdotool(arguments As String) As String
        Dim info As New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(info)
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>Runs the program and returns its console output. With pressBox, message boxes titled
    ''' "Errore" that appear while it runs are closed with Return.</summary>
    Private Function Run(args As String(), Optional pressBox As Boolean = False) As String
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SendMail.exe")
        ' Each argument is put in double quotes, with inner quotes escaped by a backslash, so a"b
        ' becomes "a\"b". Values with spaces such as "Oggetto semplice" stay one argument.
        Dim quoted = String.Join(" ", args.Select(Function(a) """" & a.Replace("""", "\""") & """"))
        ' Like the fixture tools, the program runs in the fixture folder with XDG_CONFIG_HOME set,
        ' so it finds the certificate trust store made there.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & quoted) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = tls.Folder}
        info.EnvironmentVariables("XDG_CONFIG_HOME") = tls.Folder
        ' Ids of windows whose title is exactly "Errore", anchored at both ends.
        Dim boxes = Function() Xdotool("search --name ^Errore$").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Boxes already open before the run are recorded so that only boxes appearing during this
        ' run get Return.
        Dim before = If(pressBox, boxes(), {})
        Dim started = DateTime.Now
        Using p = Process.Start(info)
            ' Output is collected in the background so the polling loop below can run while the
            ' program writes.
            Dim output = p.StandardOutput.ReadToEndAsync()
            ' The process is polled every 500 ms. After 30 s in all it is killed and the test
            ' fails with a timeout instead of hanging.
            Do Until p.WaitForExit(500)
                ' The colon joins two statements under the If, so Kill and Throw run only when the
                ' time limit has passed.
                If DateTime.Now - started > TimeSpan.FromSeconds(30) Then p.Kill() : Throw New TimeoutException("SendMail did not end")
                If pressBox Then
                    For Each w In boxes().Except(before)
                        Xdotool("key --window " & w & " Return")
                    Next
                End If
            Loop
            Return output.Result
        End Using
    End Function

    Private Function TempFile(name As String, text As String) As String
        Dim file = Path.Combine(tls.Folder, name)
        System.IO.File.WriteAllText(file, text)
        Return file
    End Function

    Private Sub AssertAsksReceipt(mail As SmtpTestServer.Received)
        ' The option writes "Disposition-notification-to", so the header name is compared without
        ' case. The program must also add Return-Receipt-To with the same address.
        Assert.Contains("Disposition-Notification-To: ricevute@example.it", mail.Data, StringComparison.OrdinalIgnoreCase)
        Assert.Contains("Return-Receipt-To: ricevute@example.it", mail.Data, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub PlainSendReachesTwoRecipientsWithAttachment()
        Dim attachment = TempFile("fattura.xml", "<Fattura>123</Fattura>")
        Using server As New SmtpTestServer(18025)
            ' Recipients are separated by ";", and the server must get two RCPT commands from this
            ' one -t value.
            Run({"-f", "mittente@example.it", "-t", "uno@example.it;due@example.it", "-s", "localhost:18025", "-u", "Oggetto semplice", "-m", "Testo del messaggio", "-a", attachment})
            Dim mail = Assert.Single(server.Messages)
            ' From is the MAIL FROM argument as the server trims it, angle brackets included.
            Assert.Equal("<mittente@example.it>", mail.From)
            Assert.Equal({"<uno@example.it>", "<due@example.it>"}, mail.Recipients)
            Assert.False(mail.Tls)
            Assert.Contains("Subject: Oggetto semplice", mail.Data)
            Assert.Contains("fattura.xml", mail.Data)
            ' The attachment is checked as base64 of its UTF-8 bytes. CRLFs are removed first
            ' because MIME may wrap base64 over several lines.
            Assert.Contains(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("<Fattura>123</Fattura>")), mail.Data.Replace(vbCrLf, ""))
        End Using
    End Sub

    <Fact>
    Public Sub Ssl2SendsOverStartTlsWithCredentials()
        ' This server has a certificate but no TLS from the start, so it offers STARTTLS in its
        ' EHLO reply; -ssl2 has to use it.
        Using server As New SmtpTestServer(18026, tls.Certificate)
            Run({"-f", sender, "-t", "dest@example.it", "-s", "localhost:18026", "-u", "Con STARTTLS", "-m", "x", "-ssl2", "-o", "username=utente", "password=segreta"})
            Dim mail = Assert.Single(server.Messages)
            Assert.True(mail.Tls)
            Assert.Equal("utente", mail.User)
            Assert.Equal("segreta", mail.Password)
        End Using
    End Sub

    <Fact>
    Public Sub Ssl1SendsThroughCdoWithTlsFromTheStart()
        Dim attachment = TempFile("allegato.txt", "contenuto allegato")
        ' With tlsFromStart the server does its TLS handshake before the greeting, so -ssl1 has to
        ' connect with TLS straight away.
        Using server As New SmtpTestServer(18027, tls.Certificate, tlsFromStart:=True)
            Run({"-f", sender, "-t", "uno@example.it;due@example.it", "-s", "localhost:18027", "-u", "Con SSL", "-m", "Testo CDO", "-a", attachment, "-ssl1",
                 "-o", "username=utente", "password=segreta", "message-header=Disposition-notification-to:ricevute@example.it"})
            Dim mail = Assert.Single(server.Messages)
            Assert.True(mail.Tls)
            Assert.Equal("utente", mail.User)
            Assert.Equal("segreta", mail.Password)
            Assert.Equal("<mittente@example.it>", mail.From)
            Assert.Equal({"<uno@example.it>", "<due@example.it>"}, mail.Recipients)
            Assert.Contains("Subject: Con SSL", mail.Data)
            Assert.Contains("Testo CDO", mail.Data)
            Assert.Contains("allegato.txt", mail.Data)
            AssertAsksReceipt(mail)
        End Using
    End Sub

    <Theory>
    <InlineData("<mittente@example.it>")>
    <InlineData("mittente@example.it")>
    Public Sub Ssl1TakesASenderWithoutDisplayName(mittente As String)
        Using server As New SmtpTestServer(18027, tls.Certificate, tlsFromStart:=True)
            ' Both spellings of the sender must yield the same MAIL FROM. pressBox closes any
            ' "Errore" box so the run can end, but exactly one message must still arrive.
            Run({"-f", mittente, "-t", "dest@example.it", "-s", "localhost:18027", "-u", "Senza nome", "-m", "x", "-ssl1"}, pressBox:=True)
            Assert.Equal("<mittente@example.it>", Assert.Single(server.Messages).From)
        End Using
    End Sub

    <Fact>
    Public Sub ReceiptOptionAsksForReadReceipt()
        Using server As New SmtpTestServer(18028)
            Run({"-f", sender, "-t", "dest@example.it", "-s", "localhost:18028", "-u", "Ricevuta", "-o", "message-header=Disposition-notification-to:ricevute@example.it"})
            Dim mail = Assert.Single(server.Messages)
            AssertAsksReceipt(mail)
        End Using
    End Sub

    <Fact>
    Public Sub VerboseLogTellsEachStepAndTheOutcome()
        Dim logFile = Path.Combine(tls.Folder, "verbose.log")
        Using server As New SmtpTestServer(18029)
            ' -l names the log file and -v asks for a line at each step.
            Run({"-f", sender, "-t", "dest@example.it", "-s", "localhost:18029", "-u", "Con log", "-l", logFile, "-v"})
            Assert.Single(server.Messages)
        End Using
        Dim lines = System.IO.File.ReadAllLines(logFile)
        ' Each line is compared from just past "] - ", whose length is 4. So "[x:y] - Invio email"
        ' is compared as "Invio email".
        Assert.Equal({"Impostazione dati messaggio", "Aggiunta allegati", "Invio email", "Messaggio (Con log) inviato correttamente all'indirizzo dest@example.it"},
                     lines.Select(Function(l) l.Substring(l.IndexOf("] - ") + 4)))
        ' The first line must start with a bracketed part that contains a colon, followed by " -
        ' ".
        Assert.Matches("^\[.+:.+\] - ", lines(0))
    End Sub

    <Fact>
    Public Sub RefusedSendShowsBoxAndLogsTheError()
        Dim logFile = Path.Combine(tls.Folder, "refused.log")
        ' With RefuseRecipients every RCPT gets 550, so no message is queued and the program
        ' reports an error.
        Using server As New SmtpTestServer(18025) With {.RefuseRecipients = True}
            Run({"-f", sender, "-t", "dest@example.it", "-s", "localhost:18025", "-u", "Rifiutata", "-l", logFile}, pressBox:=True)
            Assert.Empty(server.Messages)
        End Using
        ' The program writes these lines only once its message box is closed.
        Dim text = System.IO.File.ReadAllText(logFile)
        Assert.Contains("Errore durante l'invio dell'email all'indirizzo dest@example.it", text)
        ' The success line must be missing, so the program does not log success after a failed
        ' send.
        Assert.DoesNotContain("inviato correttamente", text)
    End Sub

    <Fact>
    Public Sub UnknownFlagStopsBeforeSendingOrLogging()
        Dim logFile = Path.Combine(tls.Folder, "unknown.log")
        Using server As New SmtpTestServer(18025)
            ' -x is not a known flag. Because the log file is never created, the check must come
            ' before any logging as well as before sending.
            Dim output = Run({"-f", sender, "-t", "dest@example.it", "-s", "localhost:18025", "-x", "-l", logFile})
            Assert.Contains("Il parametro -x non", output)
            Assert.Empty(server.Messages)
        End Using
        Assert.False(System.IO.File.Exists(logFile))
    End Sub

    <Fact>
    Public Sub MissingSenderValueStopsBeforeSending()
        Using server As New SmtpTestServer(18025)
            ' "-f" is followed straight by "-t", so the sender has no value.
            Dim output = Run({"-f", "-t", "dest@example.it", "-s", "localhost:18025"})
            Assert.Contains("Mittente non specificato", output)
            Assert.Empty(server.Messages)
        End Using
    End Sub
End Class
