' Drives a remote data-load service from the console over JSON POST calls: it logs in, asks the
' server which FTP files to fetch, has the server copy each one, and for data loads has it update
' tables from the copied file before logging out. The first command-line argument picks one of
' three flows (data or stock files, images, or order processing), and an optional second argument
' "pause" waits for a key before exiting. The steps are chained through callbacks, but every call
' is synchronous, so one flow runs as a single nested call stack. Each step reuses the CSRF token
' and cookie container that login stores.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Module-level fields hold the run settings and the session state that every request shares.
''' </summary>
Module Module1

    ''' <summary>
    ''' Base address that every endpoint below is built on: the login and logout calls append
    ''' "api.php/", the others append "api.php/updateData".
    ''' </summary>
    Dim _wwwServer As String = "http://localhost:81/WellaTro/REST/"
    ''' <summary>
    ''' Credentials come from the application's appSettings; a missing key leaves the value Nothing,
    ''' which is serialized as null in the login body.
    ''' </summary>
    Dim _loginUser As String = ConfigurationManager.AppSettings("loginUser")
    Dim _loginPass As String = ConfigurationManager.AppSettings("loginPass")
    ''' <summary>
    ''' Set by initializeParams from the first argument; Main compares it against "dati",
    ''' "giacenze", "immagini" and "ordini", so any other value runs no flow at all.
    ''' </summary>
    Dim _getType = ""
    ''' <summary>
    ''' FTP folder the server lists and reads from; it is also the prefix of each FTP path built in
    ''' loadFiles and loadImages.
    ''' </summary>
    Dim _ftpSubfolder = ""
    ''' <summary>
    ''' Table description file sent with update_table; only the "dati" and "giacenze" arguments set
    ''' it, which are also the only flows that call updateTable.
    ''' </summary>
    Dim _jsonTable = ""
    ''' <summary>
    ''' Replaced by metodoPost when it is called without a container (the login call), so later
    ''' calls that pass this field send the session cookie login received.
    ''' </summary>
    Dim _cookieContainer As New CookieContainer
    ''' <summary>
    ''' Shown as the attempt limit in progress messages; the retry checks compare attempt counters
    ''' with this value plus one.
    ''' </summary>
    Dim _maxAttempts As Integer = 5
    ''' <summary>
    ''' True only when the second argument is exactly "pause".
    ''' </summary>
    Dim _pauseBeforeExit As Boolean = False

    ''' <summary>
    ''' Picks one flow from _getType. Each flow is login, then the work, then logout, and ends the
    ''' process with Environment.Exit(0) from inside the last callback.
    ''' </summary>
    Sub Main()

        ' Must run first: the Main branches and every request body read the fields it sets.
        initializeParams()

        ' Each step rethrows failures as a new Exception carrying only the message, and because
        ' the callback chain is synchronous, any failure, including an exhausted retry, lands in
        ' this Catch.
        Try

            ' "dati" and "giacenze" share one flow and differ only in the FTP folder and table
            ' file chosen by initializeParams.
            If _getType = "dati" Or _getType = "giacenze" Then
                login(
                    Sub(logincsrf As String)
                        getFilesList(logincsrf,
                            Sub(files As FileData())
                                ' The list copy is consumed as files are processed; files.Count is
                                ' captured first as the total for the "n di total" progress text.
                                loadFiles(logincsrf, files.ToList, 1, files.Count, Sub() logout(Sub()
                                                                                                    If _pauseBeforeExit Then
                                                                                                        Console.WriteLine("CARICAMENTO COMPLETATO")
                                                                                                        Console.Write("Press any key to continue . . . ")
                                                                                                        Console.ReadKey(True)
                                                                                                    End If
                                                                                                    ' Exits with code 0 as soon as logout finishes, so
                                                                                                    ' nothing after this callback in the outer frames
                                                                                                    ' runs.
                                                                                                    Environment.Exit(0)
                                                                                                End Sub))
                            End Sub)
                    End Sub)
            End If

            If _getType = "immagini" Then
                login(
                    Sub(loginCSRF As String)
                        getFilesList(loginCSRF,
                            Sub(files As FileData())
                                ' Images are only copied to the server; no table update follows.
                                loadImages(loginCSRF, files.ToList, 1, files.Count, Sub() logout(Sub()
                                                                                                     If _pauseBeforeExit Then
                                                                                                         Console.WriteLine("CARICAMENTO COMPLETATO")
                                                                                                         Console.Write("Press any key to continue . . . ")
                                                                                                         Console.ReadKey(True)
                                                                                                     End If
                                                                                                     Environment.Exit(0)
                                                                                                 End Sub))
                            End Sub)
                    End Sub)
            End If

            If _getType = "ordini" Then
                login(Sub(loginCsrf As String)
                          ' Order processing needs no file list: one server call, then logout.
                          processOrders(loginCsrf, Sub()
                                                       logout(Sub()
                                                                  If _pauseBeforeExit Then
                                                                      Console.WriteLine("CARICAMENTO COMPLETATO")
                                                                      Console.Write("Press any key to continue . . . ")
                                                                      Console.ReadKey(True)
                                                                  End If
                                                                  Environment.Exit(0)
                                                              End Sub)
                                                   End Sub)
                      End Sub)
            End If

        Catch ex As Exception
            ' Reached on any failure; it always waits for a key, whether or not "pause" was given,
            ' and Main then returns normally.
            Console.WriteLine("Si è verificato un errore: " & ex.Message)
            Console.Write("Press any key to continue . . . ")
            Console.ReadKey(True)
        End Try

    End Sub

    ''' <summary>
    ''' Maps command-line arguments to the run settings. GetCommandLineArgs puts the program path at
    ''' index 0, so the user's arguments start at index 1.
    ''' </summary>
    Private Sub initializeParams()

        Dim arguments As String() = Environment.GetCommandLineArgs()

        If arguments.Length > 1 Then

            ' Unrecognized first arguments fall through the Select and leave _getType empty.
            Select Case arguments(1)
                Case "dati"
                    _getType = "dati"
                    _ftpSubfolder = "dati"
                    _jsonTable = "tables.json"
                ' The argument "img" maps to the type name "immagini", which is what Main and the
                ' server request use.
                Case "img"
                    _getType = "immagini"
                    _ftpSubfolder = "img"
                Case "giacenze"
                    _getType = "giacenze"
                    _ftpSubfolder = "giacenze"
                    _jsonTable = "giacenze.json"
                Case "ordini"
                    _getType = "ordini"
            End Select

        End If

        ' The pause flag is read only from the second position, for example "dati pause".
        If arguments.Length > 2 Then
            If arguments(2) = "pause" Then
                _pauseBeforeExit = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends content as a UTF-8 JSON POST and returns the whole response body as text. A
    ''' non-success HTTP status makes GetResponse throw a WebException, which reaches the caller's
    ''' Catch.
    ''' </summary>
    Private Function metodoPost(link As String, content As String, Optional cookie As CookieContainer = Nothing) As String

        ' ContentLength must be the byte count of the UTF-8 encoding, not the string length, since
        ' accented characters take more than one byte.
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(content)
        Dim request = CType(WebRequest.Create(link), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/json"
        request.ContentLength = byteArray.Length

        ' Passing a container sends and collects cookies in the shared session; passing Nothing
        ' starts a new session and makes it the shared one.
        If cookie IsNot Nothing Then
            request.CookieContainer = cookie
        Else
            request.CookieContainer = New CookieContainer()
            _cookieContainer = request.CookieContainer
        End If

        ' The body is fully written and the request stream closed before GetResponse is called.
        Using dataStream = request.GetRequestStream()
            Try
                dataStream.Write(byteArray, 0, byteArray.Length)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End Using

        Dim response = CType(request.GetResponse(), HttpWebResponse)

        Dim mesg = ""

        Using objReader As New StreamReader(response.GetResponseStream())

            Try
                mesg = objReader.ReadToEnd()
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End Using

        ' An empty string is returned only if the body is empty; read failures throw instead.
        Return mesg

    End Function

    ''' <summary>
    ''' Logs in with the configured credentials and passes the CSRF token to callback. It sends no
    ''' container, so metodoPost creates the session cookie container that later calls reuse.
    ''' </summary>
    Private Sub login(callback As Action(Of String))

        Dim csrf = ""
        Try

            Dim loginResp = metodoPost(_wwwServer & "api.php/", JsonConvert.SerializeObject(New With {.username = _loginUser, .password = _loginPass}), Nothing)
            ' The untyped deserialize result is converted to String; a response that is a JSON
            ' string such as "csrf_x1" yields csrf_x1 here.
            csrf = JsonConvert.DeserializeObject(loginResp)
            ' Only a token starting with "csrf_" counts as a successful login; anything else
            ' throws with the raw response in the message.
            If csrf.StartsWith("csrf_") Then
                Console.WriteLine("Logged In: " & csrf)
            Else
                Throw New Exception("Errore Login - " & loginResp)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        ' Called outside the Try, so exceptions thrown by the rest of the flow are not rewrapped
        ' by this method.
        callback(csrf)

    End Sub

    ''' <summary>
    ''' Posts an empty JSON object ("{}") to the login endpoint using the session cookies, then runs
    ''' callback.
    ''' </summary>
    Private Sub logout(callback As Action)
        Try
            metodoPost(_wwwServer & "api.php/", JsonConvert.SerializeObject(New Object), _cookieContainer)
            Console.WriteLine("Logged Out")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        callback.Invoke()
    End Sub

    ''' <summary>
    ''' Response shape for get_ftp_files_list; status 0 is treated as success, and loadFtpFile also
    ''' parses its reply with this class but reads only status and message.
    ''' </summary>
    Private Class JsonRespFilesList

        Property status As Integer
        Property message As String
        Property data As FileData()

    End Class

    ''' <summary>
    ''' One FTP entry: name relative to the FTP subfolder, and size in bytes, which is forwarded to
    ''' the server as file_size.
    ''' </summary>
    Private Class FileData
        Property size As Integer
        Property file As String
    End Class

    ''' <summary>
    ''' Asks the server for the files in _ftpSubfolder and hands the array to callback; a nonzero
    ''' status throws with the server's message.
    ''' </summary>
    Private Sub getFilesList(csrf As String, callback As Action(Of FileData()))
        Try
            Dim getFilesListJson = New With {.func = "get_ftp_files_list", .params = New With {.get_type = _getType, .ftp_subfolder = _ftpSubfolder}}
            ' The CSRF token travels as a query parameter, while the session travels in the cookie
            ' container.
            Dim getFilesListUrl As String = _wwwServer & "api.php/updateData?csrf=" & csrf
            Dim getFilesListResp As String = metodoPost(getFilesListUrl, JsonConvert.SerializeObject(getFilesListJson), _cookieContainer)
            Dim getFilesListRespJson = JsonConvert.DeserializeObject(Of JsonRespFilesList)(getFilesListResp)

            If getFilesListRespJson.status = 0 Then
                callback(getFilesListRespJson.data)
            Else
                Throw New Exception("Errore reperimento lista files - " & getFilesListRespJson.message)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server to copy one FTP file to serverFilename. Instead of throwing on a server-side
    ''' failure, it passes the status to callback (0 on success), so the caller decides whether to
    ''' retry.
    ''' </summary>
    Private Sub loadFtpFile(csrf As String, ftpFilename As String, serverFilename As String, fileSize As Integer, deleteTmpFile As Boolean, callback As Action(Of Integer))
        Try
            ' delete_tmpFile is True for data loads and False for images.
            Dim loadFtpFileJson = New With {.func = "load_ftp_file", .params = New With {.ftp_filename = ftpFilename, .server_filename = serverFilename, .file_size = fileSize, .delete_tmpFile = deleteTmpFile}}
            Dim loadFtpFileUrl As String = _wwwServer & "api.php/updateData?csrf=" & csrf
            Dim loadFtpFileResp As String = metodoPost(loadFtpFileUrl, JsonConvert.SerializeObject(loadFtpFileJson), _cookieContainer)
            Dim loadFtpFileRespJson = JsonConvert.DeserializeObject(Of JsonRespFilesList)(loadFtpFileResp)

            If loadFtpFileRespJson.status = 0 Then
                Console.WriteLine("Caricamento file da ftp - " & loadFtpFileRespJson.message)
                callback(0)
            Else
                Console.WriteLine("Errore caricamento file da ftp - " & loadFtpFileRespJson.message)
                callback(loadFtpFileRespJson.status)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Response shape for get_update_files, whose data is a list of file names.
    ''' </summary>
    Private Class JsonRespFilesSplit

        Property status As Integer
        Property message As String
        Property data As String()

    End Class

    ''' <summary>
    ''' Asks which files to use for table updates from one copied file and passes status and names
    ''' to callback; on failure the names are Nothing.
    ''' </summary>
    Private Sub getUpdateFiles(csrf As String, serverFilename As String, callback As Action(Of Integer, String()))
        Try
            Dim getUpdateFilesJson = New With {.func = "get_update_files", .params = New With {.serverFilename = serverFilename}}
            Dim getUpdateFilesUrl As String = _wwwServer & "api.php/updateData?csrf=" & csrf
            Dim getUpdateFilesResp As String = metodoPost(getUpdateFilesUrl, JsonConvert.SerializeObject(getUpdateFilesJson), _cookieContainer)
            Dim getUpdateFilesRespJson = JsonConvert.DeserializeObject(Of JsonRespFilesSplit)(getUpdateFilesResp)

            If getUpdateFilesRespJson.status <> 0 Then
                Console.WriteLine("Errore reperimento file per l'aggiornamento delle tabelle - " & getUpdateFilesRespJson.message)
                callback(getUpdateFilesRespJson.status, Nothing)
            Else
                Console.WriteLine("Reperimento file per l'aggiornamento delle tabelle - " & getUpdateFilesRespJson.message)
                ' A success reply with no data becomes an empty array, so updateTableFromFiles
                ' receives an empty list rather than Nothing.
                callback(0, If(getUpdateFilesRespJson.data, New String() {}))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Response shape with string data, used for update_table and process_orders; the data value is
    ''' not read.
    ''' </summary>
    Private Class JsonRespTable
        Property status As Integer
        Property message As String
        Property data As String
    End Class

    ''' <summary>
    ''' Asks the server to update the table described by _jsonTable from one file, reporting the
    ''' status through callback like loadFtpFile.
    ''' </summary>
    Private Sub updateTable(csrf As String, serverFilename As String, callback As Action(Of Integer))
        Try
            ' Every "tmpFile/" substring is removed, so "tmpFile/a.csv" is sent as "a.csv" and a
            ' name without it is sent unchanged.
            Dim updateTableJson = New With {.func = "update_table", .params = New With {.filename = serverFilename.Replace("tmpFile/", ""), .json_table = _jsonTable}}
            Dim updateTableUrl As String = _wwwServer & "api.php/updateData?csrf=" & csrf
            Dim updateTableResp As String = metodoPost(updateTableUrl, JsonConvert.SerializeObject(updateTableJson), _cookieContainer)
            Dim updateTableRespJson = JsonConvert.DeserializeObject(Of JsonRespTable)(updateTableResp)

            If updateTableRespJson.status = 0 Then
                Console.WriteLine("Aggiornamento tabella da file - " + updateTableRespJson.message)
                callback(0)
            Else
                Console.WriteLine("Errore aggiornamento tabella da file: " + updateTableRespJson.message)
                callback(updateTableRespJson.status)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Private Sub processOrders(csrf As String, callback As Action)

        Console.WriteLine("Elaborazione degli ordini in corso...")

        Try
            ' process_orders takes no arguments; params is sent as an empty string.
            Dim processOrdersJson = New With {.func = "process_orders", .params = ""}
            Dim processOrdersUrl As String = _wwwServer & "api.php/updateData?csrf=" & csrf
            Dim processOrdersResp As String = metodoPost(processOrdersUrl, JsonConvert.SerializeObject(processOrdersJson), _cookieContainer)
            Dim processOrdersRespJson = JsonConvert.DeserializeObject(Of JsonRespTable)(processOrdersResp)

            ' Unlike the other server steps, a nonzero status here is not retried and throws at
            ' once.
            If processOrdersRespJson.status = 0 Then
                Console.WriteLine("Elaborazione degli ordini eseguita.")
                callback()
            Else
                Throw New Exception("Errore durante l'elaborazione degli ordini")
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Updates tables from each name in filesList, in order, one at a time. filesList is consumed
    ''' as it goes, and totFiles stays fixed for the progress text.
    ''' </summary>
    Private Sub updateTableFromFiles(csrf As String, filesList As List(Of String), totFiles As Integer, callback As Action)

        ' getUpdateFilesAttempt passes a list here only on status 0, but the list can still be empty.
        If filesList.Count = 0 Then
            callback.Invoke()
            Return
        End If
        ' Taking and removing the first item means each recursive call sees only the names not yet
        ' done.
        Dim updateFile As String = filesList.First
        filesList.Remove(updateFile)
        ' Example: with totFiles 3 and two names left after the removal, this prints "1 di 3".
        Console.WriteLine("Aggiornamento tabella da " & updateFile & " " & totFiles - filesList.Count & " di " & totFiles)

        ' Each file gets its own retry counter starting at 1; only after it succeeds does the next
        ' file start.
        updateTableAttempt(csrf, 1, updateFile,
            Sub()
                ' Recursion continues until the list is empty, then the caller's callback runs
                ' once.
                If filesList.Count > 0 Then
                    updateTableFromFiles(csrf, filesList, totFiles, callback)
                Else
                    callback.Invoke()
                End If
            End Sub)

    End Sub

    ''' <summary>
    ''' Processes the FTP file list head first: copy the file to the server, get its update file
    ''' list, update the tables from it, then recurse on the rest. files is shared and mutated
    ''' across the recursion, and attempt counts tries for the current head file only.
    ''' </summary>
    Private Sub loadFiles(csrf As String, files As List(Of FileData), attempt As Integer, totFiles As Integer, callback As Action)

        ' An empty FTP folder has nothing to load: the run goes on to the logout.
        If files.Count = 0 Then
            callback.Invoke()
            Return
        End If
        ' List.Remove uses reference equality here, since FileData does not override Equals, so it
        ' removes exactly this entry.
        Dim file As FileData = files.First
        files.Remove(file)
        Dim ftpFilename As String = _ftpSubfolder & "/" & file.file
        ' Data files land under "tmpFile/", the prefix updateTable strips off again.
        Dim serverFilename As String = "tmpFile/" + file.file

        ' Progress example: 4 files, second taken, 2 left, so it prints "2 di 4".
        Console.WriteLine("Caricamento file da ftp - " & totFiles - files.Count & " di " & totFiles & " " & ftpFilename & " (" & file.size & " Bytes) - Attempt: " & attempt & " di " & _maxAttempts)

        Try
            ' The table update chain for this file runs entirely inside this callback before
            ' control comes back here.
            loadFtpFile(csrf, ftpFilename, serverFilename, file.size, True,
                        Sub(status As Integer)
                            If status = 0 Then
                                Console.WriteLine("Caricamento file su server - " & totFiles - files.Count & " di " & totFiles & " " & serverFilename & " (" & file.size & " Bytes) - ESEGUITO")
                                ' The get_update_files retries start over at 1 for each file.
                                getUpdateFilesAttempt(csrf, 1, serverFilename,
                                                        Sub(updateFiles As String())
                                                            ' The name list's length is captured as the total
                                                            ' before updateTableFromFiles starts consuming the
                                                            ' list.
                                                            updateTableFromFiles(csrf, updateFiles.ToList, updateFiles.Length,
                                                                                     Sub()
                                                                                         ' The next file starts with attempt reset to 1,
                                                                                         ' since it has not failed yet.
                                                                                         If files.Count > 0 Then
                                                                                             loadFiles(csrf, files, 1, totFiles, callback)
                                                                                         Else
                                                                                             callback.Invoke()
                                                                                         End If
                                                                                     End Sub)
                                                        End Sub)
                            Else
                                ' On failure the file is put back at the front of a new list, so
                                ' the retry picks the same file again and the remaining order is
                                ' kept.
                                Dim tmp As New List(Of FileData)
                                tmp.Add(file)
                                files = tmp.Concat(files).ToList()
                                ' Each failure raises attempt by one; once the limit check fails,
                                ' the exception travels up to Main.
                                If attempt < _maxAttempts + 1 Then
                                    attempt += 1
                                    loadFiles(csrf, files, attempt, totFiles, callback)
                                Else
                                    Throw New Exception("Errore caricamento file da ftp - " & serverFilename)
                                End If
                            End If
                        End Sub)
            callback.Invoke()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same head-first recursion as loadFiles, for images: each file is only copied, with no table
    ''' update. A failed file goes back to the front and is retried, and a success moves on with the
    ''' counter reset to 1.
    ''' </summary>
    Private Sub loadImages(csrf As String, filesList As List(Of FileData), attemptLoadFtpImage As Integer, totFiles As Integer, callback As Action)

        If filesList.Count = 0 Then
            callback.Invoke()
            Return
        End If
        Dim file As FileData = filesList.First
        filesList.Remove(file)
        Dim ftpFilename As String = _ftpSubfolder & "/" & file.file
        ' Images are stored under "Images/" and passed deleteTmpFile False.
        Dim serverFilename As String = "Images/" + file.file
        Try

            Console.WriteLine("Caricamento File da ftp - " & totFiles - filesList.Count & " di " & totFiles & " " & ftpFilename & " (" & file.size & " Bytes) Attempt " & attemptLoadFtpImage & " di " & _maxAttempts)

            loadFtpFile(csrf, ftpFilename, serverFilename, file.size, False,
                        Sub(status As Integer)
                            If status = 0 Then
                                Console.WriteLine("Caricamento file su server - " & totFiles - filesList.Count & " di " & totFiles & " " & serverFilename & " (" & file.size & " Bytes) - ESEGUITO")
                                ' The next image is only started from inside the success callback,
                                ' so copies run strictly one after another.
                                If filesList.Count > 0 Then
                                    loadImages(csrf, filesList, 1, totFiles, callback)
                                Else
                                    callback.Invoke()
                                End If
                            Else
                                ' The failed file is rebuilt into a new list in front of the rest,
                                ' the same way loadFiles does it.
                                Dim tmp As New List(Of FileData)
                                tmp.Add(file)
                                filesList = tmp.Concat(filesList).ToList()
                                If attemptLoadFtpImage < _maxAttempts + 1 Then
                                    attemptLoadFtpImage += 1
                                    loadImages(csrf, filesList, attemptLoadFtpImage, totFiles, callback)
                                Else
                                    Throw New Exception("Errore caricamento file da ftp - " & serverFilename)
                                End If
                            End If
                        End Sub)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Retries get_update_files for one server file until it returns status 0, then passes the
    ''' names to callback. A nonzero status recurses with the counter raised by one.
    ''' </summary>
    Private Sub getUpdateFilesAttempt(csrf As String, attemptGetUpdateFiles As Integer, serverFilename As String, callback As Action(Of String()))
        Console.WriteLine("Reperimento file per aggiornamento tabelle da " & serverFilename & " - Attempt: " & attemptGetUpdateFiles & " di " & _maxAttempts)

        getUpdateFiles(csrf, serverFilename,
                                Sub(status As Integer, updateFiles As String())
                                    If status = 0 Then
                                        callback.Invoke(updateFiles)
                                    Else
                                        ' When the counter no longer passes the limit check, the
                                        ' thrown exception unwinds through the callbacks to Main's
                                        ' Catch.
                                        If attemptGetUpdateFiles < _maxAttempts + 1 Then
                                            attemptGetUpdateFiles += 1
                                            getUpdateFilesAttempt(csrf, attemptGetUpdateFiles, serverFilename, callback)
                                        Else
                                            Throw New Exception("Errore reperimento file per aggiornamento tavelle da " & serverFilename)
                                        End If
                                    End If
                                End Sub)
    End Sub

    ''' <summary>
    ''' Retry wrapper for updateTable with the same counting as getUpdateFilesAttempt; callback runs
    ''' only after a status 0 reply.
    ''' </summary>
    Private Sub updateTableAttempt(csrf As String, attemptUpdateTable As Integer, serverFilename As String, callback As Action)
        Console.WriteLine("Aggiornamento tabella da " & serverFilename & " - Attempt: " & attemptUpdateTable & " di " & _maxAttempts)

        updateTable(csrf, serverFilename,
                        Sub(status As Integer)
                            If status = 0 Then
                                callback.Invoke()
                            Else
                                ' Each retry sends the same request again; no state changes
                                ' between attempts except the counter.
                                If attemptUpdateTable < _maxAttempts + 1 Then
                                    attemptUpdateTable += 1
                                    updateTableAttempt(csrf, attemptUpdateTable, serverFilename, callback)
                                Else
                                    Throw New Exception("Errore aggiornamento tabella da " & serverFilename)
                                End If
                            End If
                        End Sub)
    End Sub

End Module
