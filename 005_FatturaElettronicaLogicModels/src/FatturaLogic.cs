using FatturaElettronicaCommon;
using FatturaElettronicaDB;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic.Models;
using FatturaElettronicaLogic.Models.JalnorixFattura;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Xsl;

namespace FatturaElettronicaLogic
{
    /// <summary>
    /// The Viewer's logic. This part works on the local data: the profiles of the global database,
    /// the year databases (PartitaIva_anno.sqlite) and the invoice folders of FatturaGlobal. Sent
    /// and received invoices are kept in the folder of their year as ArubaId_Filename, their
    /// notifications beside them as InvoiceId_Filename.
    /// </summary>
    public partial class FatturaLogic
    {
        private const int RighePerPagina = 30;

        private readonly NotifyUIBase _owner;

        public FatturaLogic(NotifyUIBase owner)
        {
            _owner = owner;
        }

        /// <summary>
        /// Shows the progress text on the owner's loading overlay.
        /// </summary>
        private void progresso(string testo)
        {
            if (_owner != null)
                _owner.ProgressInfo = testo;
        }

        private static UserDbContext userDb(ProfiloUtente p, int anno)
        {
            return UserDbContext.Instance(p.GetNomeDB(anno));
        }

        #region profili

        public List<ProfiloUtente> ListaProfiliUtente()
        {
            using (var db = GlobalDbContext.Instance())
            {
                var profili = db.ProfiliUtente.OrderBy(p => p.Posizione).ThenBy(p => p.Id).ToList();
                // Read from the database, so nothing is left to save.
                profili.ForEach(p => p.SetIsSalvato(true));
                return profili;
            }
        }

        #endregion

        #region fatture da inviare

        /// <summary>
        /// Copies the invoices of the year issued by piva from the given folders into the folder
        /// of the invoices to send. A file already handled (still to send, deleted into the backup
        /// folder, or sent and kept among the originals) is not copied again.
        /// </summary>
        public void CopiaFattureDaInviare(string piva, string[] cartelle, int anno, out string errori)
        {
            var err = new StringBuilder();
            var destinazione = FatturaGlobal.FattureDaInviarePath(piva, anno);
            var gestite = new[] { destinazione, FatturaGlobal.FattureBackupPath(piva, anno), FatturaGlobal.FattureInviateOriginaliPath(piva, anno) };

            foreach (var cartella in cartelle)
            {
                if (!Directory.Exists(cartella))
                {
                    err.AppendLine("Impossibile trovare la cartella " + cartella);
                    continue;
                }
                foreach (var file in fileFatture(cartella))
                {
                    var nome = Path.GetFileName(file);
                    if (gestite.Any(c => File.Exists(Path.Combine(c, nome))))
                        continue;

                    progresso("Copia " + nome);
                    try
                    {
                        var xml = xmlLeggibile(file);
                        if (FatturaGlobal.PartitaIvaCedentePrestatore(xml) == piva && FatturaGlobal.DataDocumento(xml).Year == anno)
                            File.Copy(file, Path.Combine(destinazione, nome));
                    }
                    catch (Exception ex)
                    {
                        err.AppendLine(nome + ": " + ex.Message);
                    }
                }
            }
            errori = err.ToString();
        }

        /// <summary>
        /// One validated row per invoice body of each file to send; unreadable files are listed in
        /// errori.
        /// </summary>
        public List<FatturaMetadata> CaricaMetadataFattureDaInviare(string piva, int anno, out string errori)
        {
            var lista = new List<FatturaMetadata>();
            var err = new StringBuilder();

            foreach (var file in fileFatture(FatturaGlobal.FattureDaInviarePath(piva, anno)))
            {
                var nome = Path.GetFileName(file);
                progresso("Caricamento " + nome);
                try
                {
                    var fattura = JalnorixFattura.FatturaDaFile(xmlLeggibile(file));
                    if (fattura == null)
                        throw new Exception("Formato trasmissione non gestito");
                    for (int i = 0; i < fattura.Body.Count; i++)
                        lista.Add(new FatturaMetadata(nome, fattura, i, StatoFattura.DaInviare, true));
                }
                catch (Exception ex)
                {
                    err.AppendLine(nome + ": " + ex.Message);
                }
            }
            errori = err.ToString();
            return lista;
        }

