/*
 * Keeps only the transmission format string from either library's transmission data, read-only
 * after construction.
 */
using Ordinaria = FatturaElettronica.Ordinaria.FatturaElettronicaHeader.DatiTrasmissione;

namespace FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFatturaHeader.JalnorixDatiTrasmissione
{
    public class JalnorixDatiTrasmissione
    {
        /// <summary>
        /// No other transmission field of the source is carried over.
        /// </summary>
        public JalnorixDatiTrasmissione(Ordinaria.DatiTrasmissione datiTrasmissione)
        {
            FormatoTrasmissione = datiTrasmissione.FormatoTrasmissione;
        }

        public JalnorixDatiTrasmissione(FatturaElettronica.Semplificata.FatturaElettronicaHeader.DatiTrasmissione.DatiTrasmissione datiTrasmissione)
        {
            FormatoTrasmissione = datiTrasmissione.FormatoTrasmissione;
        }

        public string FormatoTrasmissione { get; }
    }
}
