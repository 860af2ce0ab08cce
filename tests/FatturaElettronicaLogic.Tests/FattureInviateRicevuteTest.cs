/*
 * Tests reading sent and received invoices from the year's database into FatturaMetadata rows,
 * including month filters and grouping of repeated sends. Other tests load a stored invoice file
 * back into a model, persist the read and printed flags, count invoices, and read the last
 * synchronisation times kept as settings. Each test first writes rows through Db with Inviata and
 * Ricevuta and closes the context, and only then calls the logic. In these tests, month 0 returns
 * the whole year.
 */
using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Xunit;

namespace FatturaElettronicaLogic.Tests
{
    public class FattureInviateRicevuteTest : Dati
    {
        [Fact]
        public void CaricaMetadataFattureInviate_PerMeseConGliInviiRaggruppati()
        {
            using (var db = Db())
            {
                // Invoice 1 is sent twice to the same customer, first discarded and then
                // delivered, and once to a second customer; invoice 2 goes out in month 4.
                Inviata(db, "1", new DateTime(Anno, 3, 5), InvoiceStatus.Scartata, new DateTime(Anno, 3, 5, 10, 0, 0));
                Inviata(db, "1", new DateTime(Anno, 3, 5), InvoiceStatus.Consegnata, new DateTime(Anno, 3, 6, 10, 0, 0));
                Inviata(db, "1", new DateTime(Anno, 3, 5), InvoiceStatus.Inviata, new DateTime(Anno, 3, 7, 10, 0, 0), "09876543210");
                Inviata(db, "2", new DateTime(Anno, 4, 1), InvoiceStatus.Consegnata, new DateTime(Anno, 4, 1, 10, 0, 0));
            }

            var tutte = Logic.CaricaMetadataFattureInviate(Profilo, Anno, 0);
            var aprile = Logic.CaricaMetadataFattureInviate(Profilo, Anno, 4);

            // Sends are grouped by number and customer: the three sends of invoice 1 make two
            // rows, and invoice 2 adds a third.
            Assert.Equal(3, tutte.Count);
            var prima = tutte.Single(f => f.NumFattPivaCliente == "1_01234567890");
            // The row shows the later, delivered send and lists the earlier, discarded one in
            // ListaInvii; a single send has an empty list.
            Assert.Equal("Consegnata", prima.ValoreStato);
            Assert.Equal("Scartata", prima.ListaInvii.Single().ValoreStato);
            Assert.Empty(tutte.Single(f => f.NumFattPivaCliente == "1_09876543210").ListaInvii);
            // Filtering on month 4 keeps only invoice 2.
            Assert.Equal("2", aprile.Single().NumeroDocumento);
            Assert.All(tutte, f => Assert.Equal(StatoFattura.Inviata, f.StatoFattura));
        }

        [Fact]
        public void CaricaMetadataFattureRicevute_PerMeseFatturaOPerMeseRicezione()
        {
            using (var db = Db())
            {
                // Invoice 10 is dated in month 11 but received in month 12, while invoice 11 is
                // both dated and received in month 12.
                Ricevuta(db, "10", new DateTime(Anno, 11, 28), new DateTime(Anno, 12, 2));
                Ricevuta(db, "11", new DateTime(Anno, 12, 1), new DateTime(Anno, 12, 3));
            }

            Assert.Equal(2, Logic.CaricaMetadataFattureRicevute(Profilo, Anno, 0, false).Count);
            // With false the month applies to the invoice date, so month 12 gives only invoice 11.
            // With true it applies to the reception date, so month 12 gives both invoices and
            // month 11 gives none.
            Assert.Equal("11", Logic.CaricaMetadataFattureRicevute(Profilo, Anno, 12, false).Single().NumeroDocumento);
            Assert.Equal(2, Logic.CaricaMetadataFattureRicevute(Profilo, Anno, 12, true).Count);
            Assert.Empty(Logic.CaricaMetadataFattureRicevute(Profilo, Anno, 11, true));
        }