        /// <summary>
        /// The file is moved into the year's backup folder, so the next copy does not bring it back.
        /// </summary>
        public void EliminaFileDaInviare(ProfiloUtente p, int anno, string nomeFile)
        {
            var backup = Path.Combine(FatturaGlobal.FattureBackupPath(p.PartitaIva, anno), nomeFile);
            File.Delete(backup);
            File.Move(Path.Combine(FatturaGlobal.FattureDaInviarePath(p.PartitaIva, anno), nomeFile), backup);
        }

        #endregion

        #region fatture inviate e ricevute

        /// <summary>
        /// Month 0 takes every month. The send attempts of one number to one customer make one row,
        /// the latest, with the earlier attempts in its ListaInvii.
        /// </summary>
        public List<FatturaMetadata> CaricaMetadataFattureInviate(ProfiloUtente p, int anno, int mese)
        {
            using (var db = userDb(p, anno))
            {
                var fatture = db.FattureInviate.Where(f => mese == 0 || f.InvoiceDateMese == mese).ToList();
                return raggruppaInvii(fatture)
                    .Select(g => new FatturaMetadata(g[0], StatoFattura.Inviata,
                        g.Skip(1).Select(i => new FatturaMetadata(i, StatoFattura.Inviata, new List<FatturaMetadata>())).ToList()))
                    .ToList();
            }
        }

        /// <summary>
        /// Month 0 takes every month; filtraDataRicezione selects by the month of receipt instead of
        /// the invoice's month.
        /// </summary>
        public List<FatturaMetadata> CaricaMetadataFattureRicevute(ProfiloUtente p, int anno, int mese, bool filtraDataRicezione)
        {
            using (var db = userDb(p, anno))
            {
                return db.FattureRicevute
                    .Where(f => mese == 0 || (filtraDataRicezione ? f.LastUpdateMese : f.InvoiceDateMese) == mese)
                    .ToList()
                    .Select(f => new FatturaMetadata(f, StatoFattura.Ricevuta))
                    .ToList();
            }
        }

        /// <summary>
        /// The invoice read from its local file (a .p7m is extracted first), or null when the file
        /// is not here.
        /// </summary>
        public Task<JalnorixFattura> CaricaFatturaLocale(ProfiloUtente p, FatturaMetadata f)
        {
            return Task.Run(() =>
            {
                var percorso = percorsoFattura(p, f, f.StatoFattura);
                return File.Exists(percorso) ? JalnorixFattura.FatturaDaFile(xmlLeggibile(percorso)) : null;
            });
        }

        public Task FatturaSegnaLetta(ProfiloUtente p, FatturaMetadata f, int anno)
        {
            return aggiornaRicevuta(p, f, anno, r => r.Letta = true);
        }

        public Task FatturaSegnaStampata(ProfiloUtente p, FatturaMetadata f, DateTime data, int anno)
        {
            return aggiornaRicevuta(p, f, anno, r =>
            {
                r.Stampata = true;
                r.DataStampa = data;
            });
        }

        private static Task aggiornaRicevuta(ProfiloUtente p, FatturaMetadata f, int anno, Action<FatturaArubaIn> modifica)
        {
            int id = f.IdFattura;
            return Task.Run(() =>
            {
                using (var db = userDb(p, anno))
                {
                    modifica(db.FattureRicevute.Single(r => r.Id == id));
                    db.SaveChanges();
                }
            });
        }

        /// <summary>
        /// Sent invoices still waiting for a final state.
        /// </summary>
        public int NumeroFattureSospese(ProfiloUtente p, int anno)
        {
            using (var db = userDb(p, anno))
                return db.FattureInviate.ToList().Count(inAttesa);
        }

        /// <summary>
        /// Waiting for the SdI; an invoice to a public administration also waits, once delivered or
        /// while delivery is retried, for the administration's answer.
        /// </summary>
        private static bool inAttesa(FatturaArubaOut f)
        {
            var s = (InvoiceStatus)f.InvoiceStatus;
            return nelFiltro(StatoFatturaFiltro.AttesaSDI, f.InvoiceStatus)
                || (f.InvoiceType == FatturaElettronica.Defaults.FormatoTrasmissione.PubblicaAmministrazione
                    && (s == InvoiceStatus.Consegnata || s == InvoiceStatus.NonConsegnata));
        }

