/*
 * Assembles the logic-side header from either library header by building the seller, buyer and
 * transmission views from their matching parts. Both constructors have the same shape. Each child
 * constructor is overloaded on both library types, so the argument's static type picks the
 * ordinary or the simplified path.
 */
using FatturaElettronica.Semplificata.FatturaElettronicaHeader;
using Ordinaria = FatturaElettronica.Ordinaria.FatturaElettronicaHeader;
using ModelHeader = FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFatturaHeader;

namespace FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFatturaHeader
{
    public class JalnorixFatturaHeader
    {
        public JalnorixFatturaHeader(Ordinaria.FatturaElettronicaHeader fatturaElettronicaHeader)
        {
            // The children are built in this order. If any one throws, no header is produced, and
            // the children already built are not reachable.
            CedentePrestatore = new ModelHeader.JalnorixCedentePrestatore.JalnorixCedentePrestatore(fatturaElettronicaHeader.CedentePrestatore);
            CessionarioCommittente = new ModelHeader.JalnorixCessionarioCommittente.JalnorixCessionarioCommittente(fatturaElettronicaHeader.CessionarioCommittente);
            DatiTrasmissione = new ModelHeader.JalnorixDatiTrasmissione.JalnorixDatiTrasmissione(fatturaElettronicaHeader.DatiTrasmissione);
        }

        /// <summary>
        /// The unqualified FatturaElettronicaHeader is the simplified type from the unaliased
        /// using. The ordinary one is reached only through the Ordinaria alias.
        /// </summary>
        public JalnorixFatturaHeader(FatturaElettronicaHeader fatturaElettronicaHeader)
        {
            CedentePrestatore = new ModelHeader.JalnorixCedentePrestatore.JalnorixCedentePrestatore(fatturaElettronicaHeader.CedentePrestatore);
            CessionarioCommittente = new ModelHeader.JalnorixCessionarioCommittente.JalnorixCessionarioCommittente(fatturaElettronicaHeader.CessionarioCommittente);
            DatiTrasmissione = new ModelHeader.JalnorixDatiTrasmissione.JalnorixDatiTrasmissione(fatturaElettronicaHeader.DatiTrasmissione);
        }

        public ModelHeader.JalnorixCedentePrestatore.JalnorixCedentePrestatore CedentePrestatore { get; }
        public ModelHeader.JalnorixCessionarioCommittente.JalnorixCessionarioCommittente CessionarioCommittente { get; }
        public ModelHeader.JalnorixDatiTrasmissione.JalnorixDatiTrasmissione DatiTrasmissione { get; }
    }
}
