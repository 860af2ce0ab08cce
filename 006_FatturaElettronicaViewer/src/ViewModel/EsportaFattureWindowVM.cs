using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Data;
using System.ComponentModel;
using System.Collections.ObjectModel;

using System.Windows.Forms;
using System.Windows;

// Lo usiamo esplicitamente per il Tab
using System.Windows.Controls;
using System.Windows.Data;

using MahApps.Metro.Controls;
using MahApps.Metro.Controls.Dialogs;

using FatturaElettronica;
using FatturaElettronica.Ordinaria;
using FatturaElettronica.Semplificata;
using Microsoft.Win32;
using System.IO;
using System.Threading;
using System.Net.NetworkInformation;
using System.Xml.Xsl;

using FatturaElettronicaDB.Model;

using FatturaElettronicaCommon;
using FatturaElettronicaLogic;
using FatturaElettronicaLogic.Models;

namespace FatturaElettronicaViewer.ViewModel
{
    // # Classe VIEW MODEL della EsportaFattureWindow
    public class EsportaFattureWindowVM : NotifyUIBase
    {
        private FatturaLogic _logic;
        private EsportaFattureWindow _window;
        private ProfiloUtente _profiloUtente;              // E' il profilo dell'utente autenticato all'interno dell'applicazione
        private int _anno;
        private List<FatturaMetadata> _fattureDaInviare;
        
        // Cancellation dell'operazione di Esportazione fatture
        private CancellationTokenSource _taskCancellation;

        private bool _isFinestraOffuscata;
        private bool _isProgressVisible;
        private bool _filtroIniziaCon = true;        // Filtro le fatture il cui numero documento inizia con il testo cercato
        private bool _filtroContiene = false;        // Filtro le fatture il cui numero documento contiene il testo cercato
        private bool _includiAttesaSDI = false;      // Includi le fatture erroneamente inviate con ricevuta RC
        private bool _filtraDataRicezione = false;   // Filtra le fatture ricevute sulla base della data ricezione sdi invece che da quella di emissione, che puo' essere errata
        private string _txtCerca = "";
        private bool _includiMetadati = false;
        private bool _esportaFirmate = false;


        // Campi utilizzati per la ricerca delle fatture
        private StatoFattura _statoFattura;
        private string[] _statoFatturaItems = new string[] { "Da Inviare", "Inviate", "Ricevute" };

        private string[] _mesi = new string[] { "Gen", "Feb", "Mar", "Apr", "Mag", "Giu", "Lug", "Ago", "Set", "Ott", "Nov", "Dic" };
        private string[] _nomiMesi = new string[] { "Gennaio", "Febbraio", "Marzo", "Aprile", "Maggio", "Giugno", "Luglio", "Agosto", "Settembre", "Ottobre", "Novembre", "Dicembre" };
        private int _meseSelezionato;

        // # COSTRUTTORE VIEW MODEL
        public EsportaFattureWindowVM(EsportaFattureWindow window, ProfiloUtente profilo, int anno, int mese, StatoFattura stato)
        {
            _window = window;               // Finestra utilizzata per visualizzare i dialog
            _profiloUtente = profilo;       // Profilo dell'utente autenticato al'interno dell'ambiente locale
            _anno = anno;
            _logic = new FatturaLogic(this);

            // # POPOLIAMO COMBOBOX STATO FATTURA
            StatoFattureFiltro = new ObservableCollection<TabItem>();
            foreach (string s in _statoFatturaItems)
            {
                StatoFattureFiltro.Add(new TabItem { Header = s });
            }
            _statoFattura = stato;          // Quale stato della fattura saranno visualizzate nella lista

            // # POPOLIAMO DATI PER LA RICERCA DELLE FATTURE
            MesiFiltro = new ObservableCollection<TabItem>();
            foreach (string s in _mesi)
            {
                MesiFiltro.Add(new TabItem { Header = s });
            }
            // The caller passes the month as 1..12. It is stored 0-based so it indexes _mesi,
            // _nomiMesi and the MesiFiltro tabs directly. A value outside 1..12 breaks
            // TitoloFinestra.
            _meseSelezionato = mese - 1;

            // Da qui prelevo le fatture visualizzate all'interno della finestra fatture
            aggiornaListaFatture();
        }

