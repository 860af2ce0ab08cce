// Settings read from the program's configuration (appSettings):
//   IndirizzoServizioFatture  base address of the e-invoicing provider's REST service
//   IndirizzoServizioLicenze  base address of the vendor's licence service
//   IndirizzoAggiornamenti    base address of the update site; its file FatturaGlobal.FileAggiornamento holds
//                             the latest version on the first line and the installer's file name on the second
using FatturaElettronicaCommon;
using FatturaElettronicaDB;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic.Models;
using FatturaElettronicaLogic.Models.JalnorixFattura;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data.Entity;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Script.Serialization;
using System.Xml.Linq;

namespace FatturaElettronicaLogic
{
    public partial class FatturaLogic
    {
        #region servizio fatture

        /// <summary>
        /// Uploads the to-send files named (in FattureDaInviarePath of the year): one result per file. A file the
        /// provider takes is recorded as sent and moved to FattureInviateOriginaliPath.
        /// </summary>
        public Task<List<RisultatoUpload>> InviaFatture(ProfiloUtente p, int anno, List<string> nomiFile)
        {
            // Runs on a pool thread. Each file is handled on its own, so one failure does not stop
            // the rest of the list.
            return Task.Run(() =>
            {
                var risultati = new List<RisultatoUpload>();
                foreach (var nome in nomiFile)
                {
                    // Numbers from 1: before the first file the count of results is 0, so the text
                    // reads "Invio fattura 1 di n".
                    progresso(string.Format("Invio fattura {0} di {1}", risultati.Count + 1, nomiFile.Count));
                    // The result is added before the try, so a file that fails still gets an entry
                    // carrying the error.
                    var r = new RisultatoUpload { NomeFileOriginale = nome };
                    risultati.Add(r);
                    try
                    {
                        var file = Path.Combine(FatturaGlobal.FattureDaInviarePath(p.PartitaIva, anno), nome);
                        // Only the first body of the invoice gives the date and number, even for a
                        // file holding several.
                        var fattura = JalnorixFattura.FatturaDaFile(xmlLeggibile(file));
                        var documento = fattura.Body[0].DatiGeneraliDocumento;
                        var cliente = fattura.Header.CessionarioCommittente;
                        r.DataFattura = documento.Data;
                        r.NumeroFattura = documento.Numero;
                        r.FormatoTrasmissione = fattura.Header.DatiTrasmissione.FormatoTrasmissione;
                        r.DestinatarioCodicePaese = cliente.IdPaese;
                        r.DestinatarioDescrizione = string.IsNullOrEmpty(cliente.Denominazione) ? cliente.CognomeNome : cliente.Denominazione;
                        r.DestinatarioCodiceFiscale = cliente.CodiceFiscale;
                        r.DestinatarioPartitaIva = cliente.PartitaIva;

                        // MaxJsonLength is raised because the Base64 content of a large file can
                        // exceed the serializer's default limit. The credentials and domain are
                        // sent only when the profile uses the integrated service, and null
                        // otherwise.
                        var d = (Dictionary<string, object>)chiama(p, anno, "POST", "fatture/inviate", new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.Serialize(new Dictionary<string, object>
                        {
                            { "nomeFile", nome },
                            { "contenuto", Convert.ToBase64String(File.ReadAllBytes(file)) },
                            { "credenziali", p.ServizioIntegrato ? p.Credenziali : null },
                            { "dominio", p.ServizioIntegrato ? p.Dominio : null }
                        }));
                        // A missing key or a non-string value throws here, and the catch turns it
                        // into the file's error description.
                        r.Codice = (string)d["codice"];
                        r.Descrizione = (string)d["descrizione"];
                        r.NomeFile = (string)d["nomeFile"];

                        // The copy is named id_nomeFile, the name salvaFattura checks for. With
                        // the copy made first, salvaFattura skips downloading the file again, as
                        // long as the provider's date falls in the same year as the one read from
                        // the file.
                        File.Copy(file, Path.Combine(FatturaGlobal.FattureInviatePath(p.PartitaIva, r.DataFattura.Year), d["id"] + "_" + r.NomeFile), true);
                        // The local name is stored as FilenameOriginale, but only when this
                        // creates the row.
                        salvaFattura(p, d, true, nome);
                        var originale = Path.Combine(FatturaGlobal.FattureInviateOriginaliPath(p.PartitaIva, anno), nome);
                        // File.Move fails when the target exists, so any earlier copy is deleted
                        // first. Deleting a file that is not there does not throw.
                        File.Delete(originale);
                        File.Move(file, originale);
                    }
                    catch (Exception ex)
                    {
                        // Data["codice"] is set only by richiesta for an answered refusal. Other
                        // failures keep any code already read: if the provider accepted the file
                        // but the copy then failed, the provider's code stays and Descrizione gets
                        // the exception's message.
                        r.Codice = ex.Data["codice"] as string ?? r.Codice;
                        r.Descrizione = ex.Message;
                    }
                }
                return risultati;
            });
        }

