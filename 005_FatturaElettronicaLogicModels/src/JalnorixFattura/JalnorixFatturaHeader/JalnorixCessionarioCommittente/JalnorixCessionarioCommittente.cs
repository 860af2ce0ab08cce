/*
 * Reads the buyer's company name, personal name, VAT code, fiscal code and country from either
 * library model into read-only strings. The seller view has no CodiceFiscale; this one does.
 */
using FatturaElettronica.Semplificata.FatturaElettronicaHeader.CessionarioCommittente;
using Ordinaria = FatturaElettronica.Ordinaria.FatturaElettronicaHeader.CessionarioCommittente;

namespace FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFatturaHeader.JalnorixCessionarioCommittente
{
    public class JalnorixCessionarioCommittente
    {
        /// <summary>
        /// All values come from DatiAnagrafici, with names under Anagrafica and the VAT id under
        /// IdFiscaleIVA, so a null at any level throws.
        /// </summary>
        public JalnorixCessionarioCommittente(Ordinaria.CessionarioCommittente cessionarioCommittente)
        {
            Denominazione = cessionarioCommittente.DatiAnagrafici.Anagrafica.Denominazione;
            CognomeNome = cessionarioCommittente.DatiAnagrafici.Anagrafica.CognomeNome;
            PartitaIva = cessionarioCommittente.DatiAnagrafici.IdFiscaleIVA.IdCodice;
            CodiceFiscale = cessionarioCommittente.DatiAnagrafici.CodiceFiscale;
            IdPaese = cessionarioCommittente.DatiAnagrafici.IdFiscaleIVA.IdPaese;
        }

        /// <summary>
        /// The simplified model splits the same data in two. Names come from
        /// AltriDatiIdentificativi, and the VAT id and fiscal code come from IdentificativiFiscali.
        /// </summary>
        public JalnorixCessionarioCommittente(CessionarioCommittente cessionarioCommittente)
        {
            Denominazione = cessionarioCommittente.AltriDatiIdentificativi.Denominazione;
            CognomeNome = cessionarioCommittente.AltriDatiIdentificativi.CognomeNome;
            // IdCodice is read straight from IdFiscaleIVA, so a null IdFiscaleIVA makes this line
            // throw NullReferenceException.
            PartitaIva = cessionarioCommittente.IdentificativiFiscali.IdFiscaleIVA.IdCodice;
            CodiceFiscale = cessionarioCommittente.IdentificativiFiscali.CodiceFiscale;
            IdPaese = cessionarioCommittente.IdentificativiFiscali.IdFiscaleIVA.IdPaese;
        }

        public string Denominazione { get; }
        public string CognomeNome { get; }
        public string PartitaIva { get; }
        public string CodiceFiscale { get; }
        public string IdPaese { get; }
    }
}
