/*
 * Turns an attachment from either the ordinary or the simplified invoice library model into one
 * mutable shape, so later code reads name, compression, format, description and bytes the same way
 * whatever the source format. The parameterless constructor leaves every property at its default
 * for callers that fill it by hand.
 */
using Ordinaria = FatturaElettronica.Ordinaria.FatturaElettronicaBody.Allegati;

namespace FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFatturaBody.JalnorixAllegati
{
    public class JalnorixAllegati
    {
        public JalnorixAllegati()
        {

        }

        /// <summary>
        /// Each field of the argument is read directly, so a null argument throws
        /// NullReferenceException before any property is set.
        /// </summary>
        public JalnorixAllegati(Ordinaria.Allegati allegati)
        {
            NomeAttachment = allegati.NomeAttachment;
            AlgoritmoCompressione = allegati.AlgoritmoCompressione;
            FormatoAttachment = allegati.FormatoAttachment;
            DescrizioneAttachment = allegati.DescrizioneAttachment;
            Attachment = allegati.Attachment;
        }

        public JalnorixAllegati(FatturaElettronica.Semplificata.FatturaElettronicaBody.Allegati.Allegati allegati)
        {
            NomeAttachment = allegati.NomeAttachment;
            AlgoritmoCompressione = allegati.AlgoritmoCompressione;
            FormatoAttachment = allegati.FormatoAttachment;
            DescrizioneAttachment = allegati.DescrizioneAttachment;
            Attachment = allegati.Attachment;
        }

        public string NomeAttachment { get; set; }
        public string AlgoritmoCompressione { get; set; }
        public string FormatoAttachment { get; set; }
        public string DescrizioneAttachment { get; set; }
        public byte[] Attachment { get; set; }
    }

}
