/*
 * Maps an invoice row kept for the e-invoicing provider onto its table columns, and gives the
 * display texts of its states. Dates live in TEXT columns as yyyy-MM-dd HH:mm:ss. The unmapped
 * DateTime properties convert that text and also fill the year and month columns. Only the
 * [Column] properties make up TableBase's SQL column lists. InvoiceStatusDescription pairs each
 * InvoiceStatus member with a display value, a description and a sort position. It finds the entry
 * either from the enum or from the state text the provider sends.
 */
using System;
using System.Data.Linq;
using System.Data.Linq.Mapping;

using FatturaElettronicaDB.Model.Base;

namespace FatturaElettronicaDB.Model
{
    /// <summary>
    /// Holds the columns shared by sent and received invoices; FatturaArubaOut and FatturaArubaIn
    /// add the other party's fields. None of these columns is marked as key or generated, so
    /// TableBase.propertiesNamesValues puts every one of them in its lists.
    /// </summary>
    public abstract class FatturaAruba : TableBase
    {
        [Column(Name = "ArubaId", DbType = "TEXT")]
        public string ArubaId { get; set; }

        [Column(Name = "InvoiceType", DbType = "TEXT")]
        public string InvoiceType { get; set; }

        [Column(Name = "Filename", DbType = "TEXT")]
        public string Filename { get; set; }

        [Column(Name = "Username", DbType = "TEXT")]
        public string Username { get; set; }

        /// <summary>
        /// Raw text behind LastUpdate. Writing it directly leaves LastUpdateAnno and LastUpdateMese
        /// unchanged, so set LastUpdate to keep the three in step.
        /// </summary>
        [Column(Name = "LastUpdateDB", DbType = "TEXT")]
        public string LastUpdateDB { get; set; }

        /// <summary>
        /// Its attribute is not the Linq mapping Column, so it stays out of the SQL lists, and
        /// NotMapped keeps EF from mapping it.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Schema.NotMapped]
        public DateTime LastUpdate
        {
            // A null text, or one not in exactly the yyyy-MM-dd HH:mm:ss form (a date alone, say),
            // reads as DateTime.MinValue instead of throwing.
            get { return stringToSystemDateTime(LastUpdateDB) ?? System.DateTime.MinValue; }
            // Also splits the value into the year and month columns, so rows can be filtered by
            // period without parsing text; Mese is 1 to 12. The format keeps seconds and drops
            // fractions of a second.
            set { LastUpdateDB = systemDateTimeToString(value); LastUpdateAnno = value.Year; LastUpdateMese = value.Month; }
        }

        [Column(Name = "LastUpdateAnno", DbType = "INTEGER")]
        public int LastUpdateAnno { get; set; }

        [Column(Name = "LastUpdateMese", DbType = "INTEGER")]
        public int LastUpdateMese { get; set; }

        [Column(Name = "IdSdi", DbType = "INTEGER")]
        public long IdSdi { get; set; }

        [Column(Name = "InvoiceDateDB", DbType = "TEXT")]
        public string InvoiceDateDB { get; set; }

        [System.ComponentModel.DataAnnotations.Schema.NotMapped]
        public DateTime InvoiceDate
        {
            // Same rule as LastUpdate: missing or unreadable text gives DateTime.MinValue.
            get { return stringToSystemDateTime(InvoiceDateDB) ?? System.DateTime.MinValue; }
            // InvoiceDateAnno and InvoiceDateMese are set here. FatturaLogic.salvaFattura copies
            // them onto each notification, so this setter has to run before that happens.
            set { InvoiceDateDB = systemDateTimeToString(value); InvoiceDateAnno = value.Year; InvoiceDateMese = value.Month; }
        }

        [Column(Name = "InvoiceDateAnno")]
        public int InvoiceDateAnno { get; set; }

        [Column(Name = "InvoiceDateMese")]
        public int InvoiceDateMese { get; set; }

        [Column(Name = "InvoiceNumber", DbType = "TEXT")]
        public string InvoiceNumber { get; set; }

        /// <summary>
        /// Holds the InvoiceStatus member as its integer, which is its position in the enum
        /// declaration (Sospesa is 0). Reordering the enum changes what stored rows mean.
        /// </summary>
        [Column(Name = "InvoiceStatus", DbType = "INTEGER")]
        public int InvoiceStatus { get; set; }
    }

    /// <summary>
    /// Display data of one invoice state. The constructor is private, so the only instances are the
    /// ones the static properties build.
    /// </summary>
    public class InvoiceStatusDescription
    {
        InvoiceStatusDescription(InvoiceStatus invStatus, string value, string description, int order)
        {
            Status = invStatus;
            Value = value;
            Description = description;
            Order = order;
        }

        public InvoiceStatus Status { get; private set; }
        public string Value { get; private set; }
        public string Description { get; private set; }
        public int Order { get; private set; }

        /// <summary>
        /// Each property builds a new instance on every read, so two results are never the same
        /// reference; compare Status instead. Order does not follow the enum: Sospesa is 1 here,
        /// while PresaInCarico, next in the enum, is 3.
        /// </summary>
        public static InvoiceStatusDescription Sospesa { get { return new InvoiceStatusDescription(InvoiceStatus.Sospesa, "Sospesa", "La fattura è stata inviata ma ancora non risulta presa in carico", 1); } }

