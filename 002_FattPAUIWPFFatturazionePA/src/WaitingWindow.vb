Imports System.ComponentModel

Namespace Global.FattPA.UI.WPF.Waiting

    ''' <summary>
    ''' Modal "please wait" window shown with ShowDialog while a worker runs. The user cannot close
    ''' it; the worker closes it through the dispatcher with Close.
    ''' </summary>
    Public Class WaitingWindow
        Inherits Window

        Private _canClose As Boolean = False

        Public Sub New()
            Title = "Fatturazione PA"
            WindowStyle = WindowStyle.None
            ResizeMode = ResizeMode.NoResize
            WindowStartupLocation = WindowStartupLocation.CenterScreen
            SizeToContent = SizeToContent.WidthAndHeight
            ShowInTaskbar = False
            Content = New TextBlock With {.Text = "Attendere prego...", .Margin = New Thickness(30, 20, 30, 20)}
        End Sub

        Public Shadows Sub Close()
            _canClose = True
            MyBase.Close()
        End Sub

        Protected Overrides Sub OnClosing(e As CancelEventArgs)
            e.Cancel = Not _canClose
            MyBase.OnClosing(e)
        End Sub

    End Class

End Namespace
