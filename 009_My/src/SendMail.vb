' Sends one email from the command line. VerificaCommandLine parses the arguments into the shared
' fields of DatiMessaggio and into the module's flags. Main then sends through CDO when -ssl1 is
' given, and otherwise through System.Net.Mail.SmtpClient, with SSL enabled for -ssl2.
' DatiMessaggio is the only channel between parsing and sending, so VerificaCommandLine must run
' and succeed before any field is read. An optional LogFile, enabled by -l, appends timestamped
' lines, and -v adds step-by-step entries.
Imports System.Net.Mail
Imports System.IO
Imports System.Runtime.InteropServices
Imports ADODB
Imports System.Data.SqlClient
Imports System.Configuration
Imports CDO

''' <summary>
''' Holds the parsed message as process-wide shared state: every field starts empty and is filled
''' only by VerificaCommandLine. Mittente keeps the raw -f value, while IndMittente and DisMittente
''' hold the address and display name split from it for the CDO path.
''' </summary>
Public Class DatiMessaggio
    Public Shared Mittente As String = String.Empty
    Public Shared Destinatario As String = String.Empty
    Public Shared Oggetto As String = String.Empty
    Public Shared Testo As String = String.Empty
    Public Shared Server As String = String.Empty
    ''' <summary>
    ''' Kept as text; the SmtpClient path converts it to an integer when assigning client.Port, so a
    ''' non-numeric value fails there and is reported as a send error.
    ''' </summary>
    Public Shared Port As String = String.Empty
    Public Shared Username As String = String.Empty
    Public Shared Password As String = String.Empty
    ''' <summary>
    ''' Attachment paths in command-line order, one entry for each value that follows -a.
    ''' </summary>
    Public Shared Allegati As New ArrayList
    Public Shared IndMittente As String = String.Empty
    Public Shared DisMittente As String = String.Empty
    ''' <summary>
    ''' Becomes True only when a value after -o starts with
    ''' message-header=Disposition-notification-to:, and IndirizzoRicevuta then takes the rest of
    ''' that value.
    ''' </summary>
    Public Shared Ricevuta As Boolean = False
    Public Shared IndirizzoRicevuta As String = String.Empty
End Class

Module SendMail

    Private verbose As Boolean
    Private filelog As String
    Private log As Boolean
    ''' <summary>
    ''' 0 means SmtpClient without SSL, 1 means CDO with SSL, and 2 means SmtpClient with EnableSsl;
    ''' when both -ssl1 and -ssl2 appear, the last one wins.
    ''' </summary>
    Private ssltype As Integer = 0

    Sub Main()
        Dim messaggio As System.Net.Mail.MailMessage
        Dim client As System.Net.Mail.SmtpClient
        Dim indirizzi As String()
        Dim registro As LogFile = Nothing

        Try
            ' End stops the process at once, so no log is opened and nothing is sent when the
            ' arguments are rejected.
            If Not VerificaCommandLine() Then
                End
            End If

            ' registro stays Nothing without -l, and every later write is guarded by log, which
            ' keeps those calls from running on Nothing.
            If log Then
                registro = New LogFile(filelog)
            End If


            If ssltype = 1 Then
                Dim Message = New CDO.Message
                Dim Config = Message.Configuration
                Dim Fields = Config.Fields

                If log And verbose Then registro.Scrivi("Configurazione settaggi CDO...")

                Dim obj As Field
                ' Each configuration field is fetched by its CDO schema name and then assigned;
                ' the values take effect only after Fields.Update below.
                obj = Fields("http://schemas.microsoft.com/cdo/configuration/smtpserver")
                If log And verbose Then registro.Scrivi("Impostazione Server")
                obj.Value = DatiMessaggio.Server
                obj = Fields("http://schemas.microsoft.com/cdo/configuration/smtpserverport")
                If log And verbose Then registro.Scrivi("Impostazione Porta")
                obj.Value = DatiMessaggio.Port
                obj = Fields("http://schemas.microsoft.com/cdo/configuration/sendusing")
                ' Sends through a network SMTP server with basic authentication, using the
                ' credentials set next, even when they are empty.
                obj.Value = CdoSendUsing.cdoSendUsingPort
                obj = Fields("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate")
                obj.Value = CdoProtocolsAuthentication.cdoBasic
                obj = Fields("http://schemas.microsoft.com/cdo/configuration/sendusername")
                If log And verbose Then registro.Scrivi("Impostazione Username")
                obj.Value = DatiMessaggio.Username
                obj = Fields("http://schemas.microsoft.com/cdo/configuration/sendpassword")
                If log And verbose Then registro.Scrivi("Impostazione Password")
                obj.Value = DatiMessaggio.Password
                obj = Fields("http://schemas.microsoft.com/cdo/configuration/smtpusessl")
                If log And verbose Then registro.Scrivi("Impostazione SSL")
                ' On this path SSL is always on, whatever port was given.
                obj.Value = "true"

                If DatiMessaggio.Ricevuta Then
                    obj = Fields("urn:schemas:mailheader:disposition-notification-to")
                    If log And verbose Then registro.Scrivi("Impostazione Ricevuta ritorno")
                    obj.Value = DatiMessaggio.IndirizzoRicevuta
                    obj = Fields("urn:schemas:mailheader:return-receipt-to")
                    obj.Value = DatiMessaggio.IndirizzoRicevuta
                End If

                If log And verbose Then registro.Scrivi("Aggiornamento campi")
                Fields.Update()

                If log And verbose Then registro.Scrivi("Preparazione messaggio CDO...")
                ' From is rebuilt from the split parts; for a -f value without '<', DisMittente is
                ' empty and From is just the address in angle brackets.
                Message.From = DatiMessaggio.DisMittente + "<" + DatiMessaggio.IndMittente + ">"
                Message.To = DatiMessaggio.Destinatario
                Message.Subject = DatiMessaggio.Oggetto
                Message.TextBody = DatiMessaggio.Testo

                ' Fields now refers to the message's own fields, so the receipt headers below go
                ' onto the message itself and need a second Update.
                Fields = Message.Fields

                If DatiMessaggio.Ricevuta Then
                    If log And verbose Then registro.Scrivi("Impostazione Ricevuta ritorno")
                    obj = Fields("urn:schemas:mailheader:return-receipt-to")
                    obj.Value = DatiMessaggio.IndirizzoRicevuta
                    obj = Fields("urn:schemas:mailheader:disposition-notification-to")
                    obj.Value = DatiMessaggio.IndirizzoRicevuta
                    Fields.Update()
                End If


                If DatiMessaggio.Allegati.Count > 0 Then
                    If log And verbose Then registro.Scrivi("Aggiunta allegati")
                    For Each allegato In DatiMessaggio.Allegati
                        Message.AddAttachment("file://" & allegato, Nothing, Nothing)
                    Next
                End If

                If log And verbose Then registro.Scrivi("Connessione al server per l'invio")
                Try
                    ' A failure here is shown in a message box and logged, but it is not rethrown,
                    ' so Main ends normally through Finally.
                    Message.Send()
                    If log Then registro.Scrivi("Messaggio (" + DatiMessaggio.Oggetto + ") inviato correttamente all'indirizzo " + DatiMessaggio.Destinatario)
                Catch ex As Exception
                    MsgBox("Si è verificato un errore durante l'invio dell'email " + DatiMessaggio.Oggetto + " all'indirizzo " + DatiMessaggio.Destinatario, MsgBoxStyle.Critical, "Errore")
                    If log Then registro.Scrivi("Errore durante l'invio dell'email " + DatiMessaggio.Oggetto + " all'indirizzo " + DatiMessaggio.Destinatario)
                    If log Then registro.Scrivi(ex.Message)

                End Try

            Else

                Try

                    client = New System.Net.Mail.SmtpClient()
                    messaggio = New System.Net.Mail.MailMessage()

                    ' Credentials are attached only when a username was given; an empty password
                    ' is still passed along with a non-empty username.
                    If Not DatiMessaggio.Username = String.Empty Then
                        client.Credentials = New System.Net.NetworkCredential(DatiMessaggio.Username, DatiMessaggio.Password)
                    End If

                    If log And verbose Then registro.Scrivi("Impostazione dati messaggio")

                    client.Port = DatiMessaggio.Port
                    client.Host = DatiMessaggio.Server
                    ' Unlike the CDO path, this uses the raw -f value, leaving the display-name
                    ' parsing to MailAddress.
                    messaggio.From = New System.Net.Mail.MailAddress(DatiMessaggio.Mittente)
                    ' Several recipients come in one value separated by ';', so "a;b" adds two
                    ' entries, while Destinatario stays unsplit for the log text.
                    If DatiMessaggio.Destinatario.Contains(";") Then
                        indirizzi = DatiMessaggio.Destinatario.Split(";"c)
                        For Each indirizzo As String In indirizzi
                            messaggio.To.Add(indirizzo)
                        Next
                    Else
                        messaggio.To.Add(DatiMessaggio.Destinatario)
                    End If
                    messaggio.Subject = DatiMessaggio.Oggetto
                    messaggio.Body = DatiMessaggio.Testo
                    If DatiMessaggio.Ricevuta Then
                        messaggio.Headers.Add("Disposition-Notification-To", DatiMessaggio.IndirizzoRicevuta)
                        messaggio.Headers.Add("Return-Receipt-To", DatiMessaggio.IndirizzoRicevuta)
                    End If

                    If log And verbose Then registro.Scrivi("Aggiunta allegati")

                    For Each allegato In DatiMessaggio.Allegati
                        messaggio.Attachments.Add(New System.Net.Mail.Attachment(allegato))
                    Next

                    ' Only -ssl2 turns on SSL here; ssltype 0 sends in plain text.
                    If ssltype = 2 Then
                        client.EnableSsl = True
                        If log And verbose Then registro.Scrivi("Abilitazione SSL")
                    End If

                    If log And verbose Then registro.Scrivi("Invio email")
                    client.Send(messaggio)

                    If log Then registro.Scrivi("Messaggio (" + DatiMessaggio.Oggetto + ") inviato correttamente all'indirizzo " + DatiMessaggio.Destinatario)

                Catch ex As Exception
                    MsgBox("Si è verificato un errore durante l'invio dell'email " + DatiMessaggio.Oggetto + " all'indirizzo " + DatiMessaggio.Destinatario, MsgBoxStyle.Critical, "Errore")
                    If log Then registro.Scrivi("Errore durante l'invio dell'email all'indirizzo " + DatiMessaggio.Destinatario)
                    If log Then registro.Scrivi(ex.Message)
                End Try
            End If

        Catch ex As Exception
            ' This is reached only by errors outside the two inner send blocks, such as a failure
            ' while building the CDO configuration, and those errors go to the console instead of
            ' a message box.
            Console.WriteLine(ex.Message)
            If log AndAlso registro IsNot Nothing Then registro.Scrivi(ex.Message)
        Finally
            registro = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Makes two passes over the arguments. The first rejects unknown flags and checks that -f, -s
    ''' and -t are present. The second assigns each value to the field chosen by the flag before it,
    ''' and a final check confirms that the key fields are not empty.
    ''' </summary>
    Function VerificaCommandLine() As Boolean
        VerificaCommandLine = False

        Dim mittente As Boolean = False
        Dim destinatario As Boolean = False
        Dim oggetto As Boolean = False
        Dim server As Boolean = False
        Dim porta As Boolean = False
        Dim testo As Boolean = False
        Dim others As Boolean = False
        Dim username As Boolean
        Dim password As Boolean
        Dim ok As Boolean = False

        Try

            ' Arguments without a leading '-' are values and are skipped in this pass.
            For Each parametro In My.Application.CommandLineArgs

                If parametro.StartsWith("-") Then
                    Select Case parametro
                        Case "-f"
                            mittente = True
                        Case "-t"
                            destinatario = True
                        Case "-s"
                            server = True
                        Case "-u"
                            oggetto = True
                        Case "-m"
                            testo = True
                        Case "-o"
                            others = True
                        Case "-ssl1"
                            ssltype = 1
                        Case "-ssl2"
                            ssltype = 2
                        Case "-l"
                            log = True
                        Case "-v"
                            verbose = True
                        ' -a is accepted here without action, because its values are collected in
                        ' the second pass.
                        Case "-a"

                        Case Else
                            Console.WriteLine("Il parametro " & parametro & " non è corretto")
                            Return False
                    End Select
                End If
            Next

            ' Missing credentials after -o only produce a warning; parsing continues and sending
            ' is still attempted.
            If others Then
                For Each parametro In My.Application.CommandLineArgs
                    If parametro.StartsWith("username=") Then username = True
                    If parametro.StartsWith("password=") Then password = True
                Next
                If Not username Or Not password Then Console.WriteLine("Mancano i dati per l'autenticazione!")
            End If

            ' Only the flags are checked here, because a flag given with no value is caught by the
            ' final emptiness checks.
            If Not mittente Or Not server Or Not destinatario Then
                Console.WriteLine("Non sono stati impostati tutti i parametri fondamentali!")
                Return False
            End If

            ' tipo holds the category of the most recent flag that sets one, and every later
            ' non-flag argument goes to that category. For example, "-a x y -t z" adds x and y to
            ' Allegati and sets Destinatario to z. -v, -ssl1 and -ssl2 leave tipo unchanged, so a
            ' value after them still goes to the previous category.
            Dim tipo As String = String.Empty

            For Each parametro In My.Application.CommandLineArgs
                Select Case parametro
                    Case "-f"
                        tipo = "Mittente"
                    Case "-s"
                        tipo = "Server"
                    Case "-t"
                        tipo = "Destinatario"
                    Case "-u"
                        tipo = "Oggetto"
                    Case "-m"
                        tipo = "Testo"
                    Case "-o"
                        tipo = "Other"
                    Case "-ssl1"
                        ssltype = 1
                    Case "-ssl2"
                        ssltype = 2
                    Case "-l"
                        tipo = "Log"
                    Case "-v"
                    Case "-a"
                        tipo = "Allegati"
                    Case Else
                        Select Case tipo
                            Case "Mittente"
                                DatiMessaggio.Mittente = parametro
                                ' Without "<" the whole value is the address, with no display
                                ' name.
                                If Not parametro.IndexOf("<") = -1 Then
                                    If Not parametro.IndexOf("@", parametro.IndexOf("<")) = 0 Then
                                        ' With '<' at index 4 and the last '>' at index 8,
                                        ' Substring(5, 3) takes the three characters between them
                                        ' as the address, and the text before index 4, trimmed,
                                        ' becomes the display name.
                                        DatiMessaggio.IndMittente = parametro.Substring(parametro.IndexOf("<") + 1, (parametro.LastIndexOf(">") - parametro.IndexOf("<")) - 1)
                                        DatiMessaggio.DisMittente = parametro.Substring(0, parametro.IndexOf("<")).Trim()
                                    End If
                                Else
                                    DatiMessaggio.IndMittente = parametro
                                End If
                            Case "Destinatario"
                                ' Each value after -t replaces the previous one, so the last one
                                ' wins; several recipients must share one value, separated by ';'.
                                DatiMessaggio.Destinatario = parametro
                            Case "Server"
                                ' "host:587" gives Server "host" and Port "587", and with no colon
                                ' the port defaults to 25. "host:" leaves Port empty, which the
                                ' final check rejects.
                                If parametro.Contains(":") Then
                                    DatiMessaggio.Server = parametro.Substring(0, parametro.IndexOf(":"))
                                    DatiMessaggio.Port = parametro.Substring(parametro.IndexOf(":") + 1)
                                Else
                                    DatiMessaggio.Server = parametro
                                    DatiMessaggio.Port = 25
                                End If
                            Case "Oggetto"
                                DatiMessaggio.Oggetto = parametro
                            Case "Testo"
                                DatiMessaggio.Testo = parametro
                            Case "Other"
                                ' Replace removes the prefix wherever it occurs in the value, not
                                ' just at the start; values matching none of the three prefixes
                                ' are ignored.
                                If parametro.StartsWith("username=") Then
                                    DatiMessaggio.Username = parametro.Replace("username=", "")
                                ElseIf parametro.StartsWith("password=") Then
                                    DatiMessaggio.Password = parametro.Replace("password=", "")
                                ElseIf parametro.StartsWith("message-header=Disposition-notification-to:") Then
                                    DatiMessaggio.Ricevuta = True
                                    DatiMessaggio.IndirizzoRicevuta = parametro.Replace("message-header=Disposition-notification-to:", "")
                                End If
                            Case "Log"
                                ' The last value after -l becomes the log path; -l with no value
                                ' leaves filelog empty, and the log writes then fail silently.
                                filelog = parametro
                            Case "Allegati"
                                DatiMessaggio.Allegati.Add(parametro)
                        End Select
                End Select
            Next

            ' The checks run in order, and only the first missing field is reported before
            ' returning False.
            If DatiMessaggio.Mittente = String.Empty Then
                Console.WriteLine("Mittente non specificato")
                Return False
            ElseIf DatiMessaggio.Destinatario = String.Empty Then
                Console.WriteLine("Destinatario non specificato")
                Return False
            ElseIf DatiMessaggio.Server = String.Empty Then
                Console.WriteLine("Server non specificato")
                Return False
            ElseIf DatiMessaggio.Port = String.Empty Then
                Console.WriteLine("Porta non specificata")
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ' Any exception while parsing makes the whole command line count as invalid.
            Console.WriteLine("Errore nell'elaborazione della riga di comando: " & ex.Message)
            Return False
        End Try

    End Function

End Module

''' <summary>
''' Writes log lines by reopening the file on each call, so nothing is held open between writes.
''' </summary>
Public Class LogFile

    Private _nomefile As String

    ''' <summary>
    ''' Only stores the path; no file is created or checked until the first Scrivi.
    ''' </summary>
    Public Sub New(ByVal nomefile As String)
        Try

            _nomefile = nomefile
        Catch ex As Exception
            Console.WriteLine("Errore nella creazione file di log")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the file in append mode, creating it if it is missing, and writes one line; Using
    ''' closes it before returning. Any error returns False instead of throwing, and Main ignores
    ''' the result, so logging failures never stop a send.
    ''' </summary>
    Public Function Scrivi(ByVal testo As String) As Boolean
        Scrivi = False
        Try

            Using SW As StreamWriter = New StreamWriter(_nomefile, True)
                ' Each line reads "[date:time] - text", where the first part comes from
                ' DateTime.Today.Date and the second from DateTime.Now.
                SW.WriteLine(String.Format("[{0}:{1}] - {2}", DateTime.Today.Date, DateTime.Now.ToLocalTime(), testo))
            End Using
            Scrivi = True
        Catch ex As Exception
            Scrivi = False
        End Try
    End Function

End Class
