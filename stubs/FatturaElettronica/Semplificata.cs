// Stand-in for the FatturaElettronica invoice library (not served by the registry): the simplified
// invoice (FSM10) with the members this suite reads; the rest of the file is kept as read.
using FatturaElettronica.Common;
using FatturaElettronica.Defaults;
using Body = FatturaElettronica.Semplificata.FatturaElettronicaBody;
using Header = FatturaElettronica.Semplificata.FatturaElettronicaHeader;

namespace FatturaElettronica.Semplificata
{
    public class FatturaSemplificata : DocumentoXml<Header.FatturaElettronicaHeader, Body.FatturaElettronicaBody>
    {
        FatturaSemplificata()
            : base("FatturaElettronicaSemplificata", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.0", Defaults.FormatoTrasmissione.Semplificata) { }

        public static FatturaSemplificata CreateInstance(Instance instance)
        {
            return new FatturaSemplificata();
        }
    }
}

namespace FatturaElettronica.Semplificata.FatturaElettronicaHeader
{
    public class FatturaElettronicaHeader : HeaderBase<DatiTrasmissione.DatiTrasmissione, CedentePrestatore.CedentePrestatore, CessionarioCommittente.CessionarioCommittente>
    {
        public FatturaElettronicaHeader() : base("DatiTrasmissione", "CedentePrestatore", "CessionarioCommittente", "SoggettoEmittente") { }
    }
}

namespace FatturaElettronica.Semplificata.FatturaElettronicaHeader.DatiTrasmissione
{
    public class DatiTrasmissione : DatiTrasmissioneBase { }
}

namespace FatturaElettronica.Semplificata.FatturaElettronicaHeader.CedentePrestatore
{
    /// <summary>In the simplified format the seller holds its names and tax codes directly.</summary>
    public class CedentePrestatore : NodoXml
    {
        public CedentePrestatore()
            : base("CedentePrestatore", "IdFiscaleIVA", "CodiceFiscale", "Denominazione", "Nome", "Cognome", "Sede", "StabileOrganizzazione", "RappresentanteFiscale", "IscrizioneREA", "RegimeFiscale") { }
        /// <summary>
        /// Of the seller's data, this stub declares only the tax codes and the names as properties,
        /// while the library's class also exposes Sede, RegimeFiscale, RappresentanteFiscale and
        /// the other listed elements.
        /// </summary>
        public IdFiscaleIVA IdFiscaleIVA { get { return Nodo<IdFiscaleIVA>("IdFiscaleIVA"); } }
        public string CodiceFiscale { get { return Get("CodiceFiscale"); } }
        public string Denominazione { get { return Get("Denominazione"); } }
        public string Nome { get { return Get("Nome"); } }
        public string Cognome { get { return Get("Cognome"); } }
        public string CognomeNome { get { return Unisci(Cognome, Nome); } }
    }
}

namespace FatturaElettronica.Semplificata.FatturaElettronicaHeader.CessionarioCommittente
{
    public class CessionarioCommittente : NodoXml
    {
        public CessionarioCommittente() : base("CessionarioCommittente", "IdentificativiFiscali", "AltriDatiIdentificativi") { }
        public IdentificativiFiscali IdentificativiFiscali { get { return Nodo<IdentificativiFiscali>("IdentificativiFiscali"); } }
        public AltriDatiIdentificativi AltriDatiIdentificativi { get { return Nodo<AltriDatiIdentificativi>("AltriDatiIdentificativi"); } }
    }

    public class IdentificativiFiscali : NodoXml
    {
        public IdentificativiFiscali() : base("IdentificativiFiscali", "IdFiscaleIVA", "CodiceFiscale") { }
        public IdFiscaleIVA IdFiscaleIVA { get { return Nodo<IdFiscaleIVA>("IdFiscaleIVA"); } }
        public string CodiceFiscale { get { return Get("CodiceFiscale"); } }
    }

    public class AltriDatiIdentificativi : NodoXml
    {
        public AltriDatiIdentificativi() : base("AltriDatiIdentificativi", "Denominazione", "Nome", "Cognome", "Sede", "StabileOrganizzazione", "RappresentanteFiscale") { }
        public string Denominazione { get { return Get("Denominazione"); } }
        public string Nome { get { return Get("Nome"); } }
        public string Cognome { get { return Get("Cognome"); } }
        public string CognomeNome { get { return Unisci(Cognome, Nome); } }
    }
}

namespace FatturaElettronica.Semplificata.FatturaElettronicaBody
{
    public class FatturaElettronicaBody : BodyBase<DatiGenerali.DatiGenerali, Allegati.Allegati>
    {
        public FatturaElettronicaBody() : base("DatiGenerali", "DatiBeniServizi", "Allegati") { }
    }
}

namespace FatturaElettronica.Semplificata.FatturaElettronicaBody.DatiGenerali
{
    public class DatiGenerali : NodoXml
    {
        public DatiGenerali() : base("DatiGenerali", "DatiGeneraliDocumento", "DatiFatturaRettificata") { }
        public DatiGeneraliDocumento DatiGeneraliDocumento { get { return Nodo<DatiGeneraliDocumento>("DatiGeneraliDocumento"); } }
    }

    public class DatiGeneraliDocumento : DatiGeneraliDocumentoBase
    {
        public DatiGeneraliDocumento() : base("TipoDocumento", "Divisa", "Data", "Numero", "BolloVirtuale") { }
    }
}

namespace FatturaElettronica.Semplificata.FatturaElettronicaBody.Allegati
{
    public class Allegati : AllegatiBase { }
}
