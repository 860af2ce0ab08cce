' View model for the settings dialog. Its IniFile and PathFatture properties read and write the
' shared GlobalFattPA.IniFile directly, so edits change the live settings at once. A clone taken
' in the constructor lets cancel put them back. SetIniPath replaces the whole settings object with
' one loaded from a chosen file, and SetPathFatture picks the invoice folder. The send timeout is
' held separately and goes through FattPaLogic only on save, after the ini file is written and
' before its path is recorded globally.
Imports System.Windows
Imports FattPA.Frame.Common
Imports FattPA.Frame.Domain
Imports FattPA.Logic.FatturazionePA


Public Class SettingsWindowVM
    Inherits ViewModelAncestor

    Private _logic As FattPaLogic
    Private _myWin As System.Windows.Window
    Private _origIni As IniFile

    Public Sub New(ByRef callingWindow As Window)
        _logic = New FattPaLogic
        _myWin = callingWindow
        ' Keeps a copy of the settings at construction so BtnAnnulla_Click can put them back,
        ' undoing both the edits made in place and a file loaded through SetIniPath.
        _origIni = GlobalFattPA.IniFile?.Clone()
    End Sub

    Public Sub SetIniPath()
        Dim MyOpenFileDialog As New System.Windows.Forms.OpenFileDialog
        MyOpenFileDialog.CheckFileExists = True
        MyOpenFileDialog.CheckPathExists = True
        MyOpenFileDialog.Filter = "Ini Files|*.ini"
        MyOpenFileDialog.Title = "FatturazionePA"
        MyOpenFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyComputer)

        If MyOpenFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Try
                ' Goes through the property so bindings are notified. If LoadIni throws, the
                ' assignment never happens, the current settings stay, and the error text is
                ' shown.
                IniFile = ModINI.LoadIni(MyOpenFileDialog.FileName)
                ' Re-assigning raises the PathFatture change, so the folder box shows the loaded
                ' file's value. The IniFile notification alone names a different property.
                PathFatture = IniFile.PathFatture
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fatturazione PA")
            End Try
            
        End If
    End Sub

    Public Sub SetPathFatture()
        Dim MyFolderBrowser As New System.Windows.Forms.FolderBrowserDialog()

        ' Only an existing folder is preselected; otherwise the dialog opens at RootFolder.
        If System.IO.Directory.Exists(PathFatture) Then
            MyFolderBrowser.SelectedPath = PathFatture
        End If

        MyFolderBrowser.Description = "Seleziona la cartella contenente le fatture"
        MyFolderBrowser.RootFolder = Environment.SpecialFolder.MyComputer

        If MyFolderBrowser.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            PathFatture = MyFolderBrowser.SelectedPath
        End If
    End Sub


    Public Property SendTimeout() As String
        Get
            ' Reads the stored config until a value is typed, which reaches it only in BtnSalva_Click.
            If Not _sendTimeoutChanged Then _sendTimeout = _logic.GetSendTimeoutConfig()
            Return _sendTimeout
        End Get
        Set(value As String)
            ' Empty text gives 0, and text that is not a number makes Integer.Parse throw. For
            ' example, "90" gives 90 seconds, saved as "00:01:30".
            _sendTimeoutInt = Integer.Parse(If(String.IsNullOrEmpty(value), 0, value))
            ' Keeps the normalised text, so "007" is shown back as "7".
            _sendTimeout = _sendTimeoutInt.ToString()
            _sendTimeoutChanged = True
            RaisePropertyChanged(PROP_SendTimeout)
        End Set
    End Property
    Private _sendTimeout As String
    Private _sendTimeoutInt As Integer
    Private _sendTimeoutChanged As Boolean = False
    Public Shared PROP_SendTimeout As String = "SendTimeout"


    Public Sub BtnSalva_Click()
        ModINI.SaveIni(IniFile)

        If _sendTimeoutChanged Then
            _logic.SetSendTimeoutConfig(_sendTimeoutInt)
            ' The restart notice appears only when a timeout value was typed in this dialog.
            MsgBox("Per rendere effettive le modifiche è necessario riavviare il programma", MsgBoxStyle.OkOnly, "FatturazionePA - Impostazioni")
        End If

        ' Records where the saved settings live, which may be a file chosen through SetIniPath.
        GlobalFattPA.IniPath = IniFile.MyPath
    End Sub
    Public Sub BtnAnnulla_Click()
        ' Because of the ?. in the constructor, this sets Nothing when no settings existed when
        ' the dialog opened.
        GlobalFattPA.IniFile = _origIni
    End Sub

    Public Property IniFile() As IniFile
        Get
            Return GlobalFattPA.IniFile
        End Get
        Set(value As IniFile)
            GlobalFattPA.IniFile = value
            RaisePropertyChanged(PROP_IniFile)
        End Set
    End Property
    Public Shared PROP_IniFile As String = "IniFile"

    Public Property PathFatture() As String
        Get
            ' Reads and writes the shared settings object, so a new folder takes effect globally
            ' before Salva. It stays only if saved; a cancel restores the earlier value.
            Return IniFile.PathFatture
        End Get
        Set(value As String)
            IniFile.PathFatture = value
            RaisePropertyChanged(PROP_PathFatture)
        End Set
    End Property
    Public Shared PROP_PathFatture As String = "PathFatture"



    Public ReadOnly Property BrowseIniEnabled() As Boolean
        Get
            ' Choosing a different ini file is allowed only when the MultiUtente setting is False.
            Return My.Settings.MultiUtente = False
        End Get
    End Property

End Class
