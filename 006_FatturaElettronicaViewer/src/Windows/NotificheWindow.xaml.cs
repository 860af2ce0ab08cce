using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic.Models;
using FatturaElettronicaViewer.ViewModel;
using MahApps.Metro.Controls;

namespace FatturaElettronicaViewer
{
    /// <summary>
    /// The provider's notifications of a sent or received invoice.
    /// </summary>
    public partial class NotificheWindow : MetroWindow
    {
        public NotificheWindow(ProfiloUtente profilo, FatturaMetadata fattura)
        {
            DataContext = new NotificheWindowVM(this, profilo, fattura);
            InitializeComponent();
        }
    }
}
