/*
 * View model of the report window. It holds the filter choices: sent or received, a status, three
 * date ranges kept as text, and up to four sort fields. Changing the sent/received choice or the
 * status rebuilds the list of sort fields and their defaults through initCampiOrdinamento.
 * Creating the report turns the text dates into whole-day bounds and awaits
 * FatturaLogic.GeneraReportFatture with a token that the stop button can cancel. The result is
 * written as XML to a temp file, combined with an XSL stylesheet by CreaHtml, and shown as an HTML
 * preview in place of the filter panel. Printing loads that HTML into a WinForms browser that is
 * never shown.
 */
using FatturaElettronica;
using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic;
using FatturaElettronicaLogic.Models;
using MahApps.Metro.Controls.Dialogs;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Forms;
using System.Xml;

namespace FatturaElettronicaViewer.ViewModel
{
    class CreaReportWindowVM : NotifyUIBase
    {
        /// <summary>
        /// An empty page. It is the starting value of _htmlPreview, so the HtmlPreview setter,
        /// which calls Equals on the current value, has a string to compare against from the start.
        /// </summary>
        private static string BaseHtmlPreview = "<html><head></head><body></body></html>";

        /// <summary>
        /// Created in the constructor with this view model passed in. It produces both the report
        /// and its HTML.
        /// </summary>
        private FatturaLogic _logic;

        private CreaReportWindow _window;
        private ProfiloUtente _profilo;
        private int _anno;
        /// <summary>
        /// Replaced with a new source for each report and null until the first one, which is why
        /// BtnInterrompi_Click uses ?. on it.
        /// </summary>
        private CancellationTokenSource _taskCancellation;

        private bool _isFinestraOffuscata;
        private bool _isProgressVisible;
        private bool _panelPreviewVisibile;
        /// <summary>
        /// The window opens on the filter panel; the preview panel starts hidden.
        /// </summary>
        private bool _panelFiltroVisibile = true;

        private StatoFattura _filtroInviateRicevute = StatoFattura.Inviata;
        /// <summary>
        /// Holds every StatoFatturaFiltro value, listed once in the constructor for the status
        /// combo.
        /// </summary>
        private readonly IList<StatoFatturaFiltro> _statiFattureFiltro;
        private StatoFatturaFiltro _statoFatturaFiltroSel;
        /// <summary>
        /// Replaced, never edited in place, each time initCampiOrdinamento runs.
        /// </summary>
        private IList<String> _campiOrdinamento;
        private string _campoOrdinamento1;
        private string _campoOrdinamento2;
        private string _campoOrdinamento3;
        private string _campoOrdinamento4;
        private bool _campoOrdinamento3Visibile = true;
        private bool _campoOrdinamento4Visibile = true;
        /// <summary>
        /// The date filters are stored as text after parseDate has normalised them. An empty value
        /// means that bound is not applied.
        /// </summary>
        private string _filtroDataDocumentoInizio;
        private string _filtroDataDocumentoFine;
        private string _filtroDataInvRicInizio;
        private string _filtroDataInvRicFine;
        private string _filtroDataConsegnaInizio;
        private string _filtroDataConsegnaFine;

        private string _htmlPreview = BaseHtmlPreview;