        #region [ PROPRIETA' DELLA UI ]

          // # TITOLO DELLA FINESTRA
        public string TitoloFinestra
        {
            get
            {
                string statoFattura = string.Empty;

                switch (_statoFattura)
                {
                    case StatoFattura.DaInviare:
                        statoFattura = "Da Inviare";
                        break;

                    case StatoFattura.Inviata:
                        statoFattura = "Inviate";
                        break;

                    case StatoFattura.Ricevuta:
                        statoFattura = "Ricevute";
                        break;
                }

                // _meseSelezionato must stay in 0..11 to index _nomiMesi.
                return string.Format("{0} {1} {2} {3}", "jalnoRix - Esporta Fatture", statoFattura, _nomiMesi[_meseSelezionato], _anno);
            }
        }

        // # ANNO
        public string Anno
        {
            get
            {
                return _anno.ToString();
            }
        }

        // # NUMERO FATTURE
        public String NumeroFatture
        {
            get
            {
                return string.Format("{0} fatture",MetadataFatture.Count());
            }
        }

        // # INDICATORE FINESTRA OFFUSCATA
        public bool IsFinestraOffuscata
        {
            get
            {
                return _isFinestraOffuscata;
            }
            set
            {
                _isFinestraOffuscata = value;
                RaisePropertyChanged(() => IsFinestraOffuscata);
            }
        }

        // # INDICATORE PROGRESS BAR VISIBILITA'
        public bool IsProgressVisible
        {
            get
            {
                return _isProgressVisible;
            }
            set
            {
                _isProgressVisible = value;
                RaisePropertyChanged(() => IsProgressVisible);
            }
        }

        // # FILTRO FATTURE CHE INIZIANO CON
        public bool FiltroIniziaCon
        {
            get
            {
                return _filtroIniziaCon;
            }
            set
            {
                _filtroIniziaCon = value;
                RaisePropertyChanged(() => FiltroIniziaCon);

                // "Starts with" and "contains" are kept as opposite flags. Setting one clears the
                // other and raises both notifications, so the radio buttons stay consistent.
                _filtroContiene = !value;
                RaisePropertyChanged(() => FiltroContiene);

                aggiornaListaFatture();
            }
        }

        // # FILTRO FATTURE CHE CONTENGONO
        public bool FiltroContiene
        {
            get
            {
                return _filtroContiene;
            }
            set
            {
                _filtroContiene = value;
                RaisePropertyChanged(() => FiltroContiene);

                // This mirrors FiltroIniziaCon: the two flags are always opposite after either
                // setter runs.
                _filtroIniziaCon = !value;
                RaisePropertyChanged(() => FiltroIniziaCon);

                aggiornaListaFatture();
            }
        }

        // # TESTO DA CERCARE
        public string TxtCerca
        {
            get
            {
                return _txtCerca;
            }
            set
            {
                // Setting the same text again does not trigger another reload.
                if (_txtCerca.Equals(value))
                {
                    return;
                }
                _txtCerca = value;
                RaisePropertyChanged(() => TxtCerca);
                aggiornaListaFatture();
            }
        }

        // # INCLUDI FATTURE IN ATTESA SDI (solo per il filtro Inviate)
        public bool IncludiAttesaSDI
        {
            get
            {
                return _includiAttesaSDI;
            }
            set
            {
                _includiAttesaSDI = value;
                RaisePropertyChanged(() => IncludiAttesaSDI);
                aggiornaListaFatture();
            }
        }

        // # INCLUDI ATTESA SDI VISIBILE (solo per il filtro Inviate)
        public bool IncludiAttesaSdiVisibile
        {
            get
            {
                // The pending-SDI option only applies to the sent list. It is shown only for that
                // state.
                return _statoFattura == StatoFattura.Inviata;
            }
        }

