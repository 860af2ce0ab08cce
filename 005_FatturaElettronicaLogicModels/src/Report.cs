/*
 * Models an invoice report as a three-level tree for XML serialization: a Report with company
 * data, a creation timestamp and a state holds pages, and each page holds rows of invoice data.
 * All three classes derive from BaseClassSerializable, which writes the properties marked with
 * DataProperty. Report wraps that output in a JalnorixReport root element.
 */
using FatturaElettronica.Common;
using FatturaElettronicaCommon;
using System;
using System.Collections.Generic;
using System.Xml;

namespace FatturaElettronicaLogic.Models
{
    public class Report : BaseClassSerializable
    {
        /// <summary>
        /// Stamps the report with the local time at construction in "yyyy-MM-dd HH:mm:ss" form and
        /// keeps the state as its integer enum value, so the XML holds a number rather than a name.
        /// </summary>
        public Report(StatoFattura stato, string denominAzienda, string piva)
        {
            // Starts with an empty page list so callers can add pages without a null check.
            PaginaReport = new List<ReportPagina>();
            DataReport = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            StatoFatture = (int)stato;
            DenominazioneAzienda = denominAzienda;
            PartitaIvaAzienda = piva;
        }

        public override void WriteXml(XmlWriter w)
        {
            // Wraps the base serialization in a JalnorixReport root element; the start and end
            // calls must stay paired around base.WriteXml.
            w.WriteStartElement("JalnorixReport");
            
            base.WriteXml(w);
            
            w.WriteEndElement();
        }

        #region --- DA DOCUMENTO ---
        [DataProperty(30)]
        public string DataReport { get; set; }

        [DataProperty(33)]
        public int StatoFatture { get; set; }

        [DataProperty(36)]
        public List<ReportPagina> PaginaReport { get; set; }

        [DataProperty(39)]
        public string DenominazioneAzienda { get; set; }

        [DataProperty(42)]
        public string PartitaIvaAzienda { get; set; }
        #endregion
    }

    public class ReportPagina : BaseClassSerializable
    {
        public ReportPagina()
        {
            // Starts with an empty row list; nothing here keeps NumeroPagina within TotalePagine,
            // so callers set both.
            RighePagina = new List<ReportRiga>();
        }

        #region --- DA DOCUMENTO ---
        [DataProperty(53)]
        public int TotalePagine { get; set; }

        [DataProperty(56)]
        public int NumeroPagina { get; set; }

        [DataProperty(59)]
        public List<ReportRiga> RighePagina { get; set; }
        #endregion
    }

    public class ReportRiga : BaseClassSerializable
    {
        public ReportRiga()
        {
        }

        #region --- DA DOCUMENTO ---
        [DataProperty(70)]
        public string NumeroDocumento { get; set; }

        [DataProperty(73)]
        public string DataDocumento { get; set; }

        [DataProperty(76)]
        public string DataRicezione { get; set; }

        [DataProperty(79)]
        public string DataConsegna { get; set; }

        [DataProperty(82)]
        public string RagioneSociale { get; set; }

        [DataProperty(85)]
        public decimal TotaleDocumento { get; set; }

        /// <summary>
        /// The row keeps both the numeric status and its text, so a reader can use either one.
        /// </summary>
        [DataProperty(88)]
        public int InvoiceStatusInt { get; set; }

        [DataProperty(91)]
        public string StatoFattura { get; set; }

        //non salvata nell'XML
        public int StatoFatturaOrder
        { get; set; }
        #endregion
    }
}
