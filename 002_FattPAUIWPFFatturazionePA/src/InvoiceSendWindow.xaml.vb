' Code-behind for the invoice sending window, which passes user actions to a MainWindowVM built
' with a reference to this window and used as the DataContext. Clicks, the user dropdown closing
' and the reload button each call a view model method. Size changes push the current widths into
' the view model. Grid selection sets the selected invoice and which attachment button is enabled.
' Every handler uses _vm, so the view model must exist before any event fires.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports FattPA.UI.WPF.Waiting
Imports FattPA.Frame.Domain
Imports FattPA.Frame.Common

Class InvoiceSendWindow
    Private _vm As MainWindowVM

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try
            _vm = New MainWindowVM(Me)
        Catch ex As Exception
            ExceptionHandler(ex.Message)
            ' The window cannot work without its view model, so the program ends after the message.
            End
        End Try
        DataContext = _vm
    End Sub

    Private Sub ExceptionHandler(ByVal mess As String)
        MsgBox(mess, MsgBoxStyle.Critical, "Fatturazione PA")
    End Sub

    Private Sub BtnSettings_Click(sender As Object, e As RoutedEventArgs)
        _vm.BtnSettings_Click()
    End Sub

    Private Sub BtnInvia_Click(sender As Object, e As RoutedEventArgs)
        _vm.UploadFatture()
    End Sub

    Private Sub ChkBox_Checked(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub ChkBox_Unchecked(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub ChkBox_PreviewMouseLeftButtonDown(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Dim chkBox As CheckBox = CType(sender, CheckBox)
        ' The state is flipped here by hand, and e.Handled stops the CheckBox's own click toggle,
        ' so the box changes only once; a null state counts as unchecked and becomes checked.
        chkBox.IsChecked = Not chkBox.IsChecked.GetValueOrDefault()

        'Controllo che tutti gli item siano checked o unchecked
        _vm.CheckAllControl()

        e.Handled = True
    End Sub

    Private Sub LblPathFatture_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles LblPathFatture.SizeChanged
        Dim lbl As TextBlock = TryCast(sender, TextBlock)

        ' CInt rounds the width to the nearest whole number, for example 120.6 becomes 121.
        _vm.LblPathFattureWidth = CInt(lbl.ActualWidth)
    End Sub

    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MainWindow.SizeChanged
        Dim mainWin As InvoiceSendWindow = TryCast(sender, InvoiceSendWindow)

        _vm.MainWindowWidth = CInt(mainWin.ActualWidth)
    End Sub

    Private Sub GrdFileFatture_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles GrdFileFatture.SelectionChanged
        Dim fatt As FatturaXml = CType(TryCast(sender, DataGrid).SelectedItem, FatturaXml)

        If Not IsNothing(fatt) Then
            _vm.SelectedItem = fatt

            ' When an invoice is selected, exactly one of the two attachment buttons is enabled:
            ' add when NomeAllegato is empty, remove when it is set.
            _vm.BtnAllegatoEnabled = If(String.IsNullOrEmpty(fatt.NomeAllegato), True, False)
            _vm.BtnRimuoviAllegatoEnabled = If(String.IsNullOrEmpty(fatt.NomeAllegato), False, True)
        Else
            ' With no selection, both attachment buttons are turned off.
            _vm.SelectedItem = Nothing
            _vm.BtnAllegatoEnabled = False
            _vm.BtnRimuoviAllegatoEnabled = False
        End If

    End Sub

    Private Sub BtnAllegato_Click(sender As Object, e As RoutedEventArgs) Handles BtnAllegato.Click
        _vm.BtnAllegato_Click()
    End Sub

    Private Sub BtnRimuoviAllegato_Click(sender As Object, e As RoutedEventArgs) Handles BtnRimuoviAllegato.Click
        _vm.BtnRimuoviAllegato_Click()
    End Sub

    Private Sub BtnMultiUtente_Click(sender As Object, e As RoutedEventArgs) Handles BtnMultiUtente.Click
        _vm.BtnMultiUtente_Click()
    End Sub

    Private Sub CmbUtente_DropDownClosed(sender As Object, e As EventArgs) Handles CmbUtente.DropDownClosed
        _vm.CmbUtente_Change()
    End Sub

    Private Sub btnRicaricaLista_Click(sender As Object, e As RoutedEventArgs) Handles btnRicaricaLista.Click
        _vm.LoadListaFile()
    End Sub
End Class
