// Stand-in for the FatturaElettronica invoice library (not served by the registry): the ordinary
// invoice (FPA12/FPR12) with the members this suite reads; the rest of the file is kept as read.
using FatturaElettronica.Common;
using FatturaElettronica.Defaults;
using Body = FatturaElettronica.Ordinaria.FatturaElettronicaBody;
using Header = FatturaElettronica.Ordinaria.FatturaElettronicaHeader;

namespace FatturaElettronica.Ordinaria
{
    public class FatturaOrdinaria : DocumentoXml<Header.FatturaElettronicaHeader, Body.FatturaElettronicaBody>
    {
        FatturaOrdinaria(string formato)
            : base("FatturaElettronica", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2", formato) { }

        public static FatturaOrdinaria CreateInstance(Instance instance)
        {
            return new FatturaOrdinaria(instance == Instance.PubblicaAmministrazione
                ? Defaults.FormatoTrasmissione.PubblicaAmministrazione : Defaults.FormatoTrasmissione.Privati);
        }
    }
}

namespace FatturaElettronica.Ordinaria.FatturaElettronicaHeader
{
    public class FatturaElettronicaHeader : HeaderBase<DatiTrasmissione.DatiTrasmissione, CedentePrestatore.CedentePrestatore, CessionarioCommittente.CessionarioCommittente>
    {
        public FatturaElettronicaHeader() : base("DatiTrasmissione", "CedentePrestatore", "RappresentanteFiscale", "CessionarioCommittente", "TerzoIntermediarioOSoggettoEmittente", "SoggettoEmittente") { }
    }
}

namespace FatturaElettronica.Ordinaria.FatturaElettronicaHeader.DatiTrasmissione
{
    public class DatiTrasmissione : DatiTrasmissioneBase { }
}

namespace FatturaElettronica.Ordinaria.FatturaElettronicaHeader.CedentePrestatore
{
    /// <summary>
    /// In this stub CedentePrestatore declares only DatiAnagrafici as a property, while the
    /// library's class also exposes Sede, StabileOrganizzazione, IscrizioneREA, Contatti and
    /// RiferimentoAmministrazione.
    /// </summary>
    public class CedentePrestatore : NodoXml
    {
        public CedentePrestatore() : base("CedentePrestatore", "DatiAnagrafici", "Sede", "StabileOrganizzazione", "IscrizioneREA", "Contatti", "RiferimentoAmministrazione") { }
        public DatiAnagrafici DatiAnagrafici { get { return Nodo<DatiAnagrafici>("DatiAnagrafici"); } }
    }
}

namespace FatturaElettronica.Ordinaria.FatturaElettronicaHeader.CessionarioCommittente
{
    public class CessionarioCommittente : NodoXml
    {
        public CessionarioCommittente() : base("CessionarioCommittente", "DatiAnagrafici", "Sede", "StabileOrganizzazione", "RappresentanteFiscale") { }
        public DatiAnagrafici DatiAnagrafici { get { return Nodo<DatiAnagrafici>("DatiAnagrafici"); } }
    }
}

namespace FatturaElettronica.Ordinaria.FatturaElettronicaBody
{
    public class FatturaElettronicaBody : BodyBase<DatiGenerali.DatiGenerali, Allegati.Allegati>
    {
        public FatturaElettronicaBody() : base("DatiGenerali", "DatiBeniServizi", "DatiVeicoli", "DatiPagamento", "Allegati") { }
    }
}

namespace FatturaElettronica.Ordinaria.FatturaElettronicaBody.DatiGenerali
{
    /// <summary>
    /// This stub declares only DatiGeneraliDocumento as a property, while the library's
    /// DatiGenerali also exposes DatiOrdineAcquisto, DatiContratto, DatiDDT, DatiTrasporto and the
    /// other listed blocks.
    /// </summary>
    public class DatiGenerali : NodoXml
    {
        public DatiGenerali() : base("DatiGenerali", "DatiGeneraliDocumento", "DatiOrdineAcquisto", "DatiContratto", "DatiConvenzione", "DatiRicezione", "DatiFattureCollegate", "DatiSAL", "DatiDDT", "DatiTrasporto", "FatturaPrincipale") { }
        public DatiGeneraliDocumento DatiGeneraliDocumento { get { return Nodo<DatiGeneraliDocumento>("DatiGeneraliDocumento"); } }
    }

    public class DatiGeneraliDocumento : DatiGeneraliDocumentoBase
    {
        public DatiGeneraliDocumento()
            : base("TipoDocumento", "Divisa", "Data", "Numero", "DatiRitenuta", "DatiBollo", "DatiCassaPrevidenziale", "ScontoMaggiorazione", "ImportoTotaleDocumento", "Arrotondamento", "Causale", "Art73") { }
    }
}

namespace FatturaElettronica.Ordinaria.FatturaElettronicaBody.Allegati
{
    public class Allegati : AllegatiBase { }
}