        /// <summary>
        /// The invoices of the year, sent and received, counted against the year's activation.
        /// </summary>
        public Task<int> NumeroFattureAnno(ProfiloUtente p, int anno)
        {
            return Task.Run(() =>
            {
                using (var db = userDb(p, anno))
                    return db.FattureInviate.Count() + db.FattureRicevute.Count();
            });
        }

        public DateTime UltimoDownloadInviateAruba(ProfiloUtente p, int anno)
        {
            return leggiUltimo(p, anno, nameof(UltimoDownloadInviateAruba));
        }

        public DateTime UltimoAggiornamentoInviateAruba(ProfiloUtente p, int anno)
        {
            return leggiUltimo(p, anno, nameof(UltimoAggiornamentoInviateAruba));
        }

        public DateTime UltimoDownloadRicevuteAruba(ProfiloUtente p, int anno)
        {
            return leggiUltimo(p, anno, nameof(UltimoDownloadRicevuteAruba));
        }

        /// <summary>
        /// The times are kept in the year database's Impostazioni under the name of the member that
        /// reads them; one never recorded reads as DateTime.MinValue.
        /// </summary>
        private static DateTime leggiUltimo(ProfiloUtente p, int anno, string chiave)
        {
            DateTime t;
            using (var db = userDb(p, anno))
                return DateTime.TryParse(db.GetImpostazione(chiave), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out t) ? t : DateTime.MinValue;
        }

        private static void salvaUltimo(ProfiloUtente p, int anno, string chiave, DateTime t)
        {
            using (var db = userDb(p, anno))
                db.SetImpostazione(chiave, t.ToString("o", CultureInfo.InvariantCulture));
        }

        #endregion

        #region html e report

        /// <summary>
        /// Applies the XSLT text xsl to the XML text xml and returns the output text.
        /// </summary>
        public string CreaHtml(string xml, string xsl)
        {
            var xslt = new XslCompiledTransform();
            using (var r = XmlReader.Create(new StringReader(xsl)))
                xslt.Load(r);

            using (var r = XmlReader.Create(new StringReader(xml)))
            using (var w = new StringWriter())
            {
                xslt.Transform(r, null, w);
                return w.ToString();
            }
        }