        public static InvoiceStatusDescription PresaInCarico { get { return new InvoiceStatusDescription(InvoiceStatus.PresaInCarico, "Presa In Carico", "La fattura è in attesa di essere elaborata dai sistemi di Aruba e non risulta ancora trasmessa a SDI.", 3); } }

        public static InvoiceStatusDescription ErroreElaborazione { get { return new InvoiceStatusDescription(InvoiceStatus.ErroreElaborazione, "Errore Elaborazione", "Si è verificato un errore nell’elaborazione della fattura (Problema tecnico nell' invio allo SDI).", 2); } }

        public static InvoiceStatusDescription Inviata { get { return new InvoiceStatusDescription(InvoiceStatus.Inviata, "Inviata", "La fattura è stata inviata al Sistema di Interscambio (SDI).", 4); } }

        public static InvoiceStatusDescription Scartata { get { return new InvoiceStatusDescription(InvoiceStatus.Scartata, "Scartata", "La fattura è stata rifiutata dal Sistema di Interscambio (SDI) che ha restituito un codice di errore specifico.", 5); } }

        public static InvoiceStatusDescription NonConsegnata { get { return new InvoiceStatusDescription(InvoiceStatus.NonConsegnata, "Non Consegnata", "La consegna della fattura da parte del Sistema di Interscambio (SDI) è fallita. Solo per le PA, verranno fatti ulteriori tentativi di consegna nei 10 giorni seguenti.", 8); } }

        public static InvoiceStatusDescription RecapitoImpossibile { get { return new InvoiceStatusDescription(InvoiceStatus.RecapitoImpossibile, "Recapito Impossibile", "La consegna della fattura da parte del Sistema di Interscambio (SDI) non è andata a buon fine. Non verranno effettuati ulteriori tentativi di consegna.", 9); } }

        public static InvoiceStatusDescription Consegnata { get { return new InvoiceStatusDescription(InvoiceStatus.Consegnata, "Consegnata", "La fattura è stata consegnata da parte del Sistema di Interscambio (SDI).", 10); } }

        public static InvoiceStatusDescription Accettata { get { return new InvoiceStatusDescription(InvoiceStatus.Accettata, "Accettata", "Il cliente ha accettato la fattura consegnata dal Sistema di Interscambio (SDI).", 7); } }

        public static InvoiceStatusDescription Rifiutata { get { return new InvoiceStatusDescription(InvoiceStatus.Rifiutata, "Rifiutata", "Il cliente ha rifiutato la fattura consegnata dal Sistema di Interscambio (SDI).", 6); } }

        public static InvoiceStatusDescription DecorrenzaTermini { get { return new InvoiceStatusDescription(InvoiceStatus.DecorrenzaTermini, "Decorrenza Termini", "La fattura è stata consegnata da parte del sistema di Interscambio (SDI) ma il cliente non ha inoltrato alcuna risposta nei 15 giorni successivi alla consegna.", 11); } }

        public static InvoiceStatusDescription Ricevuta { get { return new InvoiceStatusDescription(InvoiceStatus.Ricevuta, "Ricevuta", "Fattura ricevuta da un fornitore", 12); } }

        /// <summary>
        /// Covers every member of InvoiceStatus. An integer outside the enum, cast from a stored
        /// row, gives null.
        /// </summary>
        public static InvoiceStatusDescription FromInvoiceStatus(InvoiceStatus invStatus)
        {
            switch (invStatus)
            {
                case InvoiceStatus.Sospesa: return Sospesa;
                case InvoiceStatus.PresaInCarico: return PresaInCarico;
                case InvoiceStatus.ErroreElaborazione: return ErroreElaborazione;
                case InvoiceStatus.Inviata: return Inviata;
                case InvoiceStatus.Scartata: return Scartata;
                case InvoiceStatus.NonConsegnata: return NonConsegnata;
                case InvoiceStatus.RecapitoImpossibile: return RecapitoImpossibile;
                case InvoiceStatus.Consegnata: return Consegnata;
                case InvoiceStatus.Accettata: return Accettata;
                case InvoiceStatus.Rifiutata: return Rifiutata;
                case InvoiceStatus.DecorrenzaTermini: return DecorrenzaTermini;
                case InvoiceStatus.Ricevuta: return Ricevuta;
                default: return null;
            }
        }

        /// <summary>
        /// Matches the provider's text against Value, lower-cased with its spaces kept: "PRESA IN
        /// CARICO" gives PresaInCarico. Text without the space, or any other text, gives null, and
        /// a null value throws. ToLower uses the current culture.
        /// </summary>
        public static InvoiceStatusDescription FromValue(string value)
        {
            switch (value.ToLower())
            {
                case "sospesa": return Sospesa;
                case "presa in carico": return PresaInCarico;
                case "errore elaborazione": return ErroreElaborazione;
                case "inviata": return Inviata;
                case "scartata": return Scartata;
                case "non consegnata": return NonConsegnata;
                case "recapito impossibile": return RecapitoImpossibile;
                case "consegnata": return Consegnata;
                case "accettata": return Accettata;
                case "rifiutata": return Rifiutata;
                case "decorrenza termini": return DecorrenzaTermini;
                case "ricevuta": return Ricevuta;
                default: return null;
            }
        }
    }
}