        /// <summary>
        /// Sends the acceptance notification of a received invoice, then stores the invoice's notifications again.
        /// </summary>
        public Task InviaNotificaAccettazione(ProfiloUtente p, FatturaMetadata f)
        {
            return Task.Run(() =>
            {
                // The body is "{}" rather than null, so richiesta sends a JSON content type and a
                // body on this POST.
                chiama(p, f.Anno, "POST", "fatture/ricevute/" + Uri.EscapeDataString(f.ArubaId) + "/accettazione", "{}");
                // aggiorna is true so the notifications are fetched again and the new acceptance
                // is stored. Task.Run unwraps the returned task, so the outer task ends only when
                // that refresh ends.
                return NotificheFatturaRicevuta(p, f, true);
            });
        }

        /// <summary>
        /// The current year's sent and received invoices, whole.
        /// </summary>
        public async Task Sincronizza(ProfiloUtente p)
        {
            // Uses the local clock's year. With completo true the MinValue start date is not sent
            // at all.
            int anno = DateTime.Now.Year;
            // Sent invoices are downloaded first; received ones start only after that finishes.
            await DownloadFattureInviate(p, anno, DateTime.MinValue, true);
            await DownloadFattureRicevute(p, anno, DateTime.MinValue, true);
        }

        public Task DownloadFattureInviate(ProfiloUtente p, int anno, DateTime dal, bool completo)
        {
            // The last flag picks the sent endpoints and folders (true) or the received ones
            // (false).
            return Task.Run(() => scaricaFatture(p, anno, dal, completo, true));
        }

        public Task DownloadFattureRicevute(ProfiloUtente p, int anno, DateTime dal, bool completo)
        {
            return Task.Run(() => scaricaFatture(p, anno, dal, completo, false));
        }

        /// <summary>
        /// Asks the provider for the state of the year's sent invoices still waiting for a final one.
        /// </summary>
        public Task AggiornaStatoFattureInviate(ProfiloUtente p, int anno, CancellationToken ct)
        {
            return Task.Run(() =>
            {
                // The time is taken before any call, so the stored value is no later than the
                // moment the states were read.
                var inizio = DateTime.Now;
                List<FatturaArubaOut> sospese;
                // ToList runs before Where because inAttesa is a plain C# method that the query
                // provider cannot translate. The context is closed before the network calls start.
                using (var db = userDb(p, anno))
                    sospese = db.FattureInviate.AsNoTracking().ToList().Where(inAttesa).ToList();
                int n = 0;
                // Cancellation is checked before each invoice. The call in progress finishes, the
                // loop just stops, and nothing is thrown.
                foreach (var f in sospese.TakeWhile(f => !ct.IsCancellationRequested))
                {
                    progresso(string.Format("Aggiornamento fattura {0} di {1}", ++n, sospese.Count));
                    // salvaFattura opens the database of the answer's invoice-date year, not
                    // necessarily the anno passed here.
                    salvaFattura(p, (Dictionary<string, object>)chiama(p, anno, "GET", "fatture/inviate/" + Uri.EscapeDataString(f.ArubaId), null), true);
                }
                // The time is recorded only when the whole list was gone through; an exception in
                // the loop also skips it.
                if (!ct.IsCancellationRequested)
                    salvaUltimo(p, anno, nameof(UltimoAggiornamentoInviateAruba), inizio);
            });
        }

        /// <summary>
        /// Downloads the invoice's file where CaricaFatturaLocale reads it, and reads it.
        /// </summary>
        public async Task<JalnorixFattura> CaricaFatturaRemoto(ProfiloUtente p, FatturaMetadata f)
        {
            // The file is written at the path CaricaFatturaLocale reads. StatoFattura.Inviata
            // selects the sent endpoint; any other state selects the received one.
            await Task.Run(() => scaricaFile(p, f.Anno, f.StatoFattura == StatoFattura.Inviata, f.ArubaId, percorsoFattura(p, f, f.StatoFattura)));
            var fattura = await CaricaFatturaLocale(p, f);
            if (fattura == null)
                throw new Exception("Impossibile leggere la fattura " + f.NomeFile);
            return fattura;
        }

