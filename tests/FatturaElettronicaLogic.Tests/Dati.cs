/*
 * Serves as the base class for the logic tests. Each instance builds a company of its own, and
 * static helpers make invoice XML, wrap it in a CMS envelope, and add sent and received rows to
 * the year's database. Piva, Profilo and Cartella are set in the constructor, and Db, Inviata and
 * Ricevuta depend on them for the database name and file names. xUnit creates one instance per
 * test and calls Dispose after it, so every test gets a new VAT number.
 */
using FatturaElettronicaCommon;
using FatturaElettronicaDB;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic;
using Org.BouncyCastle.Cms;
using System;
using System.IO;
using System.Text;
using System.Threading;

namespace FatturaElettronicaLogic.Tests
{
    /// <summary>
    /// A company of its own for each test (a fresh VAT number), with its databases and invoice
    /// files made by the test and removed at the end.
    /// </summary>
    public abstract class Dati : IDisposable
    {
        /// <summary>
        /// The counter is shared by all instances and incremented atomically, so tests running in
        /// parallel get different values.
        /// </summary>
        static int _contatore;

        protected const int Anno = 2024;
        protected readonly string Piva;
        protected readonly ProfiloUtente Profilo;
        protected readonly FatturaLogic Logic = new FatturaLogic(null);
        protected readonly string Cartella;

        protected Dati()
        {
            // The result has 11 characters: "9", six digits of the clock ticks and four of the
            // counter. For example, ticks ending in 123456 and a counter of 7 give "91234560007".
            Piva = string.Format("9{0:D6}{1:D4}", DateTime.Now.Ticks % 1000000, Interlocked.Increment(ref _contatore) % 10000);
            Profilo = new ProfiloUtente { NomeProfilo = "Prova " + Piva, PartitaIva = Piva, RinominaFileEsportati = true };
            Cartella = Path.Combine(Path.GetTempPath(), "fl_" + Piva);
            Directory.CreateDirectory(Cartella);
        }

        public void Dispose()
        {
            // Removes the work folder with everything in it. Then, under the global paths, it
            // removes the company folder named after this VAT number if present, and each database
            // file whose name starts with the number and an underscore.
            Directory.Delete(Cartella, true);
            if (Directory.Exists(Path.Combine(FatturaGlobal.AziendePath, Piva)))
                Directory.Delete(Path.Combine(FatturaGlobal.AziendePath, Piva), true);
            foreach (var db in Directory.GetFiles(FatturaGlobal.DatabasePath, Piva + "_*"))
                File.Delete(db);
        }

        protected UserDbContext Db()
        {
            // Opens the database for Anno by the profile's name; callers wrap it in using so it is
            // closed before the logic under test reads the same data.
            return UserDbContext.Instance(Profilo.GetNomeDB(Anno));
        }

