/*
 * Exercises the logic calls that talk to the invoice, licence and update services, using local
 * servers started in-process. `Servizi` is created once for the "servizi" collection. Its
 * `Archivio` folder holds `utenti.txt` and, per username, the remote "inviate" and "ricevute"
 * folders. Each `ServiziTest` instance appends its own credentials to `utenti.txt`, because the
 * fixture is never reset between tests. Tests then place files and notification XML in those
 * remote folders through `Remota` and `Notifica`, call the upload, download, status, licence or
 * update methods, and check database rows and local folders.
 */
using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic.Models;
using StandIn;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace FatturaElettronicaLogic.Tests
{
    /// <summary>
    /// The provider, licence and update stand-ins, started in-process on the addresses of App.config, each on a
    /// store folder of its own.
    /// </summary>
    public class Servizi : IDisposable
    {
        /// <summary>
        /// A new GUID per fixture keeps concurrent runs in separate folders. `Dispose` removes the
        /// folder recursively.
        /// </summary>
        public readonly string Archivio = Path.Combine(Path.GetTempPath(), "fl_servizi_" + Guid.NewGuid().ToString("N"));
        public readonly string Aggiornamenti;
        readonly ServerLocale[] _server;

        public Servizi()
        {
            Aggiornamenti = Path.Combine(Archivio, "aggiornamenti");
            Directory.CreateDirectory(Aggiornamenti);
            // The invoice server works on the whole `Archivio` folder (the users file and per-user
            // folders). The update site serves only the `aggiornamenti` subfolder, which is
            // created first.
            _server = new ServerLocale[] { new ServizioFatture(Archivio), new ServizioLicenze(), new SitoAggiornamenti(Aggiornamenti) };
            foreach (var s in _server)
                s.Avvia();
        }

        public void Dispose()
        {
            // The servers are stopped before their folder is deleted.
            foreach (var s in _server)
                s.Ferma();
            Directory.Delete(Archivio, true);
        }
    }

    /// <summary>
    /// xUnit builds one `Servizi` for all classes marked with this collection, shares it across
    /// their tests and disposes it after the last one.
    /// </summary>
    [CollectionDefinition("servizi")]
    public class CollezioneServizi : ICollectionFixture<Servizi> { }

    [Collection("servizi")]
    public class ServiziTest : Dati
    {
        /// <summary>
        /// Read from the clock because `Sincronizza` takes no year; its test checks the current
        /// year's databases.
        /// </summary>
        static readonly int AnnoCorrente = DateTime.Now.Year;
        readonly Servizi _servizi;

        public ServiziTest(Servizi servizi)
        {
            _servizi = servizi;
            // Credentials built from `Piva` are appended to the shared users file. The access test
            // shows that a username not in that file is rejected.
            Profilo.UsernameAruba = "utente" + Piva;
            Profilo.PasswordAruba = "pw" + Piva;
            File.AppendAllText(Path.Combine(servizi.Archivio, "utenti.txt"), Profilo.UsernameAruba + " " + Profilo.PasswordAruba + Environment.NewLine);
        }

        /// <summary>
        /// Returns a path inside this user's remote folder, creating the folder. With the default
        /// empty `nome`, the result is the folder itself.
        /// </summary>
        string Remota(string cartella, string nome = "")
        {
            var percorso = Path.Combine(_servizi.Archivio, Profilo.UsernameAruba, cartella);
            Directory.CreateDirectory(percorso);
            return Path.Combine(percorso, nome);
        }

        /// <summary>
        /// Wraps `corpo` in a root element of the messages namespace with `versione` "1.0", the
        /// shape the notification parser is given in these tests.
        /// </summary>
        static string Notifica(string radice, string corpo)
        {
            return "<ns:" + radice + " xmlns:ns=\"http://ivaservizi.agenziaentrate.gov.it/docs/xsd/messaggi/v1.0\" versione=\"1.0\">" + corpo + "</ns:" + radice + ">";
        }

        /// <summary>
        /// Writes one file to the local to-send folder of `anno`, sends only that file and returns
        /// its single result.
        /// </summary>
        async Task<RisultatoUpload> Carica(string nome, string xml, int anno)
        {
            File.WriteAllText(Path.Combine(FatturaGlobal.FattureDaInviarePath(Piva, anno), nome), xml);
            return (await Logic.InviaFatture(Profilo, anno, new List<string> { nome })).Single();
        }

        [Fact]
        public async Task InviaFatture_UnRisultatoPerFileEFattureRegistrateComeInviate()
        {
            var daInviare = FatturaGlobal.FattureDaInviarePath(Piva, Anno);
            File.WriteAllText(Path.Combine(daInviare, "f1.xml"), Fattura(Piva, "1", new DateTime(Anno, 3, 1)));
            File.WriteAllBytes(Path.Combine(daInviare, "f2.xml.p7m"), P7m(Fattura(Piva, "2", new DateTime(Anno, 3, 2))));
            // Removing the `Numero` element yields an invoice that is well-formed but lacks its
            // number.
            File.WriteAllText(Path.Combine(daInviare, "senzanumero.xml"), Fattura(Piva, "3", new DateTime(Anno, 3, 3)).Replace("<Numero>3</Numero>", ""));
            File.WriteAllText(Path.Combine(daInviare, "rotta.xml"), "<nonFattura/>");

            var risultati = await Logic.InviaFatture(Profilo, Anno, new List<string> { "f1.xml", "f2.xml.p7m", "senzanumero.xml", "rotta.xml" });

            // One result per file, in input order. The missing-number file gets code "0001" and a
            // description; the unreadable file gets no code at all.
            Assert.Equal(new[] { "0000", "0000", "0001", null }, risultati.Select(r => r.Codice));
            Assert.Contains("non contiene una fattura", risultati[2].Descrizione);
            // The sent name is standardised: number "2" is padded to "00002" and the `.xml.p7m`
            // extension is kept.
            Assert.Equal("IT" + Piva + "_00002.xml.p7m", risultati[1].NomeFile);
            Assert.Equal("Cliente Spa", risultati[0].DestinatarioDescrizione);
            Assert.True(File.Exists(Remota("inviate", "IT" + Piva + "_00001.xml")));
            // Sent files leave the to-send folder, while the two that failed stay there.
            Assert.Equal(new[] { "rotta.xml", "senzanumero.xml" }, Directory.GetFiles(daInviare).Select(Path.GetFileName).OrderBy(n => n));
            // A copy of each sent file is kept under its original name.
            Assert.True(File.Exists(Path.Combine(FatturaGlobal.FattureInviateOriginaliPath(Piva, Anno), "f2.xml.p7m")));
            var inviate = Logic.CaricaMetadataFattureInviate(Profilo, Anno, 3);
            Assert.Equal(new[] { "f1.xml", "f2.xml.p7m" }, inviate.Select(f => f.NomeFileOriginale).OrderBy(n => n));
            Assert.All(inviate, f => Assert.Equal("Inviata", f.ValoreStato));
            Assert.NotNull(await Logic.CaricaFatturaLocale(Profilo, inviate.First()));
        }

        [Fact]
        public async Task DownloadFattureInviate_StatoNotificheEFileDalServizio()
        {
            var r = await Carica("f.xml", Fattura(Piva, "7", new DateTime(Anno, 6, 1)), Anno);
            // The part before the first dot, e.g. `IT<Piva>_00007` from `IT<Piva>_00007.xml`, is
            // the prefix the RC notification file needs.
            var id = r.NomeFile.Split('.')[0];
            File.WriteAllText(Remota("inviate", id + "_RC_001.xml"), Notifica("RicevutaConsegna",
                "<IdentificativoSdI>4711</IdentificativoSdI><NomeFile>" + r.NomeFile + "</NomeFile><DataOraRicezione>2024-06-01T10:00:00</DataOraRicezione>" +
                "<DataOraConsegna>2024-06-01T11:30:00</DataOraConsegna><Destinatario><Codice>ABC1234</Codice><Descrizione>Cliente</Descrizione></Destinatario><MessageId>900</MessageId>"));

            await Logic.DownloadFattureInviate(Profilo, Anno, DateTime.Now, true);

            var f = Logic.CaricaMetadataFattureInviate(Profilo, Anno, 6).Single();
            Assert.Equal("Consegnata", f.ValoreStato);
            var n = (await Logic.NotificheFatturaInviata(Profilo, f, false)).Single();
            Assert.Equal("RC", n.DocType);
            Assert.True(File.Exists(Path.Combine(FatturaGlobal.FattureInviatePath(Piva, Anno), n.LocalFilename)));
            using (var db = Db())
            {
                // `IdSdi` comes from `IdentificativoSdI`. The notification row is stored under
                // `MessageId` 900, with the delivery time parsed from the XML.
                Assert.Equal(4711, db.FattureInviate.Single().IdSdi);
                Assert.Equal(new DateTime(2024, 6, 1, 11, 30, 0), db.NotificheXml.Single(x => x.MessageId == 900).DataOraConsegna);
            }
            // The download records when it ran, so the stored time must be within a minute of now.
            Assert.True((DateTime.Now - Logic.UltimoDownloadInviateAruba(Profilo, Anno)).TotalMinutes < 1);
        }

        [Fact]
        public async Task DownloadFattureRicevute_SoloLeModificheDopoLaData()
        {
            // Invoice A1 is fetched by a download from `DateTime.MinValue`, which reaches every
            // remote file.
            File.WriteAllText(Remota("ricevute", "IT01234567890_00001.xml"), Fattura("01234567890", "A1", new DateTime(Anno, 2, 1)));
            await Logic.DownloadFattureRicevute(Profilo, Anno, DateTime.MinValue, false);
            // `dal` is taken after the first download. A2 is written after it, while A1 and its MT
            // file are then backdated one day before it.
            var dal = DateTime.Now;
            File.WriteAllText(Remota("ricevute", "IT01234567890_00002.xml"), Fattura("01234567890", "A2", new DateTime(Anno, 2, 2)));
            File.WriteAllText(Remota("ricevute", "IT01234567890_00001_MT_001.xml"), Notifica("FileMetadati", "<IdentificativoSdI>1</IdentificativoSdI><MessageId>77</MessageId>"));
            File.SetLastWriteTime(Remota("ricevute", "IT01234567890_00001.xml"), dal.AddDays(-1));
            File.SetLastWriteTime(Remota("ricevute", "IT01234567890_00001_MT_001.xml"), dal.AddDays(-1));

            // Only A2 is expected as new. A1 stays from the first run, and the backdated MT file
            // is expected not to be stored.
            await Logic.DownloadFattureRicevute(Profilo, Anno, dal, false);

            var ricevute = Logic.CaricaMetadataFattureRicevute(Profilo, Anno, 0, false);
            Assert.Equal(new[] { "A1", "A2" }, ricevute.Select(f => f.NumeroDocumento).OrderBy(n => n));
            Assert.All(ricevute, f => Assert.Equal("Ricevuta", f.ValoreStato));
            using (var db = Db())
                Assert.Empty(db.NotificheFattureRicevute);
            // With the last argument true, the MT notification skipped by the dated download is
            // returned here anyway and its file is saved locally.
            var mt = await Logic.NotificheFatturaRicevuta(Profilo, ricevute.Single(f => f.NumeroDocumento == "A1"), true);
            Assert.Equal("MT", mt.Single().DocType);
            Assert.True(File.Exists(Path.Combine(FatturaGlobal.FattureRicevutePath(Piva, Anno), mt.Single().LocalFilename)));
        }

        [Fact]
        public async Task AggiornaStatoFattureInviate_SoloLeSospeseEInterrompibile()
        {
            var r = await Carica("f.xml", Fattura(Piva, "9", new DateTime(Anno, 7, 1)), Anno);
            File.WriteAllText(Remota("inviate", r.NomeFile.Split('.')[0] + "_NS_001.xml"), Notifica("NotificaScarto",
                "<IdentificativoSdI>5</IdentificativoSdI><ListaErrori><Errore><Codice>00404</Codice><Descrizione>Duplicata</Descrizione></Errore></ListaErrori><MessageId>31</MessageId>"));

            // A pre-cancelled token must leave both the invoice state and the last-update time
            // unchanged; `DateTime.MinValue` means no update was recorded.
            await Logic.AggiornaStatoFattureInviate(Profilo, Anno, new CancellationToken(true));
            Assert.Equal("Inviata", Logic.CaricaMetadataFattureInviate(Profilo, Anno, 7).Single().ValoreStato);
            Assert.Equal(DateTime.MinValue, Logic.UltimoAggiornamentoInviateAruba(Profilo, Anno));

            // The NS notification turns the invoice from "Inviata" to "Scartata" and leaves no
            // pending invoice.
            await Logic.AggiornaStatoFattureInviate(Profilo, Anno, CancellationToken.None);
            Assert.Equal("Scartata", Logic.CaricaMetadataFattureInviate(Profilo, Anno, 7).Single().ValoreStato);
            Assert.Equal(0, Logic.NumeroFattureSospese(Profilo, Anno));
            using (var db = Db())
                Assert.Equal(1, db.Database.SqlQuery<int>("SELECT COUNT(*) FROM ErroreNotifica WHERE MessageId = @p0 AND Codice = @p1", 31, "00404").Single());
        }

        [Fact]
        public async Task Sincronizza_InviateERicevuteDellAnnoCorrente()
        {
            await Carica("f.xml", Fattura(Piva, "S1", new DateTime(AnnoCorrente, 1, 1)), AnnoCorrente);
            using (var db = FatturaElettronicaDB.UserDbContext.Instance(Profilo.GetNomeDB(AnnoCorrente)))
                db.Database.ExecuteSqlCommand("DELETE FROM FatturaArubaOut");
            File.WriteAllText(Remota("ricevute", "IT01234567890_00009.xml"), Fattura("01234567890", "R1", new DateTime(AnnoCorrente, 1, 2)));

            await Logic.Sincronizza(Profilo);

            Assert.Equal("S1", Logic.CaricaMetadataFattureInviate(Profilo, AnnoCorrente, 0).Single().NumeroDocumento);
            Assert.Equal("R1", Logic.CaricaMetadataFattureRicevute(Profilo, AnnoCorrente, 0, false).Single().NumeroDocumento);
        }

        /// <summary>
        /// Puts a file in the remote "ricevute" folder, downloads it, takes the single invoice of
        /// `mese` and deletes its local copy. The returned metadata therefore points at a file that
        /// must be fetched again.
        /// </summary>
        async Task<FatturaMetadata> Scaricata(string nome, byte[] contenuto, int mese)
        {
            File.WriteAllBytes(Remota("ricevute", nome), contenuto);
            await Logic.DownloadFattureRicevute(Profilo, Anno, DateTime.MinValue, true);
            var f = Logic.CaricaMetadataFattureRicevute(Profilo, Anno, mese, false).Single();
            File.Delete(Path.Combine(FatturaGlobal.FattureRicevutePath(Piva, Anno), f.NomeFileLocale));
            return f;
        }

        [Fact]
        public async Task CaricaFatturaRemoto_ScaricaEMemorizzaIlFile()
        {
            var f = await Scaricata("IT01234567890_00003.xml", Encoding.UTF8.GetBytes(Fattura("01234567890", "B7", new DateTime(Anno, 4, 4))), 4);

            var fattura = await Logic.CaricaFatturaRemoto(Profilo, f);

            Assert.Equal("B7", fattura.Body[0].DatiGeneraliDocumento.Numero);
            Assert.True(File.Exists(Path.Combine(FatturaGlobal.FattureRicevutePath(Piva, Anno), f.NomeFileLocale)));
            // An `ArubaId` the service does not know must fail with a message containing "non
            // trovata".
            f.ArubaId = "sconosciuta";
            Assert.Contains("non trovata", (await Assert.ThrowsAnyAsync<Exception>(() => Logic.CaricaFatturaRemoto(Profilo, f))).Message);
        }

        [Fact]
        public async Task EsportaFatturaXml_FatturaFirmataNonLocaleScaricataEdEstratta()
        {
            // A signed received invoice with no local copy: the export has to download it and then
            // extract the XML.
            var f = await Scaricata("IT01234567890_00005.xml.p7m", P7m(Fattura("01234567890", "D1", new DateTime(Anno, 8, 8))), 8);

            var xml = await Logic.EsportaFatturaXml(Profilo, f);

            Assert.Equal(".xml", Path.GetExtension(xml));
            Assert.Contains("<Numero>D1</Numero>", File.ReadAllText(xml));
        }

        [Fact]
        public async Task InviaNotificaAccettazione_EsitoEC01TraLeNotifiche()
        {
            var f = await Scaricata("IT01234567890_00004.xml", Encoding.UTF8.GetBytes(Fattura("01234567890", "C3", new DateTime(Anno, 5, 5))), 5);

            // The sent acceptance is expected to appear among the invoice's notifications as type
            // EC with result EC01, with its file stored locally.
            await Logic.InviaNotificaAccettazione(Profilo, f);

            var ec = (await Logic.NotificheFatturaRicevuta(Profilo, f, false)).Single();
            Assert.Equal("EC", ec.DocType);
            Assert.Equal("EC01", ec.Result);
            Assert.True(File.Exists(Path.Combine(FatturaGlobal.FattureRicevutePath(Piva, Anno), ec.LocalFilename)));
        }

        [Fact]
        public async Task Accesso_TokenConservatoFinoAScadenzaEAccessoRifiutato()
        {
            // The first call logs in and stores a single `LoginAruba` row. The next call must
            // reuse that same token.
            await Logic.DownloadFattureRicevute(Profilo, Anno, DateTime.MinValue, true);
            string token;
            using (var db = Db())
                token = db.LoginAruba.Single().AccessToken;
            await Logic.DownloadFattureInviate(Profilo, Anno, DateTime.MinValue, true);
            using (var db = Db())
            {
                var login = db.LoginAruba.Single();
                Assert.Equal(token, login.AccessToken);
                // Setting the expiry a minute in the past forces a fresh login on the next call,
                // which replaces the token.
                login.AccessToken = "scaduto";
                login.Expires = DateTime.Now.AddMinutes(-1);
                db.SaveChanges();
            }
            await Logic.DownloadFattureInviate(Profilo, Anno, DateTime.MinValue, true);
            using (var db = Db())
                Assert.NotEqual("scaduto", db.LoginAruba.Single().AccessToken);

            // This username is not in `utenti.txt`, so the login fails with this exact message.
            Profilo.UsernameAruba = "altro" + Piva;
            var ex = await Assert.ThrowsAnyAsync<Exception>(() => Logic.DownloadFattureInviate(Profilo, Anno, DateTime.MinValue, true));
            Assert.Equal("Nome utente o password non corretti", ex.Message);
        }

        [Fact]
        public async Task Licenza_IlServizioRifiutaICodiciMemorizzati()
        {
            // A code stored only in the local database. The service is still expected to return no
            // codes and no activation.
            using (var db = Db())
                db.Database.ExecuteSqlCommand(new CodiceAttivazione { Codice = "codice-memorizzato" }.SqlAddCommand());

            Assert.Empty(await Logic.GetCodiciAttivazioneUtente(Profilo));
            Assert.Null(await Logic.GetAttivazioneProfilo(Profilo, Anno));
        }

        [Fact]
        public async Task Aggiornamento_VersionePiuRecenteScaricata()
        {
            var versione = Path.Combine(_servizi.Aggiornamenti, FatturaGlobal.FileAggiornamento);
            // The update file holds a version on its first line and a file name on the second.
            // "1.0.9" is expected to yield an empty name, meaning no update; the later "1.2.0"
            // with LF endings yields its file name.
            File.WriteAllText(versione, "1.0.9\r\nvecchio.exe\r\n");
            Assert.Equal("", Logic.VerificaAggiornamento());
            File.WriteAllText(versione, "1.2.0\nsetup_1.2.0.exe\n");
            File.WriteAllBytes(Path.Combine(_servizi.Aggiornamenti, "setup_1.2.0.exe"), new byte[] { 1, 2, 3 });

            var nome = Logic.VerificaAggiornamento();
            // The download goes to `FatturaGlobal.AggiornamentiPath`, outside the fixture folder,
            // which is why the test deletes the file itself.
            var scaricato = await Logic.ScaricaAggiornamento(nome);

            Assert.Equal("setup_1.2.0.exe", nome);
            Assert.Equal(Path.Combine(FatturaGlobal.AggiornamentiPath, nome), scaricato);
            Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(scaricato));
            File.Delete(scaricato);
        }
    }
}
