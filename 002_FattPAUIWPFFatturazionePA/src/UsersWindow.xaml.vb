' Code-behind for the users window. It builds a UsersWindowVM that keeps a reference to this
' window and sets it as the DataContext. It then passes the add, base-path browse, close and
' Loaded events straight to it, so the window's behaviour lives in the view model.
Imports System.Windows

Public Class UsersWindow

    Private _vm As UsersWindowVM

    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()
        _vm = New UsersWindowVM(Me)
        DataContext = _vm

    End Sub

    Private Sub btnAggiungi_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungi.Click
        _vm.AggiungiUtente()
    End Sub

    Private Sub btnBasePath_Click(sender As Object, e As RoutedEventArgs) Handles btnBasePath.Click
        _vm.BrowseBasePath()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        _vm.CloseWindow()
    End Sub

    Private Sub UsersWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _vm.WindowLoaded()
    End Sub
End Class
