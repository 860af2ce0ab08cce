// Stand-in for the e-invoicing provider's REST service that the Viewer's FatturaLogic calls (127.0.0.1:18081).
// It works on a store folder of its own:
//   utenti.txt                        one "username password" per line
//   <username>/inviate/<file>         invoices uploaded by that user, and notifications put beside them
//   <username>/ricevute/<file>        received invoices and their notifications, put there by hand
// Notification files follow the interchange naming <invoice name without extension>_<TT>_<nnn>.xml.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;
using Org.BouncyCastle.Cms;

namespace StandIn
{
    public class ServizioFatture : ServerLocale
    {
        static readonly Regex _notifica = new Regex(@"^(.+)_([A-Z]{2})_(\d{3})\.xml$");
        readonly string _cartella;
        readonly Dictionary<string, Tuple<string, DateTime>> _token = new Dictionary<string, Tuple<string, DateTime>>();
        readonly object _blocco = new object();

        const int DurataToken = 1800;

        public ServizioFatture(string cartella, int porta = 18081) : base(porta)
        {
            _cartella = cartella;
        }

        public static void Main(string[] args)
        {
            int porta = args.Length > 1 ? int.Parse(args[1]) : 18081;
            Esegui(new ServizioFatture(args.Length > 0 ? args[0] : "archivio", porta), porta);
        }

        protected override Risposta Gestisci(HttpListenerRequest r, string corpo)
        {
            var parti = r.Url.AbsolutePath.Trim('/').Split('/');
            if (r.HttpMethod == "POST" && r.Url.AbsolutePath == "/auth/token")
                return accedi(corpo);

            string utente = null;
            Tuple<string, DateTime> t;
            var auth = r.Headers["Authorization"] ?? "";
            lock (_blocco)
                if (auth.StartsWith("Bearer ") && _token.TryGetValue(auth.Substring(7), out t) && t.Item2 > DateTime.Now)
                    utente = t.Item1;
            if (utente == null)
                return Risposta.Errore(401, "0401", "Token mancante, non valido o scaduto");
            if (parti.Length < 2 || parti[0] != "fatture" || (parti[1] != "inviate" && parti[1] != "ricevute"))
                return null;

            bool inviate = parti[1] == "inviate";
            var cartella = Path.Combine(_cartella, utente, parti[1]);
            Directory.CreateDirectory(cartella);
            lock (_blocco)
            {
                if (parti.Length == 2 && r.HttpMethod == "POST" && inviate)
                    return carica(cartella, corpo);
                if (parti.Length == 2)
                {
                    int anno = int.Parse(r.QueryString["anno"]);
                    var dal = r.QueryString["dal"] == null ? DateTime.MinValue : data(r.QueryString["dal"]);
                    return Risposta.Json(fatture(cartella).Select(f => descrivi(f, inviate))
                        .Where(d => ((string)d["data"]).StartsWith(anno + "-") && data(d["ultimaModifica"]) >= dal).ToList());
                }

                var file = fatture(cartella).FirstOrDefault(f => id(f) == parti[2]);
                if (file == null)
                    return Risposta.Errore(404, "0404", "Fattura non trovata: " + parti[2]);
                if (parti.Length == 3 && r.HttpMethod == "GET")
                    return Risposta.Json(descrivi(file, inviate));
                if (parti.Length == 4 && parti[3] == "file" && r.HttpMethod == "GET")
                    return Risposta.Json(new Dictionary<string, object> { { "nomeFile", Path.GetFileName(file) }, { "contenuto", Convert.ToBase64String(File.ReadAllBytes(file)) } });
                if (parti.Length == 4 && parti[3] == "accettazione" && r.HttpMethod == "POST" && !inviate)
                    return accetta(file);
            }
            return null;
        }