        /// <summary>
        /// The year's sent (one row per invoice, its latest attempt) or received invoices, filtered
        /// by status (sent only) and by the document, SdI/receipt and delivery dates, sorted by up
        /// to four named keys and split into pages.
        /// </summary>
        public Task<Report> GeneraReportFatture(ProfiloUtente p, int anno, StatoFattura inviateRicevute, StatoFatturaFiltro stato,
            DateTime? dataDocumentoDa, DateTime? dataDocumentoA, DateTime? dataRicezioneDa, DateTime? dataRicezioneA,
            DateTime? dataConsegnaDa, DateTime? dataConsegnaA,
            string ordinamento1, string ordinamento2, string ordinamento3, string ordinamento4, CancellationToken ct)
        {
            return Task.Run(() =>
            {
                var righe = new List<RigaReport>();
                using (var db = userDb(p, anno))
                {
                    var notificheXml = db.NotificheXml.ToList();
                    List<FatturaAruba> fatture;
                    List<NotificaAruba> notifiche;
                    string cartella;
                    if (inviateRicevute == StatoFattura.Ricevuta)
                    {
                        fatture = db.FattureRicevute.ToList().Cast<FatturaAruba>().ToList();
                        notifiche = db.NotificheFattureRicevute.ToList().Cast<NotificaAruba>().ToList();
                        cartella = FatturaGlobal.FattureRicevutePath(p.PartitaIva, anno);
                    }
                    else
                    {
                        fatture = raggruppaInvii(db.FattureInviate.ToList()).Select(g => g[0])
                            .Where(f => nelFiltro(stato, f.InvoiceStatus)).Cast<FatturaAruba>().ToList();
                        notifiche = db.NotificheFattureInviate.ToList().Cast<NotificaAruba>().ToList();
                        cartella = FatturaGlobal.FattureInviatePath(p.PartitaIva, anno);
                    }

                    int n = 0;
                    foreach (var f in fatture)
                    {
                        ct.ThrowIfCancellationRequested();
                        progresso(string.Format("Elaborazione fattura {0} di {1}", ++n, fatture.Count));

                        var idNotifiche = notifiche.Where(x => x.InvoiceId == f.ArubaId).Select(x => x.MessageId).ToList();
                        var xml = notificheXml.Where(x => idNotifiche.Contains(x.MessageId)).ToList();
                        var riga = new RigaReport
                        {
                            Documento = f.InvoiceDate,
                            Ricezione = f is FatturaArubaIn ? f.LastUpdate : xml.Select(x => x.DataOraRicezione).FirstOrDefault(d => d.HasValue),
                            Consegna = xml.Select(x => x.DataOraConsegna).FirstOrDefault(d => d.HasValue)
                        };
                        if (!nelPeriodo(riga.Documento, dataDocumentoDa, dataDocumentoA) || !nelPeriodo(riga.Ricezione, dataRicezioneDa, dataRicezioneA)
                            || !nelPeriodo(riga.Consegna, dataConsegnaDa, dataConsegnaA))
                            continue;

                        var descrizione = InvoiceStatusDescription.FromInvoiceStatus((InvoiceStatus)f.InvoiceStatus);
                        riga.Riga = new ReportRiga
                        {
                            NumeroDocumento = f.InvoiceNumber,
                            DataDocumento = f.InvoiceDate.ToString("dd/MM/yyyy"),
                            DataRicezione = riga.Ricezione.HasValue ? riga.Ricezione.Value.ToString("dd/MM/yyyy HH:mm:ss") : string.Empty,
                            DataConsegna = riga.Consegna.HasValue ? riga.Consegna.Value.ToString("dd/MM/yyyy HH:mm:ss") : string.Empty,
                            RagioneSociale = f is FatturaArubaIn ? ((FatturaArubaIn)f).SenderDescription : ((FatturaArubaOut)f).ReceiverDescription,
                            TotaleDocumento = totaleDocumento(Path.Combine(cartella, f.ArubaId + "_" + f.Filename)),
                            InvoiceStatusInt = f.InvoiceStatus,
                            StatoFattura = descrizione != null ? descrizione.Value : string.Empty,
                            StatoFatturaOrder = descrizione != null ? descrizione.Order : 0
                        };
                        righe.Add(riga);
                    }
                }

                IOrderedEnumerable<RigaReport> ordinate = righe.OrderBy(r => 0);
                foreach (var campo in new[] { ordinamento1, ordinamento2, ordinamento3, ordinamento4 })
                {
                    switch (campo)
                    {
                        case "Data Documento": ordinate = ordinate.ThenBy(r => r.Documento); break;
                        case "Numero Documento": ordinate = ordinate.ThenBy(r => FatturaGlobal.NumdocToInt(r.Riga.NumeroDocumento)).ThenBy(r => r.Riga.NumeroDocumento); break;
                        case "Data Ricezione SdI":
                        case "Data Ricezione": ordinate = ordinate.ThenBy(r => r.Ricezione); break;
                        case "Data Consegna": ordinate = ordinate.ThenBy(r => r.Consegna); break;
                    }
                }
                var elenco = ordinate.Select(r => r.Riga).ToList();

                var report = new Report(inviateRicevute, p.NomeProfilo, p.PartitaIva);
                int pagine = Math.Max(1, (elenco.Count + RighePerPagina - 1) / RighePerPagina);
                for (int i = 0; i < pagine; i++)
                {
                    report.PaginaReport.Add(new ReportPagina
                    {
                        NumeroPagina = i + 1,
                        TotalePagine = pagine,
                        RighePagina = elenco.Skip(i * RighePerPagina).Take(RighePerPagina).ToList()
                    });
                }
                return report;
            }, ct);
        }

        private class RigaReport
        {
            public ReportRiga Riga;
            public DateTime Documento;
            public DateTime? Ricezione;
            public DateTime? Consegna;
        }

        /// <summary>
        /// The statuses each choice of the sent-invoice filter stands for.
        /// </summary>
        private static bool nelFiltro(StatoFatturaFiltro filtro, int stato)
        {
            var s = (InvoiceStatus)stato;
            switch (filtro)
            {
                case StatoFatturaFiltro.ConErrore:
                    return s == InvoiceStatus.Scartata || s == InvoiceStatus.ErroreElaborazione || s == InvoiceStatus.Rifiutata;
                case StatoFatturaFiltro.AttesaSDI:
                    return s == InvoiceStatus.Sospesa || s == InvoiceStatus.PresaInCarico || s == InvoiceStatus.Inviata;
                case StatoFatturaFiltro.Consegnate:
                    return s == InvoiceStatus.Consegnata || s == InvoiceStatus.Accettata || s == InvoiceStatus.DecorrenzaTermini;
                case StatoFatturaFiltro.NonRecapitabili:
                    return s == InvoiceStatus.NonConsegnata || s == InvoiceStatus.RecapitoImpossibile;
                default:
                    return true;
            }
        }