        // # FILTRA DATA RICEZIONE (solo per il filtro Ricevute)
        public bool FiltraDataRicezione
        {
            get
            {
                return _filtraDataRicezione;
            }
            set
            {
                _filtraDataRicezione = value;
                RaisePropertyChanged(() => FiltraDataRicezione);
                aggiornaListaFatture();
            }
        }

        // # FILTRA DATA RICEZIONE VISIBILE (solo per il filtro Ricevute)
        public bool FiltraDataRicezioneVisibile
        {
            get
            {
                // The receipt-date option only applies to the received list.
                return _statoFattura == StatoFattura.Ricevuta;
            }
        }

        // # ESPORTA METADATI DEL FILE SDI
        public bool IncludiMetadati
        {
            get
            {
                return _includiMetadati;
            }
            set
            {
                _includiMetadati = value;
                RaisePropertyChanged(() => IncludiMetadati);
            }
        }

        // # ESPORTA FATTURE FIRMATE
        public bool EsportaFirmate
        {
            get
            {
                return _esportaFirmate;
            }
            set
            {
                _esportaFirmate = value;
                RaisePropertyChanged(() => EsportaFirmate);
            }
        }

        // # COLLEZIONE METADATI DELLE FATTURE NECESSARI PER COMPORRE I NOMI DEI FILE RIALLOCATI
        public ObservableCollection<FatturaMetadata> MetadataFatture { get; set; }

        // # LISTA DELLE FATTURE SELEZIONABILI E' LA VIEW DELLA COLLEZIONE METADATA FATTURE
        public ICollectionView MetadataFattureView
        {
            get
            {
                // CollectionViewSource returns the same default view for the same collection
                // instance. Sorting or filtering set on it therefore survives refreshes.
                return CollectionViewSource.GetDefaultView(MetadataFatture);
            }
        }

        // # FILTRO DELLO STATO DELLE FATTURE SDI
        public ObservableCollection<TabItem> StatoFattureFiltro { get; set; }

        // # STATO DELLE FATTURE SELEZIONATE FILTRO
        public StatoFattura StatoFattura
        {
            get
            {
                return _statoFattura;
            }
            set
            {
                _statoFattura = value;
                RaisePropertyChanged(() => StatoFattura);
                RaisePropertyChanged(() => TitoloFinestra);
                RaisePropertyChanged(() => StatoFatturaIndex);

                RaisePropertyChanged(() => IncludiAttesaSdiVisibile);
                RaisePropertyChanged(() => FiltraDataRicezioneVisibile);

                aggiornaListaFatture();
            }
        }

        // # INDICE ALLA LISTA DELLO STATO FATTURE
        public int StatoFatturaIndex
        {
            get
            {
                int index = 0;
                switch (_statoFattura)
                {
                    case FatturaElettronicaLogic.Models.StatoFattura.DaInviare:
                        index = 0;
                        break;

                    case FatturaElettronicaLogic.Models.StatoFattura.Inviata:
                        index = 1;
                        break;

                    case FatturaElettronicaLogic.Models.StatoFattura.Ricevuta:
                        index = 2;
                        break;
                }

                return index;
            }
            set
            {
                // Index 0, 1 and 2 map to the same order as _statoFatturaItems and
                // StatoFattureFiltro. Any other value leaves the state unchanged.
                this.SetValue(() => StatoFatturaIndex, value);
                RaisePropertyChanged(() => StatoFatturaIndex);
                switch (value)
                {
                    case 0:
                        // Going through the StatoFattura setter raises the title and visibility
                        // notifications and reloads the list.
                        StatoFattura = FatturaElettronicaLogic.Models.StatoFattura.DaInviare;
                        break;

                    case 1:
                        StatoFattura = FatturaElettronicaLogic.Models.StatoFattura.Inviata;
                        break;

                    case 2:
                        StatoFattura = FatturaElettronicaLogic.Models.StatoFattura.Ricevuta;
                        break;
                }
            }
        }

        // # COLLEZIONE DEI MESI FILTRO
        public ObservableCollection<TabItem> MesiFiltro { get; set; }