        public CreaReportWindowVM(CreaReportWindow window, ProfiloUtente profilo, int anno)
        {
            _window = window;
            _profilo = profilo;
            _anno = anno;
            // The status must be set before initCampiOrdinamento, which chooses its branch from
            // it. With Inviata and NonRecapitabili it takes the last sent branch and fills all
            // four sort fields.
            _statiFattureFiltro = Enum.GetValues(typeof(StatoFatturaFiltro)).Cast<StatoFatturaFiltro>().ToList();
            _statoFatturaFiltroSel = StatoFatturaFiltro.NonRecapitabili;
            initCampiOrdinamento();

            _logic = new FatturaLogic(this);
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

        public bool IsProgressVisible
        {
            get { return _isProgressVisible; }
            set
            {
                _isProgressVisible = value;
                RaisePropertyChanged(() => IsProgressVisible);
            }
        }

        public bool PanelPreviewVisibile
        {
            get { return _panelPreviewVisibile; }
            set
            {
                _panelPreviewVisibile = value;
                RaisePropertyChanged(() => PanelPreviewVisibile);
            }
        }

        public bool PanelFiltroVisibile
        {
            get { return _panelFiltroVisibile; }
            set
            {
                _panelFiltroVisibile = value;
                RaisePropertyChanged(() => PanelFiltroVisibile);
            }
        }

        public StatoFattura FiltroInviateRicevute
        {
            get { return _filtroInviateRicevute; }
            set
            {
                _filtroInviateRicevute = value;

                // Received invoices have no status choice, because StatiFattureFiltroVisibile is
                // false for them. Resetting to NonRecapitabili keeps a hidden status from narrowing
                // the report.
                if (value == StatoFattura.Ricevuta)
                {
                    // Goes through the property so its own notifications run. If the status is
                    // already NonRecapitabili, that setter returns without doing anything.
                    StatoFatturaFiltroSel = StatoFatturaFiltro.NonRecapitabili;
                }

                RaisePropertyChanged(() => FiltroInviateRicevute);
                RaisePropertyChanged(() => LabelRicezione);
                RaisePropertyChanged(() => FiltroDataConsegnaVisibile);
                RaisePropertyChanged(() => StatiFattureFiltroVisibile);

                // Rebuilt after both the sent/received choice and the status are final, because
                // the sort fields depend on both.
                initCampiOrdinamento();
            }
        }

        public IList<StatoFatturaFiltro> StatiFattureFiltro
        {
            get { return _statiFattureFiltro; }
        }

        public StatoFatturaFiltro StatoFatturaFiltroSel
        {
            get { return _statoFatturaFiltroSel; }
            set
            {
                // Choosing the same status again changes nothing. This keeps the user's sort
                // choices from being reset to the defaults by initCampiOrdinamento.
                if (value == _statoFatturaFiltroSel)
                {
                    return;
                }

                _statoFatturaFiltroSel = value;
                RaisePropertyChanged(() => StatoFatturaFiltroSel);
                RaisePropertyChanged(() => FiltroDataConsegnaVisibile);
                // The invoice-date filter is hidden only for Consegnate, so visibility has to be
                // re-read whenever the status changes.
                RaisePropertyChanged(() => FiltroDataInvRicVisibile);
                initCampiOrdinamento();
            }
        }

        public bool StatiFattureFiltroVisibile
        {
            get { return _filtroInviateRicevute == StatoFattura.Inviata; }
        }

        public IList<string> CampiOrdinamento
        {
            get { return _campiOrdinamento; }
        }

        public string CampoOrdinamento1
        {
            get { return _campoOrdinamento1; }
            set
            {
                // The sort setters skip both the assignment and the notification when the value is
                // unchanged; the same holds for fields 2 to 4.
                if (value == _campoOrdinamento1)
                {
                    return;
                }

                _campoOrdinamento1 = value;
                RaisePropertyChanged(() => CampoOrdinamento1);
            }
        }

        public string CampoOrdinamento2
        {
            get { return _campoOrdinamento2; }
            set
            {
                if (value == _campoOrdinamento2)
                {
                    return;
                }

                _campoOrdinamento2 = value;
                RaisePropertyChanged(() => CampoOrdinamento2);
            }
        }

        public string CampoOrdinamento3
        {
            get { return _campoOrdinamento3; }
            set
            {
                if (value == _campoOrdinamento3)
                {
                    return;
                }

                _campoOrdinamento3 = value;
                RaisePropertyChanged(() => CampoOrdinamento3);
            }
        }

        public bool CampoOrdinamento3Visibile
        {
            get { return _campoOrdinamento3Visibile; }
            set
            {
                _campoOrdinamento3Visibile = value;
                RaisePropertyChanged(() => CampoOrdinamento3Visibile);
            }
        }

        public string CampoOrdinamento4
        {
            get { return _campoOrdinamento4; }
            set
            {
                if (value == _campoOrdinamento4)
                {
                    return;
                }

                _campoOrdinamento4 = value;
                RaisePropertyChanged(() => CampoOrdinamento4);
            }
        }

        public bool CampoOrdinamento4Visibile
        {
            get { return _campoOrdinamento4Visibile; }
            set
            {
                _campoOrdinamento4Visibile = value;
                RaisePropertyChanged(() => CampoOrdinamento4Visibile);
            }
        }

        public string FiltroDataDocumentoInizio
        {
            get { return _filtroDataDocumentoInizio; }
            set
            {
                // Each date setter stores the normalised text, not what was typed. For example,
                // "123456" becomes "12/34/2056", fails TryParse, and is stored as an empty string.
                _filtroDataDocumentoInizio = parseDate(value);
                RaisePropertyChanged(() => FiltroDataDocumentoInizio);
            }
        }

        public string FiltroDataDocumentoFine
        {
            get { return _filtroDataDocumentoFine; }
            set
            {
                _filtroDataDocumentoFine = parseDate(value);
                RaisePropertyChanged(() => FiltroDataDocumentoFine);
            }
        }

        public string LabelRicezione
        {
            // Sent invoices refer to the date the SdI received them; received invoices just say
            // "received".
            get { return _filtroInviateRicevute == StatoFattura.Inviata ? "Data Ricezione SdI:" : "Data Ricezione:"; }
        }

        public string FiltroDataInvRicInizio
        {
            get { return _filtroDataInvRicInizio; }
            set
            {
                _filtroDataInvRicInizio = parseDate(value);
                RaisePropertyChanged(() => FiltroDataInvRicInizio);
            }
        }

        public string FiltroDataInvRicFine
        {
            get { return _filtroDataInvRicFine; }
            set
            {
                _filtroDataInvRicFine = parseDate(value);
                RaisePropertyChanged(() => FiltroDataInvRicFine);
            }
        }

        public bool FiltroDataInvRicVisibile
        {
            // Hidden only when the status is Consegnate; every other status, including Tutte,
            // shows it.
            get { return _statoFatturaFiltroSel != StatoFatturaFiltro.Consegnate; }
        }

        public string FiltroDataConsegnaInizio
        {
            get { return _filtroDataConsegnaInizio; }
            set
            {
                _filtroDataConsegnaInizio = parseDate(value);
                RaisePropertyChanged(() => FiltroDataConsegnaInizio);
            }
        }

        public string FiltroDataConsegnaFine
        {
            get { return _filtroDataConsegnaFine; }
            set
            {
                _filtroDataConsegnaFine = parseDate(value);
                RaisePropertyChanged(() => FiltroDataConsegnaFine);
            }
        }

        public bool FiltroDataConsegnaVisibile
        {
            get
            {
                // The delivery date filter is shown only for sent invoices whose status is
                // Tutte or NonRecapitabili.
                return _filtroInviateRicevute == StatoFattura.Inviata
                    && (_statoFatturaFiltroSel == StatoFatturaFiltro.Tutte || _statoFatturaFiltroSel == StatoFatturaFiltro.NonRecapitabili);
            }
        }

        public string HtmlPreview
        {
            get { return _htmlPreview; }
            set
            {
                // An identical page raises no PropertyChanged, so the bound view is not reloaded.
                if (_htmlPreview.Equals(value))
                {
                    return;
                }

                _htmlPreview = value;
                RaisePropertyChanged(() => HtmlPreview);
            }
        }

        private WebBrowser _browserStampa;

        public void BtnStampaReport_Click(object sender, RoutedEventArgs e)
        {
            // A Windows Forms WebBrowser is created without ever being shown. Printing waits for
            // DocumentCompleted because the page cannot be printed until it has loaded. The
            // browser of the previous print is released first.
            _browserStampa?.Dispose();
            // The browser is kept in a field so it stays referenced until DocumentCompleted fires,
            // and so the next print can dispose of it.
            WebBrowser wb = _browserStampa = new WebBrowser();
            wb.DocumentCompleted += webBrowser_DocumentCompleted;
            // The handler is attached before DocumentText is set, so the load started by this
            // assignment is not missed.
            wb.DocumentText = _htmlPreview;
        }

        private void webBrowser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            // Set the page setup items needed for printing.
            const string pagesetup = @"Software\Microsoft\Internet Explorer\PageSetup";

            // Opens the current user's Internet Explorer page-setup key for writing. When the key
            // exists, the header and footer are emptied and all four margins are set to 0.6; the
            // change persists for that user beyond this print. If the key is missing, nothing is
            // written but the print dialog is still shown.
            using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(pagesetup, true))
            {
                if (key != null)
                {
                    key.SetValue("footer", string.Empty);
                    key.SetValue("header", string.Empty);
                    key.SetValue("margin_left", "0.6");
                    key.SetValue("margin_top", "0.6");
                    key.SetValue("margin_right", "0.6");
                    key.SetValue("margin_bottom", "0.6");
                }
            }

