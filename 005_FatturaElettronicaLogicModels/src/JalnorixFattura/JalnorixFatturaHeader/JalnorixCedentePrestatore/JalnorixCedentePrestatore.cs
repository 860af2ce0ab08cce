/*
 * Reads the seller's company name, personal name, VAT code and country from either library model
 * into read-only strings.
 */
using FatturaElettronica.Semplificata.FatturaElettronicaHeader.CedentePrestatore;
using Ordinaria = FatturaElettronica.Ordinaria.FatturaElettronicaHeader.CedentePrestatore;

namespace FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFatturaHeader.JalnorixCedentePrestatore
{
    public class JalnorixCedentePrestatore
    {
        /// <summary>
        /// The ordinary model nests names under DatiAnagrafici.Anagrafica and the VAT id under
        /// DatiAnagrafici.IdFiscaleIVA, so each step of those chains must be non-null or
        /// construction throws.
        /// </summary>
        public JalnorixCedentePrestatore(Ordinaria.CedentePrestatore cedentePrestatore)
        {
            Denominazione = cedentePrestatore.DatiAnagrafici.Anagrafica.Denominazione;
            CognomeNome = cedentePrestatore.DatiAnagrafici.Anagrafica.CognomeNome;
            // Only IdCodice goes into PartitaIva; the country code is kept apart in IdPaese.
            PartitaIva = cedentePrestatore.DatiAnagrafici.IdFiscaleIVA.IdCodice;
            IdPaese = cedentePrestatore.DatiAnagrafici.IdFiscaleIVA.IdPaese;
        }
        /// <summary>
        /// The simplified model keeps the names directly on the party, one level shallower than the
        /// ordinary one.
        /// </summary>
        public JalnorixCedentePrestatore(CedentePrestatore cedentePrestatore)
        {
            Denominazione = cedentePrestatore.Denominazione;
            CognomeNome = cedentePrestatore.CognomeNome;
            PartitaIva = cedentePrestatore.IdFiscaleIVA.IdCodice;
            IdPaese = cedentePrestatore.IdFiscaleIVA.IdPaese;
        }

        public string Denominazione { get; }
        public string CognomeNome { get; }
        public string PartitaIva { get; }
        public string IdPaese { get; }
    }
}