        public static String PROP_MeseSelezionato = "MeseSelezionato";
        // # MESE SELEZIONATO
        public int MeseSelezionato
        {
            get
            {
                return _meseSelezionato;
            }
            set
            {
                // Reselecting the current month tab does not reload.
                if (_meseSelezionato.Equals(value))
                {
                    return;
                }

                _meseSelezionato = value;
                RaisePropertyChanged(PROP_MeseSelezionato);
                RaisePropertyChanged(() => TitoloFinestra);

                // Aggiorno il filtro delle fatture visualizzate
                aggiornaListaFatture();
            }
        }

        #endregion [ PROPRIETA' DELLA UI ]

        #region [ EVENTI LANCIATI DA XAML ]

        // # EVENTO LANCIATO DAL BOTTONE SELEZIONA TUTTO
        public void BtnSelezionaTutto_Click(object sender, RoutedEventArgs e)
        {
            // If every invoice is already selected, the button deselects all; otherwise it selects
            // all. On an empty list nothing changes.
            bool selezionaTutto = MetadataFatture.Where(f => f.IsSelezionata == true).Count() != MetadataFatture.Count();

            foreach (FatturaMetadata f in MetadataFatture)
            {
                f.IsSelezionata = selezionaTutto;
            }

            // The view is refreshed so the checkboxes reflect the new flags.
            this.MetadataFattureView.Refresh();
        }

        // # EVENTO LANCIATO DAL BOTTONE ESPORTA CARTELLA
        public async void BtnEsportaCartella_Click(object sender, RoutedEventArgs e)
        {
            // Copio la lista per sicurezza
            List<FatturaMetadata> fattureList = new List<FatturaMetadata>(MetadataFatture);

            // Se non sono state selezionate delle fatture esco con una message box
            if (fattureList.Where(f => f.IsSelezionata == true).Count() == 0)
            {
                // Nothing is exported without a selection; only selected items are passed on to
                // the export methods.
                await showMessageAsync("Attenzione", "Selezionare almeno una fattura", MessageDialogStyle.Affirmative);
                return;
            }

            // Opzioni di esportazione da PageUtente
            string pathCartella = string.Empty;
            // For to-send invoices there is no configured folder, so pathCartella stays empty and
            // the dialog starts on the Desktop.
            switch(_statoFattura)
            {
                case StatoFattura.Inviata:
                    pathCartella = _profiloUtente.PathFattureInviateEsporta;
                    break;

                case StatoFattura.Ricevuta:
                    pathCartella = _profiloUtente.PathFattureRicevuteEsporta;
                    break;
            }

            // Questa maschera del FolderBrowserDialog viene aperta nel caso in cui non siano opzioni di esportazione definite nel profilo utente
            if (_statoFattura == StatoFattura.DaInviare || !_profiloUtente.AutomatizzaEsportazione)
            {
                // Seleziono la cartella di esportazione
                FolderBrowserDialog dlg = new FolderBrowserDialog();
                // The profile path can be null; it is normalised before Trim is called.
                pathCartella = (pathCartella == null ? string.Empty : pathCartella);
                dlg.SelectedPath = ((string.IsNullOrEmpty(pathCartella.Trim()) ? Environment.GetFolderPath(Environment.SpecialFolder.Desktop) : pathCartella));
                // Cancelling the dialog cancels the export.
                if (dlg.ShowDialog() != System.Windows.Forms.DialogResult.OK)
                {
                    return;
                }
                pathCartella = dlg.SelectedPath;
            }
            else if (_profiloUtente.CreaSottocartella)
            {
                // Creo la sottocartella dell'anno
                pathCartella = System.IO.Path.Combine(pathCartella, _anno.ToString());
                if (!System.IO.Directory.Exists(pathCartella))
                {
                    System.IO.Directory.CreateDirectory(pathCartella);
                }
            }

            // Esporto i file se sono stato selezionati
            if (!string.IsNullOrEmpty(pathCartella))
            {
                // This is fire-and-forget. Errors are reported inside esportaFattureCartella, not
                // here.
                esportaFattureCartella(pathCartella, fattureList, _statoFattura);
            }
        }