        public Task<List<NotificaArubaOut>> NotificheFatturaInviata(ProfiloUtente p, FatturaMetadata f, bool aggiorna)
        {
            return Task.Run(() => notifiche(p, f, aggiorna, true, db => db.NotificheFattureInviate));
        }

        public Task<List<NotificaArubaIn>> NotificheFatturaRicevuta(ProfiloUtente p, FatturaMetadata f, bool aggiorna)
        {
            return Task.Run(() => notifiche(p, f, aggiorna, false, db => db.NotificheFattureRicevute));
        }

        /// <summary>
        /// The stored notifications of an invoice; they are fetched again when asked, or when a file is missing.
        /// </summary>
        private List<T> notifiche<T>(ProfiloUtente p, FatturaMetadata f, bool aggiorna, bool inviata, Func<UserDbContext, DbSet<T>> tabella) where T : NotificaAruba
        {
            // The notification files are checked in the folder of the invoice's own file.
            var cartella = Path.GetDirectoryName(percorsoFattura(p, f, inviata ? StatoFattura.Inviata : StatoFattura.Ricevuta));
            // A lambda, so the same query can run again after a refresh with a fresh context.
            // Sorting by date happens in memory, after ToList.
            Func<List<T>> leggi = () =>
            {
                using (var db = userDb(p, f.Anno))
                    return tabella(db).AsNoTracking().Where(n => n.InvoiceId == f.ArubaId).ToList().OrderBy(n => n.Date).ToList();
            };
            var lista = leggi();
            // With no stored notifications and aggiorna false, Any is false: the empty list is
            // returned and no call is made.
            if (aggiorna || lista.Any(n => !File.Exists(Path.Combine(cartella, n.LocalFilename))))
            {
                // salvaFattura writes the notifications from the answer and their files, so the
                // second read sees them.
                salvaFattura(p, (Dictionary<string, object>)chiama(p, f.Anno, "GET", (inviata ? "fatture/inviate/" : "fatture/ricevute/") + Uri.EscapeDataString(f.ArubaId), null), inviata);
                lista = leggi();
            }
            return lista;
        }

        private void scaricaFatture(ProfiloUtente p, int anno, DateTime dal, bool completo, bool inviate)
        {
            var inizio = DateTime.Now;
            progresso(inviate ? "Download fatture inviate" : "Download fatture ricevute");
            // A full download sends only the year. Otherwise "dal" is sent in the sortable "s"
            // form, yyyy-MM-ddTHH:mm:ss. The serializer gives object[] for a JSON array and
            // Dictionary<string, object> for a JSON object, which is what the casts rely on.
            var elenco = (object[])chiama(p, anno, "GET", (inviate ? "fatture/inviate" : "fatture/ricevute") + "?anno=" + anno
                + (completo ? "" : "&dal=" + dal.ToString("s", CultureInfo.InvariantCulture)), null);
            int n = 0;
            // The typed foreach casts each element, so an element that is not a JSON object
            // throws.
            foreach (Dictionary<string, object> d in elenco)
            {
                progresso(string.Format("Download fattura {0} di {1}", ++n, elenco.Length));
                salvaFattura(p, d, inviate);
            }
            // Runs only when every invoice was saved; an exception above leaves the previous time
            // in place.
            salvaUltimo(p, anno, inviate ? nameof(UltimoDownloadInviateAruba) : nameof(UltimoDownloadRicevuteAruba), inizio);
        }

