/*
 * Builds the row shown for one invoice in lists, from one of three sources: a parsed local invoice
 * file with one of its bodies, a stored sent-invoice record, or a stored received-invoice record.
 * Each constructor copies header and body data into flat display properties. Derived getters turn
 * the local state (StatoFattura) and the remote status into icons, visibility flags and labels.
 * Unsent local invoices get their OK or alert icon from the validator's error count, while sent
 * and received ones take their icons from the remote status. SetFattura can attach a parsed
 * invoice later, refreshing attachment and document-type data and rerunning validation.
 */
using FatturaElettronica;
using FatturaElettronica.Ordinaria;
using FatturaElettronica.Semplificata;
using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic.Models.JalnorixFattura;
using FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFatturaBody;
using FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFatturaHeader;
using FluentValidation.Results;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;

namespace FatturaElettronicaLogic.Models
{
    public class FatturaMetadata : NotifyUIBase
    {
        /// <summary>
        /// Parsed invoice, set by the file constructor or by SetFattura; the two record
        /// constructors leave it null.
        /// </summary>
        private JalnorixFattura.JalnorixFattura _fattura;
        /// <summary>
        /// Which element of the invoice's Body list this row describes; rows built from records
        /// keep the default 0.
        /// </summary>
        private int _bodyIndex;
        /// <summary>
        /// Result of the last validation. It stays null until validaFattura runs for a DaInviare
        /// row, and Errori relies on that null to validate lazily.
        /// </summary>
        private ValidationResult _validResult;
        private int _numeroAllegati;
        private bool _letta;
        /// <summary>
        /// Extra switch for the list button. ListaInviiBtnVisibile ANDs it with the state checks,
        /// so setting it can hide the button but never force it visible.
        /// </summary>
        private bool _listaInviiBtnVisible = true;

        /// <summary>
        /// Fills the row from the shared header and from the body at bodyIndex, which must be a
        /// valid index into fattura.Body. The sending fields get empty/MinValue placeholders
        /// because a local file has not been sent. Validation runs only when valida is true, so
        /// until then the OK and alert flags stay false.
        /// </summary>
        public FatturaMetadata(string nomefile, JalnorixFattura.JalnorixFattura fattura, int bodyIndex, StatoFattura statoFattura, bool valida = false)
        {
            _fattura = fattura;
            _bodyIndex = bodyIndex;
            NomeFile = nomefile;
            StatoFattura = statoFattura;
            EliminabileVisibile = true;
            ListaInvii = new List<FatturaMetadata>();

            //fattura
            FormatoTrasmissione = fattura.Header.DatiTrasmissione.FormatoTrasmissione;
            DenominazioneFornitore = fattura.Header.CedentePrestatore.Denominazione;
            // Falls back to CognomeNome when Denominazione is null or empty.
            if (string.IsNullOrEmpty(DenominazioneFornitore))
            {
                DenominazioneFornitore = fattura.Header.CedentePrestatore.CognomeNome;
            }
            PartitaIvaFornitore = fattura.Header.CedentePrestatore.PartitaIva;

            DenominazioneCliente = fattura.Header.CessionarioCommittente.Denominazione;
            // Same fallback as for the supplier.
            if (string.IsNullOrEmpty(DenominazioneCliente))
            {
                DenominazioneCliente = fattura.Header.CessionarioCommittente.CognomeNome;
            }
            // The customer's VAT number, as the sent records hold it, so the keys of a local
            // invoice and of its sent counterpart agree.
            PartitaIvaCliente = fattura.Header.CessionarioCommittente.PartitaIva;

            //body fattura
            var body = fattura.Body[bodyIndex];

            // Year, month and the display string all come from the same document date, so grouping
            // by Anno/Mese always agrees with DataDocumento.
            Anno = body.DatiGeneraliDocumento.Data.Year;
            Mese = body.DatiGeneraliDocumento.Data.Month;
            NumeroDocumento = body.DatiGeneraliDocumento.Numero;
            DataDocumento = body.DatiGeneraliDocumento.Data.ToString("dd/MM/yyyy");
            DataDocumentoDT = body.DatiGeneraliDocumento.Data;
            DataUltimaModificaDT = DateTime.Now;

            DataInvioRicezione = string.Empty;
            DataInvioRicezioneDT = DateTime.MinValue;

            string tipoDocumento = body.DatiGeneraliDocumento.TipoDocumento;
            string descrDocumento = FatturaGlobal.DescrizioneTipoDocumento(tipoDocumento);
            // Example: code TD01 with looked-up description D gives "(TD01) D".
            TipoDocumento = string.Format("({0}) {1}", tipoDocumento, descrDocumento);

            // Only the selected body's attachments are counted, not those of other bodies in the
            // same file.
            AllegatiPresenti = body.Allegati.Count > 0;
            _numeroAllegati = body.Allegati.Count;

            Letta = true;
            Stampata = false;
            DataStampa = DateTime.MinValue;

            //valida fattura
            if (valida)
            {
                validaFattura();
            }
        }