            ((WebBrowser)sender).ShowPrintDialog();
        }

        public async void BtnCreaReport_Click(object sender, RoutedEventArgs e)
        {
            // The dates are read inside the try, so a date still being typed (under six
            // characters) is shown as an error instead of ending the program.
            try
            {
                // Start bounds get 00:00:00 and end bounds 23:59:59, so the whole end day is
                // included. DateTime.Parse reads the text with the current culture.
                DateTime? filtroDataDocumentoInizio = null;
                if (!string.IsNullOrEmpty(_filtroDataDocumentoInizio))
                {
                    filtroDataDocumentoInizio = DateTime.Parse(string.Format("{0} 00:00:00", _filtroDataDocumentoInizio));
                }

                DateTime? filtroDataDocumentoFine = null;
                if (!string.IsNullOrEmpty(_filtroDataDocumentoFine))
                {
                    filtroDataDocumentoFine = DateTime.Parse(string.Format("{0} 23:59:59", _filtroDataDocumentoFine));
                }

                DateTime? filtroDataInvRicInizio = null;
                if (!string.IsNullOrEmpty(_filtroDataInvRicInizio))
                {
                    filtroDataInvRicInizio = DateTime.Parse(string.Format("{0} 00:00:00", _filtroDataInvRicInizio));
                }

                DateTime? filtroDataInvRicFine = null;
                if (!string.IsNullOrEmpty(_filtroDataInvRicFine))
                {
                    filtroDataInvRicFine = DateTime.Parse(string.Format("{0} 23:59:59", _filtroDataInvRicFine));
                }

                DateTime? filtroDataConsegnaInizio = null;
                if (!string.IsNullOrEmpty(_filtroDataConsegnaInizio))
                {
                    filtroDataConsegnaInizio = DateTime.Parse(string.Format("{0} 00:00:00", _filtroDataConsegnaInizio));
                }

                DateTime? filtroDataConsegnaFine = null;
                if (!string.IsNullOrEmpty(_filtroDataConsegnaFine))
                {
                    filtroDataConsegnaFine = DateTime.Parse(string.Format("{0} 23:59:59", _filtroDataConsegnaFine));
                }

                // The progress overlay starts only after every date has parsed. A bad date
                // therefore jumps to the catch without the overlay ever appearing.
                inizioCaricamento();

                // Each run gets a new token source. BtnInterrompi_Click cancels the one belonging
                // to the latest run.
                _taskCancellation = new CancellationTokenSource();
                // The four sort fields are passed as they stand. Slots left unused by
                // initCampiOrdinamento are empty strings.
                Report report = await _logic.GeneraReportFatture(
                    _profilo,
                    _anno,
                    _filtroInviateRicevute,
                    _statoFatturaFiltroSel,
                    filtroDataDocumentoInizio,
                    filtroDataDocumentoFine,
                    filtroDataInvRicInizio,
                    filtroDataInvRicFine,
                    filtroDataConsegnaInizio,
                    filtroDataConsegnaFine,
                    _campoOrdinamento1,
                    _campoOrdinamento2,
                    _campoOrdinamento3,
                    _campoOrdinamento4,
                    _taskCancellation.Token);

                // 2. Trasformo il report in xml
                string xslPath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FoglioStileReport.xsl");
                // The same temp file is used on every run; XmlWriter.Create overwrites it.
                string xmlTempPath = System.IO.Path.Combine(FatturaGlobal.TempPath, "TempReport.xml");
                XmlWriterSettings outputSettings = new XmlWriterSettings();
                outputSettings.Indent = true;
                using (XmlWriter writer = XmlWriter.Create(xmlTempPath, outputSettings))
                {
                    report.WriteXml(writer);
                    writer.Close();
                }

                // 3. Carico xsl e xml per creare l'html da visualizzare
                string xmlString = System.IO.File.ReadAllText(xmlTempPath);
                string xslString = System.IO.File.ReadAllText(xslPath);

                // The preview changes only if every earlier step succeeded. On failure, the
                // previous HTML stays.
                HtmlPreview = _logic.CreaHtml(xmlString, xslString);
            }
            catch (System.Exception ex)
            {
                // The overlay is removed before the error dialog is awaited. The return keeps the
                // filter panel showing.
                fineCaricamento();

                await showMessageAsync("Errore Creazione Report", ex.Message, MessageDialogStyle.Affirmative);
                return;
            }

            // Reached only on success. The panels switch only after the new HTML is in place.
            fineCaricamento();

            PanelFiltroVisibile = false;
            PanelPreviewVisibile = true;
        }