        /// <summary>
        /// Records one invoice as the provider describes it, in the database of its year, with its notifications
        /// and their files; the invoice file is downloaded when it is not here yet.
        /// </summary>
        private void salvaFattura(ProfiloUtente p, Dictionary<string, object> d, bool inviata, string nomeOriginale = null)
        {
            var id = (string)d["id"];
            // The year comes from the invoice's own date, so the invoice goes to that year's
            // database and folder whatever year the caller asked for.
            var dataFattura = data(d["data"]);
            int anno = dataFattura.Year;
            var cartella = inviata ? FatturaGlobal.FattureInviatePath(p.PartitaIva, anno) : FatturaGlobal.FattureRicevutePath(p.PartitaIva, anno);
            using (var db = userDb(p, anno))
            {
                FatturaAruba f;
                if (inviata)
                {
                    // Rows are matched by the provider's id, so downloading again updates the row
                    // instead of adding one.
                    var o = db.FattureInviate.FirstOrDefault(x => x.ArubaId == id);
                    // Only a newly created row gets nomeOriginale. Later calls without it leave
                    // the stored value alone.
                    if (o == null)
                        db.FattureInviate.Add(o = new FatturaArubaOut { FilenameOriginale = nomeOriginale });
                    o.ReceiverDescription = (string)d["denominazione"];
                    o.ReceiverCountryCode = (string)d["paese"];
                    o.ReceiverVatCode = (string)d["partitaIva"];
                    o.ReceiverFiscalCode = (string)d["codiceFiscale"];
                    o.DataInvio = data(d["dataInvio"]);
                    o.LastUpdate = data(d["ultimaModifica"]);
                    f = o;
                }
                else
                {
                    var i = db.FattureRicevute.FirstOrDefault(x => x.ArubaId == id);
                    if (i == null)
                        db.FattureRicevute.Add(i = new FatturaArubaIn());
                    i.SenderDescription = (string)d["denominazione"];
                    i.SenderCountryCode = (string)d["paese"];
                    i.SenderVatCode = (string)d["partitaIva"];
                    i.SenderFiscalCode = (string)d["codiceFiscale"];
                    // For received invoices LastUpdate takes the sending date, since no
                    // ultimaModifica is read here.
                    i.LastUpdate = data(d["dataInvio"]);
                    f = i;
                }
                f.ArubaId = id;
                f.InvoiceType = (string)d["formato"];
                f.Filename = (string)d["nomeFile"];
                f.Username = p.UsernameAruba;
                // Convert.ToInt64 accepts either a JSON number or numeric text.
                f.IdSdi = Convert.ToInt64(d["idSdi"]);
                // Must come before the notification loop: this setter fills InvoiceDateAnno and
                // InvoiceDateMese, which the loop copies.
                f.InvoiceDate = dataFattura;
                f.InvoiceNumber = (string)d["numero"];
                // A state text that FromValue does not know gives null, so this line throws and
                // nothing of this invoice is saved.
                f.InvoiceStatus = (int)InvoiceStatusDescription.FromValue((string)d["stato"]).Status;

                // Notifications are matched on invoice id and file name, so one seen again is
                // updated in place.
                foreach (Dictionary<string, object> dn in (object[])d["notifiche"])
                {
                    var nome = (string)dn["nomeFile"];
                    // FirstOrDefault queries the database, so it only finds notifications saved by
                    // earlier calls.
                    NotificaAruba n = inviata
                        ? (NotificaAruba)db.NotificheFattureInviate.FirstOrDefault(x => x.InvoiceId == id && x.Filename == nome)
                        : db.NotificheFattureRicevute.FirstOrDefault(x => x.InvoiceId == id && x.Filename == nome);
                    if (n == null && inviata)
                        db.NotificheFattureInviate.Add((NotificaArubaOut)(n = new NotificaArubaOut()));
                    else if (n == null)
                        db.NotificheFattureRicevute.Add((NotificaArubaIn)(n = new NotificaArubaIn()));
                    n.InvoiceId = id;
                    n.Filename = nome;
                    // Filename and NomeFileAruba both take the provider's file name.
                    n.NomeFileAruba = nome;
                    n.NomeFileOriginale = f.Filename;
                    n.DocType = (string)dn["tipo"];
                    n.Number = (string)dn["numero"];
                    n.Result = (string)dn["esito"];
                    // Date and NotificationDate get the same value.
                    n.Date = n.NotificationDate = data(dn["data"]);
                    n.AnnoFattura = f.InvoiceDateAnno;
                    n.MeseFattura = f.InvoiceDateMese;
                    n.MessageId = Convert.ToInt64(dn["messageId"]);
                    // The file is written again on every save, replacing any earlier copy.
                    var contenuto = Convert.FromBase64String((string)dn["contenuto"]);
                    File.WriteAllBytes(Path.Combine(cartella, n.LocalFilename), contenuto);
                    // salvaNotificaXml runs its SQL at once, not at SaveChanges, so its rows are
                    // in place even if SaveChanges below fails.
                    salvaNotificaXml(db, n, contenuto);
                }
                db.SaveChanges();
            }
            // Checked after the context is closed. The name id_nomeFile matches the copy
            // InviaFatture makes, so an invoice just sent is not downloaded again.
            if (!File.Exists(Path.Combine(cartella, id + "_" + d["nomeFile"])))
                scaricaFile(p, anno, inviata, id, Path.Combine(cartella, id + "_" + d["nomeFile"]));
        }