        //costruttore per fattura inviata
        public FatturaMetadata(FatturaArubaOut fattura, StatoFattura statoFattura, List<FatturaMetadata> listaInvii)
        {
            IdFattura = fattura.Id.Value;

            FormatoTrasmissione = fattura.InvoiceType;
            ArubaId = fattura.ArubaId;

            DenominazioneCliente = fattura.ReceiverDescription;
            PartitaIvaCliente = fattura.ReceiverVatCode;

            StatoFattura = statoFattura;
            // The raw numeric status is cast to InvoiceStatus. elaboraStatoFatturaAruba must run
            // after this assignment because it switches on StatoFatturaAruba.Status.
            StatoFatturaAruba = InvoiceStatusDescription.FromInvoiceStatus((InvoiceStatus)fattura.InvoiceStatus);
            elaboraStatoFatturaAruba();
            EliminabileVisibile = false;

            ListaInvii = listaInvii;

            Anno = fattura.InvoiceDateAnno;
            Mese = fattura.InvoiceDateMese;
            NumeroDocumento = fattura.InvoiceNumber;
            DataDocumento = fattura.InvoiceDate.ToString("dd/MM/yyyy");
            DataDocumentoDT = fattura.InvoiceDate;
            DataUltimaModificaDT = fattura.LastUpdate;
            // Unlike the document date, the sending date keeps the time of day.
            DataInvioRicezione = fattura.DataInvio.ToString("dd/MM/yyyy HH:mm:ss");
            DataInvioRicezioneDT = fattura.DataInvio;

            TipoDocumento = string.Empty;

            // This constructor reports no attachments whatever the invoice contains.
            AllegatiPresenti = false;
            _numeroAllegati = 0;

            NomeFile = fattura.Filename;
            NomeFileOriginale = fattura.FilenameOriginale;

            Letta = true;
            Stampata = false;
            DataStampa = DateTime.MinValue;
        }

        //costruttore per fattura ricevuta
        public FatturaMetadata(FatturaArubaIn fattura, StatoFattura statoFattura)
        {
            IdFattura = fattura.Id.Value;

            FormatoTrasmissione = fattura.InvoiceType;
            ArubaId = fattura.ArubaId;

            DenominazioneFornitore = fattura.SenderDescription;
            PartitaIvaFornitore = fattura.SenderVatCode;

            StatoFattura = statoFattura;
            StatoFatturaAruba = InvoiceStatusDescription.FromInvoiceStatus((InvoiceStatus)fattura.InvoiceStatus);
            elaboraStatoFatturaAruba();
            EliminabileVisibile = false;

            ListaInvii = new List<FatturaMetadata>();

            Anno = fattura.InvoiceDateAnno;
            Mese = fattura.InvoiceDateMese;
            NumeroDocumento = fattura.InvoiceNumber;
            DataDocumento = fattura.InvoiceDate.ToString("dd/MM/yyyy");
            DataDocumentoDT = fattura.InvoiceDate;
            DataUltimaModificaDT = fattura.LastUpdate;
            // For received rows, the reception time shown is the record's LastUpdate.
            DataInvioRicezione = fattura.LastUpdate.ToString("dd/MM/yyyy HH:mm:ss");
            DataInvioRicezioneDT = fattura.LastUpdate;

            TipoDocumento = string.Empty;

            AllegatiPresenti = false;
            _numeroAllegati = 0;

            NomeFile = fattura.Filename;

            Letta = fattura.Letta;
            Stampata = fattura.Stampata;
            DataStampa = fattura.DataStampa;
        }

