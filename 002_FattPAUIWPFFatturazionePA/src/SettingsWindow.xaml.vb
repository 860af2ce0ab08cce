' Code-behind for the settings dialog. It creates a SettingsWindowVM, binds it as the DataContext,
' passes the browse clicks to it, and decides whether a close counts as save or cancel. Salva
' first requires every text field to be non-blank. It then has the view model persist the
' settings, sets a flag and closes. Any close that did not come through a successful Salva makes
' Window_Closing call the view model's cancel, which restores the settings captured when the
' window was built.
Imports System.ComponentModel
Imports System.Windows
Imports FattPA.Logic.FatturazionePA


Public Class SettingsWindow

    Dim _vm As SettingsWindowVM
    ''' <summary>
    ''' Set only after a successful save. Window_Closing checks it to skip the restore that would
    ''' otherwise throw away the settings just saved.
    ''' </summary>
    Private _salvaClicked As Boolean

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _vm = New SettingsWindowVM(Me)
        DataContext = _vm
        _salvaClicked = False
    End Sub


#Region " Browse Buttons "
    Private Sub BtnBrowseIniPath_Click(sender As Object, e As RoutedEventArgs)
        _vm.SetIniPath()
    End Sub

    Private Sub BtnBrowseFatture_Click(sender As Object, e As RoutedEventArgs)
        _vm.SetPathFatture()
    End Sub
#End Region

#Region " Btns Salva/Annulla "
    Private Sub BtnSalva_Click(sender As Object, e As RoutedEventArgs)
        If Not CheckFields() Then
            MsgBox("Tutti i campi sono obbligatori e non possono essere lasciati vuoti", MsgBoxStyle.Exclamation, "FatturazionePA")
            Exit Sub
        End If

        _vm.BtnSalva_Click()
        ' Must be set before Close, because Close raises the Closing event straight away and
        ' Window_Closing reads this flag.
        _salvaClicked = True
        Me.Close()
    End Sub

    Private Sub BtnAnnulla_Click(sender As Object, e As RoutedEventArgs)
        _vm.BtnAnnulla_Click()
        Me.Close()
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        If Not _salvaClicked Then
            _vm.BtnAnnulla_Click()
        End If
    End Sub

    Private Function CheckFields() As Boolean
        Dim Username As String = TxtUsername.Text.Trim()
        Dim Password As String = TxtPassword.Text.Trim()
        Dim Piva As String = TxtPiva.Text.Trim()
        Dim Paese As String = TxtPaese.Text.Trim()
        Dim Email As String = TxtEmail.Text.Trim()
        Dim PathFatture As String = TxtPathFatture.Text


        ' A whitespace-only value trims to "" and fails the check; for example, a username of "
        ' " makes this return False and blocks the save. The path is trimmed here rather than
        ' above.
        If Username.Trim().Equals("") Or Password.Trim().Equals("") Or Piva.Trim().Equals("") Or
           Paese.Trim().Equals("") Or Email.Trim().Equals("") Or PathFatture.Trim().Equals("") Then


            Return False
        Else
            Return True
        End If
    End Function

#End Region


End Class
