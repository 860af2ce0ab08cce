Imports System.Windows

Partial Public Class ErrorWindow
    Private _logFile As String

    Public Sub New(msg As String, log As String)


        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.txtMessage.Text = msg
        _logFile = log

    End Sub

    Private Sub cmdViewLog_Click(sender As Object, e As RoutedEventArgs)

        ' In VB, Nothing compares equal to "", so a missing log path also disables the button.
        If _logFile <> "" Then
            System.Diagnostics.Process.Start(_logFile)

        Else
            cmdViewLog.IsEnabled = False
        End If

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

End Class
