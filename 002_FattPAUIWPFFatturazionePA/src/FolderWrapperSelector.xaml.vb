Imports FattPA.Frame.Domain
Imports FattPA.Logic.FatturazionePA

''' <summary>
''' First window of the program: in multi-user mode it lists the user profiles (the folders under
''' the base path) and opens the sending window for the one picked; in single-user mode it opens
''' the sending window at once.
''' </summary>
Public Class FolderWrapperSelector

    Public Sub New()
        InitializeComponent()

        Dim basePath As String = My.Settings.BasePathFatture
        If My.Settings.MultiUtente And Not String.IsNullOrEmpty(basePath) Then
            Try
                LstProfili.ItemsSource = New FattPaLogic().GetListOfFolders(basePath)
                LstProfili.SelectedValue = My.Settings.SelectedUser
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "FatturazionePA")
            End Try
        End If
    End Sub

    Private Sub FolderWrapperSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not My.Settings.MultiUtente Then
            ApriProfilo()
        End If
    End Sub

    Private Sub BtnApri_Click(sender As Object, e As RoutedEventArgs) Handles BtnApri.Click
        ApriProfilo()
    End Sub

    ''' <summary>
    ''' The picked profile is saved as SelectedUser, which the sending window loads. The sending
    ''' window is shown before this one closes, so the program does not end.
    ''' </summary>
    Private Sub ApriProfilo()
        Dim profilo As FolderWrapper = TryCast(LstProfili.SelectedItem, FolderWrapper)
        If profilo IsNot Nothing Then
            My.Settings.SelectedUser = profilo.FolderName
            My.Settings.Save()
        End If

        Dim w As New InvoiceSendWindow
        w.Show()
        Me.Close()
    End Sub

End Class
