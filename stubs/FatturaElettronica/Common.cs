// Stand-in for the FatturaElettronica invoice library (not served by the registry): the shared
// parts. Invoice objects keep the XML they were read from and their properties read and write
// that XML, so WriteXml gives back the whole invoice with the values as they now stand.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Xml.Linq;

namespace FatturaElettronica.Common
{
    /// <summary>Marks a property that WriteXml writes, in the given order.</summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class DataPropertyAttribute : Attribute
    {
        public DataPropertyAttribute(int order) { Order = order; }
        public int Order { get; }
    }

    public class BaseClassSerializable
    {
        /// <summary>Writes one element per [DataProperty] property, in order, named after it.</summary>
        public virtual void WriteXml(XmlWriter w)
        {
            var props = GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .Select(p => new { p, a = p.GetCustomAttribute<DataPropertyAttribute>() })
                .Where(x => x.a != null).OrderBy(x => x.a.Order);
            foreach (var x in props)
            {
                var value = x.p.GetValue(this);
                if (value is IEnumerable list && !(value is string))
                    foreach (var item in list) writeElement(w, x.p.Name, item);
                else
                    writeElement(w, x.p.Name, value);
            }
        }

        static void writeElement(XmlWriter w, string name, object value)
        {
            if (value is BaseClassSerializable child)
            {
                w.WriteStartElement(name);
                child.WriteXml(w);
                w.WriteEndElement();
                return;
            }
            var text = value is decimal d ? d.ToString("0.00######", CultureInfo.InvariantCulture) : Convert.ToString(value, CultureInfo.InvariantCulture);
            if (!string.IsNullOrEmpty(text)) w.WriteElementString(name, text);
        }
    }

    /// <summary>
    /// An invoice element backed by its XElement. Child elements are unqualified and are added in
    /// the schema order that each class lists; empty ones are left out by the invoice's WriteXml.
    /// </summary>
    public abstract class NodoXml
    {
        readonly string[] _ordine;

        protected NodoXml(string nome, params string[] ordine)
        {
            Elemento = new XElement(nome);
            _ordine = ordine;
        }

        internal XElement Elemento { get; set; }

        protected string Get(string nome)
        {
            var e = Elemento.Element(nome);
            return e == null || e.Value.Length == 0 ? null : e.Value;
        }

        protected void Set(string nome, string valore)
        {
            if (valore == null) Elemento.Element(nome)?.Remove();
            else Figlio(nome).Value = valore;
        }

        protected DateTime GetData(string nome)
        {
            DateTime.TryParseExact(Get(nome), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime d);
            return d;
        }

        protected static string Unisci(string cognome, string nome)
        {
            var s = ((cognome ?? "") + " " + (nome ?? "")).Trim();
            return s.Length == 0 ? null : s;
        }

        protected T Nodo<T>(string nome) where T : NodoXml, new()
        {
            return new T { Elemento = Figlio(nome) };
        }

        internal static List<T> Lista<T>(XElement padre, string nome) where T : NodoXml, new()
        {
            return padre.Elements(nome).Select(e => new T { Elemento = e }).ToList();
        }

        /// <summary>Puts the list's elements back in place of the elements of that name.</summary>
        internal static void Sincronizza<T>(XElement padre, string nome, IEnumerable<T> lista, XElement dopo) where T : NodoXml
        {
            padre.Elements(nome).Remove();
            var nuovi = lista.Select(n => { n.Aggiorna(); return n.Elemento; }).ToList();
            if (dopo != null && dopo.Parent == padre) dopo.AddAfterSelf(nuovi);
            else padre.Add(nuovi);
        }

        /// <summary>Puts the lists that the object holds back into its XML.</summary>
        internal virtual void Aggiorna() { }

        XElement Figlio(string nome)
        {
            var e = Elemento.Element(nome);
            if (e != null) return e;
            e = new XElement(nome);
            int pos = Array.IndexOf(_ordine, nome);
            var successivo = Elemento.Elements().FirstOrDefault(c => Array.IndexOf(_ordine, c.Name.LocalName) > pos);
            if (pos >= 0 && successivo != null) successivo.AddBeforeSelf(e);
            else Elemento.Add(e);
            return e;
        }
    }