        /// <summary>
        /// Keeps what an interchange message says (receipt and delivery times, outcome, errors) in NotificaXml and
        /// ErroreNotifica, keyed by its MessageId.
        /// </summary>
        private static void salvaNotificaXml(UserDbContext db, NotificaAruba n, byte[] contenuto)
        {
            // A notification whose MessageId is 0 has no key for these rows, so nothing is stored
            // for it.
            if (n.MessageId == 0)
                return;
            // Content that is not XML throws here. The exception leaves salvaFattura before its
            // SaveChanges.
            XElement radice;
            using (var s = new MemoryStream(contenuto))
                radice = XDocument.Load(s).Root;
            // Walks the path by local name, so namespaces are ignored, taking the first match at
            // each step. For "EsitoCommittente/Esito" it goes root → first EsitoCommittente child
            // → first Esito child → its text. A missing step gives null.
            Func<string, string> t = percorso =>
            {
                var e = radice;
                foreach (var nome in percorso.Split('/'))
                    e = e == null ? null : e.Elements().FirstOrDefault(x => x.Name.LocalName == nome);
                return e == null ? null : e.Value;
            };
            // Empty or missing text gives null. Text that does not parse as a date throws.
            Func<string, DateTime?> quando = testo => string.IsNullOrEmpty(testo) ? (DateTime?)null : DateTime.Parse(testo, CultureInfo.InvariantCulture);
            int numero;
            // Each ?? takes the first path present in the message, because the same field sits at
            // different depths in different message types. Numbers that do not parse become 0.
            var xml = new NotificaXml
            {
                MessageId = n.MessageId,
                IdentificativoSdi = long.TryParse(t("IdentificativoSdI"), out var idSdi) ? idSdi : 0,
                NomeFile = t("NomeFile"),
                TipoNotifica = n.DocType,
                Esito = t("Esito") ?? t("EsitoCommittente/Esito"),
                EsitoNumeroFattura = t("RiferimentoFattura/NumeroFattura") ?? t("EsitoCommittente/RiferimentoFattura/NumeroFattura"),
                EsitoAnnoFattura = int.TryParse(t("RiferimentoFattura/AnnoFattura") ?? t("EsitoCommittente/RiferimentoFattura/AnnoFattura"), out numero) ? numero : 0,
                EsitoPosizioneFattura = int.TryParse(t("RiferimentoFattura/PosizioneFattura") ?? t("EsitoCommittente/RiferimentoFattura/PosizioneFattura"), out numero) ? numero : 0,
                EsitoDescrizione = t("EsitoCommittente/Descrizione"),
                Descrizione = t("Descrizione"),
                Hash = t("Hash"),
                DataOraRicezione = quando(t("DataOraRicezione")),
                DataOraConsegna = quando(t("DataOraConsegna")),
                DestinatarioCodice = t("Destinatario/Codice") ?? t("CodiceDestinatario"),
                DestinatarioDescrizione = t("Destinatario/Descrizione")
            };
            // Inserted with raw SQL on the same context's connection.
            db.Database.ExecuteSqlCommand(xml.SqlAddCommand());
            // Only a ListaErrori directly under the root is read. Each of its child elements
            // becomes one ErroreNotifica row under the same MessageId.
            var errori = radice.Elements().FirstOrDefault(e => e.Name.LocalName == "ListaErrori");
            foreach (var e in errori == null ? new XElement[0] : errori.Elements())
            {
                // The text of the error's first child with that name, or null.
                Func<string, string> campo = nome => e.Elements().Where(c => c.Name.LocalName == nome).Select(c => c.Value).FirstOrDefault();
                db.Database.ExecuteSqlCommand(new ErroreNotifica { MessageId = n.MessageId, Codice = campo("Codice"), Descrizione = campo("Descrizione"), Suggerimento = campo("Suggerimento") }.SqlAddCommand());
            }
        }

