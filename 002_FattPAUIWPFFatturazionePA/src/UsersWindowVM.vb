' View model for a window that creates user folders under a base invoice folder. The base path
' lives in the saved application settings. The folder list is reloaded from the logic layer after
' loading, after a new base path is picked and after each successful user creation. When creating
' a user yields a new INI path, that path becomes current in the settings and in the global INI
' state. The properties notify the view through the shared name constants.
Imports FattPA.Logic.FatturazionePA
Imports FattPA.Frame.Common
Imports FattPA.Frame.Domain
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports FattPA.UI.WPF.Waiting

Public Class UsersWindowVM
    Inherits ViewModelAncestor

    Private _logic As FattPaLogic
    Private _myWin As Window

    Private _basePathFatture As String

    Private _folderList As List(Of FolderWrapper)
    Private _nomeUtente As String
    Private _btnAggiungiEnabled As Boolean = False

    Public Shared PROP_BasePathFatture As String = "BasePathFatture"
    Public Shared PROP_FolderList As String = "FolderList"
    Public Shared PROP_NomeUtente As String = "NomeUtente"
    Public Shared PROP_BtnAggiungiEnabled As String = "BtnAggiungiEnabled"


#Region "Costruttore"
    ''' <summary>
    ''' The window is kept only so the view model can close it.
    ''' </summary>
    Sub New(ByRef callingWindow As Window)
        _logic = New FattPaLogic
        _myWin = callingWindow
    End Sub

    Sub WindowLoaded()

        ' With no saved base folder, the list stays Nothing until a folder is browsed.
        If My.Settings.BasePathFatture.Length > 0 Then
            FolderList = _logic.GetListOfFolders(My.Settings.BasePathFatture)
        End If

    End Sub
#End Region

    Public Sub CloseWindow()
        _myWin.Close()
    End Sub

    Public Sub BrowseBasePath()

        Dim fbd As New System.Windows.Forms.FolderBrowserDialog()

        fbd.RootFolder = System.Environment.SpecialFolder.MyComputer
        fbd.SelectedPath = "C:\"
        fbd.Description = "Seleziona la cartella base per le fatture"

        ' Cancelling the dialog leaves the base path and the list unchanged.
        If (fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then

            ' The property setter also saves the path to settings and notifies the view.
            BasePathFatture = fbd.SelectedPath
            FolderList = _logic.GetListOfFolders(_basePathFatture)
        End If

    End Sub

    Public Sub AggiungiUtente()
        Dim NewIniFilePath As String = String.Empty

        ' A False result is reported as a duplicate user name.
        If _logic.CreateUser(_basePathFatture, _nomeUtente, NewIniFilePath) = True Then

            ' The settings and global INI state change only when a non-empty path is present after
            ' creation.
            If NewIniFilePath <> String.Empty Then

                My.Settings.IniPath = NewIniFilePath
                My.Settings.Save()
                GlobalFattPA.IniPath = NewIniFilePath
                ' The INI file is reloaded so global state reflects the new file, not the one
                ' loaded at startup.
                GlobalFattPA.IniFile = ModINI.LoadIni(GlobalFattPA.IniPath)
            End If

            FolderList = _logic.GetListOfFolders(BasePathFatture)
        Else
            MsgBox("Il nome inserito è già presente.", MsgBoxStyle.Exclamation, "Fatturazione PA - Attenzione")
        End If

    End Sub

#Region "Properties"
    Public Property BasePathFatture As String
        Get

            ' Every read returns the saved setting and overwrites the field, so the setting wins
            ' over any earlier field value.
            _basePathFatture = My.Settings.BasePathFatture
            Return _basePathFatture

        End Get
        Set(value As String)
            _basePathFatture = value
            ' Saving here makes a browsed folder survive a restart.
            My.Settings.BasePathFatture = _basePathFatture
            My.Settings.Save()

            RaisePropertyChanged(PROP_BasePathFatture)
        End Set
    End Property

    Public Property FolderList As IList(Of FolderWrapper)
        Get
            Return _folderList
        End Get
        Set(value As IList(Of FolderWrapper))
            _folderList = value
            RaisePropertyChanged(PROP_FolderList)
        End Set
    End Property

    Public Property NomeUtente As String
        Get

            Return _nomeUtente
        End Get
        Set(value As String)
            _nomeUtente = value

            ' The add button is enabled only while a non-empty name is entered and a base folder is
            ' chosen.
            BtnAggiungiEnabled = If(_nomeUtente.Length > 0 And BasePathFatture <> "", True, False)

            RaisePropertyChanged(PROP_NomeUtente)
        End Set
    End Property

    Public Property BtnAggiungiEnabled As Boolean
        Get
            Return _btnAggiungiEnabled
        End Get
        Set(value As Boolean)
            _btnAggiungiEnabled = value
            RaisePropertyChanged(PROP_BtnAggiungiEnabled)
        End Set
    End Property
#End Region

End Class