    /// <summary>The document element of an invoice: read, write and the list of bodies.</summary>
    public abstract class DocumentoXml<THeader, TBody> : NodoXml where THeader : NodoXml, new() where TBody : NodoXml, new()
    {
        List<TBody> _body = new List<TBody>();

        protected DocumentoXml(string radice, string ns, string formato)
            : base(radice, "FatturaElettronicaHeader", "FatturaElettronicaBody")
        {
            Elemento = new XElement(XNamespace.Get(ns) + radice,
                new XAttribute(XNamespace.Xmlns + "ds", "http://www.w3.org/2000/09/xmldsig#"),
                new XAttribute(XNamespace.Xmlns + "p", ns),
                new XAttribute(XNamespace.Xmlns + "xsi", "http://www.w3.org/2001/XMLSchema-instance"),
                new XAttribute("versione", formato),
                new XElement("FatturaElettronicaHeader", new XElement("DatiTrasmissione", new XElement("FormatoTrasmissione", formato))));
        }

        public THeader FatturaElettronicaHeader { get { return Nodo<THeader>("FatturaElettronicaHeader"); } }

        public List<TBody> FatturaElettronicaBody { get { return _body; } }

        public void ReadXml(XmlReader r)
        {
            r.MoveToContent();
            var radice = XElement.Load(r);
            if (radice.Name.LocalName != Elemento.Name.LocalName)
                throw new XmlException("Elemento radice atteso " + Elemento.Name.LocalName + ", trovato " + radice.Name.LocalName);
            Elemento = radice;
            _body = Lista<TBody>(radice, "FatturaElettronicaBody");
        }

        public void WriteXml(XmlWriter w)
        {
            Aggiorna();
            var copia = new XElement(Elemento);
            foreach (var e in copia.Descendants().Reverse().ToList())
                if (!e.HasElements && !e.HasAttributes && e.Value.Length == 0) e.Remove();
            var formato = Elemento.Element("FatturaElettronicaHeader")?.Element("DatiTrasmissione")?.Element("FormatoTrasmissione");
            if (formato != null) copia.SetAttributeValue("versione", formato.Value);
            copia.WriteTo(w);
        }

        internal override void Aggiorna()
        {
            Sincronizza(Elemento, "FatturaElettronicaBody", _body, Elemento.Element("FatturaElettronicaHeader"));
        }
    }

    /// <summary>The header: transmission data, seller and buyer.</summary>
    public abstract class HeaderBase<TDatiTrasmissione, TCedente, TCessionario> : NodoXml
        where TDatiTrasmissione : NodoXml, new() where TCedente : NodoXml, new() where TCessionario : NodoXml, new()
    {
        protected HeaderBase(params string[] ordine) : base("FatturaElettronicaHeader", ordine) { }
        public TDatiTrasmissione DatiTrasmissione { get { return Nodo<TDatiTrasmissione>("DatiTrasmissione"); } }
        public TCedente CedentePrestatore { get { return Nodo<TCedente>("CedentePrestatore"); } }
        public TCessionario CessionarioCommittente { get { return Nodo<TCessionario>("CessionarioCommittente"); } }
    }

    public class IdFiscaleIVA : NodoXml
    {
        public IdFiscaleIVA() : base("IdFiscaleIVA", "IdPaese", "IdCodice") { }
        /// <summary>
        /// Get only in this stub, unlike the FatturaElettronica library, where IdPaese and IdCodice
        /// can also be set.
        /// </summary>
        public string IdPaese { get { return Get("IdPaese"); } }
        public string IdCodice { get { return Get("IdCodice"); } }
    }

    public class Anagrafica : NodoXml
    {
        public Anagrafica() : base("Anagrafica", "Denominazione", "Nome", "Cognome", "Titolo", "CodEORI") { }
        /// <summary>
        /// These names are read-only here, while the library's Anagrafica lets them be set.
        /// </summary>
        public string Denominazione { get { return Get("Denominazione"); } }
        public string Nome { get { return Get("Nome"); } }
        public string Cognome { get { return Get("Cognome"); } }
        public string CognomeNome { get { return Unisci(Cognome, Nome); } }
    }

