/*
 * Captures the document type, date and number from either library's general document data as
 * read-only values fixed at construction.
 */
using System;
using Ordinaria = FatturaElettronica.Ordinaria.FatturaElettronicaBody.DatiGenerali;

namespace FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFatturaBody.JalnorixDatiGenerali
{
    public class JalnorixDatiGeneraliDocumento
    {
        /// <summary>
        /// With no parameterless constructor, an instance can only come from one of the two library
        /// models.
        /// </summary>
        public JalnorixDatiGeneraliDocumento(Ordinaria.DatiGeneraliDocumento datiGeneraliDocumento)
        {
            TipoDocumento = datiGeneraliDocumento.TipoDocumento;
            Data = datiGeneraliDocumento.Data;
            Numero = datiGeneraliDocumento.Numero;
        }

        public JalnorixDatiGeneraliDocumento(FatturaElettronica.Semplificata.FatturaElettronicaBody.DatiGenerali.DatiGeneraliDocumento datiGeneraliDocumento)
        {
            TipoDocumento = datiGeneraliDocumento.TipoDocumento;
            Data = datiGeneraliDocumento.Data;
            Numero = datiGeneraliDocumento.Numero;
        }

        public string TipoDocumento { get; }
        /// <summary>
        /// DateTime is a value type, so Data is never null and holds whatever date the source held.
        /// </summary>
        public DateTime Data { get; }
        public string Numero { get; }
    }

}