        // # EVENTO LANCIATO DAL BOTTONE ESPORTA IN FORMATO ZIP
        public async void BtnEsportaZip_Click(object sender, RoutedEventArgs e)
        {
            // Copio la lista per sicurezza
            List<FatturaMetadata> fattureList = new List<FatturaMetadata>(MetadataFatture);

            // Se non sono state selezionate delle fatture esco con una message box
            if (fattureList.Where(f => f.IsSelezionata == true).Count() == 0)
            {
                await showMessageAsync("Attenzione", "Selezionare almeno una fattura", MessageDialogStyle.Affirmative);
                return;
            }

            // Opzioni di esportazione da PageUtente
            string nomeFile = string.Empty;
            string pathCartella = string.Empty;
            switch (_statoFattura)
            {
                case StatoFattura.DaInviare:
                    nomeFile = "DaInviare";
                    break;

                case StatoFattura.Inviata:
                    nomeFile = "Inviate";
                    pathCartella = _profiloUtente.PathFattureInviateEsporta;
                    break;

                case StatoFattura.Ricevuta:
                    nomeFile = "Ricevuta";
                    pathCartella = _profiloUtente.PathFattureRicevuteEsporta;
                    break;
            }
            
            // The name is made of the state, the VAT number, then the year followed by the
            // two-digit month, then a timestamp. For example, month index 2 gives "03" after the
            // year.
            string fileName = string.Format("{0}_{1}_{2}{3}_Esportazione_{4}", nomeFile, _profiloUtente.PartitaIva, _anno.ToString(), (_meseSelezionato + 1).ToString().PadLeft(2,'0'), DateTime.Now.ToString("yyyyMMdd_HHmmss"));
            
            // Se ci sono da creare delle cartelle per l'esportazione
            if (!string.IsNullOrEmpty(pathCartella) && !Directory.Exists(pathCartella))
            {
                // The configured folder is created up front, even when the save dialog will be
                // shown next.
                Directory.CreateDirectory(pathCartella);
            }

            string fullPathFilename = string.Empty;

            // Questa maschera del FolderBrowserDialog viene aperta nel caso in cui non siano opzioni di esportazione definite nel profilo utente
            if (_statoFattura == StatoFattura.DaInviare || !_profiloUtente.AutomatizzaEsportazione)
            {
                // Seleziono la cartella di esportazione
                if (string.IsNullOrEmpty(pathCartella))
                {
                    // Without a configured folder, to-send exports start the dialog on the
                    // Desktop.
                    pathCartella = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
                }

                System.Windows.Forms.SaveFileDialog sfd = new System.Windows.Forms.SaveFileDialog();
                sfd.InitialDirectory = pathCartella;
                sfd.Title = "Salva eportazione fatture";
                sfd.CheckPathExists = true;
                sfd.DefaultExt = ".zip";
                sfd.Filter = "Zip files (.zip)|*.zip";
                sfd.OverwritePrompt = true;
                // No extension is added here. DefaultExt makes the dialog append ".zip" to the
                // chosen name.
                sfd.FileName = fileName;
                if (sfd.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    fullPathFilename = sfd.FileName;
                }
            }
            else
            {
                if (_profiloUtente.CreaSottocartella)
                {
                    pathCartella = System.IO.Path.Combine(pathCartella, _anno.ToString());
                    if (!System.IO.Directory.Exists(pathCartella))
                    {
                        System.IO.Directory.CreateDirectory(pathCartella);
                    }
                }

                // In the automatic branch no dialog adds the extension, so it is appended here.
                fileName = fileName + ".zip";
                fullPathFilename = System.IO.Path.Combine(pathCartella, fileName);
            }

            // Esporto i file se sono stato selezionati
            if (!string.IsNullOrEmpty(fullPathFilename))
            {
                // The zip is written only when a target name was obtained. Cancelling the dialog
                // leaves fullPathFilename empty.
                esportaFattureZip(fullPathFilename, fattureList, _statoFattura);
            }
        }

        // # EVENTO LANCIATO DAL BOTTONE INTERROMPI ESPORTAZIONE
        public void BtnInterrompi_Click(object sender, RoutedEventArgs e)
        {
            // This cancels the token of the most recent export started on this window, if any.
            _taskCancellation?.Cancel();
        }

