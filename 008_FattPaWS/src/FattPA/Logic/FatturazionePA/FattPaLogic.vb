' Sends invoice files to a web service, keeps a local log of each send, and reports each invoice's
' status for the user. Every service call opens an OperationContextScope on the shared client
' channel and attaches HTTP headers taken from GlobalFattPA.IniFile, so that settings object must
' be loaded first; StartupHelper, Startup and CreateUser load it. Each upload that gets a response
' appends a block to a log file for that invoice under PathFatture\LogDir. StatoFattura and
' NomeFileAruba read that log back to get the return code and the file name the service assigned.
' The list of sent invoices is cached in responseList, filled when first needed and reloaded after
' each successful upload.
Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Windows.Forms

Imports System.Xml
Imports System.Reflection

Imports FattPA.Frame.Common
Imports FattPA.Frame.Common.GlobalFattPA
Imports FattPA.Frame.Domain

Namespace FattPA.Logic.FatturazionePA

Public Class FattPaLogic
    ''' <summary>
    ''' Shared client for all calls; each call wraps its InnerChannel in a scope, and
    ''' SetSendTimeoutConfig aborts it and builds a new one.
    ''' </summary>
    Private mySvc As FattPaWS.UploadServiceClient

    'Restituisce la risposta della lista centralizzata delle fatture inviate
    Private responseList As FattPaWS.returnFatturaPaSummary


    Public Sub New()
        mySvc = New FattPaWS.UploadServiceClient()
    End Sub

    'Metodo per l'invio
    Public Function UploadFattura(fattura As FatturaXml) As FattPaWS.returnUploadValues

        Dim response As New FattPaWS.returnUploadValues

        ' Only invoices whose seller VAT number equals the configured one are sent; any other gets
        ' a KO response built locally, with no service call.
        If fattura.PivaCedentePrestatore = IniFile.Piva Then

            Dim fatturaArr As Byte() = IO.File.ReadAllBytes(fattura.FilePath)


            ' The scope limits the headers set below to the one service call made inside it;
            ' without it OperationContext.Current would have no outgoing properties to fill.
            Using scope As OperationContextScope = New OperationContextScope(mySvc.InnerChannel)

                Dim httpRequestProperty As New HttpRequestMessageProperty()
                ' Credentials travel as raw header values: the Authorization header carries the
                ' user name and the Expect header carries the password.
                httpRequestProperty.Headers.Add(HttpRequestHeader.Authorization, IniFile.Username)
                httpRequestProperty.Headers.Add(HttpRequestHeader.Expect, IniFile.Password)

                OperationContext.Current.OutgoingMessageProperties(HttpRequestMessageProperty.Name) = httpRequestProperty

                Try
                    response = mySvc.UploadFatturaPa(fatturaArr, IniFile.Credenziale, IniFile.Dominio, IniFile.Email)


                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Errore")
                    response.returnCode = RETURN_CODE_KO
                    response.description = ex.Message

                End Try

            End Using


        Else
            response = New FattPaWS.returnUploadValues With {.description = "La partita iva del cedente/prestatore è diversa dalla vostra partita iva", _
                                                         .returnCode = RETURN_CODE_KO, _
                                                         .returnValue = "", _
                                                         .uploadFilename = ""}
        End If

        ' Runs for both branches, so a local VAT rejection is logged as a KO too and StatoFattura
        ' will later report it as a send error.
        SaveLogUpload(fattura, response)

        ' After an accepted upload the cached list is reloaded so the new file can be found; a
        ' failed reload is only shown and does not change the returned response.
        If response.returnCode = RETURN_CODE_OK Then
            Try
                UpdateListaFatureInviate()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Errore")
            End Try
        End If


        Return response
    End Function

    ''' <summary>
    ''' Sends a signed invoice with no VAT check. An exception from the service is not caught here,
    ''' so it reaches the caller and no log is written for that attempt.
    ''' </summary>
    Public Function UploadFatturaSigned(fattura As FatturaXml) As FattPaWS.returnUploadValues

        Dim response As FattPaWS.returnUploadValues

        Dim fatturaArr As Byte() = IO.File.ReadAllBytes(fattura.FilePath)

        Using scope As OperationContextScope = New OperationContextScope(mySvc.InnerChannel)
            Dim httpRequestProperty As New HttpRequestMessageProperty()
            httpRequestProperty.Headers.Add(HttpRequestHeader.Authorization, IniFile.Username)
            httpRequestProperty.Headers.Add(HttpRequestHeader.Expect, IniFile.Password)

            OperationContext.Current.OutgoingMessageProperties(HttpRequestMessageProperty.Name) = httpRequestProperty

            response = mySvc.UploadFatturaPaSigned(fatturaArr, IniFile.Email)

        End Using

        SaveLogUpload(fattura, response)

        If response.returnCode = RETURN_CODE_OK Then
            Try
                UpdateListaFatureInviate()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Errore")
            End Try
        End If
        Return response

    End Function

    ''' <summary>
    ''' Appends one block per send to "&lt;PathFatture&gt;\&lt;LogDir&gt;\&lt;FileName&gt;.log",
    ''' creating the folder if needed. StatoFattura and NomeFileAruba search this log for the
    ''' "Return Code: " and "Nome file fattureonline: " prefixes, so changing those labels breaks
    ''' both readers.
    ''' </summary>
    Private Sub SaveLogUpload(ByVal fatt As FatturaXml, ByVal ret As FattPaWS.returnUploadValues)
        Dim path As String = GlobalFattPA.IniFile.PathFatture

        path = path & "\" & LogDir

        IO.Directory.CreateDirectory(path)

        path = path & "\" & fatt.FileName & ".log"

        ' True opens the file in append mode, so earlier sends stay in the log and readers take
        ' the last block.
        Dim w As New StreamWriter(path, True)

        w.WriteLine()
        w.WriteLine("Log invio del " & Now.ToString & " per la fattura ")
        w.WriteLine("Return Code: " & ret.returnCode)
        w.WriteLine("Descrizione: " & ret.description)
        w.WriteLine("Nome file restituito: " & fatt.FileName)
        w.WriteLine("Nome file fattureonline: " & ret.uploadFilename)
        w.WriteLine()
        w.Close()

    End Sub


    ''' <summary>
    ''' Metodo per gestione stato fattura
    ''' </summary>
    Public Function StatoFattura(ByVal fatt As FatturaXml) As String
        ' With no log the invoice counts as not sent. If the last logged code is not OK, it counts
        ' as a send error. Otherwise the status comes from the service list, and an upload that the
        ' list lacks is not matching.
        Dim ret As String

        ' Trovo la fattura inviata nella lista delle fatture nella cartella log
        Dim path As String = GlobalFattPA.IniFile.PathFatture & "\" & LogDir & "\" & fatt.FileName & ".log"

        ' The whole log is scanned and each match overwrites the previous value, so the values
        ' found come from the most recent send.
        If IO.File.Exists(path) Then

            Dim r As New StreamReader(path)

            Dim line As String = ""

            Dim returnCode As String = ""
            Dim uploadFilename As String = ""

            While Not r.EndOfStream

                line = r.ReadLine()

                If line.Contains("Return Code: ") Then
                    ' "Return Code: " is 13 characters long, so Substring(13) keeps what follows
                    ' it; the line "Return Code: OK" gives "OK", assuming the label starts the
                    ' line as SaveLogUpload writes it.
                    returnCode = line.Substring(13).Trim()
                End If

                If line.Contains("Nome file fattureonline:") Then
                    ' "Nome file fattureonline:" is 24 characters plus the following space, so
                    ' Substring(25) keeps the file name written after it.
                    uploadFilename = line.Substring(25).Trim()
                End If

            End While

            r.Close()

            If returnCode.Equals(RETURN_CODE_OK) Then

                Dim listaFile As New List(Of FattPaWS.fatturaPaSummary)

                Try
                    'Chiedo via ws lo stato della fattura inviata 
                    listaFile = ListaFattureInviate().fatturapalist.ToList
                Catch ex As Exception
                    Throw ex
                End Try

                Dim fileInviato As List(Of FattPaWS.fatturaPaSummary)

                Try
                    ' Matching is by the name the service returned at upload, not by the local
                    ' file name; if more than one entry matches, the first one's status is used.
                    fileInviato = listaFile.Where(Function(ff) ff.filename = uploadFilename).Select(Function(ff) ff).ToList
                Catch ex As Exception
                    Throw ex
                End Try

                If fileInviato.Count = 0 Then Return STATO_NonCorrispondente
                Dim stato As String = fileInviato(0).status
                Select Case stato
                    Case "inCarico"
                        ret = STATO_InCarico
                    Case "trasmessa"
                        ret = STATO_Trasmessa
                    Case "notifica"
                        ret = STATO_Notifica
                    Case "conservazione"
                        ret = STATO_Conservazione
                    ' Any status text outside the four known values is reported as "Sconosciuto"
                    ' rather than raising an error.
                    Case Else
                        ret = "Sconosciuto"
                End Select

            Else
                ret = STATO_ErroreInvio
            End If

        Else
            ret = STATO_DaInviare
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Returns the upload file name from the latest logged send, or an empty string when no log
    ''' exists for the invoice.
    ''' </summary>
    Public Function NomeFileAruba(ByVal fatt As FatturaXml) As String
        Dim ret As String = ""

        ' Trovo la fattura inviata nella lista delle fatture nella cartella log
        Dim path As String = GlobalFattPA.IniFile.PathFatture & "\" & LogDir & "\" & fatt.FileName & ".log"

        If IO.File.Exists(path) Then

            Dim r As New StreamReader(path)

            Dim line As String = ""
            Dim uploadFilename As String = ""

            While Not r.EndOfStream

                line = r.ReadLine()

                If line.Contains("Nome file fattureonline:") Then
                    uploadFilename = line.Substring(25).Trim()
                End If

            End While

            r.Close()

            ret = uploadFilename
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Lazy accessor: it calls the service only while the cached list is Nothing, so after one
    ''' successful load it keeps returning the same data.
    ''' </summary>
    Public Function ListaFattureInviate() As FattPaWS.returnFatturaPaSummary
        If responseList Is Nothing Then
            responseList = New FattPaWS.returnFatturaPaSummary
        End If
        If responseList.fatturapalist Is Nothing Then
            Try
                LoadListaFattureInviate()
            Catch ex As Exception
                Throw ex
            End Try
        End If

        Return responseList
    End Function


    ''' <summary>
    ''' Loads the list unconditionally and throws when the service answers with a code other than
    ''' OK.
    ''' </summary>
    Public Sub LoadListaFattureInviate()
        Using scope As OperationContextScope = _
            New OperationContextScope(mySvc.InnerChannel)

            Dim httpRequestProperty As New HttpRequestMessageProperty()
            httpRequestProperty.Headers.Add(HttpRequestHeader.Authorization, _
                     IniFile.Username)
            httpRequestProperty.Headers.Add(HttpRequestHeader.Expect, _
                     IniFile.Password)

            OperationContext.Current.OutgoingMessageProperties _
                  (HttpRequestMessageProperty.Name) = httpRequestProperty

            ' responseList is replaced before the return code is checked. After a KO the
            ' failed response stays cached. If its list is Nothing, the next ListaFattureInviate
            ' call asks the service again.
            responseList = mySvc.ListFatturaPA()
        End Using


        If responseList.returnCode <> RETURN_CODE_OK Then
            Throw New Exception("Errore stato fattura. " & _
                  "Codice: " & responseList.returnCode & _
                  " Esito: " & responseList.description)
        End If


    End Sub

    ''' <summary>
    ''' Forces a reload of the cached list; its steps are the same as LoadListaFattureInviate.
    ''' </summary>
    Public Sub UpdateListaFatureInviate()
        Using scope As OperationContextScope = _
            New OperationContextScope(mySvc.InnerChannel)

            Dim httpRequestProperty As New HttpRequestMessageProperty()
            httpRequestProperty.Headers.Add(HttpRequestHeader.Authorization, _
                     IniFile.Username)
            httpRequestProperty.Headers.Add(HttpRequestHeader.Expect, _
                     IniFile.Password)

            OperationContext.Current.OutgoingMessageProperties _
                  (HttpRequestMessageProperty.Name) = httpRequestProperty

            responseList = mySvc.ListFatturaPA()
        End Using


        If responseList.returnCode <> RETURN_CODE_OK Then
            Throw New Exception("Errore stato fattura. " & _
                  "Codice: " & responseList.returnCode & _
                  " Esito: " & responseList.description)
        End If


    End Sub


    ''' <summary>
    ''' Metodo per lo startup con percorso iniziale
    ''' </summary>
    Public Shared Function StartupHelper(ByVal myArgs As List(Of String), ByVal inipath As String) As String
        ' The settings are loaded from the given path first, so GlobalFattPA.IniFile is set even
        ' when no arguments follow.
        GlobalFattPA.IniPath = inipath

        GlobalFattPA.IniFile = LoadIni(GlobalFattPA.IniPath)

        Dim retPath As String = GlobalFattPA.IniPath

        Dim pathFatture As String = Nothing


        ' Arguments are read as key/value pairs. Each pass takes the first two items and removes
        ' them by value; with an odd count myArgs(1) throws and the error about incorrect
        ' parameters is raised.
        While myArgs.Count > 0

            ' Carico il percorso cartella

            Dim key As String
            Dim value As String
            Try
                key = myArgs(0)
                value = myArgs(1)
                myArgs.Remove(key)
                myArgs.Remove(value)

            Catch ex As Exception
                GlobalFattPA.WriteLog("Parametri di inizializzazione non corretti")
                Throw New Exception("Parametri di inizializzazione non corretti")
            End Try

            ' Keys are trimmed and lowercased before comparison. The config key must name an
            ' existing file and the path key an existing folder; any other key stops startup with
            ' an exception.
            If key.Trim().ToLower() = CMD_LINE_PARAMS_CONFIG Then
                If IO.File.Exists(value) Then
                    retPath = value
                Else
                    GlobalFattPA.WriteLog("Il file " + value + " non è stato trovato")
                    Throw New Exception("Il file " + value + " non è stato trovato")
                End If
            ElseIf key.Trim().ToLower() = CMD_LINE_PARAMS_PATH Then
                If IO.Directory.Exists(value) Then
                    pathFatture = value
                Else
                    GlobalFattPA.WriteLog("Il percorso " + value + " non è stato trovato")
                    Throw New Exception("Il percorso " + value + " non è stato trovato")
                End If
            Else
                GlobalFattPA.WriteLog("Parametro di inizializzazione '" + key + " non è stato trovato")
                Throw New Exception("Parametro di inizializzazione '" + key + " non è stato trovato")
            End If

        End While

        GlobalFattPA.IniPath = retPath


        'Forza il percorso fatture se specificato nei parametri
        GlobalFattPA.IniFile = LoadIni(GlobalFattPA.IniPath)
        If pathFatture IsNot Nothing Then GlobalFattPA.IniFile.PathFatture = pathFatture
        SaveIni(GlobalFattPA.IniFile)

        Return retPath

    End Function

    ''' <summary>
    ''' Asks for an .ini file through a dialog when the file at GlobalFattPA.IniPath does not exist;
    ''' cancelling throws, because the rest of the class needs loaded settings.
    ''' </summary>
    Private Shared Sub Startup()

        Dim inifile As String = GlobalFattPA.IniPath

        'Tenta caricamento percorso predefinito
        If Not IO.File.Exists(inifile) Then

            MsgBox("File di configurazione predefinito non trovato: " & vbCrLf & "Selezionare un file .ini", MsgBoxStyle.Exclamation, "Selezione file di configurazione")


            Dim fileDialog As New OpenFileDialog

            fileDialog.CheckFileExists = True
            fileDialog.CheckPathExists = True

            fileDialog.Filter = "File di configurazione (*.ini) | *.ini"
            fileDialog.Title = "Selezione file di configurazione"
            fileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyComputer)

            If fileDialog.ShowDialog() = DialogResult.OK Then

                inifile = fileDialog.FileName
                GlobalFattPA.IniPath = fileDialog.FileName
            Else
                GlobalFattPA.WriteLog("Percorso del file di configurazione obbligatorio.")
                Throw New Exception("Percorso del file di configurazione obbligatorio.")
            End If
        End If

        'Carica IniFile:
        Try
            GlobalFattPA.IniFile = LoadIni(inifile)

        Catch ex As Exception
            Throw ex
        End Try


    End Sub

    ''' <summary>
    ''' The timeout is stored as a TimeSpan string; for example "00:01:30" parses to 90 seconds.
    ''' DEFAULT_SEND_TIMEOUT is used when the attribute is missing.
    ''' </summary>
    Public Function GetSendTimeoutConfig() As Integer
        Dim configFileName As String = AppPath.Substring(6) & "\FattPAlogic.config"

        Dim doc As New XmlDocument()
        doc.Load(configFileName)

        Dim ns As XmlNamespaceManager = New XmlNamespaceManager(doc.NameTable)

        ' Takes the first "setting" element under the MySettings section; a missing section makes
        ' SelectSingleNode return Nothing and the next call throw.
        Dim setting As XmlElement = CType(doc.SelectSingleNode("configuration/applicationSettings/FattPA.Logic.My.MySettings", ns).SelectSingleNode("setting"), XmlElement)

        Dim ret As Integer = DEFAULT_SEND_TIMEOUT
        If setting.Attributes("timeoutSend") IsNot Nothing Then
            ret = TimeSpan.Parse(setting.GetAttribute("timeoutSend")).TotalSeconds
        End If
        Return ret

    End Function

    ''' <summary>
    ''' Writes the value in seconds back as a TimeSpan string; for example 90 becomes "00:01:30".
    ''' The file is located next to the executing assembly.
    ''' </summary>
    Public Sub SetSendTimeoutConfig(ByVal tout As Integer)


        Dim timeout As New TimeSpan(0, 0, tout)

        Dim configFileName As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\FattPAlogic.config"

        Dim doc As New XmlDocument()
        doc.Load(configFileName)

        Dim ns As XmlNamespaceManager = New XmlNamespaceManager(doc.NameTable)

        Dim setting As XmlElement = CType(doc.SelectSingleNode("configuration/applicationSettings/FattPA.Logic.My.MySettings", ns).SelectSingleNode("setting"), XmlElement)
        setting.SetAttribute("timeoutSend", timeout.ToString)

        doc.Save(configFileName)

        ' The current client is aborted and replaced, so any call in progress on the old channel
        ' fails and later calls use a new client.
        mySvc.Abort()
        mySvc = New FattPaWS.UploadServiceClient

    End Sub

    ''' <summary>
    ''' Lists only the direct subfolders of path, because GetDirectories without options does not
    ''' search deeper.
    ''' </summary>
    Public Function GetListOfFolders(ByVal path As String) As List(Of FolderWrapper)
        Dim ret As New List(Of FolderWrapper)

        ' Each subfolder is named by its last part. For example, "C:\Fatture" with subfolder
        ' "C:\Fatture\Mario" gives "Mario".
        For Each folder In IO.Directory.GetDirectories(path)
            ret.Add(New FolderWrapper(IO.Path.GetFileName(folder)))
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Creates a user folder with a subfolder named by today's date in dd_MM_yyyy form, copies the
    ''' default ini into it as Settings.INI, and points the invoice path at the date folder. Returns
    ''' False and changes nothing if the folder already exists.
    ''' </summary>
    Public Function CreateUser(ByVal basepath As String, ByVal name As String, ByRef inipath As String) As Boolean
        Dim ret As Boolean = False
        ' Adds a trailing backslash when missing; an empty basepath makes Substring(-1) throw.
        Dim slashPath As String = If(basepath.Substring(basepath.Length - 1) = "\", basepath, basepath & "\")
        Dim newUserPath As String = slashPath & name
        If Not IO.Directory.Exists(newUserPath) Then

            IO.Directory.CreateDirectory(newUserPath)

            Dim formattedDate = String.Format("{0:dd_MM_yyyy}", DateTime.Now)

            Dim newPath As String = newUserPath & "\" & formattedDate
            Dim newInipath As String = newUserPath & "\Settings.INI"
            IO.Directory.CreateDirectory(newPath)

            ' The source "FattPAlogic.ini" is a relative path, so it is resolved against the
            ' current working directory; True overwrites an existing Settings.INI.
            File.Copy("FattPAlogic.ini", newInipath, True)

            GlobalFattPA.IniPath = newInipath
            GlobalFattPA.IniFile = LoadIni(newInipath)
            GlobalFattPA.IniFile.PathFatture = newPath
            SaveIni(GlobalFattPA.IniFile)

            ' The ByRef argument passes the new ini path back to the caller, who also finds it in
            ' GlobalFattPA.IniPath.
            inipath = newInipath

            ret = True
        End If
        Return ret
    End Function


End Class
End Namespace
