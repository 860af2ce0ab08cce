using FatturaElettronicaDB.Model;
using FatturaElettronicaViewer.ViewModel;
using MahApps.Metro.Controls;
using System.Windows;

namespace FatturaElettronicaViewer
{
    /// <summary>
    /// Sends a profile's invoices of one year to the provider, within the remaining credits.
    /// </summary>
    public partial class InvioFattureWindow : MetroWindow
    {
        private InvioFattureWindowVM _vm;

        public InvioFattureWindow(ProfiloUtente profilo, int anno, int fattureRimanenti)
        {
            _vm = new InvioFattureWindowVM(this, profilo, anno, fattureRimanenti);
            DataContext = _vm;
            InitializeComponent();
        }

        private void BtnInvia_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnInvia_Click(sender, e);
        }
    }
}
