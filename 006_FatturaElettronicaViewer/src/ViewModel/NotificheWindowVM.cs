/*
 * Lists the provider's notifications for one invoice and shows the selected one as HTML. An
 * invoice with StatoFattura Ricevuta loads them as received notifications; any other state loads
 * them as sent ones. After the load the first notification is selected, and that triggers
 * mostraNotifica. mostraNotifica reads the notification file from the invoice's year folder and a
 * stylesheet chosen by DocType, then turns both into HtmlNotifica. When nothing is selected, or
 * reading or transforming fails, HtmlNotifica falls back to the blank page.
 */
using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic;
using FatturaElettronicaLogic.Models;
using FatturaElettronicaViewer.Support;
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;

namespace FatturaElettronicaViewer.ViewModel
{
    /// <summary>
    /// View model of the notifications window: the provider's notifications of a sent or received
    /// invoice, the selected one shown through FoglioStileNotifica_[type].xsl.
    /// </summary>
    public class NotificheWindowVM : NotifyUIBase
    {
        /// <summary>
        /// The blank page shown when nothing is selected or a notification can't be displayed.
        /// </summary>
        private static string BaseHtmlPreview = "<html><head></head><body></body></html>";

        private FatturaLogic _logic;
        private NotificheWindow _window;
        private ProfiloUtente _profilo;
        private FatturaMetadata _fattura;
        private NotificaMetadata _notificaSelezionata;
        private string _htmlNotifica = BaseHtmlPreview;
        private bool _isFinestraOffuscata;

        public NotificheWindowVM(NotificheWindow window, ProfiloUtente profilo, FatturaMetadata fattura)
        {
            _window = window;
            _profilo = profilo;
            _fattura = fattura;
            _logic = new FatturaLogic(this);
            Notifiche = new ObservableCollection<NotificaMetadata>();
            caricaNotifiche();
        }

        public string Titolo
        {
            get { return string.Format("Notifiche fattura {0} del {1}", _fattura.NumeroDocumento, _fattura.DataDocumento); }
        }

        public ObservableCollection<NotificaMetadata> Notifiche { get; private set; }

        public NotificaMetadata NotificaSelezionata
        {
            get { return _notificaSelezionata; }
            set
            {
                _notificaSelezionata = value;
                RaisePropertyChanged(() => NotificaSelezionata);
                // Each change of selection rebuilds the HTML, and a null selection gives the blank
                // page.
                mostraNotifica();
            }
        }

        public string HtmlNotifica
        {
            get { return _htmlNotifica; }
            set
            {
                _htmlNotifica = value;
                RaisePropertyChanged(() => HtmlNotifica);
            }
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

        private async void caricaNotifiche()
        {
            IsFinestraOffuscata = true;
            try
            {
                // Every state other than Ricevuta is treated as a sent invoice.
                if (_fattura.StatoFattura == StatoFattura.Ricevuta)
                {
                    foreach (var n in await _logic.NotificheFatturaRicevuta(_profilo, _fattura, true))
                    {
                        Notifiche.Add(new NotificaMetadata(n));
                    }
                }
                else
                {
                    foreach (var n in await _logic.NotificheFatturaInviata(_profilo, _fattura, true))
                    {
                        Notifiche.Add(new NotificaMetadata(n));
                    }
                }
                // Cleared here on success and in the catch on failure, so the window never stays
                // obscured.
                IsFinestraOffuscata = false;
            }
            catch (Exception ex)
            {
                IsFinestraOffuscata = false;
                await Dialoghi.Mostra(_window, "Errore caricamento notifiche", ex.Message);
                return;
            }
            // Runs only after a successful load. With no notifications this is null, which leaves
            // the blank page.
            NotificaSelezionata = Notifiche.FirstOrDefault();
        }

        private async void mostraNotifica()
        {
            if (_notificaSelezionata == null)
            {
                HtmlNotifica = BaseHtmlPreview;
                return;
            }
            try
            {
                // The notification files are kept beside their invoice, in the folder of the
                // invoice's year.
                string cartella = _fattura.StatoFattura == StatoFattura.Ricevuta
                    ? FatturaGlobal.FattureRicevutePath(_profilo.PartitaIva, _fattura.Anno)
                    : FatturaGlobal.FattureInviatePath(_profilo.PartitaIva, _fattura.Anno);
                string xml = File.ReadAllText(Path.Combine(cartella, _notificaSelezionata.NomeFileLocale));
                // The stylesheet name comes from DocType, and a DocType of T gives
                // FoglioStileNotifica_T.xsl in the program's folder. When that file is missing,
                // the catch shows the blank page and a dialog.
                string xsl = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, string.Format("FoglioStileNotifica_{0}.xsl", _notificaSelezionata.DocType)));
                HtmlNotifica = _logic.CreaHtml(xml, xsl);
            }
            catch (Exception ex)
            {
                // The blank page replaces any earlier notification, so the pane never shows a
                // notification other than the selected one.
                HtmlNotifica = BaseHtmlPreview;
                await Dialoghi.Mostra(_window, "Errore visualizzazione notifica", ex.Message);
            }
        }
    }
}