        public void BtnIndietro_Click(object sender, RoutedEventArgs e)
        {
            // Only the panels switch back. The preview HTML stays, so printing still uses the last
            // report.
            PanelFiltroVisibile = true;
            PanelPreviewVisibile = false;
        }

        public void BtnInterrompi_Click(object sender, RoutedEventArgs e)
        {
            _taskCancellation?.Cancel();
        }

        /// <summary>
        /// Sets the sort choices from the sent/received choice and the status. Sent with Consegnate
        /// gets two fields: document date and number. Sent with AttesaSDI or ConErrore gets three,
        /// without delivery date. Any other sent status gets four. Received gets three, with a
        /// plain reception date. Every branch overwrites the user's current choices with defaults,
        /// and slots it does not use are emptied and hidden.
        /// </summary>
        private void initCampiOrdinamento()
        {
            if (_filtroInviateRicevute == StatoFattura.Inviata)
            {
                if (_statoFatturaFiltroSel == StatoFatturaFiltro.Consegnate)
                {
                    _campiOrdinamento = new List<String>() { "Data Documento", "Numero Documento" };
                    // The list notification is raised before the selected values are set, so the
                    // bound combos already hold the new entries when their selections change.
                    RaisePropertyChanged(() => CampiOrdinamento);

                    CampoOrdinamento3Visibile = false;
                    CampoOrdinamento4Visibile = false;

                    CampoOrdinamento1 = "Data Documento";
                    CampoOrdinamento2 = "Numero Documento";
                    CampoOrdinamento3 = string.Empty;
                    CampoOrdinamento4 = string.Empty;
                }
                else if (_statoFatturaFiltroSel == StatoFatturaFiltro.AttesaSDI || _statoFatturaFiltroSel == StatoFatturaFiltro.ConErrore)
                {
                    _campiOrdinamento = new List<String>() { "Data Documento", "Numero Documento", "Data Ricezione SdI" };
                    RaisePropertyChanged(() => CampiOrdinamento);

                    CampoOrdinamento3Visibile = true;
                    CampoOrdinamento4Visibile = false;

                    CampoOrdinamento1 = "Data Documento";
                    CampoOrdinamento2 = "Data Ricezione SdI";
                    CampoOrdinamento3 = "Numero Documento";
                    CampoOrdinamento4 = string.Empty;
                }
                else
                {
                    _campiOrdinamento = new List<String>() { "Data Documento", "Numero Documento", "Data Ricezione SdI", "Data Consegna" };
                    RaisePropertyChanged(() => CampiOrdinamento);

                    CampoOrdinamento3Visibile = true;
                    CampoOrdinamento4Visibile = true;

                    CampoOrdinamento1 = "Data Documento";
                    CampoOrdinamento2 = "Data Ricezione SdI";
                    CampoOrdinamento3 = "Numero Documento";
                    CampoOrdinamento4 = "Data Consegna";
                }
            }
            else
            {
                _campiOrdinamento = new List<String>() { "Data Documento", "Numero Documento", "Data Ricezione" };
                RaisePropertyChanged(() => CampiOrdinamento);

                CampoOrdinamento3Visibile = true;
                CampoOrdinamento4Visibile = false;

                CampoOrdinamento1 = "Data Documento";
                CampoOrdinamento2 = "Data Ricezione";
                CampoOrdinamento3 = "Numero Documento";
                CampoOrdinamento4 = string.Empty;
            }
        }

