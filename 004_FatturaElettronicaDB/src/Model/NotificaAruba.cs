/*
 * Holds the fields shared by incoming and outgoing notification rows, and gives them no table of
 * their own. NotificaArubaIn and NotificaArubaOut add the Id key, the table mapping and the SQL
 * commands. Dates are kept in string columns and reached through unmapped DateTime properties that
 * convert with TableBase helpers. The local file name is derived from the invoice id and the file
 * name. DescrizioneNotifica turns a two-letter notification code into its Italian description.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data.Linq.Mapping;
using ColumnAttribute = System.Data.Linq.Mapping.ColumnAttribute;

namespace FatturaElettronicaDB.Model
{
    public class NotificaAruba : Base.TableBase
    {
        [Column(DbType = "TEXT", Name = "DateDB")]
        public string DateDB { get; set; }

        [NotMapped]
        public DateTime Date
        {
            // Returns DateTime.MinValue when the helper yields no value, so callers always get a
            // date and must read MinValue as missing.
            get
            {
                var d = this.stringToSystemDateTime(this.DateDB);
                if (!d.HasValue) return DateTime.MinValue;

                return d.Value;
            }
            // Only the text column is written; the DateTime itself is never stored.
            set
            {
                this.DateDB = this.systemDateTimeToString(value);
            }
        }

        [Column(DbType = "TEXT", Name = "DocType")]
        public string DocType { get; set; }

        [Column(DbType = "TEXT", Name = "Filename")]
        public string Filename { get; set; }

        /// <summary>
        /// Joins InvoiceId and Filename with an underscore, e.g. InvoiceId 42 and Filename
        /// notifica.xml give 42_notifica.xml.
        /// </summary>
        [NotMapped]
        public string LocalFilename { get { return this.nomeFileNotifica(this.InvoiceId, this.Filename); } }

        [Column(DbType = "TEXT", Name = "InvoiceId")]
        public string InvoiceId { get; set; }

        [Column(DbType = "TEXT", Name = "NotificationDateDB")]
        public string NotificationDateDB { get; set; }

        [NotMapped]
        public DateTime NotificationDate
        {
            get
            {
                var d = this.stringToSystemDateTime(this.NotificationDateDB);
                if (!d.HasValue) return DateTime.MinValue;

                return d.Value;
            }
            set
            {
                this.NotificationDateDB = this.systemDateTimeToString(value);
            }
        }

        [Column(DbType = "TEXT", Name = "Number")]
        public string Number { get; set; }

        [Column(DbType = "TEXT", Name = "Result")]
        public string Result { get; set; }

        [Column(DbType = "INTEGER", Name = "AnnoFattura")]
        public int AnnoFattura { get; set; }

        [Column(DbType = "INTEGER", Name = "MeseFattura")]
        public int MeseFattura { get; set; }

        [Column(DbType = "TEXT", Name = "NomeFileOriginale")]
        public string NomeFileOriginale { get; set; }

        //Nome file della notifica lasciato da aruba
        [Column(DbType = "TEXT", Name = "NomeFileAruba")]
        public string NomeFileAruba { get; set; }

        /// <summary>
        /// A long, like the MessageId columns of ErroreNotifica and NotificaXml.
        /// </summary>
        [Column(DbType = "INTEGER", Name = "MessageId")]
        public long MessageId { get; set; }

        /// <summary>
        /// Uses the same format as the private helper below but needs no instance. The two must
        /// stay in step, or names computed here will differ from LocalFilename.
        /// </summary>
        public static string NomeFileNotifica(string idFatturaAruba, string nomeFileNotifica)
        {
            return String.Format("{0}_{1}", idFatturaAruba, nomeFileNotifica);
        }

        private string nomeFileNotifica(string idFatturaAruba, string nomeFileNotifica)
        {
            return String.Format("{0}_{1}", idFatturaAruba, nomeFileNotifica);
        }
    }

    public static class DescrizioneNotifica
    {
        /// <summary>
        /// Upper-cases the code before matching, so rc and RC both give Ricevuta di consegna. An
        /// unrecognised code returns an empty string, and a null code throws on ToUpper.
        /// </summary>
        public static string Descrizione(string codice)
        {
            var descrizione = String.Empty;

            switch (codice.ToUpper())
            {
                case "RC":
                    descrizione = "Ricevuta di consegna";
                    break;
                case "NS":
                    descrizione = "Notifica di scarto";
                    break;
                case "MC":
                    descrizione = "Notifica di mancata consegna";
                    break;
                case "NE":
                    descrizione = "Notifica esito cedente / prestatore";
                    break;
                case "MT":
                    descrizione = "File dei metadati";
                    break;
                case "EC":
                    descrizione = "Notifica di esito cessionario / committente";
                    break;
                case "SE":
                    descrizione = "Notifica di scarto esito cessionario / committente";
                    break;
                case "DT":
                    descrizione = "Notifica decorrenza termini";
                    break;
                case "AT":
                    descrizione = "Attestazione di avvenuta trasmissione della fattura con impossibilità di recapito";
                    break;
            }

            return descrizione;
        }
    }
}
