/*
 * Window for a yearly report. The code-behind builds a CreaReportWindowVM from the profile and the
 * year, then hands each of its four button clicks, with sender and arguments, to the view-model
 * method of the same name.
 */
using FatturaElettronicaDB.Model;
using FatturaElettronicaViewer.ViewModel;
using MahApps.Metro.Controls;
using System.Windows;

namespace FatturaElettronicaViewer
{
    /// <summary>
    /// Report of a profile's sent or received invoices of one year: filters, then preview and print.
    /// </summary>
    public partial class CreaReportWindow : MetroWindow
    {
        private CreaReportWindowVM _vm;

        public CreaReportWindow(ProfiloUtente profilo, int anno)
        {
            // The view model also gets the window itself. It is set as DataContext before
            // InitializeComponent so that XAML bindings resolve against it.
            _vm = new CreaReportWindowVM(this, profilo, anno);
            DataContext = _vm;
            InitializeComponent();
        }

        private void BtnCreaReport_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnCreaReport_Click(sender, e);
        }

        private void BtnStampaReport_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnStampaReport_Click(sender, e);
        }

        private void BtnIndietro_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnIndietro_Click(sender, e);
        }

        /// <summary>
        /// Stop is sent to the same view-model instance as the create and print buttons, so it acts
        /// on whatever state that instance holds.
        /// </summary>
        private void BtnInterrompi_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnInterrompi_Click(sender, e);
        }
    }
}
