/*
 * Drives the main invoice window: a tree of user profiles, each with to-send, sent and received
 * views, plus year and month filters and a filtered grid of invoice metadata whose selected row is
 * rendered to HTML through an XSL stylesheet. All work goes through FatturaLogic. Selecting a view
 * loads the year list, then the activation and remaining credits for that year, and only then
 * downloads, refreshes and loads invoices, because loading is refused without a licence. The
 * selected view item, year, month, selected invoice and credit count are shared state read by the
 * filter, the loader, printing and the commands. Long operations are bracketed by
 * inizioCaricamento and fineCaricamento, and the other actions open modal windows owned by the
 * main window or MahApps message dialogs.
 */
using FatturaElettronica.Common;
using FatturaElettronica.Ordinaria;
using FatturaElettronica.Semplificata;
using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic;
using FatturaElettronicaLogic.Models;
using FatturaElettronicaLogic.Models.JalnorixFattura;
using FatturaElettronicaViewer.Support;
using MahApps.Metro.Controls;
using MahApps.Metro.Controls.Dialogs;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Xml;

namespace FatturaElettronicaViewer.ViewModel
{
    public class MainWindowVM : NotifyUIBase
    {
        /// <summary>
        /// Logic layer, built with this view model as its argument. Every download, metadata load,
        /// send, notification and XSL conversion made here goes through it.
        /// </summary>
        private FatturaLogic _logic;
        /// <summary>
        /// Owner of every modal window opened by the commands, and the window the MahApps message
        /// dialogs are shown over.
        /// </summary>
        private MainWindow _window;
        /// <summary>
        /// Token source of the sent-invoice status update now running. A new one is created at the
        /// start of each update, so BtnInterrompi_Click cancels only the latest run.
        /// </summary>
        private CancellationTokenSource _taskCancellation;

        /// <summary>
        /// Empty page that stands for "no preview". HtmlPreview shows the preview pane only when
        /// its content differs from this exact string, and inizioCaricamento resets the preview to
        /// it.
        /// </summary>
        private static string BaseHtmlPreview = "<html><head></head><body></body></html>";
        /// <summary>
        /// Property names passed to RaisePropertyChanged by the setters that notify by string. Each
        /// value must equal its property's name, not the constant's: PROP_FinestraOffuscata holds
        /// IsFinestraOffuscata, which is the property it refreshes.
        /// </summary>
        public static string PROP_ProfiloSelezionato = "ProfiloSelezionato";

        public static string PROP_FatturaSelezionata = "FatturaSelezionata";
        public static string PROP_NumeroAllegati = "NumeroAllegati";
        public static string PROP_AllegatiPresenti = "AllegatiPresenti";
        public static string PROP_ErroriNotifiche = "ErroriNotifiche";
        public static string PROP_NomeFileVisualizzato = "NomeFileVisualizzato";
        public static string PROP_MostraDownloadBtn = "MostraDownloadBtn";
        public static string PROP_HtmlPreview = "HtmlPreview";
        public static string PROP_IsPreviewVisibile = "IsPreviewVisibile";

        public static string PROP_MeseSelezionato = "MeseSelezionato";
        public static string PROP_AnnoSelezionato = "AnnoSelezionato";
        public static string PROP_TxtCerca = "TxtCerca";
        public static string PROP_LblCercaClienteFornitore = "LblCercaClienteFornitore";
        public static string PROP_TxtCercaClienteFornitore = "TxtCercaClienteFornitore";
        public static string PROP_ClienteFornitoreSelezionato = "ClienteFornitoreSelezionato";

        public static string PROP_FinestraOffuscata = "IsFinestraOffuscata";
        public static string PROP_IsProgressVisible = "IsProgressVisible";

        /// <summary>
        /// Order matters here. The logic and commands come first, then the enum lists, then the
        /// collections whose default views get their filters, and the profile tree last. Nothing is
        /// selected until the window raises Loaded.
        /// </summary>
        public MainWindowVM(MainWindow window)
        {
            _window = window;
            _logic = new FatturaLogic(this);
            InitializeEventsHandlers();

            // The preview and status choices are listed straight from their enums. Default preview
            // and Tutte, which filters nothing, are selected at start.
            _tipiPreview = Enum.GetValues(typeof(TipoPreview)).Cast<TipoPreview>().ToList();
            _tipoPreview = TipoPreview.Default;

            _statiFattureFiltro = Enum.GetValues(typeof(StatoFatturaFiltro)).Cast<StatoFatturaFiltro>().ToList();
            _statoFatturaFiltroSel = StatoFatturaFiltro.Tutte;
            _statiFattureRicevuteFiltro = Enum.GetValues(typeof(StatoFatturaRicevutaFiltro)).Cast<StatoFatturaRicevutaFiltro>().ToList();
            _statoFatturaRicevutaFiltroSel = StatoFatturaRicevutaFiltro.Tutte;

            this.ListaProfili = new ObservableCollection<MenuItem>();

            #region Metadata
            this.MetadataFatture = new ObservableCollection<FatturaMetadata>();
            // Setting Filter on the default view makes every control bound to MetadataFatture show
            // only the rows FattureFilter accepts. Each Refresh call below reruns the filter over
            // all rows.
            this.MetadataFattureView.Filter = (o) =>
            {
                return FattureFilter(o as FatturaMetadata);
            };
            #endregion

            #region Mesi
            MesiFiltro = new ObservableCollection<TabItem>();
            // Tab index equals month number: tab 0 is Tutti, and tabs 1 to 12 are the months in
            // calendar order. MeseSelezionato and each invoice's Mese use the same numbering.
            foreach (var m in _mesi)
            {
                MesiFiltro.Add(new TabItem { Header = m });
            }
            // The field is set rather than the property, because the setter reads
            // _profiloSlezionato, which is still null here. The tab of the current month is shown
            // first.
            _meseSelezionato = DateTime.Now.Month;
            #endregion

            #region Clienti Fornitori
            this.ListaClientiFornitori = new ObservableCollection<String>();
            // Names list filtered by ClientiFornitoriFilter against TxtCercaClienteFornitore. It
            // stays empty until caricaFiltriClientiFornitori fills it after the first load.
            this.ListaClientiFornitoriView.Filter = (o) =>
            {
                return ClientiFornitoriFilter(o as String);
            };
            #endregion

            // Builds the profile tree only. The first selection is made in windowLoaded.
            updateListaProfili(_logic.ListaProfiliUtente());
        }

        #region Eventi Handlers

        private void InitializeEventsHandlers()
        {
            // The update check and the first selection run once the window has raised Loaded.
            this._window.Loaded += windowLoaded;
            // Every command can always execute. The handlers check credits, selection and state
            // themselves.
            this.BtnSincronizzaClick = new CommandBase(btnSincronizzaClickExecute, (p) => { return true; });
            this.BtnAggiornaInviateClick = new CommandBase(btnAggiornaInviateClickExecute, (p) => { return true; });
            this.BtnDownloadInviateClick = new CommandBase(btnDownloadInviateClickExecute, (p) => { return true; });
            this.BtnDownloadRicevuteClick = new CommandBase(btnDownloadRicevuteClickExecute, (p) => { return true; });
            this.BtnImpostazioniClick = new CommandBase(btnImpostazioniClickExecute, (p) => { return true; });
            this.BtnInfoErroriNotificheClick = new CommandBase(btnInfoErroriNotificheClickExecute, (p) => { return true; });
            this.BtnStampaClick = new CommandBase(btnStampaClickExecute, (p) => { return true; });
            this.BtnVisualizzaAllegatiClick = new CommandBase(btnVisualizzaAllegatiClickExecute, (p) => { return true; });
            this.BtnInviaClick = new CommandBase(btnInviaClickExecute, (p) => { return true; });
            this.BtnInviaNotifica = new CommandBase(btnInviaNotificaExecute, (p) => { return true; });
            this.BtnEsportaXmlCommand = new CommandBase(btnEsportaXmlCommandExecute, (p) => { return true; });
            this.BtnEsportaMassivoCommand = new CommandBase(btnEsportaMassivoExecute, (p) => { return true; });
            this.BtnVerificaAggiornamentiCommand = new CommandBase(btnVerificaAggiornamentiExecute, (p) => { return true; });
            this.BtnReportFattureCommand = new CommandBase(btnReportFattureExecute, (p) => { return true; });
        }

        /// <summary>
        /// Startup sequence: update check, selection of a profile view, then the deferred update
        /// error, if any. Loading is ended before that error is shown so the dialog is not dimmed.
        /// </summary>
        private async void windowLoaded(object sender, RoutedEventArgs e)
        {
            inizioCaricamento();

            string nomeFile = string.Empty;
            string erroreAggiornamento = string.Empty;

            try
            {
                // The first check only tells whether an update exists, and controlloAggiornamenti
                // repeats it before asking the user. Errors from either step are kept in
                // erroriAggiornamento and shown after the profile is selected, so they never stop
                // startup.
                nomeFile = _logic.VerificaAggiornamento();
            }
            catch (Exception ex)
            {
                erroreAggiornamento = ex.Message;
            }
            if (!string.IsNullOrEmpty(nomeFile))
            {
                try
                {
                    await controlloAggiornamenti();
                }
                catch (Exception ex)
                {
                    erroreAggiornamento = ex.Message;
                }
            }

            var cmdArgs = Environment.GetCommandLineArgs();
            // A VAT number given as the first command-line argument opens that profile on its
            // to-send view. SingleOrDefault throws if two profiles share the number. When sending
            // is disabled no to-send item exists, so nothing is selected.
            if (cmdArgs.Length > 1)
            {
                MenuItem selMenu = ListaProfili.SingleOrDefault(p => p.ProfiloUtente.PartitaIva == cmdArgs[1]);
                if (selMenu != null)
                {
                    MenuItem selSubMenu = selMenu.Items.SingleOrDefault(m => m.TipoItem == TipoMenuItem.DaInviare);
                    if (selSubMenu != null)
                    {
                        selectProfilo(selMenu, selSubMenu);
                    }
                }
            }
            else
            {
                // Without arguments the first profile opens on its to-send view, or on its sent
                // view when sending is disabled, since the to-send item then does not exist.
                if (ListaProfili.Count > 0)
                {
                    MenuItem selectedMenu = ListaProfili.First();
                    if (selectedMenu != null)
                    {
                        TipoMenuItem tipoItem = FatturaGlobal.ConInvio ? TipoMenuItem.DaInviare : TipoMenuItem.Inviate;
                        MenuItem selectedSubMenu = selectedMenu.Items.FirstOrDefault(it => it.TipoItem == tipoItem);
                        if (selectedSubMenu != null)
                        {
                            selectProfilo(selectedMenu, selectedSubMenu);
                        }
                    }
                }
            }

            fineCaricamento();
            if (!string.IsNullOrEmpty(erroreAggiornamento))
            {
                await showMessageAsync("Errore aggiornamento", erroreAggiornamento);
            }
        }

        #region Commands

