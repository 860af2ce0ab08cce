/*
 * View model for an invoice export window: it keeps the filter state the window binds to and shows
 * the window's message dialogs. One choice (sent, received or to send) decides which date ranges,
 * label and delivery-state filter are shown, and the setters raise notifications for those derived
 * properties. Each date field is typed as text and cleaned by parseDate before it is stored. The
 * month and state given to the constructor seed the default filters in initFiltri, and a
 * cancellation source can be cancelled from the stop button.
 */
using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic;
using FatturaElettronicaLogic.Models;
using FatturaElettronicaViewer.Windows;
using MahApps.Metro.Controls.Dialogs;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Threading.Tasks;
using System.Threading;
using FatturaElettronicaDB;

namespace FatturaElettronicaViewer.ViewModel
{
    class EsportaFatture2WindowVM : NotifyUIBase
    {
        /// <summary>
        /// Built in the constructor with this view model passed in.
        /// </summary>
        private FatturaLogic _logic;
        private EsportaFatture2Window _window;
        private ProfiloUtente _profilo;
        /// <summary>
        /// Year, month and starting state from the constructor; initFiltri uses them to pick the
        /// default filter and the month's date range.
        /// </summary>
        private int _anno;
        private int _mese;
        private StatoFattura _statoFattura;
        /// <summary>
        /// Read only by BtnInterrompi, where the null-conditional call makes the button do nothing
        /// while no source is set.
        /// </summary>
        private CancellationTokenSource _taskCancellation;



        /// <summary>
        /// Changed together with IsProgressVisible by inizioCaricamento and fineCaricamento, so the
        /// overlay and the progress indicator appear and disappear as a pair.
        /// </summary>
        private bool _isFinestraOffuscata;
        public bool IsFinestraOffuscata
        {
            get => _isFinestraOffuscata;
            set
            {
                _isFinestraOffuscata = value;
                RaisePropertyChanged(() => IsFinestraOffuscata);
            }
        }

        private bool _isProgressVisible;
        public bool IsProgressVisible
        {
            get => _isProgressVisible;
            set
            {
                _isProgressVisible = value;
                RaisePropertyChanged(() => IsProgressVisible);
            }
        }


        /// <summary>
        /// Holds the enum's default value until initFiltri or a binding assigns it.
        /// </summary>
        private StatoFattura _filtroInviateRicevute;
        public StatoFattura FiltroInviateRicevute
        {
            get => _filtroInviateRicevute;
            set
            {
                _filtroInviateRicevute = value;
                // The third choice (DaInviare) has no delivery-state filter, so the selection is reset to
                // Tutte before the visibility properties below are re-evaluated.
                if (value == StatoFattura.DaInviare)
                    StatoFatturaFiltroSel = StatoFatturaFiltro.Tutte;
                RaisePropertyChanged(() => FiltroInviateRicevute);
                RaisePropertyChanged(() => LabelRicezione);
                RaisePropertyChanged(() => FiltroDataConsegnaVisibile);
                RaisePropertyChanged(() => StatiFattureFiltroVisibile);
            }
        }


        /// <summary>
        /// Filled once in the constructor with every StatoFatturaFiltro value, in declaration
        /// order, and never replaced.
        /// </summary>
        private readonly IList<StatoFatturaFiltro> _statiFattureFiltro;
        public IList<StatoFatturaFiltro> StatiFattureFiltro { get => _statiFattureFiltro; }


        private StatoFatturaFiltro _statoFatturaFiltroSel;
        public StatoFatturaFiltro StatoFatturaFiltroSel
        {
            get => _statoFatturaFiltroSel;
            set
            {
                // Assigning the current value raises no notification, so the DaInviare reset
                // raises nothing when Tutte is already selected.
                if (value == _statoFatturaFiltroSel)
                    return;

                _statoFatturaFiltroSel = value;
                RaisePropertyChanged(() => StatoFatturaFiltroSel);
                RaisePropertyChanged(() => FiltroDataConsegnaVisibile);
                RaisePropertyChanged(() => FiltroDataInvRicVisibile);
            }
        }

        /// <summary>
        /// Depends only on the send/receive choice, so only the FiltroInviateRicevute setter raises
        /// its notification.
        /// </summary>
        public bool StatiFattureFiltroVisibile { get => _filtroInviateRicevute == StatoFattura.Ricevuta; }


