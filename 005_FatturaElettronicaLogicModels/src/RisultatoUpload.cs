/*
 * Holds the outcome of one invoice upload: the file names, a result code and description, plus key
 * data read from the uploaded invoice. Every property is a plain settable value with no logic.
 */
using System;

namespace FatturaElettronicaLogic.Models
{
    public class RisultatoUpload
    {
        public RisultatoUpload()
        {
        }

        public string NomeFile
        { get; set; }

        public string NomeFileOriginale
        { get; set; }

        public string Codice
        { get; set; }

        public string Descrizione
        { get; set; }

        #region dati fattura

        public DateTime DataFattura
        { get; set; }

        public string NumeroFattura
        { get; set; }

        public string FormatoTrasmissione
        { get; set; }

        public string DestinatarioCodicePaese
        { get; set; }

        public string DestinatarioDescrizione
        { get; set; }

        public string DestinatarioCodiceFiscale
        { get; set; }

        public string DestinatarioPartitaIva
        { get; set; }

        #endregion
    }
}