        public ICommand BtnSincronizzaClick { get; set; }
        /// <summary>
        /// Synchronizes the selected profile through the logic, then reloads. fineCaricamento runs
        /// before caricaFatture because caricaFatture starts its own loading overlay.
        /// </summary>
        private async void btnSincronizzaClickExecute(object parameter)
        {
            inizioCaricamento();
            try
            {
                await _logic.Sincronizza(_profiloSlezionato.ProfiloUtente);
                fineCaricamento();
                caricaFatture();
            }
            catch (Exception ex)
            {
                fineCaricamento();
                // The shown message is that of the innermost exception, found by following
                // InnerException to its end. Most handlers below do the same.
                while (ex.InnerException != null)
                {
                    ex = ex.InnerException;
                }
                await showMessageAsync("Errore Sincronizzazione", ex.Message);
            }
        }

        public ICommand BtnAggiornaInviateClick { get; set; }
        /// <summary>
        /// Refreshes the status of the sent invoices of the selected year on demand, regardless of
        /// the time limits that caricaFatture applies. It is refused when no credits remain.
        /// </summary>
        private async void btnAggiornaInviateClickExecute(object parameter)
        {
            if (FattureRimanenti <= 0)
            {
                await showMessageAsync("Errore Attivazione", "Non hai abbastanza crediti per effettuare il download delle fatture, contatta il tuo fornitore per ottenere una nuova chiave di attivazione.");
                return;
            }

            inizioCaricamento();
            try
            {
                // The stop button is visible only while this update runs. Through the field,
                // BtnInterrompi_Click cancels the token passed here.
                _taskCancellation = new CancellationTokenSource();
                BtnInterrompiVisibile = true;
                await _logic.AggiornaStatoFattureInviate(_profiloSlezionato.ProfiloUtente, AnnoSelezionato, _taskCancellation.Token);
                BtnInterrompiVisibile = false;
                fineCaricamento();
                caricaFatture();
            }
            catch (Exception ex)
            {
                BtnInterrompiVisibile = false;
                fineCaricamento();
                while (ex.InnerException != null)
                    ex = ex.InnerException;
                await showMessageAsync("Errore Download", ex.Message);
            }
        }

        public ICommand BtnDownloadInviateClick { get; set; }
        /// <summary>
        /// Forces a download of the sent invoices of the year, passing the current time and true.
        /// The automatic download in caricaFatture passes the last download time and false instead.
        /// </summary>
        private async void btnDownloadInviateClickExecute(object parameter)
        {
            if (FattureRimanenti <= 0)
            {
                await showMessageAsync("Errore Attivazione", "Non hai abbastanza crediti per effettuare il download delle fatture, contatta il tuo fornitore per ottenere una nuova chiave di attivazione.");
                return;
            }

            inizioCaricamento();
            try
            {
                await _logic.DownloadFattureInviate(_profiloSlezionato.ProfiloUtente, AnnoSelezionato, DateTime.Now, true);
                fineCaricamento();
                caricaFatture();
            }
            catch (Exception ex)
            {
                fineCaricamento();
                while (ex.InnerException != null)
                    ex = ex.InnerException;
                await showMessageAsync("Errore Download", ex.Message);
            }
        }

        public ICommand BtnDownloadRicevuteClick { get; set; }
        /// <summary>
        /// Forces a download of the received invoices of the selected year, in the same way as the
        /// sent-invoice download above.
        /// </summary>
        private async void btnDownloadRicevuteClickExecute(object parameter)
        {
            if (FattureRimanenti <= 0)
            {
                await showMessageAsync("Errore Attivazione", "Non hai abbastanza crediti per effettuare il download delle fatture, contatta il tuo fornitore per ottenere una nuova chiave di attivazione.");
                return;
            }

            inizioCaricamento();
            try
            {
                await _logic.DownloadFattureRicevute(_profiloSlezionato.ProfiloUtente, AnnoSelezionato, DateTime.Now, true);
                fineCaricamento();
                caricaFatture();
            }
            catch (Exception ex)
            {
                fineCaricamento();
                while (ex.InnerException != null)
                    ex = ex.InnerException;
                await showMessageAsync("Errore Download", ex.Message);
            }
        }

        public ICommand BtnInviaClick { get; set; }
        /// <summary>
        /// Opens the send window modally with the profile, the year and the credits left. The main
        /// window stays dimmed while it is open, and the list reloads after it closes so sent files
        /// leave the to-send view.
        /// </summary>
        private async void btnInviaClickExecute(object parameter)
        {
            if (FattureRimanenti <= 0)
            {
                await showMessageAsync("Errore Attivazione", "Non hai abbastanza crediti per effettuare l'invio delle fatture, contatta il tuo fornitore per ottenere una nuova chiave di attivazione.");
                return;
            }

            IsFinestraOffuscata = true;
            Window win = new InvioFattureWindow(_profiloSlezionato.ProfiloUtente, AnnoSelezionato, _fattureRimanenti);
            win.Owner = _window;
            win.ShowDialog();
            IsFinestraOffuscata = false;
            caricaFatture();
        }

        public ICommand BtnEsportaMassivoCommand { get; set; }
        private void btnEsportaMassivoExecute(object parameter)
        {
            IsFinestraOffuscata = true;

            StatoFattura sf = StatoFattura.DaInviare;
            // Maps the current view to the invoice state to export. A profile header matches no
            // case and keeps DaInviare.
            switch (_profiloSlezionato.TipoItem)
            {
                case TipoMenuItem.DaInviare: sf = StatoFattura.DaInviare; break;
                case TipoMenuItem.Inviate: sf = StatoFattura.Inviata; break;
                case TipoMenuItem.Ricevute: sf = StatoFattura.Ricevuta; break;
            }

            // The export window has one tab per month (1-12): "Tutti" (0) opens it on the current
            // month.
            Window win = new EsportaFattureWindow(_profiloSlezionato.ProfiloUtente, AnnoSelezionato, MeseSelezionato == 0 ? DateTime.Now.Month : MeseSelezionato, sf);
            win.Owner = _window;
            win.ShowDialog();

            IsFinestraOffuscata = false;
        }

        public ICommand BtnReportFattureCommand { get; set; }
        /// <summary>
        /// Opens the report window for the selected profile and year, with the main window dimmed
        /// until it closes.
        /// </summary>
        private void btnReportFattureExecute(object parameter)
        {
            IsFinestraOffuscata = true;

            Window win = new CreaReportWindow(_profiloSlezionato.ProfiloUtente, AnnoSelezionato);
            win.Owner = _window;
            win.ShowDialog();

            IsFinestraOffuscata = false;
        }

        public ICommand BtnImpostazioniClick { get; set; }
        /// <summary>
        /// The settings window may add, change or remove profiles, so the tree is rebuilt from the
        /// logic once it closes.
        /// </summary>
        private void btnImpostazioniClickExecute(object parameter)
        {
            IsFinestraOffuscata = true;

            Window win = new ImpostazioniWindow();
            win.Height = 650;
            win.Width = 800;
            win.Owner = _window;
            win.ShowDialog();

            IsFinestraOffuscata = false;

            // Remembers the selected profile by VAT number before the list is rebuilt. After the
            // rebuild, that profile is reselected on its to-send view (sent view without sending),
            // or else the first profile.
            TipoMenuItem tipoItem = FatturaGlobal.ConInvio ? TipoMenuItem.DaInviare : TipoMenuItem.Inviate;
            MenuItem selectedMenu = null;
            MenuItem selectedsubMenu = null;
            // Finds the view item selected before the rebuild. If several profiles are expanded,
            // the last one with a selected child wins.
            var expMenu = ListaProfili.Where(p => p.IsExpanded);
            foreach (var exp in expMenu)
            {
                selectedsubMenu = exp.Items.SingleOrDefault(it => it.IsSelected);
                if (selectedsubMenu != null)
                {
                    selectedMenu = exp;
                }
            }
            string piva = string.Empty;
            if (selectedMenu != null)
            {
                piva = selectedMenu.ProfiloUtente.PartitaIva;
            }

            // The rebuild creates new MenuItem objects, so the earlier profile is found again by
            // VAT number rather than by reference. A profile that no longer exists falls back to
            // the first one.
            updateListaProfili(_logic.ListaProfiliUtente());

            if (!string.IsNullOrEmpty(piva))
            {
                selectedMenu = ListaProfili.SingleOrDefault(p => p.ProfiloUtente.PartitaIva == piva);
                if (selectedMenu != null)
                {
                    selectedsubMenu = selectedMenu.Items.SingleOrDefault(it => it.TipoItem == tipoItem);
                }
                else
                {
                    selectedMenu = ListaProfili.FirstOrDefault();
                    if (selectedMenu != null)
                    {
                        selectedsubMenu = selectedMenu.Items.SingleOrDefault(it => it.TipoItem == tipoItem);
                    }
                }
            }
            else
            {
                selectedMenu = ListaProfili.FirstOrDefault();
                if (selectedMenu != null)
                {
                    selectedsubMenu = selectedMenu.Items.SingleOrDefault(it => it.TipoItem == tipoItem);
                }
            }
            if (selectedMenu != null && selectedsubMenu != null)
            {
                selectProfilo(selectedMenu, selectedsubMenu);
            }
        }

        public ICommand BtnInfoErroriNotificheClick { get; set; }
        /// <summary>
        /// To-send invoices have no notifications yet, so their formal validation errors are
        /// listed. Any other invoice opens its notifications window.
        /// </summary>
        private async void btnInfoErroriNotificheClickExecute(object parameter)
        {
            if (_fatturaSelezionata.StatoFattura == StatoFattura.DaInviare)
            {
                string message = string.Empty;
                // The message is the no-errors text when OkVisible is set, followed by each error
                // on its own line. With no errors and OkVisible unset the dialog is empty.
                if (_fatturaSelezionata.OkVisible) message = "Non ci sono errori formali";
                foreach (var err in _fatturaSelezionata.Errori)
                {
                    message += err + "\r\n";
                }
                await showMessageAsync("Errori Formali", message);
            }
            else
            {
                IsFinestraOffuscata = true;
                Window win = new NotificheWindow(_profiloSlezionato.ProfiloUtente, _fatturaSelezionata);
                win.Width = 800;
                win.Height = 600;
                win.Owner = _window;
                win.ShowDialog();
                IsFinestraOffuscata = false;
            }
        }

