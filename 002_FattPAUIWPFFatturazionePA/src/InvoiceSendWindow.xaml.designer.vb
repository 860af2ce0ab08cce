Option Strict On
Option Explicit On


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class InvoiceSendWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

    Friend WithEvents MainWindow As InvoiceSendWindow
    Friend WithEvents MainPanel As System.Windows.Controls.DockPanel
    Friend WithEvents TopPanel As System.Windows.Controls.DockPanel
    Friend WithEvents BtnAllegato As System.Windows.Controls.Button
    Friend WithEvents AllegatoImg As System.Windows.Controls.Image
    Friend WithEvents BtnRimuoviAllegato As System.Windows.Controls.Button
    Friend WithEvents RimuoviAllegatoImg As System.Windows.Controls.Image
    Friend WithEvents BtnMultiUtente As System.Windows.Controls.Button
    Friend WithEvents MultiUtenteImg As System.Windows.Controls.Image
    Friend WithEvents BtnSettings As System.Windows.Controls.Button
    Friend WithEvents SettingsImg As System.Windows.Controls.Image
    Friend WithEvents CmbUtente As System.Windows.Controls.ComboBox
    Friend WithEvents btnRicaricaLista As System.Windows.Controls.Button
    Friend WithEvents PanelPathFatture As System.Windows.Controls.StackPanel
    Friend WithEvents LblPathFatture As System.Windows.Controls.TextBlock
    Friend WithEvents TxtPathFatture As System.Windows.Controls.TextBox
    Friend WithEvents BottomPanel As System.Windows.Controls.StackPanel
    Friend WithEvents chkSoloDaInviare As System.Windows.Controls.CheckBox
    Friend WithEvents SubBottomPanel As System.Windows.Controls.DockPanel
    Friend WithEvents BtnInvia As System.Windows.Controls.Button
    Friend WithEvents SendImg As System.Windows.Controls.Image
    Friend WithEvents GrdFileFatture As System.Windows.Controls.DataGrid
    Friend WithEvents CheckBoxCol As System.Windows.Controls.DataGridTemplateColumn
    Friend WithEvents CheckAll As System.Windows.Controls.CheckBox
    Friend WithEvents NumFattCol As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents DataFatturaCol As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents DestinatarioCol As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents SedeCol As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents ProtocolloCol As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents StatoCol As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents FileNameCol As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents AllegatoCol As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents DimensioneCol As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents FileNameArubaCol As System.Windows.Controls.DataGridTextColumn

    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/FattPA.UI.WPF.FatturazionePA;component/mainwindow.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\MainWindow.xaml",1)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.MainWindow = CType(target,InvoiceSendWindow)
            Return
        End If
        If (connectionId = 2) Then
            Me.MainPanel = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 3) Then
            Me.TopPanel = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 4) Then
            Me.BtnAllegato = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 5) Then
            Me.AllegatoImg = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 6) Then
            Me.BtnRimuoviAllegato = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 7) Then
            Me.RimuoviAllegatoImg = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 8) Then
            Me.BtnMultiUtente = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 9) Then
            Me.MultiUtenteImg = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 10) Then
            Me.BtnSettings = CType(target,System.Windows.Controls.Button)
            AddHandler Me.BtnSettings.Click, New System.Windows.RoutedEventHandler(AddressOf Me.BtnSettings_Click)
            Return
        End If
        If (connectionId = 11) Then
            Me.SettingsImg = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 12) Then
            Me.CmbUtente = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 13) Then
            Me.btnRicaricaLista = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 14) Then
            Me.PanelPathFatture = CType(target,System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 15) Then
            Me.LblPathFatture = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 16) Then
            Me.TxtPathFatture = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 17) Then
            Me.BottomPanel = CType(target,System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 18) Then
            Me.chkSoloDaInviare = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 19) Then
            Me.SubBottomPanel = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 20) Then
            Me.BtnInvia = CType(target,System.Windows.Controls.Button)
            AddHandler Me.BtnInvia.Click, New System.Windows.RoutedEventHandler(AddressOf Me.BtnInvia_Click)
            Return
        End If
        If (connectionId = 21) Then
            Me.SendImg = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 22) Then
            Me.GrdFileFatture = CType(target,System.Windows.Controls.DataGrid)
            Return
        End If
        If (connectionId = 23) Then
            Me.CheckBoxCol = CType(target,System.Windows.Controls.DataGridTemplateColumn)
            Return
        End If
        If (connectionId = 24) Then
            Me.CheckAll = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 26) Then
            Me.NumFattCol = CType(target,System.Windows.Controls.DataGridTextColumn)
            Return
        End If
        If (connectionId = 27) Then
            Me.DataFatturaCol = CType(target,System.Windows.Controls.DataGridTextColumn)
            Return
        End If
        If (connectionId = 28) Then
            Me.DestinatarioCol = CType(target,System.Windows.Controls.DataGridTextColumn)
            Return
        End If
        If (connectionId = 29) Then
            Me.SedeCol = CType(target,System.Windows.Controls.DataGridTextColumn)
            Return
        End If
        If (connectionId = 30) Then
            Me.ProtocolloCol = CType(target,System.Windows.Controls.DataGridTextColumn)
            Return
        End If
        If (connectionId = 31) Then
            Me.StatoCol = CType(target,System.Windows.Controls.DataGridTextColumn)
            Return
        End If
        If (connectionId = 32) Then
            Me.FileNameCol = CType(target,System.Windows.Controls.DataGridTextColumn)
            Return
        End If
        If (connectionId = 33) Then
            Me.AllegatoCol = CType(target,System.Windows.Controls.DataGridTextColumn)
            Return
        End If
        If (connectionId = 34) Then
            Me.DimensioneCol = CType(target,System.Windows.Controls.DataGridTextColumn)
            Return
        End If
        If (connectionId = 35) Then
            Me.FileNameArubaCol = CType(target,System.Windows.Controls.DataGridTextColumn)
            Return
        End If
        Me._contentLoaded = true
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub System_Windows_Markup_IStyleConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IStyleConnector.Connect
        If (connectionId = 25) Then
            
            #ExternalSource("..\..\MainWindow.xaml",378)
            AddHandler DirectCast(target,System.Windows.Controls.CheckBox).Checked, New System.Windows.RoutedEventHandler(AddressOf Me.ChkBox_Checked)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",379)
            AddHandler DirectCast(target,System.Windows.Controls.CheckBox).Unchecked, New System.Windows.RoutedEventHandler(AddressOf Me.ChkBox_Unchecked)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",380)
            AddHandler DirectCast(target,System.Windows.Controls.CheckBox).PreviewMouseLeftButtonDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.ChkBox_PreviewMouseLeftButtonDown)
            
            #End ExternalSource
        End If
    End Sub
End Class