        private string _filtroDataDocumentoInizio;
        public string FiltroDataDocumentoInizio
        {
            get => _filtroDataDocumentoInizio;
            set
            {
                // The stored value can differ from the typed one: "010224" is stored as
                // "01/02/2024", and the notification sends the normalised text back to the bound
                // control.
                _filtroDataDocumentoInizio = parseDate(value);
                RaisePropertyChanged(() => FiltroDataDocumentoInizio);
            }
        }


        private string _filtroDataDocumentoFine;
        public string FiltroDataDocumentoFine
        {
            get => _filtroDataDocumentoFine;
            set
            {
                _filtroDataDocumentoFine = parseDate(value);
                RaisePropertyChanged(() => FiltroDataDocumentoFine);
            }
        }


        /// <summary>
        /// The label names the SdI reception date only when received invoices are selected; every
        /// other choice uses the generic wording.
        /// </summary>
        public string LabelRicezione
        {
            get
            {
                if (_filtroInviateRicevute == StatoFattura.Ricevuta)
                    return "Data Ricezione SdI:";
                return "Data Ricezione:";
            }
        }


        private string _filtroDataInvRicInizio;
        public string FiltroDataInvRicInizio
        {
            get => _filtroDataInvRicInizio;
            set
            {
                _filtroDataInvRicInizio = parseDate(value);
                RaisePropertyChanged(() => FiltroDataInvRicInizio);
            }
        }


        private string _filtroDataInvRicFine;
        public string FiltroDataInvRicFine
        {
            get => _filtroDataInvRicFine;
            set
            {
                _filtroDataInvRicFine = parseDate(value);
                RaisePropertyChanged(() => FiltroDataInvRicFine);
            }
        }

        /// <summary>
        /// The send/receive date range is hidden only when ConErrore is selected.
        /// </summary>
        public bool FiltroDataInvRicVisibile { get => _statoFatturaFiltroSel != StatoFatturaFiltro.ConErrore; }


        private string _filtroDataConsegnaInizio;
        public string FiltroDataConsegnaInizio
        {
            get => _filtroDataConsegnaInizio;
            set
            {
                _filtroDataConsegnaInizio = parseDate(value);
                RaisePropertyChanged(() => FiltroDataConsegnaInizio);
            }
        }


        private string _filtroDataConsegnaFine;
        public string FiltroDataConsegnaFine
        {
            get => _filtroDataConsegnaFine;
            set
            {
                _filtroDataConsegnaFine = parseDate(value);
                RaisePropertyChanged(() => FiltroDataConsegnaFine);
            }
        }

        /// <summary>
        /// Both conditions must hold: with Ricevuta and Consegnate it is true, with Ricevuta and
        /// ConErrore it is false, and with Inviata or DaInviare it is false whatever state is
        /// selected.
        /// </summary>
        public bool FiltroDataConsegnaVisibile { get => _filtroInviateRicevute == StatoFattura.Ricevuta && (_statoFatturaFiltroSel == StatoFatturaFiltro.Consegnate || _statoFatturaFiltroSel == StatoFatturaFiltro.Tutte); }

        public EsportaFatture2WindowVM(EsportaFatture2Window window, ProfiloUtente profilo, int anno, int mese, StatoFattura stato)
        {
            _window = window;
            _profilo = profilo;
            _anno = anno;
            _mese = mese;
            _statoFattura = stato;

            // Enum.GetValues returns the values in order of their underlying numbers, and that
            // order sets the list order the view shows.
            _statiFattureFiltro = Enum.GetValues(typeof(StatoFatturaFiltro)).Cast<StatoFatturaFiltro>().ToList();
            // Set through the field, so no notification is raised while the object is being built.
            _statoFatturaFiltroSel = StatoFatturaFiltro.Tutte;

            _logic = new FatturaLogic(this);
        }



        /// <summary>
        /// Only asks for cancellation; stopping is left to whatever code observes the token.
        /// </summary>
        public void BtnInterrompi_Click(object sender, RoutedEventArgs e)
        {
            _taskCancellation?.Cancel();
        }

        /// <summary>
        /// Shows a fixed help text about the standard file name pattern; the dialog result is
        /// awaited and then discarded.
        /// </summary>
        public async void BtnInfoNomeFile_Click(object sender, RoutedEventArgs e)
        {
            string msg = "Se questa opzione è selezionata il file verrà esportato con il nome in formato stadard: \n";
            msg += "- <CodicePaese><IdentificativoUnivocoTrasmittente>_<Progressivo>";
            await showMessageAsync("Info esporta nome file", msg, MessageDialogStyle.Affirmative, "Ok", "Annulla");
        }