        public ICommand BtnStampaClick { get; set; }
        /// <summary>
        /// Prints the selected invoice. The XML is written to a temp file and converted with the
        /// chosen stylesheet. After the user's answer, notification and reception details are
        /// merged in. A hidden WinForms browser then loads the page and opens the print dialog.
        /// </summary>
        private async void btnStampaClickExecute(object parameter)
        {
            try
            {
                FatturaOrdinaria fatt = _fatturaSelezionata.GetFatturaOrdinaria();
                FatturaSemplificata fattSem = _fatturaSelezionata.GetFatturaSemplificata();
                // The same temp file is written by caricaPreviewFattura. The XML comes from the
                // invoice body cached on the row, ordinary if present, otherwise simplified.
                string tempFileXml = Path.Combine(FatturaGlobal.TempPath, "TempPreview.xml");
                using (var writer = XmlWriter.Create(tempFileXml, new XmlWriterSettings { Indent = true }))
                {
                    if (fatt != null)
                        fatt.WriteXml(writer);
                    else
                        fattSem.WriteXml(writer);
                    writer.Close();
                }
                string transformFilename = "FoglioStileAssoSoftware.xsl";
                // The default stylesheet also runs ASWParseFattXmlFile on the temp file before it
                // is read back. The ministerial one reads the file as written. Both are loaded
                // from the program folder.
                if (_tipoPreview == TipoPreview.Default)
                {
                    transformFilename = "FoglioStileAssoSoftware.xsl";
                    FatturaGlobal.ASWParseFattXmlFile(Path.Combine(FatturaGlobal.TempPath, "TempPreview.xml"));
                }
                else if (_tipoPreview == TipoPreview.Ministeriale)
                {
                    transformFilename = "FoglioStileMinisteriale.xsl";
                }
                string transformPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, transformFilename);
                string xmlCont = File.ReadAllText(tempFileXml);
                string transCont = File.ReadAllText(transformPath);

                string fatturaHtml = _logic.CreaHtml(xmlCont, transCont);

                string notificaHtml = string.Empty;
                string dataOraRicezione = string.Empty;

                // Any answer other than No, including a dialog closed with Escape, prints the
                // metadata as well.
                var res = await showMessageAsync("Stampa Fattura", "Stampare anche i metadati della fattura?", MessageDialogStyle.AffirmativeAndNegative, "Si", "No");
                if (res != MessageDialogResult.Negative)
                {
                    // Sent invoices get the HTML of one chosen notification. Received invoices get
                    // their MT notification and the reception time.
                    if (_profiloSlezionato.TipoItem == TipoMenuItem.Inviate)
                    {
                        notificaHtml = await getHtmlNotificaFatturaInviata();
                    }
                    if (_profiloSlezionato.TipoItem == TipoMenuItem.Ricevute)
                    {
                        notificaHtml = await getHtmlNotificaMT();
                        // Printing a received invoice marks it printed only the first time. The
                        // time is stored through the logic and on the row, then the selection is
                        // raised again so bound fields update.
                        if (!_fatturaSelezionata.Stampata)
                        {
                            DateTime data = DateTime.Now;
                            await _logic.FatturaSegnaStampata(_profiloSlezionato.ProfiloUtente, _fatturaSelezionata, data, AnnoSelezionato);
                            _fatturaSelezionata.DataStampa = data;
                            _fatturaSelezionata.Stampata = true;
                            RaisePropertyChanged(() => FatturaSelezionata);
                        }
                        dataOraRicezione = $"Data e Ora Ricezione: {_fatturaSelezionata.DataInvioRicezioneDT.ToString("dd/MM/yyyy HH:mm:ss")}";
                    }
                }
                else
                {
                    // Without metadata, a received invoice is still marked printed and still shows
                    // its reception time. Sent and to-send invoices print the invoice page alone.
                    if (_profiloSlezionato.TipoItem == TipoMenuItem.Ricevute)
                    {
                        if (!_fatturaSelezionata.Stampata)
                        {
                            DateTime data = DateTime.Now;
                            await _logic.FatturaSegnaStampata(_profiloSlezionato.ProfiloUtente, _fatturaSelezionata, data, AnnoSelezionato);
                            _fatturaSelezionata.DataStampa = data;
                            _fatturaSelezionata.Stampata = true;
                            RaisePropertyChanged(() => FatturaSelezionata);
                        }
                        dataOraRicezione = $"Data e Ora Ricezione: {_fatturaSelezionata.DataInvioRicezioneDT.ToString("dd/MM/yyyy HH:mm:ss")}";
                    }
                }

                // The stylesheet output holds empty placeholders, which are replaced by the
                // notification and reception text, or by empty strings. If a placeholder is
                // missing, Replace leaves the page unchanged.
                fatturaHtml = fatturaHtml.Replace("<div class=\"notifica-placeholder\"></div>", notificaHtml);
                fatturaHtml = fatturaHtml.Replace("<span class=\"dataricezione-placeholder\"></span>", dataOraRicezione);

                // DocumentText loads asynchronously, so the print dialog can open only from
                // DocumentCompleted. The browser of the previous print is released first.
                _browserStampa?.Dispose();
                System.Windows.Forms.WebBrowser wb = _browserStampa = new System.Windows.Forms.WebBrowser();
                wb.DocumentCompleted += webBrowser_DocumentCompleted;
                wb.DocumentText = fatturaHtml;
            }
            catch (Exception ex)
            {
                while (ex.InnerException != null)
                {
                    ex = ex.InnerException;
                }
                await showMessageAsync("Errore Stampa", ex.Message);
            }
        }
        /// <summary>
        /// Returns the body markup of the first notification coded MT for the selected received
        /// invoice, or an empty string when there is none.
        /// </summary>
        private async Task<string> getHtmlNotificaMT()
        {
            List<NotificaArubaIn> notifiche = await _logic.NotificheFatturaRicevuta(_profiloSlezionato.ProfiloUtente, _fatturaSelezionata, false);
            var n = notifiche.Where(x => x.DocType == "MT").FirstOrDefault();
            string notificaHtml = string.Empty;
            if (n != null)
            {
                // Notification files are read from the received-invoices folder of the profile's
                // VAT number and the selected year, under each notification's LocalFilename.
                string path = FatturaGlobal.FattureRicevutePath(_profiloSlezionato.ProfiloUtente.PartitaIva, AnnoSelezionato);
                path = Path.Combine(path, n.LocalFilename);
                string transformPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FoglioStileNotifica_MT.xsl");
                string xmlCont = File.ReadAllText(path);
                string transCont = File.ReadAllText(transformPath);

                notificaHtml = _logic.CreaHtml(xmlCont, transCont);
                // Only the markup between the body tags is kept so it can be embedded in the
                // invoice page. The 6 skips the six characters of the opening tag.
                int startBody = notificaHtml.IndexOf("<body>") + 6;
                int endBody = notificaHtml.IndexOf("</body>");
                notificaHtml = notificaHtml.Substring(startBody, endBody - startBody);
            }

            return notificaHtml;
        }
        /// <summary>
        /// Picks one notification of the selected sent invoice and returns its body markup
        /// converted with a stylesheet named after its code, or an empty string if no listed code
        /// is present.
        /// </summary>
        private async Task<string> getHtmlNotificaFatturaInviata()
        {
            List<NotificaArubaOut> notifiche = await _logic.NotificheFatturaInviata(_profiloSlezionato.ProfiloUtente, _fatturaSelezionata, false);
            // Codes are tried in the order NE, DT, RC, MC, NS, and the first one present wins. A
            // list holding both NS and RC yields RC.
            var n = notifiche.Where(x => x.DocType == "NE").FirstOrDefault();
            if (n == null)
            {
                n = notifiche.Where(x => x.DocType == "DT").FirstOrDefault();
            }
            if (n == null)
            {
                n = notifiche.Where(x => x.DocType == "RC").FirstOrDefault();
            }
            if (n == null)
            {
                n = notifiche.Where(x => x.DocType == "MC").FirstOrDefault();
            }
            if (n == null)
            {
                n = notifiche.Where(x => x.DocType == "NS").FirstOrDefault();
            }
            string notificaHtml = string.Empty;
            if (n != null)
            {
                string path = FatturaGlobal.FattureInviatePath(_profiloSlezionato.ProfiloUtente.PartitaIva, AnnoSelezionato);
                path = Path.Combine(path, n.LocalFilename);
                // The stylesheet is chosen by code: code DT reads FoglioStileNotifica_DT.xsl from
                // the program folder.
                string transformPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, string.Format("FoglioStileNotifica_{0}.xsl", n.DocType));
                string xmlCont = File.ReadAllText(path);
                string transCont = File.ReadAllText(transformPath);

                notificaHtml = _logic.CreaHtml(xmlCont, transCont);
                int startBody = notificaHtml.IndexOf("<body>") + 6;
                int endBody = notificaHtml.IndexOf("</body>");
                notificaHtml = notificaHtml.Substring(startBody, endBody - startBody);
            }