    public class DatiAnagrafici : NodoXml
    {
        public DatiAnagrafici() : base("DatiAnagrafici", "IdFiscaleIVA", "CodiceFiscale", "Anagrafica", "AlboProfessionale", "ProvinciaAlbo", "NumeroIscrizioneAlbo", "DataIscrizioneAlbo", "RegimeFiscale") { }
        public IdFiscaleIVA IdFiscaleIVA { get { return Nodo<IdFiscaleIVA>("IdFiscaleIVA"); } }
        /// <summary>
        /// CodiceFiscale and RegimeFiscale have no setter in this stub; in the library both can be
        /// assigned.
        /// </summary>
        public string CodiceFiscale { get { return Get("CodiceFiscale"); } }
        public Anagrafica Anagrafica { get { return Nodo<Anagrafica>("Anagrafica"); } }
        public string RegimeFiscale { get { return Get("RegimeFiscale"); } }
    }

    public abstract class DatiTrasmissioneBase : NodoXml
    {
        protected DatiTrasmissioneBase() : base("DatiTrasmissione", "IdTrasmittente", "ProgressivoInvio", "FormatoTrasmissione", "CodiceDestinatario", "ContattiTrasmittente", "PECDestinatario") { }
        /// <summary>
        /// Read-only here, unlike the library's DatiTrasmissione, whose properties can be assigned.
        /// </summary>
        public string FormatoTrasmissione { get { return Get("FormatoTrasmissione"); } }
        public string CodiceDestinatario { get { return Get("CodiceDestinatario"); } }
        public string PECDestinatario { get { return Get("PECDestinatario"); } }
    }

    public abstract class DatiGeneraliDocumentoBase : NodoXml
    {
        protected DatiGeneraliDocumentoBase(params string[] ordine) : base("DatiGeneraliDocumento", ordine) { }
        /// <summary>
        /// TipoDocumento, Divisa, Data and Numero can only be read in this stub; the library also
        /// lets them be set.
        /// </summary>
        public string TipoDocumento { get { return Get("TipoDocumento"); } }
        public string Divisa { get { return Get("Divisa"); } }
        public DateTime Data { get { return GetData("Data"); } }
        public string Numero { get { return Get("Numero"); } }
    }

    public abstract class AllegatiBase : NodoXml
    {
        protected AllegatiBase() : base("Allegati", "NomeAttachment", "AlgoritmoCompressione", "FormatoAttachment", "DescrizioneAttachment", "Attachment") { }
        public string NomeAttachment { get { return Get("NomeAttachment"); } set { Set("NomeAttachment", value); } }
        /// <summary>
        /// AlgoritmoCompressione and DescrizioneAttachment have no setter here, unlike the library,
        /// while the name, format and content below can be set.
        /// </summary>
        public string AlgoritmoCompressione { get { return Get("AlgoritmoCompressione"); } }
        public string FormatoAttachment { get { return Get("FormatoAttachment"); } set { Set("FormatoAttachment", value); } }
        public string DescrizioneAttachment { get { return Get("DescrizioneAttachment"); } }
        public byte[] Attachment
        {
            get { var s = Get("Attachment"); return s == null ? null : Convert.FromBase64String(s); }
            set { Set("Attachment", value == null ? null : Convert.ToBase64String(value)); }
        }
    }

    /// <summary>A body with its general data and its list of attachments (the last elements of the body).</summary>
    public abstract class BodyBase<TDatiGenerali, TAllegati> : NodoXml
        where TDatiGenerali : NodoXml, new() where TAllegati : NodoXml, new()
    {
        List<TAllegati> _allegati;

        protected BodyBase(params string[] ordine) : base("FatturaElettronicaBody", ordine) { }

        public TDatiGenerali DatiGenerali { get { return Nodo<TDatiGenerali>("DatiGenerali"); } }

        public List<TAllegati> Allegati
        {
            get { return _allegati ?? (_allegati = Lista<TAllegati>(Elemento, "Allegati")); }
        }

        internal override void Aggiorna()
        {
            if (_allegati != null) Sincronizza(Elemento, "Allegati", _allegati, null);
        }
    }
}
