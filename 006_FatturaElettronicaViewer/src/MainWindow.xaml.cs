/*
 * Code-behind for the main window. It creates the view model, makes it the DataContext and then
 * loads the XAML. The list panel's click and double-click and the stop button's click are passed
 * on to methods of the same name on the view model. If building the window throws, the user sees
 * the innermost error message, the whole exception chain is appended to a daily error file, and
 * the application shuts down.
 */
using FatturaElettronicaCommon;
using FatturaElettronicaViewer.Properties;
using FatturaElettronicaViewer.ViewModel;
using MahApps.Metro.Controls;
using System;
using System.Windows;
using System.Windows.Controls;

namespace FatturaElettronicaViewer
{
    /// <summary>
    /// Logica di interazione per MainWindow.xaml
    /// </summary>
    public partial class MainWindow : MetroWindow
    {
        private MainWindowVM _vm;

        public MainWindow()
        {
            try
            {
                // The view model receives the window itself. It becomes the DataContext before
                // InitializeComponent, so the XAML bindings find it as soon as they are created.
                _vm = new MainWindowVM(this);
                DataContext = _vm;
                InitializeComponent();
            }
            catch (Exception exc)
            {
                // Only the innermost exception's message is shown to the user; the whole chain,
                // from the outer exception, is written to the log below.
                Exception interna = exc;
                while (interna.InnerException != null)
                {
                    interna = interna.InnerException;
                }

                // The window may not exist yet, so the box is shown with DefaultDesktopOnly rather
                // than with an owner.
                MessageBox.Show(interna.Message, "Errore generico", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly);
                scriviErrore(exc);
                // Shutdown comes last, after the user has closed the message box and the error has
                // been written.
                Application.Current.Shutdown();
            }
        }

        private void ListaFatturePanel_Click(object sender, RoutedEventArgs e)
        {
            _vm.ListaFatturePanel_Click(sender, e);
        }

        /// <summary>
        /// Appends one entry to a file named Errori_ plus the current day as yyyyMMdd under
        /// FatturaGlobal.LogPath, so all errors of one day share a file. The entry is a timestamp
        /// banner and a blank line, then each exception's message and stack trace, then four blank
        /// lines that separate it from the next entry.
        /// </summary>
        private void scriviErrore(Exception ex)
        {
            string nomeFile = string.Format("Errori_{0}.txt", DateTime.Now.ToString("yyyyMMdd"));
            string fileErrori = System.IO.Path.Combine(FatturaGlobal.LogPath, nomeFile);
            string dataOraCorr = string.Format("---------------- [{0}] ----------------", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));

            System.IO.File.AppendAllLines(fileErrori, new string[] { dataOraCorr, "" });

            // Walks from the outer exception inward. Each level writes its message and its stack
            // trace, each followed by a blank line.
            while (ex != null)
            {
                System.IO.File.AppendAllLines(fileErrori, new string[] { ex.Message, "" });
                System.IO.File.AppendAllLines(fileErrori, new string[] { ex.StackTrace, "" });

                ex = ex.InnerException;
            }

            System.IO.File.AppendAllLines(fileErrori, new string[] { "", "", "", "" });
        }

        private void ListaFatturePanel_MouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            _vm.ListaFatturePanel_MouseDoubleClick(sender, e);
        }

        private void BtnInterrompi_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnInterrompi_Click(sender, e);
        }
    }
}