        /// <summary>
        /// Reads through _fattura, so it needs a parsed invoice from the file constructor or from
        /// SetFattura.
        /// </summary>
        public JalnorixFormatoFattura JalnorixFormatoFattura
        {
            get
            {
                return _fattura.JalnorixFormatoFattura;
            }
        }

        public string FormatoTrasmissione
        { get; set; }

        public int IdFattura
        { get; set; }

        public string ArubaId
        { get; set; }

        public string NomeFile
        { get; set; }

        public string NomeFileOriginale
        { get; set; }

        /// <summary>
        /// Example: ArubaId "123" and NomeFile "a.xml" give "123_a.xml".
        /// </summary>
        public string NomeFileLocale => string.Format("{0}_{1}", ArubaId, NomeFile);


        public int BodyIndex
        {
            get
            {
                return _bodyIndex;
            }
        }

        public InvoiceStatusDescription StatoFatturaAruba
        { get; set; }

        public StatoFattura StatoFattura
        { get; set; }

        /// <summary>
        /// Unsent rows show a label taken from the validation result, so validation must already
        /// have run for them. Every other row shows the remote status description.
        /// </summary>
        public string ValoreStato
        {
            get
            {
                if (StatoFattura == StatoFattura.DaInviare)
                {
                    return _validResult.IsValid ? "Valida" : "Contiene Errori";
                }
                else
                {
                    return StatoFatturaAruba.Value;
                }
            }
        }

        /// <summary>
        /// True only for rows built from a local file (the record constructors clear
        /// EliminabileVisibile) that are still DaInviare.
        /// </summary>
        public bool FatturaEliminabile
        {
            get
            {
                return EliminabileVisibile && StatoFattura == StatoFattura.DaInviare;
            }
        }

        public bool EliminabileVisibile
        { get; set; }

        public bool SelezioneVisibile
        { get; set; }

        public bool IsSelezionata
        { get; set; }

        /// <summary>
        /// Upload icon for sent rows, download icon for received ones, no icon otherwise;
        /// DataInvioRicezioneVisible below is true for exactly the same two states.
        /// </summary>
        public string DataInvioRicezioneIcon
        {
            get
            {
                if (StatoFattura == StatoFattura.Inviata)
                {
                    return "CloudUploadAltSolid";
                }
                else if (StatoFattura == StatoFattura.Ricevuta)
                {
                    return "CloudDownloadAltSolid";
                }

                return string.Empty;
            }
        }

        public bool DataInvioRicezioneVisible
        {
            get
            {
                if (StatoFattura == StatoFattura.Inviata || StatoFattura == StatoFattura.Ricevuta)
                {
                    return true;
                }

                return false;
            }
        }

        public List<FatturaMetadata> ListaInvii
        { get; set; }

        /// <summary>
        /// The sub-list shows only for a sent row that has entries and that the user has expanded
        /// via ListaInviiAperta.
        /// </summary>
        public bool ListaInviiVisibile
        {
            get
            {
                return StatoFattura == StatoFattura.Inviata && ListaInvii.Count() > 0 && ListaInviiAperta;
            }
        }

        /// <summary>
        /// Same state and non-empty checks as ListaInviiVisibile, but without the expanded check,
        /// so the button stays visible while the list is collapsed.
        /// </summary>
        public bool ListaInviiBtnVisibile
        {
            get
            {
                return _listaInviiBtnVisible && StatoFattura == StatoFattura.Inviata && ListaInvii.Count() > 0;
            }
            set
            {
                _listaInviiBtnVisible = value;
            }
        }

        public bool ListaInviiAperta
        { get; set; }

        /// <summary>
        /// The chevron points down while collapsed and up while open.
        /// </summary>
        public string ListaInviiBtnIcon
        {
            get
            {
                if (!ListaInviiAperta)
                    return "ChevronDownSolid";
                else
                    return "ChevronUpSolid";
            }
        }