        private void scaricaFile(ProfiloUtente p, int anno, bool inviata, string id, string percorso)
        {
            var d = (Dictionary<string, object>)chiama(p, anno, "GET", (inviata ? "fatture/inviate/" : "fatture/ricevute/") + Uri.EscapeDataString(id) + "/file", null);
            File.WriteAllBytes(percorso, Convert.FromBase64String((string)d["contenuto"]));
        }

        /// <summary>
        /// A call to the provider with the profile's token: the one kept in LoginAruba until it expires, or a new one.
        /// </summary>
        private static object chiama(ProfiloUtente p, int anno, string metodo, string percorso, string corpo)
        {
            // indirizzo guarantees a trailing slash, so the relative paths below can be appended
            // as they are.
            var servizio = indirizzo("IndirizzoServizioFatture");
            string token;
            using (var db = userDb(p, anno))
            {
                // The token row is kept in the database of the year passed in, so each year's
                // database holds its own token.
                var login = db.LoginAruba.FirstOrDefault(l => l.UserName == p.UsernameAruba);
                // Compared with the local clock. A token whose expiry equals now counts as
                // expired.
                if (login == null || login.Expires <= DateTime.Now)
                {
                    // Password grant as a form body, with no bearer token. A null username or
                    // password is sent as empty text.
                    var d = (Dictionary<string, object>)richiesta("POST", servizio + "auth/token", "grant_type=password&username=" + Uri.EscapeDataString(p.UsernameAruba ?? "")
                        + "&password=" + Uri.EscapeDataString(p.PasswordAruba ?? ""), null, "application/x-www-form-urlencoded");
                    if (login == null)
                        db.LoginAruba.Add(login = new LoginAruba { UserName = p.UsernameAruba });
                    login.AccessToken = (string)d["access_token"];
                    login.TokenType = (string)d["token_type"];
                    login.ExpiresIn = Convert.ToInt32(d["expires_in"]);
                    login.Issued = DateTime.Now;
                    // expires_in is in seconds: 3600 makes the token expire one hour after Issued.
                    login.Expires = login.Issued.AddSeconds(login.ExpiresIn);
                    db.SaveChanges();
                }
                token = login.AccessToken;
            }
            // The call is made after the context is closed, with the token read above.
            return richiesta(metodo, servizio + percorso, corpo, token);
        }

        #endregion

        #region licenza

        /// <summary>
        /// The lots of the activation codes stored in the profile's year databases that the licence service accepts.
        /// </summary>
        public Task<List<LottoFatture>> GetCodiciAttivazioneUtente(ProfiloUtente p)
        {
            return Task.Run(() =>
            {
                var lotti = new List<LottoFatture>();
                // Looks only at files named <PartitaIva>_<something>.sqlite in the database
                // folder.
                foreach (var file in Directory.GetFiles(FatturaGlobal.DatabasePath, p.PartitaIva + "_*.sqlite"))
                {
                    int anno;
                    // The text after "<PartitaIva>_" must be a whole number, read as the year; a
                    // file such as "<PartitaIva>_copia" is skipped.
                    if (!int.TryParse(Path.GetFileNameWithoutExtension(file).Substring(p.PartitaIva.Length + 1), out anno))
                        continue;
                    List<string> codici;
                    // The codes are read first, so the context is closed before the licence calls.
                    using (var db = userDb(p, anno))
                        codici = db.CodiciAttivazione.Select(c => c.Codice).ToList();
                    foreach (var codice in codici)
                    {
                        try
                        {
                            // One POST per stored code, with a body like
                            // {"partitaIva":…,"codice":…}.
                            var d = (Dictionary<string, object>)richiesta("POST", indirizzo("IndirizzoServizioLicenze") + "verifica",
                                new JavaScriptSerializer().Serialize(new { partitaIva = p.PartitaIva, codice }), null);
                            // A code that answers but lacks one of these keys throws, and that
                            // failure ends the whole task.
                            lotti.Add(new LottoFatture(p.PartitaIva, Convert.ToInt32(d["anno"]), Convert.ToInt32(d["lotto"]), Convert.ToInt32(d["numeroFatture"]), codice));
                        }
                        catch (Exception ex) when (ex.Data.Contains("codice"))
                        {
                            // The service refused the code.
                        }
                    }
                }
                return lotti;
            });
        }

        /// <summary>
        /// The latest accepted lot of the year, or null.
        /// </summary>
        public async Task<LottoFatture> GetAttivazioneProfilo(ProfiloUtente p, int anno)
        {
            // Among the accepted lots of that year, the one with the highest Lotto number. Null
            // when none matches.
            return (await GetCodiciAttivazioneUtente(p)).Where(l => l.Anno == anno).OrderByDescending(l => l.Lotto).FirstOrDefault();
        }