        Risposta accedi(string corpo)
        {
            var campi = corpo.Split('&').Select(c => c.Split(new[] { '=' }, 2))
                .ToDictionary(c => c[0], c => c.Length > 1 ? Uri.UnescapeDataString(c[1].Replace('+', ' ')) : "");
            string utente, password;
            campi.TryGetValue("username", out utente);
            campi.TryGetValue("password", out password);
            var file = Path.Combine(_cartella, "utenti.txt");
            bool valido = File.Exists(file) && File.ReadAllLines(file)
                .Select(l => l.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries))
                .Any(c => c.Length == 2 && c[0] == utente && c[1] == password);
            if (!valido)
                return Risposta.Errore(400, "0400", "Nome utente o password non corretti");

            var token = Guid.NewGuid().ToString("N");
            lock (_blocco)
                _token[token] = Tuple.Create(utente, DateTime.Now.AddSeconds(DurataToken));
            return Risposta.Json(new Dictionary<string, object> { { "access_token", token }, { "token_type", "bearer" }, { "expires_in", DurataToken } });
        }

        Risposta carica(string cartella, string corpo)
        {
            var dati = (Dictionary<string, object>)new System.Web.Script.Serialization.JavaScriptSerializer { MaxJsonLength = int.MaxValue }.DeserializeObject(corpo);
            var nomeOriginale = (string)dati["nomeFile"];
            var contenuto = Convert.FromBase64String((string)dati["contenuto"]);
            XmlDocument doc;
            try
            {
                doc = leggi(contenuto, nomeOriginale);
            }
            catch (Exception ex)
            {
                return Risposta.Errore(400, "0001", "Il file non contiene una fattura leggibile: " + ex.Message);
            }
            if (!doc.DocumentElement.LocalName.StartsWith("FatturaElettronica") || testo(doc, "DatiGeneraliDocumento/Numero") == null)
                return Risposta.Errore(400, "0001", "Il file non contiene una fattura elettronica");

            var nome = string.Format("{0}{1}_{2:D5}{3}", testo(doc, "CedentePrestatore/IdFiscaleIVA/IdPaese"), testo(doc, "CedentePrestatore/IdFiscaleIVA/IdCodice"),
                fatture(cartella).Count() + 1, nomeOriginale.EndsWith(".p7m", StringComparison.OrdinalIgnoreCase) ? ".xml.p7m" : ".xml");
            var file = Path.Combine(cartella, nome);
            File.WriteAllBytes(file, contenuto);
            var d = descrivi(file, true);
            d["codice"] = "0000";
            d["descrizione"] = "Fattura caricata";
            return Risposta.Json(d);
        }

        Risposta accetta(string file)
        {
            var doc = leggi(File.ReadAllBytes(file), file);
            var notifiche = notificheDi(file);
            XNamespace ns = "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/messaggi/v1.0";
            var nome = string.Format("{0}_EC_{1:D3}.xml", id(file), notifiche.Count + 1);
            new XDocument(new XElement(ns + "NotificaEsitoCommittente", new XAttribute("versione", "1.0"),
                new XElement("IdentificativoSdI", idSdi(notifiche)),
                new XElement("RiferimentoFattura",
                    new XElement("NumeroFattura", testo(doc, "DatiGeneraliDocumento/Numero")),
                    new XElement("AnnoFattura", testo(doc, "DatiGeneraliDocumento/Data").Substring(0, 4))),
                new XElement("Esito", "EC01"))).Save(Path.Combine(Path.GetDirectoryName(file), nome));
            return Risposta.Json(new Dictionary<string, object> { { "codice", "0000" }, { "descrizione", "Notifica di esito inviata" }, { "nomeFile", nome } });
        }