            return notificaHtml;
        }

        /// <summary>
        /// Browser of the latest print. It is kept in a field so it lives until its document has
        /// loaded, and it is disposed when the next print starts.
        /// </summary>
        private System.Windows.Forms.WebBrowser _browserStampa;

        /// <summary>
        /// Before the dialog opens, sets the page-setup values the browser control reads from the
        /// current user's registry: a blank header and footer and 0.5 margins on each side. The
        /// values stay in the registry after printing, and nothing is written when the key does not
        /// exist.
        /// </summary>
        private void webBrowser_DocumentCompleted(object sender, System.Windows.Forms.WebBrowserDocumentCompletedEventArgs e)
        {
            var key = "Software\\Microsoft\\Internet Explorer\\PageSetup";
            using (var registrykey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key, true))
            {
                if (registrykey != null)
                {
                    registrykey.SetValue("footer", string.Empty);
                    registrykey.SetValue("header", string.Empty);
                    registrykey.SetValue("margin_left", "0.5");
                    registrykey.SetValue("margin_top", "0.5");
                    registrykey.SetValue("margin_right", "0.5");
                    registrykey.SetValue("margin_bottom", "0.5");
                }
            }

            ((System.Windows.Forms.WebBrowser)sender).ShowPrintDialog();
        }

        public ICommand BtnVisualizzaAllegatiClick { get; set; }
        /// <summary>
        /// Opens the attachments window for the selected invoice. The list reloads after it closes
        /// so changed attachment data shows.
        /// </summary>
        private void btnVisualizzaAllegatiClickExecute(object parameter)
        {
            IsFinestraOffuscata = true;

            Window win = new AllegatiWindow(_profiloSlezionato.ProfiloUtente, _fatturaSelezionata);
            win.Height = 600;
            win.Width = 800;
            win.Owner = _window;
            win.ShowDialog();

            IsFinestraOffuscata = false;
            caricaFatture();
        }

        public ICommand BtnInviaNotifica { get; set; }
        /// <summary>
        /// Sends the acceptance notification for the selected received invoice after confirmation.
        /// Any answer other than Invia, Escape included, cancels. Unlike most handlers, the error
        /// shown is the outer exception's message.
        /// </summary>
        private async void btnInviaNotificaExecute(object parameter)
        {
            var res = await showMessageAsync("Notifica Accettazione", "Inviare la notifica di accettazione al Cedente/Prestatore per la fattura selezionata?", MessageDialogStyle.AffirmativeAndNegative, "Invia", "Annulla");
            if (res != MessageDialogResult.Affirmative)
            {
                return;
            }
            inizioCaricamento();
            try
            {
                await _logic.InviaNotificaAccettazione(_profiloSlezionato.ProfiloUtente, _fatturaSelezionata);
                fineCaricamento();
                await showMessageAsync("Notifica Accettazione", "Notifica di accettazione inviata.");
            }
            catch (Exception ex)
            {
                fineCaricamento();
                await showMessageAsync("Errore Notifica Accettazione", ex.Message);
            }
        }

        public ICommand BtnEsportaXmlCommand { get; set; }
        /// <summary>
        /// Gets the XML file path of the selected invoice from the logic, then offers a save dialog
        /// named after that file and copies it there. A file already at the chosen path is
        /// overwritten. Cancelling the dialog copies nothing.
        /// </summary>
        private async void btnEsportaXmlCommandExecute(object parameter)
        {
            string filePathFattura = string.Empty;
            try
            {
                inizioCaricamento();
                filePathFattura = await _logic.EsportaFatturaXml(_profiloSlezionato.ProfiloUtente, _fatturaSelezionata);

                fineCaricamento();
            }
            catch (Exception ex)
            {
                fineCaricamento();
                await showMessageAsync("Errore esportazione fattura", ex.Message);
                return;
            }

            var dlg = new SaveFileDialog();
            dlg.FileName = Path.GetFileNameWithoutExtension(filePathFattura);
            dlg.DefaultExt = ".xml";
            dlg.Filter = "Xml files (.xml)|*.xml";
            bool? result = dlg.ShowDialog();
            if (result == true)
            {
                string filepath = dlg.FileName;
                try
                {
                    File.Copy(filePathFattura, filepath, true);
                }
                catch (Exception ex)
                {
                    await showMessageAsync("Errore esportazione fattura", ex.Message);
                }
            }
        }

        public ICommand BtnVerificaAggiornamentiCommand { get; set; }
        /// <summary>
        /// Manual update check. controlloAggiornamenti handles its own messages, so this catch only
        /// shows errors that escape it.
        /// </summary>
        private async void btnVerificaAggiornamentiExecute(object parameter)
        {
            try
            {
                await controlloAggiornamenti();
            }
            catch (Exception ex)
            {
                await showMessageAsync("Errore controllo aggiornamenti", ex.Message);
                return;
            }
        }

        /// <summary>
        /// Handles clicks bubbling from the invoice list. The meaning of a button's
        /// CommandParameter depends on the current view.
        /// </summary>
        public async void ListaFatturePanel_Click(object sender, RoutedEventArgs e)
        {
            // Only clicks whose original source is exactly a Button count. The GetType comparison
            // excludes subclasses.
            if (e != null && e.OriginalSource != null && e.OriginalSource.GetType() == typeof(Button))
            {
                Button btn = (Button)e.OriginalSource;
                if (btn.CommandParameter != null)
                {
                    // In the to-send view the parameter is the file name, which is deleted after
                    // confirmation, and the list then reloads.
                    if (_profiloSlezionato.TipoItem == TipoMenuItem.DaInviare)
                    {
                        string nomeFile = btn.CommandParameter.ToString();
                        var res = await showMessageAsync("Elimina file", $"Sei sicuro di voler eliminare il file {nomeFile}?", MessageDialogStyle.AffirmativeAndNegative, "Elimina", "Annulla");
                        if (res == MessageDialogResult.Affirmative)
                        {
                            try
                            {
                                _logic.EliminaFileDaInviare(_profiloSlezionato.ProfiloUtente, AnnoSelezionato, nomeFile);
                                caricaFatture();
                            }
                            catch (Exception ex)
                            {
                                while (ex.InnerException != null)
                                {
                                    ex = ex.InnerException;
                                }
                                await showMessageAsync("Errore eliminazione fattura", ex.Message);
                            }
                        }
                    }
                    // In the sent view the parameter is the document number and the client's VAT
                    // number joined by an underscore, so document 12 for VAT 999 gives 12_999. The
                    // first matching row's list of sends is toggled, and the view is refreshed so
                    // the row redraws.
                    if (_profiloSlezionato.TipoItem == TipoMenuItem.Inviate)
                    {
                        string numFattPivaCliente = btn.CommandParameter.ToString();
                        FatturaMetadata fatt = MetadataFatture.Where(mf => $"{mf.NumeroDocumento}_{mf.PartitaIvaCliente}" == numFattPivaCliente).FirstOrDefault();
                        if (fatt != null)
                        {
                            fatt.ListaInviiAperta = !fatt.ListaInviiAperta;
                        }
                        MetadataFattureView.Refresh();
                    }
                }
            }
        }

        /// <summary>
        /// Selects the row of a double-clicked grid cell. It climbs from the cell's TextBlock to
        /// its DataGridRow and sets FatturaSelezionata from the row's item.
        /// </summary>
        public void ListaFatturePanel_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (e != null && e.OriginalSource != null && e.OriginalSource.GetType() == typeof(TextBlock))
            {
                var textBlock = (TextBlock)e.OriginalSource;
                if (textBlock.Parent?.GetType() == typeof(DataGridCell))
                {
                    // The chain follows the default DataGrid row template: cell, cells panel,
                    // items presenter, cells presenter, scrolling grid, border, row. A different
                    // template makes one of the casts throw.
                    var cellsPanel = VisualTreeHelper.GetParent((DataGridCell)textBlock.Parent);
                    if (cellsPanel != null)
                    {
                        var itemsPresenter = VisualTreeHelper.GetParent((DataGridCellsPanel)cellsPanel);
                        if (itemsPresenter != null)
                        {
                            var cellsPresenter = VisualTreeHelper.GetParent((ItemsPresenter)itemsPresenter);
                            if (cellsPresenter != null)
                            {
                                var scrollingGrid = VisualTreeHelper.GetParent((DataGridCellsPresenter)cellsPresenter);
                                if (scrollingGrid != null)
                                {
                                    var border = VisualTreeHelper.GetParent((SelectiveScrollingGrid)scrollingGrid);
                                    if (border != null)
                                    {
                                        var rowtemp = VisualTreeHelper.GetParent((Border)border);
                                        if (rowtemp != null)
                                        {
                                            var row = (DataGridRow)rowtemp;
                                            FatturaMetadata fatturaMetadata = (FatturaMetadata)row.Item;
                                            // Set through the property so the preview loads.
                                            FatturaSelezionata = fatturaMetadata;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Cancels the status update started by btnAggiornaInviateClickExecute or caricaFatture. It
        /// does nothing before the first update.
        /// </summary>
        public void BtnInterrompi_Click(object sender, RoutedEventArgs e)
        {
            if (_taskCancellation != null)
            {
                _taskCancellation.Cancel();
            }
        }

        #endregion

        #endregion

        #region Proprietà

        #region Versione Software

        /// <summary>
        /// Title text carrying the global version number.
        /// </summary>
        public string Versione
        {
            get { return string.Format("Wellatro s.r.l. - jalnoRix Fattura Elettronica v{0}", FatturaGlobal.Versione); }
        }

        #endregion

        #region Errori

        public static int Errors { get; set; }

        #endregion

        #region Profili

        /// <summary>
        /// Profile headers, each with its view items as children. updateListaProfili rebuilds the
        /// whole list.
        /// </summary>
        public ObservableCollection<MenuItem> ListaProfili { get; private set; }

        /// <summary>
        /// Holds the selected view item, whose TipoItem drives loading, filtering and printing. It
        /// holds a profile header only when one was set through ProfiloSelezionato.
        /// </summary>
        private MenuItem _profiloSlezionato = null;
        public MenuItem ProfiloSelezionato
        {
            get { return _profiloSlezionato; }
            set
            {
                // Reselecting the same item only re-raises the change so the bound control shows
                // it again.
                if (_profiloSlezionato != null && _profiloSlezionato.Equals(value))
                {
                    RaisePropertyChanged(PROP_ProfiloSelezionato);
                    return;
                }
                // A view item is handed to selectProfilo with its parent header, and that method
                // writes the field itself. A null value reaches value.TipoItem and throws.
                if (value.TipoItem != TipoMenuItem.Profilo)
                {
                    selectProfilo(value.ItemPadre, value);
                }
                else
                {
                    // A profile header: its TipoItem is Profilo, so both status selectors end
                    // hidden. caricaFatture then clears the list if unlicensed, or otherwise stops
                    // at its header check.
                    _profiloSlezionato = value;
                    if (_profiloSlezionato.TipoItem == TipoMenuItem.Inviate)
                    {
                        StatiFattureFiltroVisibile = true;
                        StatiFattureRicevuteFiltroVisibile = false;
                    }
                    else if (_profiloSlezionato.TipoItem == TipoMenuItem.Ricevute)
                    {
                        StatiFattureFiltroVisibile = false;
                        StatiFattureRicevuteFiltroVisibile = true;
                    }
                    else
                    {
                        StatiFattureFiltroVisibile = false;
                        StatiFattureRicevuteFiltroVisibile = false;
                    }
                    StatoFatturaFiltroSel = StatoFatturaFiltro.Tutte;
                    StatoFatturaRicevutaFiltroSel = StatoFatturaRicevutaFiltro.Tutte;
                    caricaFatture();
                }
                RaisePropertyChanged(PROP_ProfiloSelezionato);
            }
        }

        /// <summary>
        /// Send actions are shown only when sending is enabled globally, the same flag that decides
        /// whether to-send items exist.
        /// </summary>
        public Boolean InviaVisibile
        {
            get
            {
                return FatturaGlobal.ConInvio;
            }
        }

        #region Attivazione Profilo

        /// <summary>
        /// Activation of the selected year. Its Anno and NumeroFatture give the credits in
        /// aggiornaFattureRimanenti. Setting it re-raises IsLicenziato.
        /// </summary>
        private LottoFatture _attivazioneProfilo = null;
        public LottoFatture AttivazioneProfilo
        {
            get
            {
                return _attivazioneProfilo;
            }
            set
            {
                _attivazioneProfilo = value;
                RaisePropertyChanged(() => AttivazioneProfilo);
                RaisePropertyChanged(() => IsLicenziato);
            }
        }

        /// <summary>
        /// Invoices still allowed this year. Every download and send command refuses to start at
        /// zero or below, and setting it re-raises IsLicenziato.
        /// </summary>
        private int _fattureRimanenti = 0;
        public int FattureRimanenti
        {
            get
            {
                return _fattureRimanenti;
            }
            set
            {
                _fattureRimanenti = value;
                RaisePropertyChanged(() => FattureRimanenti);
                RaisePropertyChanged(() => IsLicenziato);
            }
        }

        public bool FatturaEliminabile
        {
            get
            {
                return _profiloSlezionato.TipoItem == TipoMenuItem.DaInviare;
            }
        }

        /// <summary>
        /// Licensed only with an activation and at least one credit left. When unlicensed,
        /// caricaFatture empties the list.
        /// </summary>
        public bool IsLicenziato
        {
            get
            {
                return (AttivazioneProfilo != null) && _fattureRimanenti > 0;
            }
        }

        #endregion

        #endregion

        #region Numero Fatture

        /// <summary>
        /// Counts every loaded row, not only those that pass the filter: with 42 sent invoices
        /// loaded it reads "Fatture inviate: 42". A profile header gives an empty type word.
        /// caricaFatture raises it after each load.
        /// </summary>
        public String NumeroFattureCaricate
        {
            get
            {
                String targetItem = String.Empty;
                if (_profiloSlezionato == null)
                {
                    return String.Empty;
                }
                switch (_profiloSlezionato.TipoItem)
                {
                    case TipoMenuItem.DaInviare:
                        targetItem = "da inviare";
                        break;
                    case TipoMenuItem.Inviate:
                        targetItem = "inviate";
                        break;
                    case TipoMenuItem.Ricevute:
                        targetItem = "ricevute";
                        break;
                }
                int numFatt = MetadataFatture.Count();
                return String.Format("Fatture {0}: {1}", targetItem, numFatt);
            }
        }

        #endregion

        #region Metadata Fatture

        public ObservableCollection<FatturaMetadata> MetadataFatture { get; set; }
        /// <summary>
        /// WPF's default view of MetadataFatture. The filter set in the constructor lives on this
        /// view, and Refresh reruns it.
        /// </summary>
        public ICollectionView MetadataFattureView
        {
            get { return CollectionViewSource.GetDefaultView(MetadataFatture); }
        }

        private FatturaMetadata _fatturaSelezionata = null;
        /// <summary>
        /// A new invoice resets the preview type and loads its preview. Null shows the empty page.
        /// </summary>
        public FatturaMetadata FatturaSelezionata
        {
            get { return _fatturaSelezionata; }
            set
            {
                // Setting the same invoice again does nothing, so the preview is not reloaded.
                if (_fatturaSelezionata != null && _fatturaSelezionata.Equals(value))
                {
                    return;
                }
                _fatturaSelezionata = value;
                // Each new selection returns the preview to the AssoSoftware stylesheet. The field
                // is set directly, so the preview is loaded once, below.
                _tipoPreview = TipoPreview.Default;
                RaisePropertyChanged(() => TipoPreview);
                if (_fatturaSelezionata != null)
                {
                    caricaPreviewFattura();
                }
                else
                {
                    HtmlPreview = BaseHtmlPreview;
                }
                RaisePropertyChanged(() => VisualizzaEsportaXml);
                RaisePropertyChanged(() => FatturaSelezionata);
            }
        }

        /// <summary>
        /// NumeroAllegati, AllegatiPresenti, ErroriNotifiche and NomeFileVisualizzato read the
        /// selected invoice. caricaPreviewFattura raises them by name after each load.
        /// </summary>
        public String NumeroAllegati
        {
            get
            {
                if (_fatturaSelezionata == null)
                {
                    return null;
                }
                return _fatturaSelezionata.NumeroAllegati;
            }
        }

        /// <summary>
        /// Attachments are editable for to-send invoices, so the button is always enabled there.
        /// For other invoices it is enabled only when attachments exist. Reading this also raises
        /// IconaBtnAllegati so the icon follows.
        /// </summary>
        public bool AllegatiPresenti
        {
            get
            {
                if (_fatturaSelezionata == null)
                {
                    return false;
                }
                var result = _fatturaSelezionata.StatoFattura == StatoFattura.DaInviare || _fatturaSelezionata.AllegatiPresenti;
                RaisePropertyChanged(() => IconaBtnAllegati);
                return result;
            }
        }

        /// <summary>
        /// Edit icon for to-send invoices, eye icon for any other invoice or with no selection.
        /// </summary>
        public string IconaBtnAllegati
        {
            get
            {
                if (_fatturaSelezionata == null)
                {
                    return "EyeRegular";
                }
                if (_fatturaSelezionata.StatoFattura != StatoFattura.DaInviare)
                {
                    return "EyeRegular";
                }
                return "EditRegular";
            }
        }

        /// <summary>
        /// To-send invoices show their formal error count, others a notifications label. These
        /// match the two branches of btnInfoErroriNotificheClickExecute.
        /// </summary>
        public String ErroriNotifiche
        {
            get
            {
                if (_fatturaSelezionata == null)
                {
                    return String.Empty;
                }
                if (_fatturaSelezionata.StatoFattura == StatoFattura.DaInviare)
                {
                    return "Errori: " + _fatturaSelezionata.NumeroErrori;
                }
                else
                {
                    return "Notifiche";
                }
            }
        }

        public String NomeFileVisualizzato
        {
            get
            {
                if (_fatturaSelezionata == null)
                {
                    return String.Empty;
                }
                // Every invoice state takes the default branch and shows the file name.
                switch (_fatturaSelezionata.StatoFattura)
                {
                    default: return "Nome File: " + _fatturaSelezionata.NomeFile;
                }
            }
        }

        /// <summary>
        /// XML export is offered only for invoices no longer to send, which matches the invoices
        /// btnEsportaXmlCommandExecute works on.
        /// </summary>
        public bool VisualizzaEsportaXml
        {
            get
            {
                if (_fatturaSelezionata == null)
                {
                    return false;
                }
                return _fatturaSelezionata.StatoFattura != StatoFattura.DaInviare;
            }
        }

        private Boolean _mostraDownloadBtn = false;
        public Boolean MostraDownloadBtn
        {
            get
            {
                return _mostraDownloadBtn;
            }
            set
            {
                if (_mostraDownloadBtn.Equals(value)) return;
                _mostraDownloadBtn = value;
                RaisePropertyChanged(PROP_MostraDownloadBtn);
            }
        }

        private String _htmlPreview = BaseHtmlPreview;
        /// <summary>
        /// Visibility follows content: any HTML other than the empty page shows the pane.
        /// showMessageAsync also hides the pane for the length of a dialog.
        /// </summary>
        public String HtmlPreview
        {
            get
            {
                return _htmlPreview;
            }
            set
            {
                if (_htmlPreview.Equals(value)) return;
                _htmlPreview = value;
                IsPreviewVisibile = _htmlPreview != BaseHtmlPreview;
                RaisePropertyChanged(PROP_HtmlPreview);
            }
        }

        private Boolean _isPreviewVisibile = false;
        public Boolean IsPreviewVisibile
        {
            get
            {
                return _isPreviewVisibile;
            }
            set
            {
                if (_isPreviewVisibile.Equals(value)) return;
                _isPreviewVisibile = value;
                RaisePropertyChanged(PROP_IsPreviewVisibile);
            }
        }

        private IList<TipoPreview> _tipiPreview;
        public IList<TipoPreview> TipiPreview
        {
            get
            {
                return _tipiPreview;
            }
        }

        private TipoPreview _tipoPreview;
        /// <summary>
        /// Changing the stylesheet reconverts the selected invoice. The FatturaSelezionata setter
        /// writes the field directly so a new selection converts only once.
        /// </summary>
        public TipoPreview TipoPreview
        {
            get
            {
                return _tipoPreview;
            }
            set
            {
                if (value == _tipoPreview)
                {
                    return;
                }
                _tipoPreview = value;
                if (_fatturaSelezionata != null)
                {
                    caricaPreviewFattura();
                }
                RaisePropertyChanged(() => TipoPreview);
            }
        }

        #endregion

        #region Filtri

        #region Mesi

        /// <summary>
        /// Headers of the month tabs. The index of each header is its month number, and 0 means all
        /// months.
        /// </summary>
        string[] _mesi = new string[] { "Tutti", "Gen", "Feb", "Mar", "Apr", "Mag", "Giu", "Lug", "Ago", "Set", "Ott", "Nov", "Dic" };
        public ObservableCollection<TabItem> MesiFiltro { get; set; }

        private int _meseSelezionato = 0;
        /// <summary>
        /// A month change reloads or refilters the list and rebuilds the names for that month.
        /// </summary>
        public int MeseSelezionato
        {
            get
            {
                return _meseSelezionato;
            }
            set
            {
                if (_meseSelezionato.Equals(value))
                {
                    return;
                }
                _meseSelezionato = value;
                RaisePropertyChanged(PROP_MeseSelezionato);
                // To-send invoices are loaded for the whole year and filtered by month in
                // FattureFilter, but sent and received ones are loaded per month, so only those
                // reload. caricaFatture is async void, so the lines below run before it finishes,
                // and it rebuilds the names again at its end.
                if (_profiloSlezionato.TipoItem != TipoMenuItem.DaInviare)
                {
                    caricaFatture();
                }
                MetadataFattureView.Refresh();
                caricaFiltriClientiFornitori();
            }
        }

        #endregion

        #region Anni

        /// <summary>
        /// Years shown as tabs, ascending, in tab order. aggiornaFiltroAnni sets it.
        /// </summary>
        List<int> _anniFiltro = new List<int>();
        public ObservableCollection<TabItem> AnniFiltro { get; set; }

        private int _annoSelezionato = 0;
        /// <summary>
        /// The field stays 0 until a year is chosen and reads as the current year in the meantime.
        /// The setter has no equality check and does not reload anything. Only the
        /// AnnoSelezionatoIndex setter does.
        /// </summary>
        public int AnnoSelezionato
        {
            get
            {
                if (_annoSelezionato == 0)
                {
                    return DateTime.Now.Year;
                }
                return _annoSelezionato;
            }
            set
            {
                _annoSelezionato = value;
                RaisePropertyChanged(PROP_AnnoSelezionato);
                RaisePropertyChanged(() => AnnoSelezionatoIndex);
            }
        }

        /// <summary>
        /// Returns -1 when there is no year list or the year is not in it, as before the first
        /// load, when the field is still 0.
        /// </summary>
        public int AnnoSelezionatoIndex
        {
            get
            {
                if (_anniFiltro == null)
                {
                    return -1;
                }
                if (_anniFiltro.Count == 0)
                {
                    return -1;
                }
                return _anniFiltro.IndexOf(_annoSelezionato);
            }
            // Set from the year tabs. It picks the year at that index, then reloads the
            // activation, credits and invoices through cambiaAnno. An index outside the list, -1
            // included, throws.
            set
            {
                AnnoSelezionato = _anniFiltro.ElementAt(value);
                cambiaAnno();
            }
        }

        #endregion

        private String _txtCerca = "";
        /// <summary>
        /// Free search text. FattureFilter matches it against names when no name is chosen, and
        /// always against document numbers.
        /// </summary>
        public String TxtCerca
        {
            get
            {
                return _txtCerca;
            }
            set
            {
                if (_txtCerca.Equals(value))
                {
                    return;
                }
                _txtCerca = value;
                RaisePropertyChanged(PROP_TxtCerca);
                MetadataFattureView.Refresh();
            }
        }

        private IList<StatoFatturaFiltro> _statiFattureFiltro;
        public IList<StatoFatturaFiltro> StatiFattureFiltro
        {
            get
            {
                return _statiFattureFiltro;
            }
        }

        private StatoFatturaFiltro _statoFatturaFiltroSel;
        /// <summary>
        /// Groups provider statuses for sent invoices. The selector is visible only in the sent
        /// view, and each switch of profile or view resets it to Tutte.
        /// </summary>
        public StatoFatturaFiltro StatoFatturaFiltroSel
        {
            get
            {
                return _statoFatturaFiltroSel;
            }
            set
            {
                if (value == _statoFatturaFiltroSel)
                {
                    return;
                }
                _statoFatturaFiltroSel = value;
                RaisePropertyChanged(() => StatoFatturaFiltroSel);
                MetadataFattureView.Refresh();
            }
        }

        private Boolean _statiFattureFiltroVisibile = false;
        public Boolean StatiFattureFiltroVisibile
        {
            get
            {
                return _statiFattureFiltroVisibile;
            }
            set
            {
                _statiFattureFiltroVisibile = value;
                RaisePropertyChanged(() => StatiFattureFiltroVisibile);
            }
        }

        private IList<StatoFatturaRicevutaFiltro> _statiFattureRicevuteFiltro;
        public IList<StatoFatturaRicevutaFiltro> StatiFattureRicevuteFiltro
        {
            get
            {
                return _statiFattureRicevuteFiltro;
            }
        }

        private StatoFatturaRicevutaFiltro _statoFatturaRicevutaFiltroSel;
        /// <summary>
        /// Read/printed filter. It applies in every view but is shown only for received invoices.
        /// </summary>
        public StatoFatturaRicevutaFiltro StatoFatturaRicevutaFiltroSel
        {
            get
            {
                return _statoFatturaRicevutaFiltroSel;
            }
            set
            {
                if (value == _statoFatturaRicevutaFiltroSel)
                {
                    return;
                }
                _statoFatturaRicevutaFiltroSel = value;
                RaisePropertyChanged(() => StatoFatturaRicevutaFiltroSel);
                MetadataFattureView.Refresh();
            }
        }

        private bool _statiFattureRicevuteFiltroVisibile = false;
        public bool StatiFattureRicevuteFiltroVisibile
        {
            get
            {
                return _statiFattureRicevuteFiltroVisibile;
            }
            set
            {
                _statiFattureRicevuteFiltroVisibile = value;
                RaisePropertyChanged(() => StatiFattureRicevuteFiltroVisibile);
            }
        }

        #endregion

        #region Clienti/Fornitori

        private String _lblCercaClienteFornitore = "";
        public String LblCercaClienteFornitore
        {
            get
            {
                return _lblCercaClienteFornitore;
            }
            set
            {
                // Label switched between clients and suppliers by caricaFiltriClientiFornitori.
                if (_lblCercaClienteFornitore.Equals(value))
                {
                    return;
                }
                _lblCercaClienteFornitore = value;
                RaisePropertyChanged(PROP_LblCercaClienteFornitore);
            }
        }

        private String _txtCercaClienteFornitore = "";
        /// <summary>
        /// Filters the name list, not the invoices. caricaFiltriClientiFornitori clears it each
        /// time it rebuilds the list.
        /// </summary>
        public String TxtCercaClienteFornitore
        {
            get
            {
                return _txtCercaClienteFornitore;
            }
            set
            {
                if (_txtCercaClienteFornitore.Equals(value))
                {
                    return;
                }
                _txtCercaClienteFornitore = value;
                RaisePropertyChanged(PROP_TxtCercaClienteFornitore);
                ListaClientiFornitoriView.Refresh();
            }
        }

        public ObservableCollection<String> ListaClientiFornitori { get; set; }
        public ICollectionView ListaClientiFornitoriView
        {
            get { return CollectionViewSource.GetDefaultView(ListaClientiFornitori); }
        }

        private String _clienteFornitoreSelezionato = "";
        /// <summary>
        /// TUTTI is stored as an empty string, which FattureFilter reads as no name chosen, so it
        /// falls back to TxtCerca. A null value is stored as null, and the next set always passes
        /// the equality check.
        /// </summary>
        public String ClienteFornitoreSelezionato
        {
            get
            {
                return _clienteFornitoreSelezionato;
            }
            set
            {
                if (_clienteFornitoreSelezionato != null && _clienteFornitoreSelezionato.Equals(value))
                {
                    return;
                }
                _clienteFornitoreSelezionato = value == "TUTTI" ? "" : value;
                RaisePropertyChanged(PROP_ClienteFornitoreSelezionato);
                MetadataFattureView.Refresh();
            }
        }

        #endregion

        #region Gestione Visualizzazione

        private Boolean _isFinestraOffuscata = false;
        /// <summary>
        /// Dims the window. Both modal windows and loading set it, and since it is a plain flag,
        /// whichever clears it first undims.
        /// </summary>
        public Boolean IsFinestraOffuscata
        {
            get
            {
                return _isFinestraOffuscata;
            }
            set
            {
                if (_isFinestraOffuscata.Equals(value)) return;
                _isFinestraOffuscata = value;
                RaisePropertyChanged(PROP_FinestraOffuscata);
            }
        }

        private Boolean _isProgressVisible = false;
        /// <summary>
        /// Shows the progress indicator between inizioCaricamento and fineCaricamento.
        /// </summary>
        public Boolean IsProgressVisible
        {
            get
            {
                return _isProgressVisible;
            }
            set
            {
                if (_isProgressVisible.Equals(value)) return;
                _isProgressVisible = value;
                RaisePropertyChanged(PROP_IsProgressVisible);
            }
        }

        private bool _btnInterrompiVisibile = false;
        /// <summary>
        /// Shows the stop button only while a sent-invoice status update runs.
        /// </summary>
        public bool BtnInterrompiVisibile
        {
            get { return _btnInterrompiVisibile; }
            set
            {
                _btnInterrompiVisibile = value;
                RaisePropertyChanged(() => BtnInterrompiVisibile);
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Checks for an update, asks to download it, asks again to install it, then starts the
        /// installer and closes the application. Each error ends loading and returns. At startup it
        /// runs only after a first check found an update.
        /// </summary>
        private async Task controlloAggiornamenti()
        {
            inizioCaricamento();
            string nomeFile = string.Empty;
            try
            {
                nomeFile = _logic.VerificaAggiornamento();
            }
            catch (Exception ex)
            {
                while (ex.InnerException != null)
                {
                    ex = ex.InnerException;
                }
                await showMessageAsync("Errore Aggiornamento", ex.Message);
                fineCaricamento();
                return;
            }

            if (!string.IsNullOrEmpty(nomeFile))
            {
                var res = await showMessageAsync("Aggiornamenti", "E' stato trovato un aggiornamento, per scaricarlo cliccare sul pulsane Scarica.", MessageDialogStyle.AffirmativeAndNegative, "Scarica", "Annulla");
                if (res == MessageDialogResult.Affirmative)
                {
                    inizioCaricamento();
                    string installer = string.Empty;
                    try
                    {
                        installer = await _logic.ScaricaAggiornamento(nomeFile);
                    }
                    catch (Exception ex)
                    {
                        await showMessageAsync("Errore Aggiornamento", ex.Message);
                        fineCaricamento();
                        return;
                    }
                    var res2 = await showMessageAsync("Aggiornamenti", "L'aggiornamento è stato scaricato. Per installarlo cliccare su Installa, il programma verrà chiuso e si avvierà l'installazione.", MessageDialogStyle.AffirmativeAndNegative, "Installa", "Annulla");
                    if (res2 == MessageDialogResult.Affirmative)
                    {
                        // Starts the downloaded installer and shuts the application down without
                        // further saving here.
                        Process.Start(installer);
                        System.Windows.Application.Current.Shutdown();
                    }
                }
            }
            else
            {
                await showMessageAsync("Aggiornamenti", "Non ci sono aggiornamenti disponibili.");
            }
            fineCaricamento();
        }

        /// <summary>
        /// Replaces the whole tree with one header per profile. Each header's children are the
        /// to-send item, only when sending is enabled, then the sent and received items, so a
        /// header has three children or two.
        /// </summary>
        private void updateListaProfili(List<ProfiloUtente> profili)
        {
            if (ListaProfili == null)
                ListaProfili = new ObservableCollection<MenuItem>();
            ListaProfili.Clear();
            foreach (var p in profili)
            {
                var mi = new MenuItem(this);
                mi.ProfiloUtente = p;
                mi.NomeItem = p.NomeProfilo;
                mi.TipoItem = TipoMenuItem.Profilo;
                var subMenus = new ObservableCollection<MenuItem>();
                if (FatturaGlobal.ConInvio)
                {
                    // ItemPadre links each view item back to its header, which the
                    // ProfiloSelezionato setter and selectProfilo use.
                    subMenus.Add(new MenuItem(this) { ProfiloUtente = p, NomeItem = "Da Inviare", TipoItem = TipoMenuItem.DaInviare, ItemPadre = mi });
                }
                subMenus.Add(new MenuItem(this) { ProfiloUtente = p, NomeItem = "Inviate", TipoItem = TipoMenuItem.Inviate, ItemPadre = mi });
                subMenus.Add(new MenuItem(this) { ProfiloUtente = p, NomeItem = "Ricevute", TipoItem = TipoMenuItem.Ricevute, ItemPadre = mi });
                mi.Items = subMenus;

                ListaProfili.Add(mi);
            }
        }

        /// <summary>
        /// Builds the year tabs from the profile's activation codes and selects a year. The
        /// requested year is kept when listed, otherwise the current year.
        /// </summary>
        private async Task aggiornaFiltroAnni(int? annoSelezionato = null)
        {
            var currYear = DateTime.Now.Year;
            List<LottoFatture> lotti = new List<LottoFatture>();
            List<int> anni = new List<int>();
            try
            {
                inizioCaricamento();
                lotti = await _logic.GetCodiciAttivazioneUtente(_profiloSlezionato.ProfiloUtente);
                fineCaricamento();
            }
            catch (Exception ex)
            {
                fineCaricamento();
                await showMessageAsync("Errore caricamento codici attivazione utente", ex.Message);
                return;
            }
            // The current year is always offered. Codes for two past years plus none for the
            // current one give three tabs, the current year last. Duplicates are removed and the
            // years sorted.
            if (lotti.Count > 0)
            {
                anni = lotti.Select(l => l.Anno).ToList();
                if (!anni.Contains(currYear))
                {
                    anni.Add(currYear);
                }
            }
            else
            {
                anni.Add(currYear);
            }
            anni = anni.Distinct().ToList();
            anni.Sort();
            _anniFiltro = anni;
            AnniFiltro = new ObservableCollection<TabItem>();
            foreach (var a in anni)
            {
                AnniFiltro.Add(new TabItem { Header = a.ToString() });
            }
            RaisePropertyChanged(() => AnniFiltro);

            // No year requested, or 0 from the raw field, matches no tab, so the current year is
            // chosen. The final fallback is never reached, since the current year is always in the
            // list.
            var currSelect = -1;
            if (annoSelezionato != null)
            {
                currSelect = annoSelezionato.Value;
            }
            if (anni.Contains(currSelect))
            {
                AnnoSelezionato = currSelect;
            }
            else if (anni.Contains(currYear))
            {
                AnnoSelezionato = currYear;
            }
            else
            {
                AnnoSelezionato = anni.ElementAt(0);
            }
        }

        /// <summary>
        /// Selects a view item under its header. Year and credits are loaded first, then the tree
        /// highlight is set, the status selectors are reset and the invoices load.
        /// </summary>
        private async void selectProfilo(MenuItem item, MenuItem subItem)
        {
            // The field is written directly. Setting ProfiloSelezionato with a view item would
            // call this method again.
            _profiloSlezionato = subItem;
            // The year list, then the activation and credits of the selected year, are loaded
            // before the invoices, which need them.
            await aggiornaFiltroAnni(_annoSelezionato);
            await aggiornaAttivazioneProfilo(item);
            // Every header and child is collapsed and deselected, so exactly one header is
            // expanded and one child selected afterwards.
            foreach (var mi in ListaProfili)
            {
                mi.IsExpanded = false;
                mi.IsSelected = false;
                foreach (var it in mi.Items)
                {
                    it.IsExpanded = false;
                    it.IsSelected = false;
                }
            }
            item.IsExpanded = true;
            subItem.IsSelected = true;
            if (_profiloSlezionato.TipoItem == TipoMenuItem.Inviate)
            {
                StatiFattureFiltroVisibile = true;
                StatiFattureRicevuteFiltroVisibile = false;
            }
            else if (_profiloSlezionato.TipoItem == TipoMenuItem.Ricevute)
            {
                StatiFattureFiltroVisibile = false;
                StatiFattureRicevuteFiltroVisibile = true;
            }
            else
            {
                StatiFattureFiltroVisibile = false;
                StatiFattureRicevuteFiltroVisibile = false;
            }
            StatoFatturaFiltroSel = StatoFatturaFiltro.Tutte;
            StatoFatturaRicevutaFiltroSel = StatoFatturaRicevutaFiltro.Tutte;
            caricaFatture();
        }

        /// <summary>
        /// Loads the activation for the selected year, then its remaining credits. On a failure
        /// the profile has no activation.
        /// </summary>
        private async Task aggiornaAttivazioneProfilo(MenuItem item)
        {
            try
            {
                // The year comes from AnnoSelezionato, which aggiornaFiltroAnni has set when this
                // runs from selectProfilo.
                AttivazioneProfilo = await _logic.GetAttivazioneProfilo(item.ProfiloUtente, AnnoSelezionato);
                await aggiornaFattureRimanenti();
            }
            catch (Exception ex)
            {
                AttivazioneProfilo = null;
                await showMessageAsync("Errore", ex.Message);
            }
        }

        /// <summary>
        /// Runs after the year tab changes. The activation and credits of the new year are loaded
        /// before the invoices, which need them.
        /// </summary>
        private async void cambiaAnno()
        {
            await aggiornaAttivazioneProfilo(_profiloSlezionato);
            caricaFatture();
        }

        /// <summary>
        /// Rebuilds the name list from the loaded rows of the selected month, with clients for the
        /// to-send and sent views and suppliers for received ones. Any other view leaves it
        /// untouched.
        /// </summary>
        private void caricaFiltriClientiFornitori()
        {
            if (MetadataFatture == null)
            {
                return;
            }
            if (_profiloSlezionato == null)
            {
                return;
            }
            if (_profiloSlezionato.ProfiloUtente == null)
            {
                return;
            }
            if (_profiloSlezionato.TipoItem == TipoMenuItem.Profilo)
            {
                return;
            }
            // The search text is cleared first, so every rebuilt list is shown unfiltered.
            TxtCercaClienteFornitore = "";
            List<string> nominativi = new List<string>();
            switch (_profiloSlezionato.TipoItem)
            {
                case TipoMenuItem.DaInviare:
                    LblCercaClienteFornitore = "Filtro Clienti: ";
                    if (MeseSelezionato == 0)
                    {
                        nominativi = nominativi.Concat(MetadataFatture.Select(d => d.DenominazioneCliente).Distinct()).ToList();
                    }
                    else
                    {
                        nominativi = nominativi.Concat(MetadataFatture.Where(d => d.Mese == MeseSelezionato).Select(d => d.DenominazioneCliente).Distinct()).ToList();
                    }
                    break;
                case TipoMenuItem.Inviate:
                    LblCercaClienteFornitore = "Filtro Clienti: ";
                    if (MeseSelezionato == 0)
                    {
                        nominativi = nominativi.Concat(MetadataFatture.Select(d => d.DenominazioneCliente).Distinct()).ToList();
                    }
                    else
                    {
                        nominativi = nominativi.Concat(MetadataFatture.Where(d => d.Mese == MeseSelezionato).Select(d => d.DenominazioneCliente).Distinct()).ToList();
                    }
                    break;
                case TipoMenuItem.Ricevute:
                    LblCercaClienteFornitore = "Filtro Fornitori: ";
                    if (MeseSelezionato == 0)
                    {
                        nominativi = nominativi.Concat(MetadataFatture.Select(d => d.DenominazioneFornitore).Distinct()).ToList();
                    }
                    else
                    {
                        nominativi = nominativi.Concat(MetadataFatture.Where(d => d.Mese == MeseSelezionato).Select(d => d.DenominazioneFornitore).Distinct()).ToList();
                    }
                    break;
                default:
                    break;
            }
            // Names are sorted, then TUTTI is put first. The names C, A, B become TUTTI, A, B, C.
            nominativi = nominativi.OrderBy(c => c).ToList();
            nominativi = new List<string> { "TUTTI" }.Concat(nominativi).ToList();
            ListaClientiFornitori.Clear();
            foreach (var cliFor in nominativi)
            {
                ListaClientiFornitori.Add(cliFor);
            }
        }

        /// <summary>
        /// Loads the rows of the selected view. Sent and received views first download new invoices
        /// or refresh statuses when enough time has passed. The rows are then read through the
        /// logic on worker threads, sorted and shown, and the name list and credits are refreshed.
        /// </summary>
        private async void caricaFatture()
        {
            // Without a licence the list is emptied and nothing is downloaded.
            if (!IsLicenziato)
            {
                MetadataFatture.Clear();
                return;
            }
            if (_profiloSlezionato == null)
            {
                return;
            }
            if (_profiloSlezionato.ProfiloUtente == null)
            {
                return;
            }
            if (_profiloSlezionato.TipoItem == TipoMenuItem.Profilo)
            {
                return;
            }
            inizioCaricamento();

            List<FatturaMetadata> data = new List<FatturaMetadata>();
            if (_profiloSlezionato.TipoItem == TipoMenuItem.Inviate)
            {
                // Sent invoices are downloaded when the last download is more than 60 minutes old.
                // A download 45 minutes ago skips this and moves to the status update.
                var checkDownload = _logic.UltimoDownloadInviateAruba(_profiloSlezionato.ProfiloUtente, AnnoSelezionato);
                if ((DateTime.Now - checkDownload).TotalMinutes > 60)
                {
                    if (FattureRimanenti <= 0)
                    {
                        await showMessageAsync("Errore Attivazione", "Non hai abbastanza crediti per effettuare il download delle fatture, contatta il tuo fornitore per ottenere una nuova chiave di attivazione.");
                        return;
                    }
                    try
                    {
                        await _logic.DownloadFattureInviate(_profiloSlezionato.ProfiloUtente, AnnoSelezionato, checkDownload, false);
                    }
                    catch (Exception err)
                    {
                        await showMessageAsync("Errore caricamento fatture", err.Message);
                    }
                }
                else
                {
                    var checkAggiornamento = _logic.UltimoAggiornamentoInviateAruba(_profiloSlezionato.ProfiloUtente, AnnoSelezionato);
                    // An automatic status update runs only with at most 75 suspended invoices and
                    // more than 10 minutes since the last update. With 76 suspended invoices only
                    // the button runs it.
                    if (_logic.NumeroFattureSospese(_profiloSlezionato.ProfiloUtente, AnnoSelezionato) <= 75)
                    {
                        if ((DateTime.Now - checkAggiornamento).TotalMinutes > 10)
                        {
                            if (FattureRimanenti <= 0)
                            {
                                await showMessageAsync("Errore Attivazione", "Non hai abbastanza crediti per effettuare il download delle fatture, contatta il tuo fornitore per ottenere una nuova chiave di attivazione.");
                                return;
                            }
                            try
                            {
                                _taskCancellation = new CancellationTokenSource();
                                BtnInterrompiVisibile = true;
                                await _logic.AggiornaStatoFattureInviate(_profiloSlezionato.ProfiloUtente, AnnoSelezionato, _taskCancellation.Token);
                                BtnInterrompiVisibile = false;
                            }
                            catch (Exception err)
                            {
                                BtnInterrompiVisibile = false;
                                await showMessageAsync("Errore caricamento fatture", err.Message);
                            }
                        }
                    }
                }
            }
            if (_profiloSlezionato.TipoItem == TipoMenuItem.Ricevute)
            {
                var checkDownload = _logic.UltimoDownloadRicevuteAruba(_profiloSlezionato.ProfiloUtente, AnnoSelezionato);
                // Received invoices are downloaded when the last download is more than 30 minutes
                // old. A failed download is reported, and the rows already stored still load.
                if ((DateTime.Now - checkDownload).TotalMinutes > 30)
                {
                    if (FattureRimanenti <= 0)
                    {
                        await showMessageAsync("Errore Attivazione", "Non hai abbastanza crediti per effettuare il download delle fatture, contatta il tuo fornitore per ottenere una nuova chiave di attivazione.");
                        return;
                    }
                    try
                    {
                        await _logic.DownloadFattureRicevute(_profiloSlezionato.ProfiloUtente, AnnoSelezionato, checkDownload, false);
                    }
                    catch (Exception err)
                    {
                        await showMessageAsync("Errore caricamento fatture", err.Message);
                    }
                }
            }

            string erroriCopia = string.Empty;
            string erroriCarica = string.Empty;
            try
            {
                switch (_profiloSlezionato.TipoItem)
                {
                    case TipoMenuItem.DaInviare:
                        // The to-send view first copies files from the profile's configured
                        // folder, when one is set. Errors from that copy come back in erroriCopia
                        // and are shown after the list is filled.
                        if (!string.IsNullOrEmpty(_profiloSlezionato.ProfiloUtente.PathFattureDaInviare))
                        {
                            await Task.Run(() =>
                            {
                                _logic.CopiaFattureDaInviare(
                                    _profiloSlezionato.ProfiloUtente.PartitaIva,
                                    new string[] { _profiloSlezionato.ProfiloUtente.PathFattureDaInviare },
                                    AnnoSelezionato, out erroriCopia);
                            });
                        }
                        // Reading runs on a worker thread. Per-file errors come back in
                        // erroriCarica, and the month is not passed here because the filter
                        // applies it.
                        data = await Task.Run(() =>
                        {
                            return _logic.CaricaMetadataFattureDaInviare(_profiloSlezionato.ProfiloUtente.PartitaIva, AnnoSelezionato, out erroriCarica);
                        });
                        break;
                    case TipoMenuItem.Inviate:
                        data = await Task.Run(() =>
                        {
                            return _logic.CaricaMetadataFattureInviate(_profiloSlezionato.ProfiloUtente, AnnoSelezionato, _meseSelezionato);
                        });
                        break;
                    case TipoMenuItem.Ricevute:
                        data = await Task.Run(() =>
                        {
                            return _logic.CaricaMetadataFattureRicevute(_profiloSlezionato.ProfiloUtente, AnnoSelezionato, _meseSelezionato, false);
                        });
                        break;
                }
            }
            catch (Exception ex)
            {
                fineCaricamento();
                await showMessageAsync("Errore caricamento metadata fatture", ex.Message);
            }

            // Unread rows come first, since false sorts before true. Within each group, newest
            // date first, then highest number: documents 9 and 12 on the same day show 12 first.
            data = data
                    .OrderBy(d => d.Letta)
                    .ThenByDescending(d => d.DataDocumentoDT)
                    .ThenByDescending(d => numdocToInt(d.NumeroDocumento))
                    .ToList();
            MetadataFatture.Clear();
            foreach (var i in data)
            {
                MetadataFatture.Add(i);
            }
            caricaFiltriClientiFornitori();
            // Credits are recalculated, as the downloads above may have counted against them.
            await aggiornaFattureRimanenti();
            fineCaricamento();
            RaisePropertyChanged(() => NumeroFattureCaricate);
            if (!string.IsNullOrEmpty(erroriCopia))
            {
                await showMessageAsync("Errore copia fatture", erroriCopia);
            }
            if (!string.IsNullOrEmpty(erroriCarica))
            {
                await showMessageAsync("Errore caricamento fatture", erroriCarica);
            }
        }

        /// <summary>
        /// Keeps only the digits of a document number, so FT12/A gives 12. With no digits, or more
        /// digits than an int holds, TryParse writes 0, so such numbers sort last in the descending
        /// order.
        /// </summary>
        private int numdocToInt(string numdoc)
        {
            var numStr = new string((numdoc.Where(c => Char.IsDigit(c)).ToArray()));
            int numint = int.MaxValue;
            Int32.TryParse(numStr, out numint);
            return numint;
        }

        /// <summary>
        /// Converts the selected invoice to HTML for the preview, loading its body first when it is
        /// not cached on the row. Viewing a received invoice also marks it read.
        /// </summary>
        private async void caricaPreviewFattura()
        {
            // The invoice body is loaded lazily. A cached copy is used first, then the local file,
            // then the remote copy. The result is stored back on the metadata with SetFattura, so
            // later previews skip loading. The invoice is kept in a local, so a row selected
            // during the download does not receive this body.
            var fattura = _fatturaSelezionata;
            FatturaOrdinaria fattOrd = fattura.GetFatturaOrdinaria();
            FatturaSemplificata fattSem = fattura.GetFatturaSemplificata();
            if (fattOrd == null && fattSem == null)
            {
                inizioCaricamento();
                try
                {
                    // The local copy is tried first. Only when it returns null is the remote copy
                    // fetched.
                    JalnorixFattura ef = await _logic.CaricaFatturaLocale(_profiloSlezionato.ProfiloUtente, fattura);
                    if (ef == null)
                    {
                        inizioCaricamento();
                        ef = await _logic.CaricaFatturaRemoto(_profiloSlezionato.ProfiloUtente, fattura);
                        fineCaricamento();
                        fattOrd = ef.GetFatturaOrdinaria();
                        fattSem = ef.GetFatturaSemplificata();
                        if (fattOrd != null)
                            fattura.SetFattura(fattOrd);
                        else
                            fattura.SetFattura(fattSem);
                    }
                    else
                    {
                        fattOrd = ef.GetFatturaOrdinaria();
                        fattSem = ef.GetFatturaSemplificata();
                        if (fattOrd != null)
                            fattura.SetFattura(fattOrd);
                        else
                            fattura.SetFattura(fattSem);
                    }
                }
                catch (Exception ex)
                {
                    fineCaricamento();
                    await showMessageAsync("Errore caricamento preview fattura", ex.Message);
                    return;
                }
                fineCaricamento();
            }
            // Stops when no body was found, or when the selection changed during loading. In that
            // case the body stays cached on its own row.
            if (fattOrd == null && fattSem == null || fattura != _fatturaSelezionata)
            {
                return;
            }

            // Viewing a received invoice marks it read, both through the logic and on the row.
            if (_profiloSlezionato.TipoItem == TipoMenuItem.Ricevute)
            {
                await _logic.FatturaSegnaLetta(_profiloSlezionato.ProfiloUtente, fattura, AnnoSelezionato);
                fattura.Letta = true;
            }

            string tempFileXml = Path.Combine(FatturaGlobal.TempPath, "TempPreview.xml");
            using (var writer = XmlWriter.Create(tempFileXml, new XmlWriterSettings { Indent = true }))
            {
                if (fattOrd != null)
                    fattOrd.WriteXml(writer);
                else
                    fattSem.WriteXml(writer);
                writer.Close();
            }
            string transformFilename = "FoglioStileAssoSoftware.xsl";
            // The default stylesheet also runs ASWParseFattXmlFile on the temp file before it is
            // read back, as in printing.
            if (_tipoPreview == TipoPreview.Default)
            {
                transformFilename = "FoglioStileAssoSoftware.xsl";
                FatturaGlobal.ASWParseFattXmlFile(Path.Combine(FatturaGlobal.TempPath, "TempPreview.xml"));
            }
            else if (_tipoPreview == TipoPreview.Ministeriale)
            {
                transformFilename = "FoglioStileMinisteriale.xsl";
            }
            string transformPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, transformFilename);
            string xmlCont = File.ReadAllText(tempFileXml);
            string transCont = File.ReadAllText(transformPath);

            HtmlPreview = _logic.CreaHtml(xmlCont, transCont);

            // These properties derive from the selected invoice and are raised only once its body
            // is loaded.
            RaisePropertyChanged(PROP_NumeroAllegati);
            RaisePropertyChanged(PROP_AllegatiPresenti);
            RaisePropertyChanged(PROP_ErroriNotifiche);
            RaisePropertyChanged(PROP_NomeFileVisualizzato);
        }

        /// <summary>
        /// Starts a long operation: the window is dimmed, progress is shown and the preview is
        /// cleared. Any preview needed afterwards has to be set again.
        /// </summary>
        private void inizioCaricamento()
        {
            IsFinestraOffuscata = true;
            IsProgressVisible = true;
            ProgressInfo = "";
            IsPreviewVisibile = false;
            HtmlPreview = BaseHtmlPreview;
        }

        /// <summary>
        /// These are flags, not counters, so one call ends the overlay even after several starts,
        /// as in the nested calls of caricaPreviewFattura. The preview stays empty until something
        /// sets it.
        /// </summary>
        private void fineCaricamento()
        {
            IsFinestraOffuscata = false;
            IsProgressVisible = false;
            ProgressInfo = "";
        }

        /// <summary>
        /// Row filter for the invoice grid: a text match, the month, the provider status group and
        /// the read/printed state must all pass.
        /// </summary>
        private bool FattureFilter(FatturaMetadata fatt)
        {
            // A name chosen from the list replaces the search text for the name match. The
            // document-number match always uses TxtCerca.
            string cercaCliFor = string.IsNullOrEmpty(_clienteFornitoreSelezionato) ? TxtCerca : _clienteFornitoreSelezionato;
            // In the to-send and sent views the client name is matched. A row without a name
            // passes, and an empty search matches every name, because IndexOf of an empty string
            // is 0.
            var clienti = (_profiloSlezionato.TipoItem == TipoMenuItem.DaInviare || _profiloSlezionato.TipoItem == TipoMenuItem.Inviate) && (!string.IsNullOrEmpty(fatt.DenominazioneCliente) ? (fatt.DenominazioneCliente.IndexOf(cercaCliFor, StringComparison.OrdinalIgnoreCase) != -1) : true);
            var fornitori = _profiloSlezionato.TipoItem == TipoMenuItem.Ricevute && (!string.IsNullOrEmpty(fatt.DenominazioneFornitore) ? (fatt.DenominazioneFornitore.IndexOf(cercaCliFor, StringComparison.OrdinalIgnoreCase) != -1) : true);
            var numeri = false;
            // Example: with search 12, a sent invoice to XYZ numbered A12 fails the name match but
            // passes here, so it is shown.
            if (!string.IsNullOrEmpty(TxtCerca) && !string.IsNullOrEmpty(fatt.NumeroDocumento))
            {
                numeri = (fatt.NumeroDocumento.IndexOf(TxtCerca, StringComparison.OrdinalIgnoreCase) != -1);
            }
            // Month 0 accepts every row.
            var mese = _meseSelezionato == 0 || fatt.Mese == _meseSelezionato;
            var stato = true;
            // Each status filter groups several provider statuses. For example, AttesaSDI covers
            // suspended, taken in charge and sent. Tutte leaves stato true.
            switch (_statoFatturaFiltroSel)
            {
                case StatoFatturaFiltro.AttesaSDI:
                    stato = (fatt.StatoFatturaAruba.Status == InvoiceStatus.Sospesa || fatt.StatoFatturaAruba.Status == InvoiceStatus.PresaInCarico || fatt.StatoFatturaAruba.Status == InvoiceStatus.Inviata);
                    break;
                case StatoFatturaFiltro.ConErrore:
                    stato = (fatt.StatoFatturaAruba.Status == InvoiceStatus.ErroreElaborazione || fatt.StatoFatturaAruba.Status == InvoiceStatus.Scartata || fatt.StatoFatturaAruba.Status == InvoiceStatus.Rifiutata);
                    break;
                case StatoFatturaFiltro.Consegnate:
                    stato = (fatt.StatoFatturaAruba.Status == InvoiceStatus.Consegnata || fatt.StatoFatturaAruba.Status == InvoiceStatus.Accettata || fatt.StatoFatturaAruba.Status == InvoiceStatus.DecorrenzaTermini || fatt.StatoFatturaAruba.Status == InvoiceStatus.Ricevuta);
                    break;
                case StatoFatturaFiltro.NonRecapitabili:
                    stato = (fatt.StatoFatturaAruba.Status == InvoiceStatus.NonConsegnata || fatt.StatoFatturaAruba.Status == InvoiceStatus.RecapitoImpossibile);
                    break;
            }
            var statoRicevuta = true;
            // The read/printed filter runs in every view, but the selector is shown only for
            // received invoices. Switching profile or view resets it to Tutte.
            switch (_statoFatturaRicevutaFiltroSel)
            {
                case StatoFatturaRicevutaFiltro.Lette:
                    statoRicevuta = fatt.Letta == true;
                    break;
                case StatoFatturaRicevutaFiltro.NonLette:
                    statoRicevuta = fatt.Letta == false;
                    break;
                case StatoFatturaRicevutaFiltro.Stampate:
                    statoRicevuta = fatt.Stampata == true;
                    break;
                case StatoFatturaRicevutaFiltro.NonStampate:
                    statoRicevuta = fatt.Stampata == false;
                    break;
            }
            // In the sent view fornitori is always false and in the received view clienti is, so a
            // row passes the text test through its own name or its number.
            return (clienti || fornitori || numeri) && mese && stato && statoRicevuta;
        }

        /// <summary>
        /// Hides empty names. The search matches TUTTI too, so typing xyz hides it along with every
        /// name that lacks xyz.
        /// </summary>
        private bool ClientiFornitoriFilter(string denominazione)
        {
            if (string.IsNullOrEmpty(denominazione))
            {
                return false;
            }
            return denominazione.IndexOf(TxtCercaClienteFornitore, StringComparison.OrdinalIgnoreCase) != -1;
        }

        /// <summary>
        /// Recomputes the credits left for the activation's year. If the count cannot be read, the
        /// previous value stays.
        /// </summary>
        private async Task aggiornaFattureRimanenti()
        {
            // Without an activation there are no credits.
            if (AttivazioneProfilo == null)
            {
                FattureRimanenti = 0;
                return;
            }

            int nfatt = 0;
            try
            {
                nfatt = await _logic.NumeroFattureAnno(_profiloSlezionato.ProfiloUtente, AttivazioneProfilo.Anno);
            }
            catch (Exception ex)
            {
                await showMessageAsync("Errore recupero numero fatture rimanenti", ex.Message);
                return;
            }

            // An activation for 100 invoices with 37 already used leaves 63. Using more than
            // allowed gives a negative value, which still blocks downloads and sending.
            FattureRimanenti = AttivazioneProfilo.NumeroFatture - nfatt;
        }

        /// <summary>
        /// Shows a MahApps message dialog over the main window and returns the button pressed.
        /// Escape returns Canceled, and by default only Ok is offered.
        /// </summary>
        private async Task<MessageDialogResult> showMessageAsync(string titolo, string messaggio, MessageDialogStyle dialogStyle = MessageDialogStyle.Affirmative, string affirmativaButtonText = "Ok", string negativeButtonText = "Annulla")
        {
            var settings = new MetroDialogSettings()
            {
                AffirmativeButtonText = affirmativaButtonText,
                AnimateHide = true,
                AnimateShow = true,
                ColorScheme = MetroDialogColorScheme.Accented,
                DialogResultOnCancel = MessageDialogResult.Canceled,
                NegativeButtonText = negativeButtonText
            };

            // The preview pane is hidden while the dialog is open and restored to its earlier
            // state afterwards.
            bool previousPreviewStatus = _isPreviewVisibile;
            IsPreviewVisibile = false;

            var res = await DialogManager.ShowMessageAsync(_window, titolo, messaggio, dialogStyle, settings);

            IsPreviewVisibile = previousPreviewStatus;
            return res;
        }

        #endregion

        #endregion
    }
}
