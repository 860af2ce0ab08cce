' View model for the main invoice window: it lists the invoice files found in the folder set in
' the loaded ini, tracks which ones are checked, and uploads the checked ones. Loading and
' uploading run on a thread-pool worker while a modal waiting window blocks the UI thread, and the
' worker closes that window through the dispatcher when it is done. In multi-user mode the user
' list comes from the subfolders of a base path, and picking a user loads that subfolder's
' Settings.INI into GlobalFattPA before the list is reloaded. Dialog handlers reload the list and
' then call RefreshUI, which finds named controls in the window and updates them directly.
Imports FattPA.Frame.Common
Imports System.Windows
Imports System.IO
Imports Microsoft.Win32
Imports FattPA.Logic.FatturazionePA
Imports System.Windows.Controls
Imports FattPA.Frame.Domain
Imports FattPA.UI.WPF.Waiting
Imports System.Threading

Public Class MainWindowVM
    Inherits ViewModelAncestor

#Region "Variables"

    ''' <summary>
    ''' Kept only so RefreshUI can look up the path text box and the grid by name.
    ''' </summary>
    Private _myWin As Window
    Private _logic As FattPaLogic
    Private _mess As String
    ''' <summary>
    ''' Written by the upload worker and read by UploadEnding on the UI thread; it is reset to True
    ''' at the start of each batch.
    ''' </summary>
    Private _respUploadOK As Boolean = True

    Private _listaUtenti As New List(Of String)
    Private _selectedUser As String = "Utente 2"

    Private _mainWindowWidth As Integer = 0
    Private _lblPathFattureWidth As Integer = 0
    Private _txtPathFattureWidth As Integer = 0
    Private _btnAllegatoEnabled As Boolean = False
    Private _btnRimuoviAllegatoEnabled As Boolean = False
    Private _selectedItem As FatturaXml = Nothing
    Private _soloDaInviare As Boolean = True
    Private _listaFile As New List(Of FatturaXml)
    Private _checkAll As Boolean = False

#End Region

#Region "Properties name"

    Public Shared PROP_PathFatture As String = "PathFatture"
    Public Shared PROP_ListaUtenti As String = "ListaUtenti"
    Public Shared PROP_SelectedUser As String = "SelectedUser"

    Public Shared PROP_MainWindowWidth As String = "MainWindowWidth"
    Public Shared PROP_LblPathFattureWidth As String = "LblPathFattureWidth"
    Public Shared PROP_TxtPathFattureWidth As String = "TxtPathFattureWidth"
    Public Shared PROP_BtnAllegatoEnabled As String = "BtnAllegatoEnabled"
    Public Shared PROP_BtnRimuoviAllegatoEnabled As String = "BtnRimuoviAllegatoEnabled"
    Public Shared PROP_SelectedItem As String = "SelectedItem"
    Public Shared PROP_SoloDaInviare As String = "SoloDaInviare"
    Public Shared PROP_ListaFile As String = "ListaFile"
    Public Shared PROP_CheckAll As String = "CheckAll"

#End Region

#Region "Ctor"

    ''' <summary>
    ''' In multi-user mode LoadMultiUtente ends by calling LoadListaFile itself, so both branches
    ''' load the list exactly once.
    ''' </summary>
    Public Sub New(ByRef callingWindow As Window)
        _myWin = callingWindow
        _logic = New FattPaLogic
        If MultiUtente Then
            ' A missing base folder or user ini is shown, and the window still opens so that the
            ' user can choose them.
            Try
                LoadMultiUtente()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fatturazione PA")
            End Try
        Else
            LoadListaFile()
        End If
    End Sub

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Shows _mess in a modal error window together with the log file path.
    ''' </summary>
    Private Sub ShowMessage()
        Dim lf As String = GlobalFattPA.LogFile
        Dim w As New ErrorWindow(_mess, lf)
        w.ShowDialog()
    End Sub

    ''' <summary>
    ''' Returns True when the stored activation string is the master value or equals a key derived
    ''' from the ini's Piva; an empty activation string is always rejected.
    ''' </summary>
    Private Function Attivato() As Boolean
        Dim chiave As String
        Dim s As String = GlobalFattPA.IniFile.Attivazione

        If String.IsNullOrEmpty(s) Then
            Return False
        End If

        If s = "<ACTIVATION_MASTER_KEY>" Then
            Return True
        End If

        chiave = ""
        Dim piva As String = GlobalFattPA.IniFile.Piva
        Dim totale As Integer = 0
        Dim i As Integer = 0

        ' Each digit k at index i appends Hex(k*i), and the digit sum is prefixed afterwards. For
        ' Piva "123": the parts are Hex(0)="0", Hex(2)="2" and Hex(6)="6", the sum is 6, so the
        ' key is "6026". A character that is not a digit makes CInt throw.
        For Each c As Char In piva
            Dim k As Integer = CInt(c.ToString)
            totale = totale + k
            chiave = chiave + Hex(k * i)
            i = i + 1
        Next
        chiave = Hex(totale) + chiave

        If chiave = s Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Keeps the folder names in the order the wrappers are given.
    ''' </summary>
    Private Function WrapperToString(wrappers As List(Of FolderWrapper)) As List(Of String)
        Dim listaOK As New List(Of String)
        For Each w As FolderWrapper In wrappers
            listaOK.Add(w.FolderName)
        Next
        Return listaOK
    End Function

#End Region

#Region "Methods called by view"

    ''' <summary>
    ''' The checks run in order: activation, at least one checked invoice, then only checked
    ''' invoices that are still to send or failed earlier. The first check that fails shows its
    ''' message and stops the upload.
    ''' </summary>
    Public Sub UploadFatture()
        If Not Attivato() Then
            MsgBox("Il programma non è stato attivato per questo utente. Contattare il Fornitore." & Environment.NewLine & "Fornitore Esempio s.r.l. - 000 0000000", MsgBoxStyle.Exclamation, "Fatturazione PA")
            Return
        End If
        If CountCheck() = 0 Then
            MsgBox("Selezionare almeno una fattura.", MsgBoxStyle.Exclamation, "Fatturazione PA")
            Return
        End If
        If Not SelectedOK() Then
            MsgBox("Selezionare solo fatture da inviare.", MsgBoxStyle.Exclamation, "Fatturazione PA")
            Return
        End If

        Dim waitingWindow As New WaitingWindow
        Dim okResp As FattPaWS.returnUploadValues

        ' The worker walks ListaFile and uploads only the checked items. Signed files use the
        ' signed upload call, and any return code other than RETURN_CODE_OK marks the batch as
        ' failed without stopping it.
        ThreadPool.QueueUserWorkItem(Sub(ctx)

                                         _respUploadOK = True
                                         Try
                                             For Each f As FatturaXml In ListaFile
                                                 If f.IsChecked Then
                                                     If f.Firmato Then
                                                         okResp = _logic.UploadFatturaSigned(f)
                                                     Else
                                                         okResp = _logic.UploadFattura(f)
                                                     End If

                                                     If okResp.returnCode <> GlobalFattPA.RETURN_CODE_OK Then
                                                         _respUploadOK = False
                                                     End If

                                                 End If
                                             Next
                                         Catch ex As Exception
                                             ' An error the upload does not catch itself (service,
                                             ' file) stops the batch, is logged and fails it, so the
                                             ' waiting window is still closed.
                                             GlobalFattPA.WriteLog(ex.Message)
                                             _respUploadOK = False
                                         End Try
                                         ' The waiting window is closed first, so the result
                                         ' message from UploadEnding is not covered by it.
                                         Application.Current.Dispatcher.Invoke(New System.Action(AddressOf waitingWindow.Close))
                                         Application.Current.Dispatcher.Invoke(New System.Action(AddressOf UploadEnding))
                                     End Sub)

        ' Blocks the UI thread in a modal loop until the worker closes the window.
        waitingWindow.ShowDialog()

    End Sub

    ''' <summary>
    ''' Runs on the UI thread. After showing the result it reloads the list so the states are fresh,
    ''' and clears all checks.
    ''' </summary>
    Private Sub UploadEnding()
        If _respUploadOK Then
            MsgBox("L'operazione è andata a buon fine.", MsgBoxStyle.Information, "Fatturazione PA")
        Else
            MsgBox("Si sono verificati degli errori durante il caricamento." & vbCrLf & " Consultare i file di log.", MsgBoxStyle.Exclamation, "Fatturazione PA")
        End If

        LoadListaFile()
        ResetCheck()
        RefreshUI()

    End Sub

    Public Sub BtnSettings_Click()
        Dim w As New SettingsWindow
        w.ShowDialog()

        Try

            LoadListaFile()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Faturazione PA")
        End Try

        RefreshUI()
    End Sub

    ''' <summary>
    ''' The first RefreshUI in the catch updates the view before the blocking message box, and the
    ''' second one runs on either path.
    ''' </summary>
    Public Sub BtnMultiUtente_Click()
        Dim w As New UsersWindow
        w.ShowDialog()

        Try
            LoadMultiUtente()
        Catch ex As Exception
            RefreshUI()
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Faturazione PA")
        End Try

        RefreshUI()
    End Sub

    Public Sub CmbUtente_Change()
        Try
            LoadMultiUtente()
        Catch ex As Exception
            RefreshUI()
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Faturazione PA")
        End Try

        RefreshUI()
    End Sub


    Public Sub BtnAllegato_Click()
        Dim w As New AllegatoWindow(SelectedItem)
        w.ShowDialog()

        Try

            LoadListaFile()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Faturazione PA")
        End Try

        RefreshUI()
    End Sub

    ''' <summary>
    ''' Acts on the current grid selection. Any error, including one from removing the attachment,
    ''' is shown and the list is still refreshed.
    ''' </summary>
    Public Sub BtnRimuoviAllegato_Click()
        Try
            _selectedItem.RimuoviAllegato()

            LoadListaFile()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Faturazione PA")
        End Try

        RefreshUI()
    End Sub


    ''' <summary>
    ''' Only updates the view when both named controls are found. Items.Refresh is needed because
    ''' ListaFile is a plain list whose items change IsChecked without notifying the grid.
    ''' </summary>
    Public Sub RefreshUI()
        Dim txtPathFatture As TextBox = _myWin.FindName("TxtPathFatture")
        Dim grdFileFatture As DataGrid = _myWin.FindName("GrdFileFatture")
        If txtPathFatture IsNot Nothing And grdFileFatture IsNot Nothing Then
            txtPathFatture.Text = PathFatture
            grdFileFatture.Items.Refresh()
        End If
    End Sub

    Private Sub SelectAll()
        For Each f As FatturaXml In ListaFile
            f.IsChecked = True
        Next
        RefreshUI()
    End Sub

    ''' <summary>
    ''' Clears the header check box as well as every item, so the header cannot stay ticked over an
    ''' unchecked list.
    ''' </summary>
    Public Sub ResetCheck()
        _checkAll = False
        RaisePropertyChanged(PROP_CheckAll)
        For Each f As FatturaXml In ListaFile
            f.IsChecked = False
        Next
        RefreshUI()
    End Sub

    Private Function CountCheck() As Integer
        Dim res As Integer = 0
        For Each f As FatturaXml In ListaFile
            If f.IsChecked Then
                res = res + 1
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' Returns False as soon as any checked invoice is in neither STATO_ErroreInvio nor
    ''' STATO_DaInviare. With nothing checked it returns True, which is why UploadFatture tests
    ''' CountCheck first.
    ''' </summary>
    Private Function SelectedOK() As Boolean
        For Each f As FatturaXml In ListaFile
            If f.IsChecked Then
                If Not (f.Stato = GlobalFattPA.STATO_ErroreInvio Or f.Stato = GlobalFattPA.STATO_DaInviare) Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Syncs the header box with the items: with 3 of 3 checked it turns on, with 2 of 3 it turns
    ''' off. An empty list counts 0 = 0, so the box turns on.
    ''' </summary>
    Public Sub CheckAllControl()
        If CountCheck() = ListaFile.Count Then
            _checkAll = True
            RaisePropertyChanged(PROP_CheckAll)
        Else
            _checkAll = False
            RaisePropertyChanged(PROP_CheckAll)
        End If
    End Sub


#End Region

#Region "Properties and loading"

    Public Property PathFatture As String
        Get
            ' With no ini loaded the getter returns an empty path; the setter writes straight into
            ' the loaded ini object, so it needs IniFile to be set.
            If GlobalFattPA.IniFile IsNot Nothing Then
                Return GlobalFattPA.IniFile.PathFatture
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            GlobalFattPA.IniFile.PathFatture = value
            RaisePropertyChanged(PROP_PathFatture)
        End Set
    End Property

    Public Property ListaUtenti As List(Of String)
        Get
            Return _listaUtenti
        End Get
        Set(ByVal value As List(Of String))
            _listaUtenti = value
            RaisePropertyChanged(PROP_ListaUtenti)
        End Set
    End Property

    Public Property SelectedUser As String
        Get
            Return _selectedUser
        End Get
        Set(ByVal value As String)
            _selectedUser = value
            My.Settings.SelectedUser = _selectedUser
            My.Settings.Save()
            RaisePropertyChanged(PROP_SelectedUser)
        End Set
    End Property


    Public Property MainWindowWidth As Integer
        Get
            Return _mainWindowWidth
        End Get
        Set(ByVal value As Integer)
            ' Both width setters recompute the text box width as window width minus label width
            ' minus 23: an 800-wide window with a 120-wide label gives 657.
            _mainWindowWidth = value
            TxtPathFattureWidth = _mainWindowWidth - _lblPathFattureWidth - 23
            RaisePropertyChanged(PROP_MainWindowWidth)
        End Set
    End Property

    Public Property LblPathFattureWidth As Integer
        Get
            Return _lblPathFattureWidth
        End Get
        Set(ByVal value As Integer)
            _lblPathFattureWidth = value
            TxtPathFattureWidth = _mainWindowWidth - _lblPathFattureWidth - 23
            RaisePropertyChanged(PROP_LblPathFattureWidth)
        End Set
    End Property

    Public Property TxtPathFattureWidth As Integer
        Get
            Return _txtPathFattureWidth
        End Get
        Set(ByVal value As Integer)
            _txtPathFattureWidth = value
            RaisePropertyChanged(PROP_TxtPathFattureWidth)
        End Set
    End Property

    Public Property BtnAllegatoEnabled As Boolean
        Get
            ' The stored flag is combined with the selection: the button is enabled only when an
            ' item is selected and that item is still to send or failed earlier. The same rule
            ' applies to the remove button.
            Return _btnAllegatoEnabled And If(IsNothing(_selectedItem), False, _selectedItem.Stato = GlobalFattPA.STATO_DaInviare Or _selectedItem.Stato = GlobalFattPA.STATO_ErroreInvio)
        End Get
        Set(ByVal value As Boolean)
            _btnAllegatoEnabled = value
            RaisePropertyChanged(PROP_BtnAllegatoEnabled)
        End Set
    End Property

    Public Property BtnRimuoviAllegatoEnabled As Boolean
        Get
            Return _btnRimuoviAllegatoEnabled And If(IsNothing(_selectedItem), False, _selectedItem.Stato = GlobalFattPA.STATO_DaInviare Or _selectedItem.Stato = GlobalFattPA.STATO_ErroreInvio)
        End Get
        Set(ByVal value As Boolean)
            _btnRimuoviAllegatoEnabled = value
            RaisePropertyChanged(PROP_BtnRimuoviAllegatoEnabled)
        End Set
    End Property

    Public Property SelectedItem As FatturaXml
        Get
            Return _selectedItem
        End Get
        Set(ByVal value As FatturaXml)
            _selectedItem = value
            RaisePropertyChanged(PROP_SelectedItem)
        End Set
    End Property

    ''' <summary>
    ''' Changing the filter reloads the files at once, because the filter is applied while the files
    ''' are read, not afterwards.
    ''' </summary>
    Public Property SoloDaInviare As Boolean
        Get
            Return _soloDaInviare
        End Get
        Set(ByVal value As Boolean)
            _soloDaInviare = value
            LoadListaFile()
            RefreshUI()
            RaisePropertyChanged(PROP_SoloDaInviare)
        End Set
    End Property

    Public Property ListaFile As IList(Of FatturaXml)
        Get
            Return _listaFile
        End Get
        Set(ByVal value As IList(Of FatturaXml))
            _listaFile = value
            RaisePropertyChanged(PROP_ListaFile)
        End Set
    End Property

    ''' <summary>
    ''' Setting True checks every item and setting False clears them all through ResetCheck; the
    ''' property change is raised again in both cases.
    ''' </summary>
    Public Property CheckAll As Boolean
        Get
            Return _checkAll
        End Get
        Set(ByVal value As Boolean)
            _checkAll = value
            If value Then
                SelectAll()
            Else
                ResetCheck()
            End If
            RaisePropertyChanged(PROP_CheckAll)
        End Set
    End Property

    Public ReadOnly Property MultiUtente As Boolean
        Get
            Return My.Settings.MultiUtente
        End Get
    End Property

    ''' <summary>
    ''' Any exception from the load is caught on the worker and shown there, so callers of
    ''' LoadListaFile see no exception from loading.
    ''' </summary>
    Public Sub LoadListaFile()
        Dim waitingWindow As New WaitingWindow

        ThreadPool.QueueUserWorkItem(Sub(ctx)
                                         Try
                                             LoadListaFileWait()
                                         Catch ex As Exception
                                             MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Fatturazione PA")
                                         End Try

                                         Application.Current.Dispatcher.Invoke(New System.Action(AddressOf waitingWindow.Close))
                                     End Sub)

        waitingWindow.ShowDialog()
    End Sub

    Private Sub LoadListaFileWait()
        If GlobalFattPA.IniFile IsNot Nothing Then
            ' A folder that does not exist empties the list, logs E011 and throws the same
            ' message.
            If Directory.Exists(GlobalFattPA.IniFile.PathFatture) Then
                Dim errore As Boolean = False

                Dim listaFilePresenti As New List(Of FatturaXml)
                Dim folderFatture As New DirectoryInfo(GlobalFattPA.IniFile.PathFatture)
                Dim searchPattern As String = ""
                ' The Firmati ini flag chooses between signed .p7m files and plain .xml files; the
                ' two kinds are never listed together.
                If GlobalFattPA.IniFile.Firmati Then
                    searchPattern = "*.p7m"
                Else
                    searchPattern = "*.xml"
                End If
                Dim fileList As FileInfo() = folderFatture.GetFiles(searchPattern)
                ' An empty folder is only logged as E012. The loop then does nothing and the list
                ' is set to empty again below.
                If fileList.Count = 0 Then
                    ListaFile = New List(Of FatturaXml)
                    GlobalFattPA.WriteLog("Errore (E012): Non ci sono fatture nel percorso specificato.")
                End If
                ' Called once per load, before any file's state is computed.
                _logic.LoadListaFattureInviate()
                Dim fattura As FatturaXml
                For Each f As FileInfo In fileList
                    Try
                        fattura = New FatturaXml(f.FullName)
                        fattura.Stato = _logic.StatoFattura(fattura)
                        ' A mismatching invoice is still listed when the filter allows it, but it
                        ' makes the whole load end with the summary error.
                        If fattura.Stato = GlobalFattPA.STATO_NonCorrispondente Then
                            errore = True
                        End If
                        fattura.FileNameAruba = _logic.NomeFileAruba(fattura)
                        If SoloDaInviare Then
                            If (fattura.Stato = GlobalFattPA.STATO_DaInviare Or fattura.Stato = GlobalFattPA.STATO_ErroreInvio) Then
                                listaFilePresenti.Add(fattura)
                            End If
                        Else
                            listaFilePresenti.Add(fattura)
                        End If
                    Catch ex As Exception
                        ' An error whose message contains E013 ends the whole load at once and
                        ' leaves ListaFile as it was. Any other per-file error is logged, the file
                        ' is skipped, and the summary error is raised after the list is set.
                        If ex.Message.Contains("Errore (E013)") Then
                            Throw ex
                        End If
                        GlobalFattPA.WriteLog(ex.Message)
                        errore = True
                    End Try
                Next
                ' Newest protocol first. The list is replaced before the summary error is thrown,
                ' so the view still shows the files that did load.
                ListaFile = listaFilePresenti.OrderByDescending(Function(fa) fa.Protocollo).ToList()
                If errore Then
                    Throw New Exception("Si sono verificati degli errori durante il caricamento dei file." & vbCrLf & "Per info visualizzare il file di log nella cartella " & GlobalFattPA.AppPath.Substring(6) & "\Log")
                End If
            Else
                ListaFile = New List(Of FatturaXml)
                GlobalFattPA.WriteLog("Errore (E011): Il percorso specificato '" & GlobalFattPA.IniFile.PathFatture & "' in pathFatture nel file ini non esiste.")
                Throw New Exception("Errore (E011): Il percorso specificato '" & GlobalFattPA.IniFile.PathFatture & "' in pathFatture nel file ini non esiste.")
            End If
        Else
            ListaFile = New List(Of FatturaXml)
        End If
    End Sub

    Public Sub LoadMultiUtente()
        Dim basePath As String = My.Settings.BasePathFatture
        If Not String.IsNullOrEmpty(basePath) Then
            ' Makes sure the base path ends in a backslash: "C:\Fatture" becomes "C:\Fatture\", so
            ' the user folder can be appended.
            basePath = If(basePath.Substring(basePath.Length() - 1) = "\", basePath, basePath & "\")
            ListaUtenti = WrapperToString(_logic.GetListOfFolders(basePath))
            If ListaUtenti.Count > 0 Then
                Dim savedUser As String = My.Settings.SelectedUser
                ' A saved user wins over the first folder even if that folder no longer exists. In
                ' that case loading the ini for it is what fails and raises the error.
                If Not String.IsNullOrEmpty(savedUser) Then
                    SelectedUser = savedUser
                Else
                    SelectedUser = ListaUtenti(0)
                End If
                Dim iniFilePath As String = basePath & SelectedUser & "\Settings.INI"
                GlobalFattPA.IniPath = iniFilePath
                ' When the base path is empty or has no subfolders the current ini is kept, and
                ' the list below is reloaded from it.
                GlobalFattPA.IniFile = ModINI.LoadIni(iniFilePath)
            End If
        End If

        LoadListaFile()

    End Sub

#End Region

End Class
