' Stand-in for the CDO for Windows COM library: Message, Configuration and the enums SendMail uses.
' Message.Send hands the SMTP work to MailKit.
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit

Namespace CDO

    Public Enum CdoSendUsing
        cdoSendUsingPort = 2
    End Enum

    Public Enum CdoProtocolsAuthentication
        cdoBasic = 1
    End Enum

    Public Class Configuration
        Public ReadOnly Property Fields As New ADODB.Fields
    End Class

    Public Class Message
        Private Const Schema As String = "http://schemas.microsoft.com/cdo/configuration/"
        Private Const MailHeader As String = "urn:schemas:mailheader:"
        Private ReadOnly attachments As New List(Of String)

        Public ReadOnly Property Configuration As New Configuration
        Public ReadOnly Property Fields As New ADODB.Fields
        Public Property From As String
        Public Property [To] As String
        Public Property Subject As String
        Public Property TextBody As String

        ' Only file:// URLs are read; the user name and password are for web URLs.
        Public Sub AddAttachment(URL As String, Optional UserName As String = Nothing, Optional Password As String = Nothing)
            If Not URL.StartsWith("file://", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("Only file:// attachments: " & URL)
            attachments.Add(URL.Substring("file://".Length))
        End Sub

        Public Sub Send()
            Dim conf = Configuration.Fields.Saved()
            Dim value = Function(name As String) If(conf.ContainsKey(Schema & name), CStr(conf(Schema & name)), "")
            ' The real CDO also accepts cdoSendUsingPickup; this stub throws for it, and also when
            ' sendusing is unset.
            If value("sendusing") <> CStr(CdoSendUsing.cdoSendUsingPort) Then Throw New NotSupportedException("Only cdoSendUsingPort is supported")

            Dim body As New BodyBuilder With {.TextBody = TextBody}
            For Each path In attachments
                body.Attachments.Add(path)
            Next
            Dim mail As New MimeMessage With {.Subject = If(Subject, ""), .Body = body.ToMessageBody()}
            mail.From.Add(MailboxAddress.Parse(From))
            mail.To.AddRange(InternetAddressList.Parse(If([To], "").Replace(";", ",")))
            For Each header In Fields.Saved().Where(Function(p) p.Key.StartsWith(MailHeader, StringComparison.OrdinalIgnoreCase))
                mail.Headers.Add(header.Key.Substring(MailHeader.Length), CStr(header.Value))
            Next

            Using client As New SmtpClient()
                Dim port = If(value("smtpserverport") = "", 25, CInt(value("smtpserverport")))
                Dim ssl = value("smtpusessl") <> "" AndAlso CBool(value("smtpusessl"))
                client.Connect(value("smtpserver"), port, If(ssl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
                ' The real CDO also offers cdoNTLM; this stub ignores it and connects without
                ' authenticating.
                If value("smtpauthenticate") = CStr(CdoProtocolsAuthentication.cdoBasic) Then
                    client.Authenticate(New SaslMechanismLogin(value("sendusername"), value("sendpassword")))
                End If
                client.Send(mail)
                client.Disconnect(True)
            End Using
        End Sub
    End Class

End Namespace