        Dictionary<string, object> descrivi(string file, bool inviata)
        {
            var doc = leggi(File.ReadAllBytes(file), file);
            var notifiche = notificheDi(file);
            var parte = inviata ? "CessionarioCommittente/" : "CedentePrestatore/";
            var ultima = notifiche.Select(n => data(n["data"])).Concat(new[] { File.GetLastWriteTime(file) }).Max();
            var stato = inviata ? "Inviata" : "Ricevuta";
            if (inviata)
                foreach (var n in notifiche)
                    stato = statoDa((string)n["tipo"], (string)n["esito"]) ?? stato;
            return new Dictionary<string, object>
            {
                { "id", id(file) },
                { "nomeFile", Path.GetFileName(file) },
                { "formato", testo(doc, "FormatoTrasmissione") },
                { "idSdi", idSdi(notifiche) },
                { "data", testo(doc, "DatiGeneraliDocumento/Data") },
                { "numero", testo(doc, "DatiGeneraliDocumento/Numero") },
                { "stato", stato },
                { "ultimaModifica", iso(ultima) },
                { "dataInvio", iso(File.GetLastWriteTime(file)) },
                { "denominazione", testo(doc, parte + "Denominazione") ?? (testo(doc, parte + "Cognome") + " " + testo(doc, parte + "Nome")) },
                { "paese", testo(doc, parte + "IdFiscaleIVA/IdPaese") },
                { "partitaIva", testo(doc, parte + "IdFiscaleIVA/IdCodice") },
                { "codiceFiscale", testo(doc, parte + "CodiceFiscale") },
                { "notifiche", notifiche }
            };
        }

        static string statoDa(string tipo, string esito)
        {
            switch (tipo)
            {
                case "NS": return "Scartata";
                case "MC": return "Non consegnata";
                case "AT": return "Recapito impossibile";
                case "RC": return "Consegnata";
                case "DT": return "Decorrenza termini";
                case "NE": return esito == "EC01" ? "Accettata" : esito == "EC02" ? "Rifiutata" : null;
                default: return null;
            }
        }

        List<Dictionary<string, object>> notificheDi(string file)
        {
            return Directory.GetFiles(Path.GetDirectoryName(file))
                .Select(n => new { n, m = _notifica.Match(Path.GetFileName(n)) })
                .Where(x => x.m.Success && x.m.Groups[1].Value == id(file))
                .OrderBy(x => File.GetLastWriteTime(x.n)).ThenBy(x => x.m.Groups[3].Value)
                .Select(x =>
                {
                    var contenuto = File.ReadAllBytes(x.n);
                    var doc = leggi(contenuto, x.n);
                    long messageId;
                    long.TryParse(testo(doc, "MessageId"), out messageId);
                    return new Dictionary<string, object>
                    {
                        { "nomeFile", Path.GetFileName(x.n) },
                        { "tipo", x.m.Groups[2].Value },
                        { "numero", x.m.Groups[3].Value },
                        { "data", iso(File.GetLastWriteTime(x.n)) },
                        { "esito", testo(doc, "Esito") ?? "" },
                        { "messageId", messageId },
                        { "idSdi", testo(doc, "IdentificativoSdI") },
                        { "contenuto", Convert.ToBase64String(contenuto) }
                    };
                }).ToList();
        }

        static long idSdi(List<Dictionary<string, object>> notifiche)
        {
            long valore = 0;
            notifiche.Any(n => long.TryParse((string)n["idSdi"], out valore));
            return valore;
        }

        static IEnumerable<string> fatture(string cartella)
        {
            return Directory.GetFiles(cartella).Where(f => !_notifica.IsMatch(Path.GetFileName(f))).OrderBy(f => f);
        }

        static string id(string file)
        {
            return Path.GetFileName(file).Split('.')[0];
        }

        static XmlDocument leggi(byte[] contenuto, string nomeFile)
        {
            if (nomeFile.EndsWith(".p7m", StringComparison.OrdinalIgnoreCase))
            {
                var estratto = new MemoryStream();
                new CmsSignedData(contenuto).SignedContent.Write(estratto);
                contenuto = estratto.ToArray();
            }
            var doc = new XmlDocument();
            using (var s = new MemoryStream(contenuto))
                doc.Load(s);
            return doc;
        }

        static string testo(XmlNode nodo, string percorso)
        {
            var trovato = nodo.SelectSingleNode("//" + string.Join("//", percorso.Split('/').Select(p => "*[local-name()='" + p + "']")));
            return trovato == null ? null : trovato.InnerText;
        }

        static string iso(DateTime data)
        {
            return data.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
        }

        static DateTime data(object testo)
        {
            return DateTime.Parse((string)testo, CultureInfo.InvariantCulture);
        }
    }
}
