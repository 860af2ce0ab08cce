/*
 * Code-behind for the export-filter window. It builds an EsportaFatture2WindowVM from profile,
 * year, month and invoice state, uses it as data context and passes its two button clicks to it.
 */
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic.Models;
using FatturaElettronicaViewer.ViewModel;
using MahApps.Metro.Controls;
using System.Windows;

namespace FatturaElettronicaViewer.Windows
{
    /// <summary>
    /// The window of EsportaFatture2WindowVM (its export filters).
    /// </summary>
    public partial class EsportaFatture2Window : MetroWindow
    {
        private EsportaFatture2WindowVM _vm;

        public EsportaFatture2Window(ProfiloUtente profilo, int anno, int mese, StatoFattura stato)
        {
            // Set as DataContext before InitializeComponent so the XAML bindings see the view
            // model from the start.
            _vm = new EsportaFatture2WindowVM(this, profilo, anno, mese, stato);
            DataContext = _vm;
            InitializeComponent();
        }

        private void BtnInterrompi_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnInterrompi_Click(sender, e);
        }

        private void BtnInfoNomeFile_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnInfoNomeFile_Click(sender, e);
        }
    }
}