        #endregion [ EVENTI LANCIATI DA XAML ]

        #region [ METODI PRIVATI ]
        private async void esportaFattureCartella(string pathCartella, List<FatturaMetadata> fattureList, StatoFattura statoFattura)
        {
            // Imposto la visualizzazione per report processo di caricamento
            inizioCaricamento();

            // Only selected invoices from the copied list are exported. Later changes to the grid
            // do not affect the running export.
            List<FatturaMetadata> fattureSelezionate = fattureList.Where(f => f.IsSelezionata == true).ToList();

            try
            {
                // A new token is created for each export, so a previous cancellation does not
                // affect a new run.
                _taskCancellation = new CancellationTokenSource();

                // Esporto tutte le fatture selezionate
                await _logic.EsportaFattureCartella(_profiloUtente, fattureSelezionate, statoFattura, pathCartella, _esportaFirmate, _includiMetadati, _taskCancellation.Token);
            }
            catch (Exception ex)
            {
                // Imposto la visualizzazione per report processo di caricamento
                fineCaricamento();

                // The overlay is removed before the message appears, so the dialog is not covered
                // by the progress state.
                await showMessageAsync("Errore Esportazione", ex.Message, MessageDialogStyle.Affirmative);
                return;
            }

            // Imposto la visualizzazione per report processo di caricamento
            fineCaricamento();
            await showMessageAsync("Fine Esportazione", "Esportazione delle fatture completata", MessageDialogStyle.Affirmative);
        }

        // # ESPORTO FATTURE IN FORMATO ZIP
        private async void esportaFattureZip(string fullPathFilename, List<FatturaMetadata> fattureList, StatoFattura statoFattura)
        {
            // Imposto la visualizzazione per report processo di caricamento
            inizioCaricamento();

            List<FatturaMetadata> fattureSelezionate = fattureList.Where(f => f.IsSelezionata == true).ToList();

            try
            {
                // A new token is created for each zip export, for the same reason as the folder
                // export.
                _taskCancellation = new CancellationTokenSource();

                // Esporto tutte le fatture selezionate
                await _logic.EsportaFattureZip(_profiloUtente, fattureSelezionate, statoFattura, fullPathFilename, _esportaFirmate, _includiMetadati, _taskCancellation.Token);
            }
            catch (Exception ex)
            {
                // Imposto la visualizzazione per report processo di caricamento
                fineCaricamento();

                await showMessageAsync("Errore Esportazione", ex.Message, MessageDialogStyle.Affirmative);
                return;
            }

            // Imposto la visualizzazione per report processo di caricamento
            fineCaricamento();
            await showMessageAsync("Fine Esportazione", "Esportazione delle fatture completata", MessageDialogStyle.Affirmative);
        }