        /// <summary>
        /// Normalises typed dates. Six digits are read as day, month and a two-digit year in the
        /// 2000s; eight digits as day, month and a four-digit year. Any text of six or more
        /// characters is then kept only if DateTime.TryParse accepts it, otherwise it becomes
        /// empty.
        /// </summary>
        private string parseDate(string data)
        {
            if (data.Length == 6 && data.All(char.IsDigit))
            {
                data = string.Format("{0}/{1}/20{2}", data.Substring(0, 2), data.Substring(2, 2), data.Substring(4, 2));
            }

            // Runs after the six-digit rule, whose output has slashes and is ten characters long,
            // so at most one of the two rules rewrites the text.
            if (data.Length == 8 && data.All(char.IsDigit))
            {
                data = string.Format("{0}/{1}/{2}", data.Substring(0, 2), data.Substring(2, 2), data.Substring(4, 4));
            }

            if (data.Length >= 6)
            {
                DateTime dt;
                if (DateTime.TryParse(data, out dt)) { return data; }
                return string.Empty;
            }

            // Text shorter than six characters is returned as typed, so a date can be entered one
            // character at a time. BtnCreaReport_Click parses it later.
            return data;
        }

        /// <summary>
        /// Shows the progress indicator and dims the window together; fineCaricamento undoes both.
        /// </summary>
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

        /// <summary>
        /// Shows a MahApps dialog on the report window with accent colours and show/hide
        /// animations. Cancelling the dialog gives MessageDialogResult.Canceled. The button texts
        /// default to "Ok" and "Annulla".
        /// </summary>
        private async Task<MessageDialogResult> showMessageAsync(
            string titolo,
            string messaggio,
            MessageDialogStyle dialogStyle,
            string affirmativaButtonText = "Ok",
            string negativeButtonText = "Annulla")
        {
            var mySettings = new MetroDialogSettings()
            {
                AffirmativeButtonText = affirmativaButtonText,
                AnimateHide = true,
                AnimateShow = true,
                ColorScheme = MetroDialogColorScheme.Accented,
                DialogResultOnCancel = MessageDialogResult.Canceled,
                NegativeButtonText = negativeButtonText
            };

            MessageDialogResult result = await _window.ShowMessageAsync(titolo, messaggio, dialogStyle, mySettings);

            return result;
        }
    }
}