        /// <summary>
        /// Example: NumeroDocumento "15" and PartitaIvaCliente "01234567890" give "15_01234567890".
        /// </summary>
        public string NumFattPivaCliente => string.Format("{0}_{1}", NumeroDocumento, PartitaIvaCliente);

        public string DenominazioneFornitore
        { get; private set; }

        public string PartitaIvaFornitore
        { get; private set; }

        public string DenominazioneCliente
        { get; private set; }

        public string PartitaIvaCliente
        { get; private set; }

        /// <summary>
        /// Received rows show the counterpart supplier; every other state shows the customer.
        /// </summary>
        public string DenominazioneCliFor
        {
            get
            {
                if (StatoFattura == StatoFattura.Ricevuta)
                    return DenominazioneFornitore;
                else
                    return DenominazioneCliente;
            }
        }

        public int Anno
        { get; private set; }

        public int Mese
        { get; private set; }

        public string NumeroDocumento
        { get; private set; }

        public string DataDocumento
        { get; private set; }

        public DateTime DataDocumentoDT
        { get; private set; }

        public DateTime DataUltimaModificaDT
        { get; private set; }

        public string DataInvioRicezione
        { get; private set; }

        public DateTime DataInvioRicezioneDT
        { get; private set; }

        public string TipoDocumento
        { get; private set; }

        public bool AllegatiPresenti
        { get; private set; }

        /// <summary>
        /// Example: two attachments give "N° Allegati: 2".
        /// </summary>
        public string NumeroAllegati
        {
            get
            {
                return "N° Allegati: " + _numeroAllegati;
            }
        }

        /// <summary>
        /// validaFattura sets these flags for unsent rows, and elaboraStatoFatturaAruba sets them
        /// for rows built from records.
        /// </summary>
        public bool OkVisible
        { get; private set; }

        public bool AlertVisible
        { get; private set; }

        public bool ErrorVisible
        { get; private set; }

        public int NumeroErrori
        { get; private set; }

        /// <summary>
        /// The first read triggers validation if none has run. Each read builds a new list in which
        /// dots in the property path become arrows. Example: PropertyName "Header.DatiTrasmissione"
        /// becomes "Header -&gt; DatiTrasmissione" inside "Errore[code] - ...: message".
        /// </summary>
        public List<string> Errori
        {
            get
            {
                if (_validResult == null)
                {
                    validaFattura();
                }

                List<string> errori = new List<string>();

                foreach (var f in _validResult.Errors)
                {
                    errori.Add(string.Format("Errore[{0}] - {1}: {2}", f.ErrorCode, f.PropertyName.Replace(".", " -> "), f.ErrorMessage));
                }

                return errori;
            }
        }

        public bool Letta
        {
            get
            {
                return _letta;
            }
            // Notifies a change of FontLetta rather than Letta, so bound text switches between
            // bold and normal whenever the read flag changes.
            set
            {
                _letta = value;
                RaisePropertyChanged(() => FontLetta);
            }
        }

        public string FontLetta
        {
            get
            {
                if (Letta)
                    return "Normal";
                else
                    return "Bold";
            }
        }

        public bool Stampata
        { get; set; }

        public DateTime DataStampa
        { get; set; }

        public JalnorixFattura.JalnorixFattura GetJalnorixFattura()
        {
            return _fattura;
        }

        /// <summary>
        /// Returns null when no parsed invoice is attached, as for rows built from records.
        /// Otherwise it returns the wrapper's ordinary invoice, which is null when the wrapper
        /// holds a simplified one.
        /// </summary>
        public FatturaOrdinaria GetFatturaOrdinaria()
        {
            if (_fattura == null)
            {
                return null;
            }

            return _fattura.GetFatturaOrdinaria();
        }

        public FatturaSemplificata GetFatturaSemplificata()
        {
            if (_fattura == null)
            {
                return null;
            }

            return _fattura.GetFatturaSemplificata();
        }