        /// <summary>
        /// A date outside a given bound, or missing while a bound is given, is left out.
        /// </summary>
        private static bool nelPeriodo(DateTime? data, DateTime? da, DateTime? a)
        {
            return (da == null || data >= da) && (a == null || data <= a);
        }

        /// <summary>
        /// The document total of a local invoice file; a simplified invoice has the amounts of its
        /// lines instead. Without the file, or a total, it is 0.
        /// </summary>
        private static decimal totaleDocumento(string percorso)
        {
            if (!File.Exists(percorso))
                return 0;

            var doc = new XmlDocument();
            doc.Load(xmlLeggibile(percorso));
            var importi = doc.GetElementsByTagName("ImportoTotaleDocumento");
            if (doc.DocumentElement.LocalName == "FatturaElettronicaSemplificata")
                importi = doc.GetElementsByTagName("Importo");
            return importi.Cast<XmlNode>().Sum(x => decimal.Parse(x.InnerText, CultureInfo.InvariantCulture));
        }

        #endregion

        #region esportazione

        public Task EsportaFattureCartella(ProfiloUtente p, List<FatturaMetadata> fatture, StatoFattura stato, string cartella, bool esportaFirmate, bool includiMetadati, CancellationToken ct)
        {
            Directory.CreateDirectory(cartella);
            return Task.Run(() => esporta(p, fatture, stato, esportaFirmate, includiMetadati, ct, (file, nome) => File.Copy(file, Path.Combine(cartella, nome), true)));
        }

        public Task EsportaFattureZip(ProfiloUtente p, List<FatturaMetadata> fatture, StatoFattura stato, string zipPath, bool esportaFirmate, bool includiMetadati, CancellationToken ct)
        {
            return Task.Run(async () =>
            {
                File.Delete(zipPath);
                using (var zip = ZipFile.Open(zipPath, ZipArchiveMode.Create))
                    await esporta(p, fatture, stato, esportaFirmate, includiMetadati, ct, (file, nome) => zip.CreateEntryFromFile(file, nome));
            });
        }

        /// <summary>
        /// Hands each file of the invoices to scrivi once, with the name it is exported under.
        /// </summary>
        private async Task esporta(ProfiloUtente p, List<FatturaMetadata> fatture, StatoFattura stato, bool esportaFirmate, bool includiMetadati, CancellationToken ct, Action<string, string> scrivi)
        {
            var esportati = new HashSet<string>();
            int n = 0;
            foreach (var f in fatture)
            {
                ct.ThrowIfCancellationRequested();
                progresso(string.Format("Esportazione fattura {0} di {1}", ++n, fatture.Count));
                foreach (var file in await fileEsportazione(p, f, stato, esportaFirmate, includiMetadati))
                {
                    if (esportati.Add(file.Item2))
                        scrivi(file.Item1, file.Item2);
                }
            }
        }

        /// <summary>
        /// The invoice as a plain .xml file in the temporary folder, named as an export would name it.
        /// </summary>
        public async Task<string> EsportaFatturaXml(ProfiloUtente p, FatturaMetadata f)
        {
            var file = (await fileEsportazione(p, f, f.StatoFattura, false, false))[0];
            var percorso = Path.Combine(FatturaGlobal.TempPath, file.Item2);
            File.Copy(file.Item1, percorso, true);
            return percorso;
        }

