/*
 * Settings window. The code-behind creates an ImpostazioniWindowVM that knows only the window,
 * forwards four button clicks to it, and tells it when the window has closed.
 */
using FatturaElettronicaViewer.ViewModel;
using MahApps.Metro.Controls;
using System;
using System.Windows;

namespace FatturaElettronicaViewer
{
    /// <summary>
    /// Settings: the user's profiles and their activation codes.
    /// </summary>
    public partial class ImpostazioniWindow : MetroWindow
    {
        private ImpostazioniWindowVM _vm;

        public ImpostazioniWindow()
        {
            // This view model takes only the window; no profile or invoice is passed in.
            _vm = new ImpostazioniWindowVM(this);
            DataContext = _vm;
            InitializeComponent();
        }

        protected override void OnClosed(EventArgs e)
        {
            // Chiudi runs before base.OnClosed raises the Closed event. It therefore runs however
            // the window was closed, not only from a button.
            _vm.Chiudi();
            base.OnClosed(e);
        }

        private void BtnNuovo_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnNuovo_Click(sender, e);
        }

        private void BtnElimina_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnElimina_Click(sender, e);
        }

        private void BtnSalva_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnSalva_Click(sender, e);
        }

        private void BtnAggiungiCodice_Click(object sender, RoutedEventArgs e)
        {
            _vm.BtnAggiungiCodice_Click(sender, e);
        }
    }
}