        /// <summary>
        /// Replaces the parsed invoice and refreshes attachment and document-type data from the
        /// first body, not from BodyIndex. TipoDocumento becomes the bare code, e.g. "TD01", rather
        /// than the "(code) description" form the file constructor builds. Validation then reruns,
        /// which has an effect only for DaInviare rows.
        /// </summary>
        public void SetFattura(FatturaOrdinaria fattura)
        {
            _fattura = new JalnorixFattura.JalnorixFattura(fattura);
            TipoDocumento = _fattura.Body[0].DatiGeneraliDocumento.TipoDocumento;
            AllegatiPresenti = _fattura.Body[0].Allegati.Count > 0;
            _numeroAllegati = _fattura.Body[0].Allegati.Count;
            validaFattura();
        }

        /// <summary>
        /// Same steps as the FatturaOrdinaria overload, for a simplified invoice.
        /// </summary>
        public void SetFattura(FatturaSemplificata fattura)
        {
            _fattura = new JalnorixFattura.JalnorixFattura(fattura);
            TipoDocumento = _fattura.Body[0].DatiGeneraliDocumento.TipoDocumento;
            AllegatiPresenti = _fattura.Body[0].Allegati.Count > 0;
            _numeroAllegati = _fattura.Body[0].Allegati.Count;
            validaFattura();
        }

        /// <summary>
        /// Only unsent rows are validated. OK and alert are exclusive by error count: 0 errors
        /// shows OK, 3 errors shows the alert with NumeroErrori 3. ErrorVisible is left as it was.
        /// </summary>
        private void validaFattura()
        {
            if (StatoFattura == StatoFattura.DaInviare)
            {
                _validResult = _fattura.Validate();

                OkVisible = _validResult.Errors.Count == 0;
                AlertVisible = _validResult.Errors.Count > 0;
                NumeroErrori = _validResult.Errors.Count;
            }
        }

        /// <summary>
        /// Maps remote status to exactly one visible icon; unknown statuses hide all three. States
        /// still in progress show the alert icon, a sent invoice with no outcome yet and the failed
        /// ones the error icon, the delivered, accepted and received ones the OK icon.
        /// </summary>
        private void elaboraStatoFatturaAruba()
        {
            switch (StatoFatturaAruba.Status)
            {
                case InvoiceStatus.Sospesa:
                    OkVisible = false;
                    AlertVisible = true;
                    ErrorVisible = false;
                    break;
                case InvoiceStatus.PresaInCarico:
                    OkVisible = false;
                    AlertVisible = true;
                    ErrorVisible = false;
                    break;
                case InvoiceStatus.Inviata:
                    OkVisible = false;
                    AlertVisible = false;
                    ErrorVisible = true;
                    break;
                case InvoiceStatus.ErroreElaborazione:
                    OkVisible = false;
                    AlertVisible = true;
                    ErrorVisible = false;
                    break;
                case InvoiceStatus.Scartata:
                    OkVisible = false;
                    AlertVisible = false;
                    ErrorVisible = true;
                    break;
                case InvoiceStatus.Rifiutata:
                    OkVisible = false;
                    AlertVisible = false;
                    ErrorVisible = true;
                    break;
                case InvoiceStatus.NonConsegnata:
                    OkVisible = false;
                    AlertVisible = false;
                    ErrorVisible = true;
                    break;
                case InvoiceStatus.Consegnata:
                    OkVisible = true;
                    AlertVisible = false;
                    ErrorVisible = false;
                    break;
                case InvoiceStatus.Accettata:
                    OkVisible = true;
                    AlertVisible = false;
                    ErrorVisible = false;
                    break;
                case InvoiceStatus.RecapitoImpossibile:
                    OkVisible = false;
                    AlertVisible = false;
                    ErrorVisible = true;
                    break;
                case InvoiceStatus.DecorrenzaTermini:
                    OkVisible = true;
                    AlertVisible = false;
                    ErrorVisible = false;
                    break;
                case InvoiceStatus.Ricevuta:
                    OkVisible = true;
                    AlertVisible = false;
                    ErrorVisible = false;
                    break;
                default:
                    OkVisible = false;
                    AlertVisible = false;
                    ErrorVisible = false;
                    break;
            }
        }
    }
}
