/*
 * Bulk-export window whose code-behind holds no logic. It builds an EsportaFattureWindowVM from
 * profile, year, month and invoice state, makes it the data context, and forwards the select-all,
 * folder, zip and stop clicks to view-model methods of the same names.
 */
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic.Models;
using FatturaElettronicaViewer.ViewModel;
using MahApps.Metro.Controls;
using System.Windows;

namespace FatturaElettronicaViewer
{
    /// <summary>
    /// Bulk export of a profile's invoices of one year, by state and month, to a folder or a zip.
    /// </summary>
    public partial class EsportaFattureWindow : MetroWindow
    {
        private EsportaFattureWindowVM _vm;

        public EsportaFattureWindow(ProfiloUtente profilo, int anno, int mese, StatoFattura stato)
        {
            // The view model receives the window itself. It is assigned to DataContext before
            // InitializeComponent so bindings declared in the XAML resolve against it when loaded.
            _vm = new EsportaFattureWindowVM(this, profilo, anno, mese, stato);
            DataContext = _vm;
            InitializeComponent();
        }

        private void BtnSelezionaTutto_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnSelezionaTutto_Click(sender, e);
        }

        private void BtnEsportaCartella_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnEsportaCartella_Click(sender, e);
        }

        private void BtnEsportaZip_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnEsportaZip_Click(sender, e);
        }

        private void BtnInterrompi_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnInterrompi_Click(sender, e);
        }
    }
}
