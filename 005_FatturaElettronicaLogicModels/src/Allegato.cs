/*
 * Plain holder for one invoice attachment: the raw bytes plus its name, description, format and
 * compression algorithm, each settable on its own.
 */
using FatturaElettronica;

namespace FatturaElettronicaLogic.Models
{
    public class Allegato
    {
        public Allegato()
        {
        }

        public string AlgoritmoCompressione
        { get; set; }

        public byte[] Attachment
        { get; set; }

        public string DescrizioneAttachment
        { get; set; }

        public string FormatoAttachment
        { get; set; }

        public string NomeAttachemnt
        { get; set; }
    }
}