        /// <summary>
        /// An FPR12 invoice from cedente to a customer; bodies gives the number of bodies.
        /// </summary>
        public static string Fattura(string cedente, string numero, DateTime data, decimal totale = 122m, int bodies = 1, string tipo = "TD01")
        {
            // The total uses the invariant culture so decimals always have a point, and the date
            // is written as yyyy-MM-dd.
            var body = string.Format(
                "<FatturaElettronicaBody><DatiGenerali><DatiGeneraliDocumento><TipoDocumento>{0}</TipoDocumento><Divisa>EUR</Divisa>" +
                "<Data>{1:yyyy-MM-dd}</Data><Numero>{2}</Numero><ImportoTotaleDocumento>{3}</ImportoTotaleDocumento>" +
                "</DatiGeneraliDocumento></DatiGenerali></FatturaElettronicaBody>",
                tipo, data, numero, totale.ToString(System.Globalization.CultureInfo.InvariantCulture));
            var sb = new StringBuilder();
            // The same body text is repeated bodies times; zero gives an invoice with a header
            // only.
            for (int i = 0; i < bodies; i++)
                sb.Append(body);
            // cedente fills both IdTrasmittente and the supplier's VAT number, numero is both
            // ProgressivoInvio and the document Numero, and the customer is always the same.
            return "<?xml version=\"1.0\" encoding=\"UTF-8\"?>" +
                "<p:FatturaElettronica versione=\"FPR12\" xmlns:p=\"http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2\">" +
                "<FatturaElettronicaHeader><DatiTrasmissione><IdTrasmittente><IdPaese>IT</IdPaese><IdCodice>" + cedente + "</IdCodice></IdTrasmittente>" +
                "<ProgressivoInvio>" + numero + "</ProgressivoInvio><FormatoTrasmissione>FPR12</FormatoTrasmissione><CodiceDestinatario>ABC1234</CodiceDestinatario></DatiTrasmissione>" +
                "<CedentePrestatore><DatiAnagrafici><IdFiscaleIVA><IdPaese>IT</IdPaese><IdCodice>" + cedente + "</IdCodice></IdFiscaleIVA>" +
                "<Anagrafica><Denominazione>Fornitore Srl</Denominazione></Anagrafica><RegimeFiscale>RF01</RegimeFiscale></DatiAnagrafici></CedentePrestatore>" +
                "<CessionarioCommittente><DatiAnagrafici><IdFiscaleIVA><IdPaese>IT</IdPaese><IdCodice>01234567890</IdCodice></IdFiscaleIVA>" +
                "<Anagrafica><Denominazione>Cliente Spa</Denominazione></Anagrafica></DatiAnagrafici></CessionarioCommittente>" +
                "</FatturaElettronicaHeader>" + sb + "</p:FatturaElettronica>";
        }

        /// <summary>
        /// The text wrapped in a CMS SignedData envelope (attached content), as a .p7m holds it.
        /// </summary>
        public static byte[] P7m(string xml)
        {
            // Passing true keeps the content inside the envelope, so the XML can be read back out
            // of the encoded bytes.
            return new CmsSignedDataGenerator().Generate(new CmsProcessableByteArray(Encoding.UTF8.GetBytes(xml)), true).GetEncoded();
        }

        protected FatturaArubaOut Inviata(UserDbContext db, string numero, DateTime data, InvoiceStatus stato, DateTime invio, string cliente = "01234567890")
        {
            // ArubaId is a new GUID written as 32 hex digits, so calls with the same number still
            // make distinct rows; the file name is "IT", the VAT number, "_", the number and
            // ".xml.p7m".
            var f = new FatturaArubaOut
            {
                ArubaId = Guid.NewGuid().ToString("N"), Filename = "IT" + Piva + "_" + numero + ".xml.p7m", FilenameOriginale = "fattura" + numero + ".xml",
                InvoiceType = "FPR12", InvoiceNumber = numero, InvoiceDate = data, InvoiceStatus = (int)stato, DataInvio = invio, LastUpdate = invio,
                ReceiverVatCode = cliente, ReceiverDescription = "Cliente " + cliente
            };
            db.FattureInviate.Add(f);
            // The row is saved at once, so it is in the database when the test later calls the
            // logic.
            db.SaveChanges();
            return f;
        }

        protected FatturaArubaIn Ricevuta(UserDbContext db, string numero, DateTime data, DateTime ricezione)
        {
            // Received rows always come from the same supplier VAT number, with LastUpdate as the
            // reception time and DataStampa at DateTime.MinValue; Letta keeps its default.
            var f = new FatturaArubaIn
            {
                ArubaId = Guid.NewGuid().ToString("N"), Filename = "IT01234567890_" + numero + ".xml", InvoiceType = "FPR12", InvoiceNumber = numero,
                InvoiceDate = data, LastUpdate = ricezione, InvoiceStatus = (int)InvoiceStatus.Ricevuta, SenderDescription = "Fornitore " + numero,
                SenderVatCode = "01234567890", DataStampa = DateTime.MinValue
            };
            db.FattureRicevute.Add(f);
            db.SaveChanges();
            return f;
        }
    }
}
