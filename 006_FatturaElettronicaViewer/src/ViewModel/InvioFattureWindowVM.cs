/*
 * Sends a profile's to-send invoices for one year. The constructor loads their metadata on a
 * background thread and lists them newest first, each with its selection box shown. BtnInvia_Click
 * checks that at least one invoice is chosen and that the choice fits the remaining credits, and
 * asks for confirmation. It then sends the distinct file names through FatturaLogic, appends each
 * result, lowers the local credit count and reloads the list. IsFinestraOffuscata is true during
 * each load and each send.
 */
using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic;
using FatturaElettronicaLogic.Models;
using FatturaElettronicaViewer.Support;
using MahApps.Metro.Controls.Dialogs;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;

namespace FatturaElettronicaViewer.ViewModel
{
    /// <summary>
    /// View model of the send window: lists the profile's invoices to send for the year, lets the
    /// user choose up to the remaining credits and sends them through FatturaLogic, showing the
    /// provider's answer for each file.
    /// </summary>
    public class InvioFattureWindowVM : NotifyUIBase
    {
        private FatturaLogic _logic;
        private InvioFattureWindow _window;
        private ProfiloUtente _profilo;
        private int _anno;
        /// <summary>
        /// Taken from the caller and only lowered here after a send; it is never read again from
        /// elsewhere.
        /// </summary>
        private int _fattureRimanenti;
        private bool _isFinestraOffuscata;

        public InvioFattureWindowVM(InvioFattureWindow window, ProfiloUtente profilo, int anno, int fattureRimanenti)
        {
            _window = window;
            _profilo = profilo;
            _anno = anno;
            _fattureRimanenti = fattureRimanenti;
            _logic = new FatturaLogic(this);
            MetadataFatture = new ObservableCollection<FatturaMetadata>();
            Risultati = new ObservableCollection<RisultatoUpload>();
            caricaFatture();
        }

        public ObservableCollection<FatturaMetadata> MetadataFatture { get; private set; }

        public ObservableCollection<RisultatoUpload> Risultati { get; private set; }

        public string FattureRimanenti
        {
            // The text is built on each read, so raising the change after a send is enough to
            // refresh it.
            get { return string.Format("Fatture inviabili con i crediti rimasti: {0}", _fattureRimanenti); }
        }

        public bool IsFinestraOffuscata
        {
            get { return _isFinestraOffuscata; }
            set
            {
                _isFinestraOffuscata = value;
                RaisePropertyChanged(() => IsFinestraOffuscata);
            }
        }

        public async void BtnInvia_Click(object sender, RoutedEventArgs e)
        {
            var selezionate = MetadataFatture.Where(f => f.IsSelezionata).ToList();
            if (selezionate.Count == 0)
            {
                await Dialoghi.Mostra(_window, "Attenzione", "Selezionare almeno una fattura");
                return;
            }
            // Each selected invoice takes one credit.
            if (selezionate.Count > _fattureRimanenti)
            {
                // The send is refused when the selection exceeds the credits: with 3 credits, 4
                // selected invoices are refused.
                await Dialoghi.Mostra(_window, "Errore Attivazione", string.Format("Hai selezionato {0} fatture ma i crediti rimasti permettono di inviarne {1}.", selezionate.Count, _fattureRimanenti));
                return;
            }
            var res = await Dialoghi.Mostra(_window, "Invio Fatture", string.Format("Inviare {0} fatture?", selezionate.Count), MessageDialogStyle.AffirmativeAndNegative, "Invia", "Annulla");
            if (res != MessageDialogResult.Affirmative)
            {
                return;
            }

            IsFinestraOffuscata = true;
            try
            {
                // Distinct file names keep the same file from being sent twice in one call.
                List<RisultatoUpload> risultati = await _logic.InviaFatture(_profilo, _anno, selezionate.Select(f => f.NomeFile).Distinct().ToList());
                foreach (var r in risultati)
                {
                    // Results are appended, so the results of earlier sends stay listed.
                    Risultati.Add(r);
                }
                // With 5 credits and 2 invoices sent, 3 remain.
                _fattureRimanenti -= selezionate.Count;
                RaisePropertyChanged(() => FattureRimanenti);
            }
            catch (Exception ex)
            {
                // The window is cleared before the dialog, so the message isn't hidden. The list
                // is still reloaded after a failure.
                IsFinestraOffuscata = false;
                while (ex.InnerException != null)
                {
                    ex = ex.InnerException;
                }
                await Dialoghi.Mostra(_window, "Errore Invio", ex.Message);
            }
            IsFinestraOffuscata = false;
            caricaFatture();
        }

        private async void caricaFatture()
        {
            IsFinestraOffuscata = true;
            string errori = string.Empty;
            List<FatturaMetadata> fatture;
            try
            {
                // The load runs off the UI thread. The errori local is assigned inside the lambda
                // and read only after the await.
                fatture = await Task.Run(() => _logic.CaricaMetadataFattureDaInviare(_profilo.PartitaIva, _anno, out errori));
            }
            catch (Exception ex)
            {
                IsFinestraOffuscata = false;
                await Dialoghi.Mostra(_window, "Errore caricamento fatture", ex.Message);
                return;
            }
            MetadataFatture.Clear();
            // Sorted newest first by document date.
            foreach (var f in fatture.OrderByDescending(f => f.DataDocumentoDT))
            {
                f.SelezioneVisibile = true;
                MetadataFatture.Add(f);
            }
            IsFinestraOffuscata = false;
            if (!string.IsNullOrEmpty(errori))
            {
                // Errors that don't stop the load are shown after the list has been filled.
                await Dialoghi.Mostra(_window, "Errore caricamento fatture", errori);
            }
        }
    }
}