        // # METODO ASINCRONO CHE AGGIORNA LE FATTURE VISUALIZZATE IN BASE A UN NUOVO FILTRO
        private async void aggiornaListaFatture()
        {
            // The overlay stays on until every exit path, error or success, calls fineCaricamento.
            inizioCaricamento();

            // Inizializzo la lista per per la Data Binding della DataGrid
            if (MetadataFatture == null)
            {
                // The collection is created once and afterwards only cleared and refilled. This
                // keeps MetadataFattureView, the default view of this same instance, valid for the
                // bindings.
                MetadataFatture = new ObservableCollection<FatturaMetadata>();
            }

            List<FatturaMetadata> fatture = new List<FatturaMetadata>();

            switch (_statoFattura)
            {
                case StatoFattura.DaInviare:
                    // Se non ci sono documenti nella collection vuol dire che devo caricare i dati
                    if (_fattureDaInviare == null)
                    {
                        // The field is set before the awaited load, so a second refresh that
                        // arrives while the load is running finds it non-null and does not start
                        // another load.
                        _fattureDaInviare = new List<FatturaMetadata>(); 

                        try
                        {
                            // Carico dal db le fatture di tutto l'anno
                            string errori = string.Empty;
                            // The load runs on a worker thread so the UI thread stays free. The
                            // await brings execution back to the UI thread before the observable
                            // collection is touched.
                            _fattureDaInviare = await Task.Run(() => _logic.CaricaMetadataFattureDaInviare(_profiloUtente.PartitaIva, _anno, out errori));
                            // Files that could not be read are reported, as in the main window.
                            if (!string.IsNullOrEmpty(errori))
                            {
                                await showMessageAsync("Errore caricamento fatture", errori, MessageDialogStyle.Affirmative);
                            }
                        }
                        catch(Exception ex)
                        {
                            // The next refresh loads the list again.
                            _fattureDaInviare = null;
                            fineCaricamento();
                            await showMessageAsync("Errore", ex.Message, MessageDialogStyle.Affirmative);
                            return;
                        }
                    }

                    // The to-send list is loaded once for the whole year and then filtered here by
                    // month, so changing the month does not hit the database again. Mese is
                    // 1-based while _meseSelezionato is 0-based, hence the + 1.
                    fatture = _fattureDaInviare.Where(f => f.Mese == MeseSelezionato + 1).ToList();
                    break;

                case StatoFattura.Inviata:
                    // Faccio ripartire la lista ogni volta perche' la recupero solo delle date richieste
                    try
                    {
                        // Sent invoices are queried for the selected year and month only, so every
                        // refresh reloads them and nothing is cached between months.
                        fatture = await Task.Run(() => _logic.CaricaMetadataFattureInviate(_profiloUtente, _anno, MeseSelezionato + 1));
                    }
                    catch(Exception ex)
                    {
                        fineCaricamento();
                        await showMessageAsync("Errore", ex.Message, MessageDialogStyle.Affirmative);
                        return;
                    }

                    break;

                case StatoFattura.Ricevuta:
                    // Faccio ripartire la lista ogni volta perche' la recupero solo delle date richieste
                    try
                    {
                        // For received invoices, _filtraDataRicezione decides whether the month is
                        // matched on the receipt date instead of the issue date, so toggling it
                        // must reload.
                        fatture = await Task.Run(() => _logic.CaricaMetadataFattureRicevute(_profiloUtente, _anno, MeseSelezionato + 1, _filtraDataRicezione));
                    }
                    catch(Exception ex)
                    {
                        fineCaricamento();
                        await showMessageAsync("Errore", ex.Message, MessageDialogStyle.Affirmative);
                        return;
                    }
                    
                    break;
            }

            // Filtro per le fatture che risultano ricevute su SDI ma in attesa della risposta
            if (IncludiAttesaSDI)
            {
                // To-send invoices always pass, whatever their delivery status. With
                // IncludiAttesaSDI on, the states still waiting for SDI (Sospesa, PresaInCarico)
                // are also allowed alongside the statuses of the branch below.
                fatture = fatture.Where(f => f.StatoFattura == StatoFattura.DaInviare || f.StatoFatturaAruba.Status == InvoiceStatus.Sospesa || f.StatoFatturaAruba.Status == InvoiceStatus.PresaInCarico || f.StatoFatturaAruba.Status == InvoiceStatus.Inviata || 
                    f.StatoFatturaAruba.Status == InvoiceStatus.NonConsegnata || f.StatoFatturaAruba.Status == InvoiceStatus.RecapitoImpossibile || f.StatoFatturaAruba.Status == InvoiceStatus.Scartata || f.StatoFatturaAruba.Status == InvoiceStatus.Rifiutata || f.StatoFatturaAruba.Status == InvoiceStatus.Consegnata || f.StatoFatturaAruba.Status == InvoiceStatus.Accettata || f.StatoFatturaAruba.Status == InvoiceStatus.DecorrenzaTermini || f.StatoFatturaAruba.Status == InvoiceStatus.Ricevuta).ToList();
            }
            else
            {
                // Only invoices in one of these delivery statuses are shown. Any status not listed
                // is dropped, including Sospesa and PresaInCarico unless the option above is on.
                fatture = fatture.Where(f => f.StatoFattura == StatoFattura.DaInviare || f.StatoFatturaAruba.Status == InvoiceStatus.Inviata || f.StatoFatturaAruba.Status == InvoiceStatus.NonConsegnata || f.StatoFatturaAruba.Status == InvoiceStatus.RecapitoImpossibile ||
                    f.StatoFatturaAruba.Status == InvoiceStatus.Scartata || f.StatoFatturaAruba.Status == InvoiceStatus.Rifiutata || f.StatoFatturaAruba.Status == InvoiceStatus.Consegnata || f.StatoFatturaAruba.Status == InvoiceStatus.Accettata || f.StatoFatturaAruba.Status == InvoiceStatus.DecorrenzaTermini || f.StatoFatturaAruba.Status == InvoiceStatus.Ricevuta).ToList();
            }

            // Filtro di ricerca
            if (!string.IsNullOrEmpty(TxtCerca))
            {
                // The two search modes are mutually exclusive. StartsWith and IndexOf both ignore
                // case. For example, "12" matches "12/A" in both modes, but matches "A/12" only in
                // contains mode.
                if (_filtroIniziaCon)
                {
                    fatture = fatture.Where(f => f.NumeroDocumento.StartsWith(TxtCerca, StringComparison.OrdinalIgnoreCase)).ToList();
                }
                else
                {
                    fatture = fatture.Where(f => f.NumeroDocumento.IndexOf(TxtCerca, StringComparison.OrdinalIgnoreCase) != -1).ToList();
                }

            }

            // Ottimizzo le proprieta' per la UI
            fatture = fatture.Select(d =>
                {
                    // These flags are set on the shared metadata objects themselves. That includes
                    // the items cached in _fattureDaInviare, so the changes persist across
                    // refreshes.
                    d.ListaInviiBtnVisibile = false;
                    d.EliminabileVisibile = false;
                    d.SelezioneVisibile = true;
                    d.Letta = true;

                    return d;
                }
            ).ToList();

            // # Ordino le fatture
            fatture = fatture.OrderByDescending(d => d.DataDocumentoDT).ThenByDescending(d => FatturaGlobal.NumdocToInt(d.NumeroDocumento)).ToList();

            // The overlay is removed before the grid is refilled. Clear followed by Add updates
            // the bound grid item by item.
            fineCaricamento();            
            
            // # Visualizzo le fatture
            MetadataFatture.Clear();
            foreach (FatturaMetadata f in fatture)
            {
                // Se l'esportazione e' automatizzata seleziono tutte le fatture
                if (_profiloUtente.AutomatizzaEsportazione)
                {
                    // With automatic export every listed invoice starts selected. Because cached
                    // to-send items are reused, a manual deselection on them is overwritten at the
                    // next refresh.
                    f.IsSelezionata = true;
                }
                MetadataFatture.Add(f);
            }
            // The view is refreshed after the selection flags change so rows bound through the
            // view redraw.
            this.MetadataFattureView.Refresh();
            RaisePropertyChanged(() => NumeroFatture);
        }

        private void inizioCaricamento()
        {
            IsProgressVisible = true;
            IsFinestraOffuscata = true;
        }

        private void fineCaricamento()
        {
            IsProgressVisible = false;
            IsFinestraOffuscata = false;
        }

        private async Task<MessageDialogResult> showMessageAsync(string titolo, string messaggio, MessageDialogStyle dialogStyle, string affirmativaButtonText = "Ok", string negativeButtonText = "Annulla")
        {
            // DialogResultOnCancel maps dismissing the dialog to Canceled.
            MetroDialogSettings mySettings = new MetroDialogSettings()
            {
                AffirmativeButtonText = affirmativaButtonText,
                AnimateHide = true,
                AnimateShow = true,
                ColorScheme = MetroDialogColorScheme.Accented,
                DialogResultOnCancel = MessageDialogResult.Canceled,
                NegativeButtonText = negativeButtonText
            };

            MessageDialogResult result = await DialogManager.ShowMessageAsync(_window, titolo, messaggio, dialogStyle, mySettings);

            return result;
        }
    #endregion [ METODI PRIVATI ]
    }
}