        /// <summary>
        /// Turns the constructor's month into a default range. With 2024 and 2, DaysInMonth gives
        /// 29, so the range is 01/02/2024 to 29/02/2024. The dates go through the property setters
        /// and so through parseDate. A month outside 1 to 12 makes the DateTime constructor throw.
        /// </summary>
        private void initFiltri()
        {
            // Sent invoices are filtered by document date. Every other state is filtered by
            // send/receive date.
            if (_statoFattura == StatoFattura.Inviata)
            {
                FiltroDataDocumentoInizio = new DateTime(_anno, _mese, 1).ToString("dd/MM/yyyy");
                FiltroDataDocumentoFine = new DateTime(_anno, _mese, DateTime.DaysInMonth(_anno, _mese)).ToString("dd/MM/yyyy");

                // Set through the fields rather than the properties, so no change notifications
                // are raised and the DaInviare reset of the state filter does not run.
                _filtroInviateRicevute = StatoFattura.Inviata;
                // Selecting ConErrore also makes FiltroDataInvRicVisibile false, hiding the
                // send/receive range for sent invoices.
                _statoFatturaFiltroSel = StatoFatturaFiltro.ConErrore;
            }
            else if (_statoFattura == StatoFattura.Ricevuta)
            {
                FiltroDataInvRicInizio = new DateTime(_anno, _mese, 1).ToString("dd/MM/yyyy");
                FiltroDataInvRicFine = new DateTime(_anno, _mese, DateTime.DaysInMonth(_anno, _mese)).ToString("dd/MM/yyyy");

                _filtroInviateRicevute = StatoFattura.Ricevuta;
            }
            else
            {
                // Reached by any state other than Inviata and Ricevuta, and each such state is
                // treated as DaInviare.
                FiltroDataInvRicInizio = new DateTime(_anno, _mese, 1).ToString("dd/MM/yyyy");
                FiltroDataInvRicFine = new DateTime(_anno, _mese, DateTime.DaysInMonth(_anno, _mese)).ToString("dd/MM/yyyy");

                _filtroInviateRicevute = StatoFattura.DaInviare;
            }
        }

        /// <summary>
        /// Normalises a typed date: six digits "010224" become "01/02/2024" (century forced to 20),
        /// eight digits "01022024" become "01/02/2024". Only text of digits alone is split this way.
        /// A null value would fail on the Length access.
        /// </summary>
        private string parseDate(string data)
        {
            // data gg/mm/aa
            if (data.Length == 6 && data.All(char.IsDigit))
                data = $"{data.Substring(0, 2)}/{data.Substring(2, 2)}/20{data.Substring(4, 2)}";

            // data gg/mm/aaaa
            if (data.Length == 8 && data.All(char.IsDigit))
                data = $"{data.Substring(0, 2)}/{data.Substring(2, 2)}/{data.Substring(4, 4)}";

            // Reached both by untouched input (digits of length 7 or 9+, or text with separators)
            // and by the two rewrites above; such text is kept as typed if DateTime.TryParse
            // accepts it under the current culture, otherwise the field is cleared. Text shorter
            // than 6 characters, including an empty string, is returned unchanged so a partial
            // entry survives while typing.
            if (data.Length >= 6)
            {
                // The text is returned as typed rather than reformatted from the parsed date, so a
                // valid "1-2-2024" keeps its dashes.
                if (DateTime.TryParse(data, out var date))
                    return data;
                return string.Empty;
            }

            return data;
        }

        /// <summary>
        /// Must be balanced by fineCaricamento; otherwise the window stays covered with the
        /// progress indicator visible.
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
        /// Shows a MahApps message dialog on the window passed to the constructor, with the given
        /// button captions and animated show and hide.
        /// </summary>
        private async Task<MessageDialogResult> showMessageAsync(string titolo, string messaggio, MessageDialogStyle dialogStyle, string affirmativaButtonText = "Ok", string negativeButtonText = "Annulla")
        {
            MetroDialogSettings settings = new MetroDialogSettings
            {
                AffirmativeButtonText = affirmativaButtonText,
                AnimateHide = true,
                AnimateShow = true,
                ColorScheme = MetroDialogColorScheme.Accented,
                DialogResultOnCancel = MessageDialogResult.Canceled,
                NegativeButtonText = negativeButtonText
            };

            return await MahApps.Metro.Controls.Dialogs.DialogManager.ShowMessageAsync(_window, titolo, messaggio, dialogStyle, settings);
        }
    }
}