        [Fact]
        public async Task CaricaFatturaLocale_FileMemorizzatoEstrattoONull()
        {
            FatturaArubaOut inviata, assente;
            FatturaArubaIn ricevuta;
            using (var db = Db())
            {
                inviata = Inviata(db, "20", new DateTime(Anno, 5, 1), InvoiceStatus.Consegnata, new DateTime(Anno, 5, 2));
                assente = Inviata(db, "21", new DateTime(Anno, 5, 1), InvoiceStatus.Consegnata, new DateTime(Anno, 5, 2));
                ricevuta = Ricevuta(db, "22", new DateTime(Anno, 5, 3), new DateTime(Anno, 5, 4));
            }
            // Stored files are named by ArubaId, "_" and the row's file name inside the year's
            // sent or received folder; the sent one is a .p7m envelope, the received one plain
            // XML.
            File.WriteAllBytes(Path.Combine(FatturaGlobal.FattureInviatePath(Piva, Anno), inviata.ArubaId + "_" + inviata.Filename), P7m(Fattura(Piva, "20", new DateTime(Anno, 5, 1))));
            File.WriteAllText(Path.Combine(FatturaGlobal.FattureRicevutePath(Piva, Anno), ricevuta.ArubaId + "_" + ricevuta.Filename), Fattura("01234567890", "22", new DateTime(Anno, 5, 3)));

            var f = await Logic.CaricaFatturaLocale(Profilo, new FatturaMetadata(inviata, StatoFattura.Inviata, new List<FatturaMetadata>()));
            var r = await Logic.CaricaFatturaLocale(Profilo, new FatturaMetadata(ricevuta, StatoFattura.Ricevuta));

            Assert.Equal("20", f.Body[0].DatiGeneraliDocumento.Numero);
            Assert.Equal("22", r.Body[0].DatiGeneraliDocumento.Numero);
            // A row whose file is not on disk gives null instead of an exception.
            Assert.Null(await Logic.CaricaFatturaLocale(Profilo, new FatturaMetadata(assente, StatoFattura.Inviata, new List<FatturaMetadata>())));
        }

        [Fact]
        public async Task FatturaSegnaLettaEStampata_RestanoNelDatabase()
        {
            FatturaArubaIn ricevuta;
            using (var db = Db())
                ricevuta = Ricevuta(db, "30", new DateTime(Anno, 6, 1), new DateTime(Anno, 6, 2));
            var riga = Logic.CaricaMetadataFattureRicevute(Profilo, Anno, 0, false).Single();
            // The Ricevuta helper leaves Letta at false, so the row starts unread.
            Assert.False(riga.Letta);
            var data = new DateTime(Anno, 6, 3, 14, 7, 9);

            await Logic.FatturaSegnaLetta(Profilo, riga, Anno);
            await Logic.FatturaSegnaStampata(Profilo, riga, data, Anno);

            // Reloading from the database shows both flags and the print time, kept to the second.
            riga = Logic.CaricaMetadataFattureRicevute(Profilo, Anno, 0, false).Single();
            Assert.True(riga.Letta);
            Assert.True(riga.Stampata);
            Assert.Equal(data, riga.DataStampa);
        }

        [Fact]
        public async Task NumeroFattureSospeseEAnno_ContanoLeFattureDellAnno()
        {
            using (var db = Db())
            {
                Inviata(db, "40", new DateTime(Anno, 7, 1), InvoiceStatus.Sospesa, DateTime.Now);
                Inviata(db, "41", new DateTime(Anno, 7, 1), InvoiceStatus.PresaInCarico, DateTime.Now);
                Inviata(db, "42", new DateTime(Anno, 7, 1), InvoiceStatus.Consegnata, DateTime.Now);
                Inviata(db, "43", new DateTime(Anno, 7, 1), InvoiceStatus.Scartata, DateTime.Now);
                var pa = Inviata(db, "44", new DateTime(Anno, 7, 1), InvoiceStatus.Consegnata, DateTime.Now);
                // The type is changed on the tracked entity after it was first saved, so a second
                // SaveChanges is needed to store it.
                pa.InvoiceType = "FPA12";
                db.SaveChanges();
                Ricevuta(db, "45", new DateTime(Anno, 7, 1), DateTime.Now);
            }

            // Three of the five sent invoices are counted as suspended, and the year total is the
            // five sent plus the one received, which gives 6.
            Assert.Equal(3, Logic.NumeroFattureSospese(Profilo, Anno));
            Assert.Equal(6, await Logic.NumeroFattureAnno(Profilo, Anno));
        }

        [Fact]
        public void UltimiTempiAruba_DaImpostazioniMaiEseguitiComeMoltoTempoFa()
        {
            // With no setting stored, the time reads as DateTime.MinValue.
            Assert.Equal(DateTime.MinValue, Logic.UltimoDownloadInviateAruba(Profilo, Anno));
            var t = new DateTime(Anno, 8, 1, 9, 30, 0);
            using (var db = Db())
            {
                // Times are stored as round-trip "o" strings, so they read back as equal DateTime
                // values. Each key gets a different minute, which shows that every method reads
                // its own key.
                db.SetImpostazione("UltimoDownloadInviateAruba", t.ToString("o"));
                db.SetImpostazione("UltimoAggiornamentoInviateAruba", t.AddMinutes(1).ToString("o"));
                db.SetImpostazione("UltimoDownloadRicevuteAruba", t.AddMinutes(2).ToString("o"));
            }

            Assert.Equal(t, Logic.UltimoDownloadInviateAruba(Profilo, Anno));
            Assert.Equal(t.AddMinutes(1), Logic.UltimoAggiornamentoInviateAruba(Profilo, Anno));
            Assert.Equal(t.AddMinutes(2), Logic.UltimoDownloadRicevuteAruba(Profilo, Anno));
        }
    }
}
