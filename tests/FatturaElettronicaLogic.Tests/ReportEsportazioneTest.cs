/*
 * Checks report generation and invoice export against the per-test database and folders provided
 * by the base class `Dati`. `FattureInviate` seeds three sent invoices, one notification pair and
 * the files of invoice "3". `Report` and `Selezione` both read that data, so tests that depend on
 * it call `FattureInviate` first. The `Report` wrapper calls `GeneraReportFatture`, and `Numeri`
 * flattens the resulting pages into document numbers so that both filtering and ordering are
 * asserted. The export tests send the metadata of invoice "3" to `EsportaFattureCartella` and
 * `EsportaFatturaXml`; the zip test uses a to-send invoice instead.
 */
using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace FatturaElettronicaLogic.Tests
{
    public class ReportEsportazioneTest : Dati
    {
        /// <summary>
        /// Record of invoice "3", set by `FattureInviate`. Its `ArubaId` links the notification row
        /// to the invoice and is the prefix of the file names written to the sent folder.
        /// </summary>
        FatturaArubaOut _consegnata;

        /// <summary>
        /// Three sent invoices: "3" delivered with its RC notification and file, "10" sent twice
        /// (rejected, then delivered), "2" still waiting for the SdI.
        /// </summary>
        void FattureInviate()
        {
            using (var db = Db())
            {
                _consegnata = Inviata(db, "3", new DateTime(Anno, 3, 10), InvoiceStatus.Consegnata, new DateTime(Anno, 3, 10, 9, 0, 0));
                // Invoice "10" is stored twice, rejected and then delivered a day later. The
                // report assertions expect one row for "10", and that row passes the `Consegnate`
                // filter.
                Inviata(db, "10", new DateTime(Anno, 3, 1), InvoiceStatus.Scartata, new DateTime(Anno, 3, 1, 9, 0, 0));
                Inviata(db, "10", new DateTime(Anno, 3, 1), InvoiceStatus.Consegnata, new DateTime(Anno, 3, 2, 9, 0, 0));
                Inviata(db, "2", new DateTime(Anno, 2, 1), InvoiceStatus.Inviata, new DateTime(Anno, 2, 1, 9, 0, 0));
                // `InvoiceId` ties this notification to invoice "3", and `MessageId` 555 joins it
                // to the `NotificaXml` row below, which holds the times the report shows.
                db.NotificheFattureInviate.Add(new NotificaArubaOut { InvoiceId = _consegnata.ArubaId, DocType = "RC", Filename = "IT" + Piva + "_3_RC_001.xml", MessageId = 555, Date = new DateTime(Anno, 3, 11) });
                // These two times are asserted as `DataRicezione` and `DataConsegna`, and they are
                // what the `consegnaA` and `ricezioneDa` bounds are compared with.
                db.NotificheXml.Add(new NotificaXml { MessageId = 555, TipoNotifica = "RC", DataOraRicezione = new DateTime(Anno, 3, 10, 12, 0, 0), DataOraConsegna = new DateTime(Anno, 3, 11, 8, 0, 0) });
                db.SaveChanges();
            }
            var cartella = FatturaGlobal.FattureInviatePath(Piva, Anno);
            // Files in the sent folder are named `ArubaId` + "_" + file name. This is the signed
            // invoice that the export tests extract and rename.
            File.WriteAllBytes(Path.Combine(cartella, _consegnata.ArubaId + "_" + _consegnata.Filename), P7m(Fattura(Piva, "3", new DateTime(Anno, 3, 10), 100.5m)));
            File.WriteAllText(Path.Combine(cartella, _consegnata.ArubaId + "_IT" + Piva + "_3_RC_001.xml"), "<RicevutaConsegna/>");
        }

        /// <summary>
        /// Of the date bounds, only `ricezioneDa` and `consegnaA` are passed; every other bound is
        /// null. `ordine1` and `ordine2` name sort columns by their display label.
        /// </summary>
        Task<Report> Report(StatoFattura stato, StatoFatturaFiltro filtro, string ordine1, string ordine2 = null,
            DateTime? ricezioneDa = null, DateTime? consegnaA = null, CancellationToken ct = default(CancellationToken))
        {
            return Logic.GeneraReportFatture(Profilo, Anno, stato, filtro, null, null, ricezioneDa, null, null, consegnaA, ordine1, ordine2, "", "", ct);
        }

        static IEnumerable<string> Numeri(Report r)
        {
            return r.PaginaReport.SelectMany(p => p.RighePagina).Select(x => x.NumeroDocumento);
        }

        [Fact]
        public async Task GeneraReportFatture_FiltriOrdinamentiEDatiDelleNotifiche()
        {
            FattureInviate();

            // Sorting by "Numero Documento" is expected to give "2", "3", "10", which is numeric
            // order; plain string order would put "10" before "2".
            var tutte = await Report(StatoFattura.Inviata, StatoFatturaFiltro.Tutte, "Numero Documento");
            // Sorted by document date, "10" (1 March) comes before "3" (10 March). "2" is left out
            // because it is still waiting.
            var consegnate = await Report(StatoFattura.Inviata, StatoFatturaFiltro.Consegnate, "Data Documento");
            var inAttesa = await Report(StatoFattura.Inviata, StatoFatturaFiltro.AttesaSDI, "Data Documento");
            // The bound 11/03 23:59:59 admits "3", delivered at 11/03 08:00. "10" and "2" have no
            // notification, so they are expected to drop out once the bound is set.
            var perConsegna = await Report(StatoFattura.Inviata, StatoFatturaFiltro.Tutte, "Data Consegna", consegnaA: new DateTime(Anno, 3, 11, 23, 59, 59));
            // Reception for "3" was 10/03 12:00, which is before the 11/03 lower bound, so nothing
            // matches. The empty sort key must still be accepted.
            var perRicezione = await Report(StatoFattura.Inviata, StatoFatturaFiltro.Tutte, "", ricezioneDa: new DateTime(Anno, 3, 11));

            Assert.Equal(new[] { "2", "3", "10" }, Numeri(tutte));
            Assert.Equal(new[] { "10", "3" }, Numeri(consegnate));
            Assert.Equal(new[] { "2" }, Numeri(inAttesa));
            Assert.Equal(new[] { "3" }, Numeri(perConsegna));
            Assert.Empty(Numeri(perRicezione));
            var riga = tutte.PaginaReport[0].RighePagina.Single(r => r.NumeroDocumento == "3");
            Assert.Equal(100.5m, riga.TotaleDocumento);
            // Dates come back as text in day/month/year hour:minute:second form.
            Assert.Equal("10/03/" + Anno + " 12:00:00", riga.DataRicezione);
            Assert.Equal("11/03/" + Anno + " 08:00:00", riga.DataConsegna);
            Assert.Equal("Consegnata", riga.StatoFattura);
            Assert.Equal((int)StatoFattura.Inviata, tutte.StatoFatture);
            Assert.Equal(Piva, tutte.PartitaIvaAzienda);
        }

        [Fact]
        public async Task GeneraReportFatture_RicevuteInPagineEInterrompibile()
        {
            using (var db = Db())
            {
                // 31 received invoices whose second date falls by one day as `i` grows. Invoice
                // "31" has the earliest one, so it leads an ascending sort on reception.
                for (int i = 1; i <= 31; i++)
                    Ricevuta(db, i.ToString(), new DateTime(Anno, 1, 1).AddDays(i), new DateTime(Anno, 3, 1).AddDays(-i));
            }

            var report = await Report(StatoFattura.Ricevuta, StatoFatturaFiltro.NonRecapitabili, "Data Ricezione");

            // 31 rows split into pages of at most 30 rows, numbered from 1. Every page reports the
            // same total of 2 pages.
            Assert.Equal(new[] { 30, 1 }, report.PaginaReport.Select(p => p.RighePagina.Count));
            Assert.All(report.PaginaReport, p => Assert.Equal(2, p.TotalePagine));
            Assert.Equal(new[] { 1, 2 }, report.PaginaReport.Select(p => p.NumeroPagina));
            Assert.Equal("31", report.PaginaReport[0].RighePagina[0].NumeroDocumento);
            Assert.Equal("Fornitore 31", report.PaginaReport[0].RighePagina[0].RagioneSociale);
            // The token is already cancelled. `ThrowsAnyAsync` also accepts derived types such as
            // `TaskCanceledException`.
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => Report(StatoFattura.Ricevuta, StatoFatturaFiltro.Tutte, "", ct: new CancellationToken(true)));
        }

        /// <summary>
        /// Loads the month 3 sent metadata and keeps only invoice "3". This requires
        /// `FattureInviate` to have run first.
        /// </summary>
        List<FatturaMetadata> Selezione()
        {
            return Logic.CaricaMetadataFattureInviate(Profilo, Anno, 3).Where(f => f.NumeroDocumento == "3").ToList();
        }

        [Fact]
        public async Task EsportaFattureCartella_EstratteRinominateConLeNotifiche()
        {
            FattureInviate();
            var estratte = Path.Combine(Cartella, "estratte");
            var firmate = Path.Combine(Cartella, "firmate");

            // With renaming on, the signed invoice is extracted to `IT<Piva>_3.xml`, and its RC
            // notification is copied with its `ArubaId` prefix removed.
            await Logic.EsportaFattureCartella(Profilo, Selezione(), StatoFattura.Inviata, estratte, false, true, CancellationToken.None);
            // The profile is shared by both calls, so this switch only affects the second export.
            // That export keeps the stored file name and stays signed.
            Profilo.RinominaFileEsportati = false;
            await Logic.EsportaFattureCartella(Profilo, Selezione(), StatoFattura.Inviata, firmate, true, false, CancellationToken.None);

            // Names are sorted because `Directory.GetFiles` returns files in no guaranteed order.
            Assert.Equal(new[] { "IT" + Piva + "_3.xml", "IT" + Piva + "_3_RC_001.xml" }, Directory.GetFiles(estratte).Select(Path.GetFileName).OrderBy(n => n));
            Assert.Contains("<Numero>3</Numero>", File.ReadAllText(Path.Combine(estratte, "IT" + Piva + "_3.xml")));
            Assert.Equal(new[] { "fattura3.xml.p7m" }, Directory.GetFiles(firmate).Select(Path.GetFileName));
            // `Directory.GetFiles` throws on a missing folder, so the following assertion requires
            // the "no" folder to exist after the cancelled export, yet to contain no file.
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() =>
                Logic.EsportaFattureCartella(Profilo, Selezione(), StatoFattura.Inviata, Path.Combine(Cartella, "no"), false, true, new CancellationToken(true)));
            Assert.Empty(Directory.GetFiles(Path.Combine(Cartella, "no")));
        }

        [Fact]
        public async Task EsportaFattureZip_DaInviareConNomeStandard()
        {
            // The local name "mia.xml" is unrelated to the name the zip entry is expected to have,
            // which is built from `Piva` and the number "00007".
            File.WriteAllText(Path.Combine(FatturaGlobal.FattureDaInviarePath(Piva, Anno), "mia.xml"), Fattura(Piva, "00007", new DateTime(Anno, 2, 1)));
            string errori;
            var fatture = Logic.CaricaMetadataFattureDaInviare(Piva, Anno, out errori);
            var zip = Path.Combine(Cartella, "esportazione.zip");
            // Plain text that `ZipFile.OpenRead` could not read as an archive. The single-entry
            // assertion therefore means the export replaces this file rather than adding to it.
            File.WriteAllText(zip, "vecchio");

            await Logic.EsportaFattureZip(Profilo, fatture, StatoFattura.DaInviare, zip, true, true, CancellationToken.None);

            using (var archivio = ZipFile.OpenRead(zip))
                Assert.Equal(new[] { "IT" + Piva + "_00007.xml" }, archivio.Entries.Select(e => e.FullName));
        }

        [Fact]
        public async Task EsportaFatturaXml_FileLocaleComeXmlSemplice()
        {
            FattureInviate();

            // The local file of "3" is signed, yet the returned path is expected to end in `.xml`
            // and to hold the extracted document starting with an XML declaration.
            var percorso = await Logic.EsportaFatturaXml(Profilo, Selezione().Single());

            Assert.Equal("IT" + Piva + "_3.xml", Path.GetFileName(percorso));
            Assert.StartsWith("<?xml", File.ReadAllText(percorso));
        }
    }
}
