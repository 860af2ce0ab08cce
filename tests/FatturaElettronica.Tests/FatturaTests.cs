/*
 * Loads invoice XML files in three formats through FatturaDaFile, checks the detected format and
 * the validation result, and wraps the loaded invoice in FatturaMetadata to test what a list row
 * shows: customer, state text, icons and error lines. File tests work on the path Dati.Copia
 * returns. Some of them edit that file in place with string replacements before loading it. Other
 * tests build metadata straight from database rows of sent and received invoices, write an edited
 * invoice back to XML and read it again, serialise a Report, and follow the unsaved-changes marker
 * of ProfiloUtente.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic.Models;
using FatturaElettronicaLogic.Models.JalnorixFattura;
using Xunit;
using Fattura = FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFattura;

namespace FatturaElettronica.Tests
{
    public class FatturaTests
    {
        /// <summary>
        /// In the simplified case both customer fields are expected to be null, and in the second
        /// case only the VAT number is null.
        /// </summary>
        [Theory]
        [InlineData(Dati.Fpa, JalnorixFormatoFattura.ordinaria, "Comune di Torino", "00514490010")]
        [InlineData(Dati.Fpr, JalnorixFormatoFattura.ordinaria, "Rossi Mario", null)]
        [InlineData(Dati.Fsm, JalnorixFormatoFattura.semplificata, null, null)]
        public void FatturaDaFileValidaPerITreFormati(string file, JalnorixFormatoFattura formato, string cliente, string codiceCliente)
        {
            var path = Dati.Copia(file);
            var fattura = Fattura.FatturaDaFile(path);
            Assert.Equal(formato, fattura.JalnorixFormatoFattura);
            // Validate runs a second time only to build the failure message, with one error per
            // line, so a failing run lists every error.
            Assert.True(fattura.Validate().IsValid, string.Join("\n", fattura.Validate().Errors));

            var metadata = new FatturaMetadata(Path.GetFileName(path), fattura, 0, StatoFattura.DaInviare, true);
            Assert.Equal(fattura.Header.DatiTrasmissione.FormatoTrasmissione, metadata.FormatoTrasmissione);
            Assert.Equal(cliente, metadata.DenominazioneCliente);
            Assert.Equal(codiceCliente, metadata.PartitaIvaCliente);
            // A valid invoice shows the ok icon, the text "Valida" and an empty error list;
            // MetadataDaFileConErroriOrdinaria checks the opposite case.
            Assert.True(metadata.OkVisible);
            Assert.Equal("Valida", metadata.ValoreStato);
            Assert.Empty(metadata.Errori);
        }

        [Fact]
        public void FatturaDaFileMancanteRestituisceNull()
        {
            // The suffix points at a file that does not exist, and FatturaDaFile must return null
            // for it rather than throw.
            Assert.Null(Fattura.FatturaDaFile(Dati.Copia(Dati.Fpr) + ".mancante"));
        }

        [Fact]
        public void MetadataDaFileConErroriOrdinaria()
        {
            var path = Dati.Copia(Dati.Fpr);
            // Three faults are planted: the seven-character CodiceDestinatario drops to six
            // characters, the document number becomes letters, and the customer's CodiceFiscale
            // element is removed. Each one gives one error, so NumeroErrori is expected to be 3.
            File.WriteAllText(path, File.ReadAllText(path)
                .Replace("ABC1234", "ABC123").Replace("<Numero>15/A</Numero>", "<Numero>ABC</Numero>")
                .Replace("<CodiceFiscale>RSSMRA80A01H501U</CodiceFiscale>", ""));

            var metadata = new FatturaMetadata(Path.GetFileName(path), Fattura.FatturaDaFile(path), 0, StatoFattura.DaInviare, true);

            // Fields that do not depend on validity are still filled from an invoice with errors:
            // the type with its code in brackets, the date as day/month/year, the supplier name
            // and the attachment flag.
            Assert.Equal("(TD01) Fattura", metadata.TipoDocumento);
            Assert.Equal("15/03/2024", metadata.DataDocumento);
            Assert.Equal("L'Ottica S.r.l.", metadata.DenominazioneFornitore);
            Assert.True(metadata.AllegatiPresenti);
            Assert.True(metadata.AlertVisible);
            Assert.False(metadata.OkVisible);
            Assert.Equal(3, metadata.NumeroErrori);
            Assert.Equal("Contiene Errori", metadata.ValoreStato);
            // Metadata error lines read "Errore[code] - path: message", with element names joined
            // by " -> " and body indexes in brackets; only the first line is matched in full, the
            // other two by prefix.
            Assert.Contains("Errore[00427] - FatturaElettronicaHeader -> DatiTrasmissione -> CodiceDestinatario: La lunghezza del CodiceDestinatario non è coerente con il FormatoTrasmissione", metadata.Errori);
            Assert.Contains(metadata.Errori, e => e.StartsWith("Errore[00417] - FatturaElettronicaHeader -> CessionarioCommittente -> DatiAnagrafici -> CodiceFiscale:"));
            Assert.Contains(metadata.Errori, e => e.StartsWith("Errore[00425] - FatturaElettronicaBody[0] -> DatiGenerali -> DatiGeneraliDocumento -> Numero:"));
        }

        [Fact]
        public void ValidazioneSemplificataConErrori()
        {
            var path = Dati.Copia(Dati.Fsm);
            // Four changes are made to the simplified sample: the seven-zero CodiceDestinatario
            // becomes six zeros, TD07 becomes TD01, and the CodiceFiscale and Nome elements are
            // removed.
            File.WriteAllText(path, File.ReadAllText(path)
                .Replace("0000000", "000000").Replace("TD07", "TD01")
                .Replace("<CodiceFiscale>VRDLGU75B02F205X</CodiceFiscale>", "").Replace("<Nome>Anna</Nome>", ""));

            var errori = Fattura.FatturaDaFile(path).Validate().Errors;

            // Assert.Equal on sequences checks count and order, so validation must report exactly
            // these four errors in this order; here PropertyName is dotted, unlike the arrow paths
            // of the metadata lines.
            Assert.Equal(new[] {
                "00311 FatturaElettronicaHeader.DatiTrasmissione.CodiceDestinatario",
                "00200 FatturaElettronicaHeader.CedentePrestatore.Denominazione",
                "00431 FatturaElettronicaHeader.CessionarioCommittente.IdentificativiFiscali",
                "00200 FatturaElettronicaBody[0].DatiGenerali.DatiGeneraliDocumento.TipoDocumento" },
                errori.Select(e => e.ErrorCode + " " + e.PropertyName));
        }

        [Fact]
        public void AnteprimaScrittaDallaFatturaCaricataConservaIlDocumentoEGliAllegati()
        {
            var path = Dati.Copia(Dati.Fpr);
            var metadata = new FatturaMetadata(Path.GetFileName(path), Fattura.FatturaDaFile(path), 0, StatoFattura.DaInviare);
            // The ordinary model is edited and passed back through SetFattura, which updates the
            // count: the one attachment already in the sample plus the one added gives 2.
            var ordinaria = metadata.GetFatturaOrdinaria();
            var allegato = new FatturaElettronica.Ordinaria.FatturaElettronicaBody.Allegati.Allegati { NomeAttachment = "foto.jpg", Attachment = new byte[] { 1, 2, 3 } };
            ordinaria.FatturaElettronicaBody[0].Allegati.Add(allegato);
            metadata.SetFattura(ordinaria);
            Assert.Equal("N° Allegati: 2", metadata.NumeroAllegati);

            var anteprima = Path.Combine(Path.GetDirectoryName(path), "TempPreview.xml");
            using (var w = XmlWriter.Create(anteprima, new XmlWriterSettings { Indent = true }))
                ordinaria.WriteXml(w);
            FatturaGlobal.ASWParseFattXmlFile(anteprima);

            Assert.Equal("FPR12", FatturaGlobal.FormatoTrasmissione(anteprima));
            Assert.Equal("01234567890", FatturaGlobal.PartitaIvaCedentePrestatore(anteprima));
            var doc = XDocument.Load(anteprima);
            // Values from the loaded model survive the write and reload, including the tax amount
            // kept at two decimals.
            Assert.Equal("FPR12", doc.Root.Attribute("versione").Value);
            Assert.Equal("Via Po 2", doc.Descendants("Indirizzo").Last().Value);
            Assert.Equal("22.00", doc.Descendants("Imposta").Single().Value);
            Assert.Equal(new[] { "ordine.txt", "foto.jpg" }, doc.Descendants("NomeAttachment").Select(e => e.Value));
            // The bytes 1, 2, 3 are written as base64, which gives "AQID".
            Assert.Equal("AQID", doc.Descendants("Attachment").Last().Value);
            // The added attachment is written after every other body element, so Allegati stays
            // the body's last child.
            Assert.Equal("Allegati", doc.Descendants("FatturaElettronicaBody").Single().Elements().Last().Name.LocalName);
        }

        [Theory]
        [InlineData(InvoiceStatus.Sospesa, false, true, false, "Sospesa")]
        [InlineData(InvoiceStatus.Scartata, false, false, true, "Scartata")]
        [InlineData(InvoiceStatus.Consegnata, true, false, false, "Consegnata")]
        public void MetadataDaFatturaInviataMostraLIconaDelloStato(InvoiceStatus stato, bool ok, bool alert, bool errore, string valore)
        {
            // The number key is built from InvoiceNumber and ReceiverVatCode.
            var riga = new FatturaArubaOut { Id = 4, ArubaId = "A4", InvoiceNumber = "16", ReceiverVatCode = "01234567890", InvoiceStatus = (int)stato };
            riga.InvoiceDate = new DateTime(2024, 3, 16);
            riga.DataInvio = new DateTime(2024, 3, 17, 9, 0, 0);

            var metadata = new FatturaMetadata(riga, StatoFattura.Inviata, new List<FatturaMetadata>());

            // Each status turns on one icon: Sospesa the alert, Scartata the error, Consegnata the
            // ok icon. The three flags are compared as one array, so a failure shows all three at
            // once.
            Assert.Equal(new[] { ok, alert, errore }, new[] { metadata.OkVisible, metadata.AlertVisible, metadata.ErrorVisible });
            Assert.Equal(valore, metadata.ValoreStato);
            // The key joins invoice number and customer VAT number with an underscore: "16"
            // becomes "16_" followed by the VAT number.
            Assert.Equal("16_01234567890", metadata.NumFattPivaCliente);
            // The send time is shown as day/month/year with a 24-hour clock, down to the second.
            Assert.Equal("17/03/2024 09:00:00", metadata.DataInvioRicezione);
        }

        [Fact]
        public void MetadataDaFatturaRicevuta()
        {
            var riga = new FatturaArubaIn { Id = 5, SenderDescription = "Fornitore", InvoiceStatus = (int)InvoiceStatus.Ricevuta, Letta = false, Stampata = true };
            riga.LastUpdate = new DateTime(2024, 4, 1);

            var metadata = new FatturaMetadata(riga, StatoFattura.Ricevuta);

            Assert.True(metadata.OkVisible);
            Assert.Equal("Ricevuta", metadata.ValoreStato);
            Assert.Equal("Fornitore", metadata.DenominazioneCliFor);
            // With Letta false the row is drawn in bold, and the date column gets the download
            // icon of a received invoice.
            Assert.Equal("Bold", metadata.FontLetta);
            Assert.Equal("CloudDownloadAltSolid", metadata.DataInvioRicezioneIcon);
        }

        [Fact]
        public void ReportWriteXml()
        {
            var report = new Report(StatoFattura.Inviata, "L'Ottica S.r.l.", "01234567890");
            var pagina = new ReportPagina { TotalePagine = 1, NumeroPagina = 1 };
            // StatoFatturaOrder is set here but is not among the elements the row writes.
            pagina.RighePagina.Add(new ReportRiga { NumeroDocumento = "15/A", TotaleDocumento = 122.5m, InvoiceStatusInt = 7, StatoFatturaOrder = 3 });
            report.PaginaReport.Add(pagina);

            var testo = new StringBuilder();
            // Disposing the writer at the end of the using block flushes it, so the StringBuilder
            // holds the whole document before it is parsed.
            using (var w = XmlWriter.Create(testo))
                report.WriteXml(w);
            var xml = XElement.Parse(testo.ToString());

            Assert.Equal("JalnorixReport", xml.Name.LocalName);
            // Element order is checked, so WriteXml must keep this order of the five top-level
            // elements.
            Assert.Equal(new[] { "DataReport", "StatoFatture", "PaginaReport", "DenominazioneAzienda", "PartitaIvaAzienda" }, xml.Elements().Select(e => e.Name.LocalName));
            // The report state is written as the enum's number, not its name.
            Assert.Equal("1", xml.Element("StatoFatture").Value);
            var riga = xml.Element("PaginaReport").Element("RighePagina");
            // The decimal total is written with two decimals: 122.5 becomes "122.50".
            Assert.Equal("122.50", riga.Element("TotaleDocumento").Value);
            Assert.Equal(new[] { "NumeroDocumento", "TotaleDocumento", "InvoiceStatusInt" }, riga.Elements().Select(e => e.Name.LocalName));
        }

        [Fact]
        public void ProfiloUtenteSegnaLeModificheNonSalvate()
        {
            var profilo = new ProfiloUtente { NomeProfilo = "Ottica", PartitaIva = "01234567890" };
            // A new profile counts as unsaved, shown by " *" after its name, until
            // SetIsSalvato(true) is called.
            Assert.Equal("Ottica *", profilo.NomeProfiloSalvato);
            profilo.SetIsSalvato(true);
            Assert.Equal("Ottica", profilo.NomeProfiloSalvato);

            var cambiate = new List<string>();
            // The handler is attached only after saving, so cambiate holds only notifications from
            // the assignments below.
            profilo.PropertyChanged += (s, e) => cambiate.Add(e.PropertyName);
            // Assigning PartitaIva its current value leaves the profile saved.
            profilo.PartitaIva = "01234567890";
            Assert.True(profilo.GetIsSalvato());

            // These two changes mark the profile unsaved again, and UsernameAruba is expected as
            // an empty string, not null.
            profilo.ServizioIntegrato = false;
            profilo.Pec = "info@ottica.it";
            Assert.False(profilo.GetIsSalvato());
            Assert.Equal("Ottica *", profilo.NomeProfiloSalvato);
            Assert.Equal(string.Empty, profilo.UsernameAruba);
            // Both the marked name and the visibility of the credential fields raise
            // PropertyChanged, so bound views refresh them.
            Assert.Contains("NomeProfiloSalvato", cambiate);
            Assert.Contains("CampiCredenzialiVisibili", cambiate);
        }
    }
}
