/*
 * Builds the logic-side view of an invoice body from either the ordinary or the simplified library
 * body, pairing general document data with a list of converted attachments. Each constructor
 * leaves field copying to JalnorixDatiGeneraliDocumento and JalnorixAllegati and only walks the
 * structure.
 */
using FatturaElettronica.Semplificata.FatturaElettronicaBody;
using System.Collections.Generic;
using Ordinaria = FatturaElettronica.Ordinaria.FatturaElettronicaBody;
using ModelBody = FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFatturaBody;

namespace FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFatturaBody
{
    public class JalnorixFatturaBody
    {
        public JalnorixFatturaBody(Ordinaria.FatturaElettronicaBody fatturaElettronicaBody)
        {
            DatiGeneraliDocumento = new ModelBody.JalnorixDatiGenerali.JalnorixDatiGeneraliDocumento(fatturaElettronicaBody.DatiGenerali.DatiGeneraliDocumento);

            // The list is created before the loop, so a source with an empty attachment collection
            // gives an empty list rather than null. A null source collection throws in the
            // foreach.
            Allegati = new List<ModelBody.JalnorixAllegati.JalnorixAllegati>();
            // One entry is added per source item, in source order.
            foreach (Ordinaria.Allegati.Allegati allegati in fatturaElettronicaBody.Allegati)
            {
                Allegati.Add(new ModelBody.JalnorixAllegati.JalnorixAllegati(allegati));
            }
        }
        public JalnorixFatturaBody(FatturaElettronicaBody fatturaElettronicaBody)
        {
            DatiGeneraliDocumento = new ModelBody.JalnorixDatiGenerali.JalnorixDatiGeneraliDocumento(fatturaElettronicaBody.DatiGenerali.DatiGeneraliDocumento);

            Allegati = new List<ModelBody.JalnorixAllegati.JalnorixAllegati>();
            foreach (FatturaElettronica.Semplificata.FatturaElettronicaBody.Allegati.Allegati allegati in fatturaElettronicaBody.Allegati)
            {
                Allegati.Add(new ModelBody.JalnorixAllegati.JalnorixAllegati(allegati));
            }
        }

        public ModelBody.JalnorixDatiGenerali.JalnorixDatiGeneraliDocumento DatiGeneraliDocumento { get; }

        /// <summary>
        /// The getter is read-only, but the list itself can still be added to or cleared by
        /// callers.
        /// </summary>
        public List<ModelBody.JalnorixAllegati.JalnorixAllegati> Allegati { get; }
    }
}