        /// <summary>
        /// The files to export for one invoice, with their names: the invoice, signed or extracted,
        /// then (includiMetadati) the notifications and metadata files kept beside it under their
        /// own names. A sent or received invoice not yet here is downloaded first.
        /// </summary>
        private async Task<List<Tuple<string, string>>> fileEsportazione(ProfiloUtente p, FatturaMetadata f, StatoFattura stato, bool firmata, bool includiMetadati)
        {
            var percorso = percorsoFattura(p, f, stato);
            if (!File.Exists(percorso) && stato != StatoFattura.DaInviare)
                await CaricaFatturaRemoto(p, f);

            var sorgente = firmata ? percorso : xmlLeggibile(percorso);
            var firmato = Path.GetExtension(sorgente).ToLower() == ".p7m";
            var file = new List<Tuple<string, string>> { Tuple.Create(sorgente, nomeEsportato(p, f, stato, percorso) + (firmato ? ".xml.p7m" : ".xml")) };

            if (includiMetadati && stato != StatoFattura.DaInviare)
            {
                List<NotificaAruba> notifiche;
                using (var db = userDb(p, f.Anno))
                {
                    notifiche = stato == StatoFattura.Inviata
                        ? db.NotificheFattureInviate.Where(x => x.InvoiceId == f.ArubaId).ToList().Cast<NotificaAruba>().ToList()
                        : db.NotificheFattureRicevute.Where(x => x.InvoiceId == f.ArubaId).ToList().Cast<NotificaAruba>().ToList();
                }
                file.AddRange(notifiche
                    .Select(x => Tuple.Create(Path.Combine(Path.GetDirectoryName(percorso), x.LocalFilename), x.Filename))
                    .Where(x => File.Exists(x.Item1)));
            }
            return file;
        }

        /// <summary>
        /// The name without extensions. When the profile renames exported files, the standard name
        /// (CodicePaese + IdentificativoUnivocoTrasmittente _ Progressivo) is used: the provider's
        /// name of a sent or received invoice, or the one the transmission data of an invoice to
        /// send give. Otherwise the file keeps its own name: the original one for a sent invoice.
        /// </summary>
        private static string nomeEsportato(ProfiloUtente p, FatturaMetadata f, StatoFattura stato, string percorso)
        {
            string nome = f.NomeFile;
            if (stato == StatoFattura.DaInviare && p.RinominaFileEsportati)
            {
                var doc = new XmlDocument();
                doc.Load(xmlLeggibile(percorso));
                var dati = doc.DocumentElement["FatturaElettronicaHeader"]["DatiTrasmissione"];
                nome = dati["IdTrasmittente"]["IdPaese"].InnerText + dati["IdTrasmittente"]["IdCodice"].InnerText + "_" + dati["ProgressivoInvio"].InnerText;
            }
            else if (stato == StatoFattura.Inviata && !p.RinominaFileEsportati && !string.IsNullOrEmpty(f.NomeFileOriginale))
            {
                nome = f.NomeFileOriginale;
            }
            return Regex.Replace(nome, @"(\.xml)?(\.p7m)?$", string.Empty, RegexOptions.IgnoreCase);
        }

        #endregion

        #region file

        /// <summary>
        /// Where an invoice is kept here: a file to send under its own name, a sent or received one
        /// as ArubaId_Filename, in the folder of its year.
        /// </summary>
        private static string percorsoFattura(ProfiloUtente p, FatturaMetadata f, StatoFattura stato)
        {
            switch (stato)
            {
                case StatoFattura.DaInviare:
                    return Path.Combine(FatturaGlobal.FattureDaInviarePath(p.PartitaIva, f.Anno), f.NomeFile);
                case StatoFattura.Inviata:
                    return Path.Combine(FatturaGlobal.FattureInviatePath(p.PartitaIva, f.Anno), f.NomeFileLocale);
                default:
                    return Path.Combine(FatturaGlobal.FattureRicevutePath(p.PartitaIva, f.Anno), f.NomeFileLocale);
            }
        }

        /// <summary>
        /// The XML to read: the file itself, or the document a .p7m holds, extracted into the
        /// temporary folder.
        /// </summary>
        private static string xmlLeggibile(string percorso)
        {
            return Path.GetExtension(percorso).ToLower() == ".p7m" ? FatturaGlobal.EstraiP7M(percorso, FatturaGlobal.TempPath) : percorso;
        }

        private static IEnumerable<string> fileFatture(string cartella)
        {
            return Directory.GetFiles(cartella)
                .Where(f => Path.GetExtension(f).ToLower() == ".xml" || Path.GetExtension(f).ToLower() == ".p7m")
                .OrderBy(f => f);
        }

        /// <summary>
        /// The send attempts of one number to one customer, the latest first.
        /// </summary>
        private static List<List<FatturaArubaOut>> raggruppaInvii(IEnumerable<FatturaArubaOut> fatture)
        {
            return fatture.GroupBy(f => new { f.InvoiceNumber, f.ReceiverVatCode })
                .Select(g => g.OrderByDescending(f => f.DataInvio).ThenByDescending(f => f.Id).ToList())
                .ToList();
        }

        #endregion
    }
}
