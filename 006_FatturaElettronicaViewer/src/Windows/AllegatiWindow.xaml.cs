/*
 * Window for an invoice's attachments. Its code-behind builds an AllegatiWindowVM from the profile
 * and the invoice, and forwards each button click, with its sender and arguments, to the
 * view-model method of the same name.
 */
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic.Models;
using FatturaElettronicaViewer.ViewModel;
using MahApps.Metro.Controls;
using System.Windows;

namespace FatturaElettronicaViewer
{
    /// <summary>
    /// The attachments of an invoice: open and save; add and remove for an invoice still to send.
    /// </summary>
    public partial class AllegatiWindow : MetroWindow
    {
        /// <summary>
        /// Created once in the constructor. Every click handler below goes through this same
        /// instance.
        /// </summary>
        private AllegatiWindowVM _vm;

        public AllegatiWindow(ProfiloUtente profilo, FatturaMetadata fattura)
        {
            _vm = new AllegatiWindowVM(this, profilo, fattura);
            // The view model becomes the DataContext before InitializeComponent runs, so the
            // bindings loaded from the XAML find it when they are first evaluated.
            DataContext = _vm;
            InitializeComponent();
        }

        private void BtnApri_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnApri_Click(sender, e);
        }

        private void BtnSalva_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnSalva_Click(sender, e);
        }

        private void BtnAggiungi_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnAggiungi_Click(sender, e);
        }

        private void BtnRimuovi_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnRimuovi_Click(sender, e);
        }
    }
}
