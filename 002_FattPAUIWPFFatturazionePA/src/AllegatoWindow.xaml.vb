' Code-behind for the attachment dialog: it builds the view model around the invoice object it
' receives, binds it as the data context, and forwards button clicks and key presses to it. The
' attach handler validates in a fixed order: file path, then name, then description. It shows only
' the first failure and keeps the window open so the user can correct it. Once all checks pass it
' saves, and the window closes whether the save succeeds or fails.
Imports FattPA.Frame.Domain
Imports System.Windows
Imports System.Windows.Input

Partial Public Class AllegatoWindow

#Region " Variabili "

    Private _vm As AllegatoWindowVM

#End Region

#Region " Costruttore "

    Public Sub New(ByRef selectedItem As FatturaXml)
        InitializeComponent()
        _vm = New AllegatoWindowVM(Me, selectedItem)
        Me.DataContext = _vm
    End Sub

#End Region

#Region " Eventi "

    Private Sub BtnBrowseFilePath_Click(sender As Object, e As RoutedEventArgs) Handles BtnBrowseFilePath.Click
        _vm.SetFilePath()
    End Sub

    Private Sub BtnAllega_Click(sender As Object, e As RoutedEventArgs) Handles BtnAllega.Click
        ' Joins every character from GetInvalidFileNameChars so the warnings can list them; these
        ' are the same characters CheckNome and CheckDescrizione reject.
        Dim invalidChars = ""
        For Each c As Char In IO.Path.GetInvalidFileNameChars
            invalidChars &= c
        Next

        If Not _vm.CheckFilePath Then
            MsgBox("Scegliere un file", MsgBoxStyle.Exclamation, "Attenzione")
        ElseIf Not _vm.CheckNome Then
            MsgBox("Il campo nome è obbligatorio e non può contenere i caratteri " + invalidChars, MsgBoxStyle.Exclamation, "Attenzione")
        ElseIf Not _vm.CheckDescrizione Then
            MsgBox("Im campo descrizione non può contenere i caratteri " + invalidChars, MsgBoxStyle.Exclamation, "Attenzione")
        Else
            If _vm.SalvaAllegato() Then
                Me.Close()
            Else
                MsgBox("Si è verificato un errore. L'allegato non verrà aggiunto.", MsgBoxStyle.Critical, "Attenzione")
                ' After the error message the dialog still closes, so a failed attachment is not
                ' retried from this window.
                Me.Close()
            End If
        End If

    End Sub

    Private Sub BtnAnnulla_Click(sender As Object, e As RoutedEventArgs) Handles BtnAnnulla.Click
        Me.Close()
    End Sub

    Private Sub TxtNome_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtNome.KeyDown
        _vm.CheckNomeLength(sender, e)
    End Sub

    Private Sub TxtDescrizione_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtDescrizione.KeyDown
        _vm.CheckDescrizioneLength(sender, e)
    End Sub

#End Region

End Class
