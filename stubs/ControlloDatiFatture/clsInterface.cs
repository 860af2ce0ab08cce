// Stand-in for the tax agency's control module BN.ControlloDatiFatture (a Windows component that
// cannot be had). It checks an invoice-data supply (DatiFatture, versione DAT20), writes a report
// of each finding and a diagnosis log whose first line is "file|number of errors|1 if blocking".
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace BN.ControlloDatiFatture
{
    public class clsInterface
    {
        static readonly XNamespace Ns = "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v2.0";
        const string Amount = "-?[0-9]{1,11}\\.[0-9]{2}";
        const string Date = "[0-9]{4}-(0[1-9]|1[0-2])-(0[1-9]|[12][0-9]|3[01])";
        const string TaxCode = "[A-Z0-9]{11,16}";

        readonly List<string> findings = new List<string>();
        int blocking;

        public string LastError { get; private set; } = "";

        public bool ControllaFornitura(string supplyFile, string reportFile, string diagLogFile)
        {
            try
            {
                var root = XDocument.Load(supplyFile).Root;
                findings.Clear();
                blocking = 0;
                CheckSupply(root);
                Directory.CreateDirectory(Path.GetDirectoryName(reportFile));
                Directory.CreateDirectory(Path.GetDirectoryName(diagLogFile));
                File.WriteAllLines(reportFile, new[] { "Controllo della fornitura " + supplyFile, "" }.Concat(findings).Concat(new[] {
                    "", "Errori: " + findings.Count + ", bloccanti: " + blocking,
                    blocking > 0 ? "La fornitura presenta errori bloccanti" : "La fornitura può essere trasmessa" }));
                File.WriteAllText(diagLogFile, supplyFile + "|" + findings.Count + "|" + (blocking > 0 ? "1" : "0") + Environment.NewLine);
                LastError = "";
                return true;
            }
            catch (Exception ex)
            {
                LastError = ex.Message;
                return false;
            }
        }

        void Blocking(XElement e, string message) { blocking++; findings.Add("[BLOCCANTE] " + Where(e) + ": " + message); }

        static string Where(XElement e) { return string.Join("/", e.AncestorsAndSelf().Reverse().Select(a => a.Name.LocalName)); }

        XElement Child(XElement parent, string name)
        {
            var e = parent.Element(name);
            if (e == null)
                Blocking(parent, name + " mancante");
            return e;
        }

        // The value of a required element when it matches the pattern, else null and a blocking finding.
        string Value(XElement parent, string name, string pattern)
        {
            var e = Child(parent, name);
            if (e == null)
                return null;
            if (Regex.IsMatch(e.Value, "^(" + pattern + ")$"))
                return e.Value;
            Blocking(e, "valore non valido '" + e.Value + "'");
            return null;
        }

        void CheckSupply(XElement root)
        {
            if (root.Name != Ns + "DatiFatture")
            {
                Blocking(root, "l'elemento radice non è DatiFatture");
                return;
            }
            if ((string)root.Attribute("versione") != "DAT20")
                Blocking(root, "versione diversa da DAT20");
            var declarant = Child(root, "Header")?.Element("Dichiarante");
            if (declarant != null)
            {
                Value(declarant, "CodiceFiscale", TaxCode);
                Value(declarant, "Carica", "[0-9]{1,2}");
            }
            var blocks = root.Elements().Where(e => e.Name == "DTE" || e.Name == "DTR").ToList();
            if (blocks.Count != 1)
                Blocking(root, "serve un solo blocco di fatture, DTE o DTR");
            foreach (var block in blocks)
                CheckBlock(block, block.Name.LocalName);
        }

        // DTE: invoices issued, the sender is the seller. DTR: invoices received, the sender is the buyer.
        void CheckBlock(XElement block, string kind)
        {
            var issued = kind == "DTE";
            var own = Child(block, (issued ? "CedentePrestatore" : "CessionarioCommittente") + kind);
            if (own != null)
                CheckIdentity(own, true);
            var others = block.Elements((issued ? "CessionarioCommittente" : "CedentePrestatore") + kind).ToList();
            if (others.Count == 0)
                Blocking(block, "nessuna controparte");
            foreach (var other in others)
            {
                CheckIdentity(other, false);
                var invoices = other.Elements("DatiFatturaBody" + kind).ToList();
                if (invoices.Count == 0)
                    Blocking(other, "nessuna fattura");
                foreach (var invoice in invoices)
                    CheckInvoice(invoice, !issued);
            }
        }

        void CheckIdentity(XElement party, bool ownParty)
        {
            var ids = Child(party, "IdentificativiFiscali");
            if (ids == null)
                return;
            var vat = ids.Element("IdFiscaleIVA");
            if (vat != null)
            {
                Value(vat, "IdPaese", "[A-Z]{2}");
                Value(vat, "IdCodice", "[0-9A-Za-z]{1,28}");
            }
            if (ids.Element("CodiceFiscale") != null || (vat == null && !ownParty))
                Value(ids, "CodiceFiscale", TaxCode);
            else if (vat == null)
                Blocking(ids, "IdFiscaleIVA mancante");
        }

        void CheckInvoice(XElement invoice, bool received)
        {
            var general = Child(invoice, "DatiGenerali");
            if (general != null)
            {
                Value(general, "TipoDocumento", "TD0[1-9]|TD1[0-2]");
                Value(general, "Data", Date);
                Value(general, "Numero", ".{1,20}");
                if (received)
                    Value(general, "DataRegistrazione", Date);
            }
            var summaries = invoice.Elements("DatiRiepilogo").ToList();
            if (summaries.Count == 0)
                Blocking(invoice, "DatiRiepilogo mancante");
            foreach (var summary in summaries)
            {
                var taxable = Value(summary, "ImponibileImporto", Amount);
                var vat = Child(summary, "DatiIVA");
                if (vat == null)
                    continue;
                var tax = Value(vat, "Imposta", Amount);
                var rate = Value(vat, "Aliquota", "[0-9]{1,3}\\.[0-9]{2}");
                if (rate != null && Parse(rate) == 0 && summary.Element("Natura") == null)
                    Blocking(summary, "Natura mancante con aliquota zero");
                if (taxable != null && tax != null && rate != null && Math.Abs(Parse(taxable) * Parse(rate) / 100 - Parse(tax)) > 1)
                    findings.Add("[AVVISO] " + Where(vat) + ": imposta " + tax + " diversa da imponibile per aliquota");
            }
        }

        static decimal Parse(string amount) { return decimal.Parse(amount, CultureInfo.InvariantCulture); }
    }
}