        #endregion

        #region aggiornamenti

        /// <summary>
        /// The installer's file name when the update site has a newer version, otherwise an empty string.
        /// </summary>
        public string VerificaAggiornamento()
        {
            string testo;
            using (var client = new WebClient())
                testo = client.DownloadString(indirizzo("IndirizzoAggiornamenti") + FatturaGlobal.FileAggiornamento);
            // Splitting on both CR and LF with empty entries removed handles either line ending
            // and skips blank lines.
            var righe = testo.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            // Version compares component by component: "1.10" is newer than "1.9". When the
            // version is newer, a file with fewer than two non-empty lines makes righe[1] throw.
            return Version.Parse(righe[0].Trim()) > Version.Parse(FatturaGlobal.Versione) ? righe[1].Trim() : string.Empty;
        }

        public Task<string> ScaricaAggiornamento(string nomeFile)
        {
            return Task.Run(() =>
            {
                // The local file uses only the last path part of nomeFile, so it is written
                // directly in AggiornamentiPath. The full name is escaped into the URL, slashes
                // included.
                var percorso = Path.Combine(FatturaGlobal.AggiornamentiPath, Path.GetFileName(nomeFile));
                using (var client = new WebClient())
                    client.DownloadFile(indirizzo("IndirizzoAggiornamenti") + Uri.EscapeDataString(nomeFile), percorso);
                return percorso;
            });
        }

        #endregion

        private static string indirizzo(string chiave)
        {
            // A key missing from appSettings gives null and is reported the same way as an empty
            // value.
            var valore = ConfigurationManager.AppSettings[chiave];
            if (string.IsNullOrEmpty(valore))
                throw new Exception("Indirizzo non configurato: " + chiave);
            // Any run of trailing slashes becomes exactly one, so "…/api//" and "…/api" both end
            // as "…/api/".
            return valore.TrimEnd('/') + "/";
        }

        private static DateTime data(object testo)
        {
            // A value that is not a string fails the cast. The invariant culture makes the parse
            // independent of the machine's settings.
            return DateTime.Parse((string)testo, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// An HTTP call that gives the JSON answer; a service's refusal becomes an exception with its description,
        /// and its code in Data["codice"].
        /// </summary>
        private static object richiesta(string metodo, string url, string corpo, string token, string tipo = "application/json")
        {
            var req = (HttpWebRequest)WebRequest.Create(url);
            req.Method = metodo;
            // The token call passes null, so it goes out without an Authorization header.
            if (token != null)
                req.Headers[HttpRequestHeader.Authorization] = "Bearer " + token;
            try
            {
                // A null body means no content type is set and no body is written, which is how
                // the GETs go out.
                if (corpo != null)
                {
                    req.ContentType = tipo;
                    var byteCorpo = Encoding.UTF8.GetBytes(corpo);
                    using (var s = req.GetRequestStream())
                        s.Write(byteCorpo, 0, byteCorpo.Length);
                }
                // GetResponse throws WebException for an error status, which leads to the catch
                // below.
                return leggiJson(req.GetResponse());
            }
            catch (WebException ex) when (ex.Response != null)
            {
                Dictionary<string, object> d = null;
                // Invalid JSON makes the serializer throw ArgumentException, which is ignored. A
                // JSON array gives null through the as cast.
                try { d = leggiJson(ex.Response) as Dictionary<string, object>; }
                catch (ArgumentException) { }
                object descrizione = null, codice = null;
                // The service's description when it sent one, otherwise the WebException's own
                // message.
                var errore = new Exception(d != null && d.TryGetValue("descrizione", out descrizione) ? (string)descrizione : ex.Message);
                // Always set, to "" when the answer has no code, so callers can tell an answered
                // refusal by this key's presence.
                errore.Data["codice"] = d != null && d.TryGetValue("codice", out codice) ? (string)codice : "";
                throw errore;
            }
        }

        private static object leggiJson(WebResponse risposta)
        {
            // The using disposes the response, and so its stream, once the whole text has been
            // read.
            using (risposta)
            using (var reader = new StreamReader(risposta.GetResponseStream(), Encoding.UTF8))
                return new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.DeserializeObject(reader.ReadToEnd());
        }
    }
}
