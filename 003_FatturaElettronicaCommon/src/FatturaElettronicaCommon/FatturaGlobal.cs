/*
 * Manages the folder layout for invoice data, and reads or rewrites invoice files. All folder
 * properties and path methods sit under PathData. Each one creates its folder on first use and, on
 * Windows, adds a Modify rule for authenticated users. EstraiP7M writes the signed content of a
 * CMS .p7m envelope to a file, while FormatoTrasmissione, DataDocumento and
 * PartitaIvaCedentePrestatore each read one value from an ordinary or simplified invoice.
 * ASWParseFattXmlFile prunes DDT line references with datiDDTParser, adds text annotations from
 * aswDatiDDTParser and aswDatiGeneraliParser to the detail lines, and saves over the same file.
 * The readers turn failures into a plain Exception with the innermost message.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Xml;
using Org.BouncyCastle.Cms;
using Wmhelp.XPath2;

namespace FatturaElettronicaCommon
{
    public static class FatturaGlobal
    {
        
        public static string Versione
        { get { return "1.1.3"; } }

        public static bool ConInvio { get { return true; } }
        /// <summary>
        /// ConInvio returns true, so this getter returns "etinfe_versione.txt".
        /// </summary>
        public static string FileAggiornamento
        {
            get
            {
                if (ConInvio)
                    return "etinfe_versione.txt";
                else
                    return "etinfe_ro_versione.txt";
            }
        }

        #region path
        /// <summary>
        /// Folder name placed under the machine-wide application data folder; every other path in
        /// this class is nested inside it.
        /// </summary>
        private static string _baseDir = "jalnoRix_FatturaElettronica";
        public static string PathData
        {
            get
            {
                // CommonApplicationData is a per-machine folder, not a per-user one. The existence
                // check runs on every read, so if the folder is deleted while the program runs,
                // the next read recreates it and grants access again.
                var path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), _baseDir);

                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                    grantAccess(path);
                }
                return path;
            }
        }

        public static string NomeDatabaseGlobal
        { get { return "JalnoRixFatturaElettronica_Global.sqlite"; } }

        public static string LogPath
        {
            get
            {
                // Reading PathData first makes sure the base folder exists, and has had its access
                // rule added, before the Log subfolder is created; the other subfolder properties
                // below follow the same pattern.
                var path = Path.Combine(PathData, "Log");

                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                    grantAccess(path);
                }
                return path;
            }
        }

        public static string AggiornamentiPath
        {
            get
            {
                var path = Path.Combine(PathData, "Aggiornamenti");

                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                    grantAccess(path);
                }
                return path;
            }
        }

        public static string DatabasePath
        {
            get
            {
                var path = Path.Combine(PathData, "DB");

                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                    grantAccess(path);
                }
                return path;
            }
        }

        public static string TempPath
        {
            get
            {
                var path = Path.Combine(PathData, "Temp");

                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                    grantAccess(path);
                }
                return path;
            }
        }

        public static string AziendePath
        {
            get
            {
                var path = Path.Combine(PathData, "Aziende");

                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                    grantAccess(path);
                }
                return path;
            }
        }

        /// <summary>
        /// The layout is AziendePath\&lt;piva&gt;\DaInviare[\&lt;anno&gt;]. For example, piva
        /// "01234567890" with anno 2019 gives ...\Aziende\01234567890\DaInviare\2019, and with anno
        /// null the year level is left out. CreateDirectory also makes the piva folder if it is
        /// missing, but grantAccess is applied only to the deepest folder. A null piva makes
        /// Path.Combine throw.
        /// </summary>
        public static string FattureDaInviarePath(string piva, int? anno = null)
        {
            var path = Path.Combine(AziendePath, piva, "DaInviare");
            if (anno != null)
                path = Path.Combine(path, anno.ToString());

            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
                grantAccess(path);
            }

            return path;
        }

        /// <summary>
        /// Same layout and creation rules as FattureDaInviarePath, with "Inviate" in place of
        /// "DaInviare"; the InviateOriginali and Ricevute methods below differ only in that folder
        /// name.
        /// </summary>
        public static string FattureInviatePath(string piva, int? anno = null)
        {
            var path = Path.Combine(AziendePath, piva, "Inviate");
            if (anno != null)
                path = Path.Combine(path, anno.ToString());

            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
                grantAccess(path);
            }

            return path;
        }

        public static string FattureInviateOriginaliPath(string piva, int? anno = null)
        {
            var path = Path.Combine(AziendePath, piva, "InviateOriginali");
            if (anno != null)
                path = Path.Combine(path, anno.ToString());

            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
                grantAccess(path);
            }

            return path;
        }

        public static string FattureRicevutePath(string piva, int? anno = null)
        {
            var path = Path.Combine(AziendePath, piva, "Ricevute");
            if (anno != null)
                path = Path.Combine(path, anno.ToString());

            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
                grantAccess(path);
            }

            return path;
        }

        /// <summary>
        /// Unlike the other per-company paths, the year is always part of this path. anno 0, the
        /// default, is replaced by DateTime.Now.Year.
        /// </summary>
        public static string FattureBackupPath(string piva, int anno = 0)
        {
            if (anno == 0)
                anno = DateTime.Now.Year;

            var path = Path.Combine(AziendePath, piva, "Backup", anno.ToString());


            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
                grantAccess(path);
            }

            return path;
        }
        #endregion

        #region p7m & xml

        /// <summary>
        /// Writes the content signed inside a .p7m file to cartellaDestinazione, under the input
        /// name minus its last extension, and returns that path. The input must exist and end in
        /// .p7m, or an exception is thrown before anything is read.
        /// </summary>
        public static string EstraiP7M(string pathFatturaP7M, string cartellaDestinazione)
        {
            if (!File.Exists(pathFatturaP7M))
                throw new Exception("Si è verificato un errore durante l'estrazione del file p7m. Impossibile trovare il file specificato: " + pathFatturaP7M);

            // The comparison lowercases the extension, so "FATTURA.P7M" is accepted as well.
            if (Path.GetExtension(pathFatturaP7M).ToLower() != ".p7m")
                throw new Exception("Si è verificato un errore durante l'estrazione del file p7m. Estensione del file non valida: " + pathFatturaP7M);

            // The destination folder is created if missing but, unlike the folders above, gets no
            // extra access rule.
            if (!Directory.Exists(cartellaDestinazione))
                Directory.CreateDirectory(cartellaDestinazione);

            try
            {
                var nomeDocumento = nomeFileEstratto(pathFatturaP7M);
                var percorsoDocumento = Path.Combine(cartellaDestinazione, nomeDocumento);
                // The whole file is read into memory and parsed as CMS SignedData; a file that is
                // not valid CMS makes the constructor throw, and the catch below rewraps it.
                CmsSignedData cms = new CmsSignedData(File.ReadAllBytes(pathFatturaP7M));
                // SignedContent is null when the envelope carries no embedded content, as with a
                // detached signature, and that case is reported as "Contenuto non trovato".
                if (cms.SignedContent != null)
                {
                    // File.Create overwrites any earlier extraction with the same name; the stream
                    // is closed even if Write throws.
                    using (var output = File.Create(percorsoDocumento))
                        cms.SignedContent.Write(output);
                    return percorsoDocumento;
                }
                else
                {
                    throw new Exception("Contenuto non trovato");
                }

            }
            catch (Exception ex)
            {
                // Walks to the innermost exception and rethrows only its message as a plain
                // Exception, so callers lose the original type and stack. The "Contenuto non
                // trovato" exception thrown above also lands here and comes out with the same
                // message.
                for (; ex.InnerException != null; ex = ex.InnerException) ;
                throw new Exception(ex.Message);
            }
        }


        /// <summary>
        /// Reads the FormatoTrasmissione code of an invoice and maps it to one of the
        /// FatturaElettronica.Defaults.FormatoTrasmissione values. An unknown code, a missing tag
        /// and load errors all end as an Exception.
        /// </summary>
        public static string FormatoTrasmissione(string pathFileFattura)
        {
            if (!File.Exists(pathFileFattura))
                throw new Exception("Errore durante la lettura del Formato trasmissione. Impossibile trovare il file: " + pathFileFattura);

            try
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(pathFileFattura);

                // The *: step matches the root element in any namespace, while the unprefixed
                // child steps match only elements in no namespace. The ordinary root is tried
                // first, and the simplified one only when nothing is found.
                var tagFormatoTrasmissione = doc.XPath2SelectSingleNode("/*:FatturaElettronica/FatturaElettronicaHeader/DatiTrasmissione/FormatoTrasmissione");
                if (tagFormatoTrasmissione == null)
                    tagFormatoTrasmissione = doc.XPath2SelectSingleNode("/*:FatturaElettronicaSemplificata/FatturaElettronicaHeader/DatiTrasmissione/FormatoTrasmissione");

                // An empty tag has no FirstChild, so it falls through to the "tag not found"
                // error. The text is taken exactly as found, without trimming.
                if (tagFormatoTrasmissione != null && tagFormatoTrasmissione.FirstChild != null)
                {
                    string value = tagFormatoTrasmissione.FirstChild.Value;
                    // Matching is exact and case-sensitive: "FPR12" maps to Privati, but "fpr12"
                    // or a value with surrounding spaces hits the unrecognised-format error.
                    if (value == "FPR12")
                        return FatturaElettronica.Defaults.FormatoTrasmissione.Privati;
                    else if (value == "FPA12")
                        return FatturaElettronica.Defaults.FormatoTrasmissione.PubblicaAmministrazione;
                    else if (value == "FSM10") //Semplificata Privati
                        return FatturaElettronica.Defaults.FormatoTrasmissione.Semplificata;
                    else
                        throw new Exception("Errore durante la lettura del Formato trasmissione. Impossibile riconoscere il FormatoTrasmissione per il file specificato: " + pathFileFattura);

                }

                throw new Exception("Errore durante la lettura del Formato trasmissione. Impossibile trovare il tag FormatoTrasmissione per il file " + pathFileFattura);
            }
            catch (Exception ex)
            {
                for (; ex.InnerException != null; ex = ex.InnerException) ;
                // Errors thrown inside the try are rewrapped here too, so their text ends up
                // prefixed twice, e.g. "Errore durante la lettura del Formato trasmissione: Errore
                // durante la lettura del Formato trasmissione. Impossibile trovare il tag ... .
                // File: <path>".
                throw new Exception("Errore durante la lettura del Formato trasmissione: " + ex.Message + ". File: " + pathFileFattura);
            }

        }

        /// <summary>
        /// Reads DatiGeneraliDocumento/Data from an ordinary or simplified invoice, trying the
        /// ordinary root first, and returns it as a DateTime with no time part. Failures are
        /// rewrapped the same way as in FormatoTrasmissione.
        /// </summary>
        public static DateTime DataDocumento(string pathFileFattura)
        {
            if (!File.Exists(pathFileFattura))
                throw new Exception("Errore durante la lettura della data documento. Impossibile trovare il file: " + pathFileFattura);

            try
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(pathFileFattura);

                var tagData = doc.XPath2SelectSingleNode("/*:FatturaElettronica/FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/Data");
                if (tagData == null)
                    tagData = doc.XPath2SelectSingleNode("/*:FatturaElettronicaSemplificata/FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/Data");

                if (tagData != null && tagData.FirstChild != null)
                {
                    string value = tagData.FirstChild.Value;

                    if (!string.IsNullOrEmpty(value))
                    {
                        // The value is cut at fixed positions: characters 0-3 are the year, 5-6
                        // the month and 8-9 the day, and the separators are never checked. A
                        // string shorter than ten characters makes Substring throw, and an
                        // impossible day makes the DateTime constructor throw; the catch rewraps
                        // both.
                        int anno = int.Parse(value.Substring(0, 4));
                        int mese = int.Parse(value.Substring(5, 2));
                        int giorno = int.Parse(value.Substring(8, 2));

                        return new DateTime(anno, mese, giorno);
                    }
                    else
                        throw new Exception("Errore durante la lettura della data documento. Formato data errato per il file " + pathFileFattura);

                }

                throw new Exception("Errore durante la lettura della data documento. Impossibile trovare il tag Data per il file " + pathFileFattura);
            }
            catch (Exception ex)
            {
                for (; ex.InnerException != null; ex = ex.InnerException) ;
                throw new Exception("Errore durante la lettura della data documento: " + ex.Message + ". File: " + pathFileFattura);
            }

        }

        /// <summary>
        /// Rewrites an invoice XML in place. datiDDTParser runs first, so the DDT annotations are
        /// built from the pruned line references. Unlike the readers, this method lets errors from
        /// loading, parsing or writing propagate unwrapped, and the file is then left as it was.
        /// </summary>
        public static void ASWParseFattXmlFile(string filePath)
        {
            //Carica il documento xml
            XmlDocument doc = new XmlDocument();
            doc.Load(filePath);

            //gestione nuovo compilato
            datiDDTParser(doc);

            // SelectSingleNode with a bare name looks only at the document's own child nodes, that
            // is its root element; the annotations are added only when no OpzPreLineaDatiDDT node
            // is found there.
            var optionalFields = doc.SelectSingleNode("OpzPreLineaDatiDDT");
            if (optionalFields == null)
            {
                // DatiDDT is selected again after pruning and handed to the parser, which looks up
                // the DettaglioLinee itself.
                var ordineList = doc.XPath2SelectNodes("/*:FatturaElettronica/FatturaElettronicaBody/DatiGenerali/DatiDDT");
                aswDatiDDTParser(doc, ordineList);
                // Each annotation is appended at the end of its detail line. Within one line, the
                // DDT annotation therefore comes first, followed by the order, contract and
                // linked-invoice ones in this loop's order.
                foreach (var tag in new[] { "DatiOrdineAcquisto", "DatiContratto", "DatiFattureCollegate" })
                    aswDatiGeneraliParser(tag, doc, doc.XPath2SelectNodes("/*:FatturaElettronica/FatturaElettronicaBody/DatiGenerali/" + tag));
            }

            //salva il documento xml
            string outputFileName = filePath;
            // XmlWriter.Create replaces the file at filePath; doc.Load has already read the whole
            // source, so nothing depends on the old file contents at this point.
            var settings = new XmlWriterSettings();
            settings.Indent = true;
            using (var writer = XmlWriter.Create(outputFileName, settings))
            {
                doc.WriteTo(writer);
            }
        }

        /// <summary>
        /// Prunes the RiferimentoNumeroLinea children of each DatiDDT, keeping at most one numeric
        /// reference, and only one that points at an existing NumeroLinea. References whose text is
        /// not an integer are left in place.
        /// </summary>
        private static void datiDDTParser(XmlDocument doc)
        {
            var ddtList = doc.XPath2SelectNodes("/*:FatturaElettronica/FatturaElettronicaBody/DatiGenerali/DatiDDT");
            //0. rimuove i tag ripetuti per collegare più linee
            var lineaList = doc.XPath2SelectNodes("/*:FatturaElettronica/FatturaElettronicaBody/DatiBeniServizi/DettaglioLinee");
            // Collects the line numbers found in DettaglioLinee; a NumeroLinea that is not an
            // integer, or that equals -1, is not added.
            List<int> numeriLinea = new List<int>();
            for (int i = 0; i < lineaList.Count; i++)
            {
                var tagNumeroLinea = lineaList.Item(i).XPath2SelectSingleNode("NumeroLinea");
                int intValue = -1;
                var res = int.TryParse(tagNumeroLinea.FirstChild.Value, out intValue);
                if (res && intValue != -1)
                {
                    numeriLinea.Add(intValue);
                }
            }
            for (int i = 0; i < ddtList.Count; i++)
            {
                int counter = 0;
                var riferimentoNumeroLineaList = ddtList.Item(i).XPath2SelectNodes("RiferimentoNumeroLinea");
                for (int j = 0; j < riferimentoNumeroLineaList.Count; j++)
                {
                    var riferimentoNumeroLinea = riferimentoNumeroLineaList.Item(j);
                    int intValue = -1;
                    var res = int.TryParse(riferimentoNumeroLinea.FirstChild.Value, out intValue);
                    if (res)
                    {
                        if (numeriLinea.Contains(intValue))
                        {
                            if (counter > 0) 
                            {
                                ddtList.Item(i).RemoveChild(riferimentoNumeroLinea);
                            }
                            counter++;
                        }
                        else
                        {
                            ddtList.Item(i).RemoveChild(riferimentoNumeroLinea);
                        }
                    }
                }

            }
        }

        /// <summary>
        /// For each DatiDDT that has a NumeroDDT or a DataDDT, builds a text such as "DDT 45 del
        /// dd/mm/yyyy" and appends it to a detail line as OpzPreLineaDatiDDT/textDescrizione.
        /// Nothing happens when the invoice has no DettaglioLinee.
        /// </summary>
        private static void aswDatiDDTParser(XmlDocument doc, XmlNodeList nodes)
        {
            //1. cerco le linee documento 
            var dettagliLinea = doc.XPath2SelectNodes("/*:FatturaElettronica/FatturaElettronicaBody/DatiBeniServizi/DettaglioLinee");

            //2. se ho dettlalinee, interpreto il tag daAWS di dettaglio
            if (dettagliLinea.Count > 0)
            {
                for (int i = 0; i < nodes.Count; i++)
                {
                    var messaggio = string.Empty;
                    List<int> linee = new List<int>();
                    var riferimentoNumeroLineaNodes = nodes.Item(i).XPath2SelectNodes("RiferimentoNumeroLinea");
                    var numeroDDTNode = nodes.Item(i).XPath2SelectSingleNode("NumeroDDT");
                    var dataDDTNode = nodes.Item(i).XPath2SelectSingleNode("DataDDT");


                    // Collects the integer references, skipping empty or non-numeric ones;
                    // duplicates are kept and do not change the lookup below.
                    for (int j = 0; j < riferimentoNumeroLineaNodes.Count; j++)
                    {
                        var riferimentoNumeroLinea = riferimentoNumeroLineaNodes.Item(j);
                        if (riferimentoNumeroLinea != null && riferimentoNumeroLinea.FirstChild != null && !string.IsNullOrEmpty(riferimentoNumeroLinea.FirstChild.Value))
                        {
                            var strValue = riferimentoNumeroLinea.FirstChild.Value;
                            int intValue = -1;
                            var res = int.TryParse(strValue, out intValue);
                            if (res)
                                linee.Add(intValue);
                        }
                    }

                    if (numeroDDTNode != null && numeroDDTNode.FirstChild != null && !string.IsNullOrEmpty(numeroDDTNode.FirstChild.Value))
                    {
                        var strValue = numeroDDTNode.FirstChild.Value;
                        messaggio += string.Format("DDT {0}", strValue);
                    }
                    if (dataDDTNode != null && dataDDTNode.FirstChild != null && !string.IsNullOrEmpty(dataDDTNode.FirstChild.Value))
                    {
                        var strValue = dataDDTNode.FirstChild.Value;
                        // The date text is cut at fixed yyyy-MM-dd positions and rebuilt as
                        // day/month/year; the substrings already have the padded lengths, so
                        // PadLeft changes nothing. A value shorter than ten characters makes
                        // Substring throw, and the exception leaves ASWParseFattXmlFile before the
                        // file is saved.
                        var _anno = strValue.Substring(0, 4);
                        var _mese = strValue.Substring(5, 2);
                        var _giorno = strValue.Substring(8, 2);
                        messaggio += string.Format(" del {0}/{1}/{2}", _giorno.PadLeft(2, '0'), _mese.PadLeft(2, '0'), _anno.PadLeft(4, '0'));
                    }

                    // A DDT with neither a number nor a date yields an empty text, and no element
                    // is created for it.
                    if (!string.IsNullOrEmpty(messaggio))
                    {
                        //esiste il tag 
                        XmlElement innerNode = doc.CreateElement("OpzPreLineaDatiDDT");
                        XmlElement innerNode2 = doc.CreateElement("textDescrizione");
                        innerNode2.InnerText = messaggio;
                        innerNode.AppendChild(innerNode2);

                        //ho dei riferimenti specifici
                        if (linee.Count > 0)
                        {
                            // Only the first detail line whose NumeroLinea is among the references
                            // gets the element, because uscita stops the scan. When no line
                            // matches, the element is created but never attached.
                            int j = 0;
                            bool uscita = false;
                            while (j < dettagliLinea.Count && uscita == false)
                            {
                                var numeroLinea = dettagliLinea.Item(j).SelectSingleNode("NumeroLinea");
                                if (numeroLinea != null && numeroLinea.FirstChild != null && !string.IsNullOrEmpty(numeroLinea.FirstChild.Value))
                                {
                                    var strValue = numeroLinea.FirstChild.Value;
                                    int intValue = -1;
                                    var res = int.TryParse(strValue, out intValue);
                                    if (res && linee.Contains(intValue))
                                    {
                                        dettagliLinea.Item(j).AppendChild(innerNode);
                                        uscita = true;
                                    }
                                }
                                j++;
                            }
                        }
                        else  //non ho riferimenti specifici
                        {
                            //investo la prima linea
                            dettagliLinea.Item(0).AppendChild(innerNode);
                        }

                    }
                } //end for
            }
        }

        /// <summary>
        /// Builds one annotation per node of the given DatiGenerali tag, e.g.
        /// OpzPreLineaDatiContratto/textDescrizione. It appends the annotation to the referenced
        /// detail line or, when there is no usable reference, to the first line. Nothing happens
        /// when there are no DettaglioLinee.
        /// </summary>
        private static void aswDatiGeneraliParser(string tag, XmlDocument doc, XmlNodeList nodes)
        {
            //1. cerco le linee documento 
            var dettagliLinea = doc.XPath2SelectNodes("/*:FatturaElettronica/FatturaElettronicaBody/DatiBeniServizi/DettaglioLinee");

            //2. se ho dettlalinee, interpreto il tag daAWS di dettaglio
            if (dettagliLinea.Count > 0)
            {
                for (int i = 0; i < nodes.Count; i++)
                {
                    var messaggio = string.Empty;
                    int numeroLineaRiferimento = -1;
                    // Only the first RiferimentoNumeroLinea of each node is used, unlike
                    // aswDatiDDTParser, which reads them all.
                    var riferimentoNumeroLineaNode = nodes.Item(i).XPath2SelectSingleNode("RiferimentoNumeroLinea");
                    var idDocumentoNode = nodes.Item(i).XPath2SelectSingleNode("IdDocumento");
                    var dataNode = nodes.Item(i).XPath2SelectSingleNode("Data");
                    var numItemNode = nodes.Item(i).XPath2SelectSingleNode("NumItem");
                    var codiceCommessaNode = nodes.Item(i).XPath2SelectSingleNode("CodiceCommessaConvenzione");
                    var codiceCUPNode = nodes.Item(i).XPath2SelectSingleNode("CodiceCUP");
                    var codiceCIGNnode = nodes.Item(i).XPath2SelectSingleNode("CodiceCIG");

                    if (riferimentoNumeroLineaNode != null && riferimentoNumeroLineaNode.FirstChild != null && !string.IsNullOrEmpty(riferimentoNumeroLineaNode.FirstChild.Value))
                    {
                        var strValue = riferimentoNumeroLineaNode.FirstChild.Value;
                        // A reference that is not a number counts as no specific line (-1).
                        if (!int.TryParse(strValue, out numeroLineaRiferimento))
                            numeroLineaRiferimento = -1;
                    }

                    if (idDocumentoNode != null && idDocumentoNode.FirstChild != null && !string.IsNullOrEmpty(idDocumentoNode.FirstChild.Value))
                    {
                        var strValue = idDocumentoNode.FirstChild.Value;
                        // The parts are joined in a fixed order: IdDocumento "45", NumItem "3" and
                        // CodiceCIG "Z1" give "Rif.Doc. 45 riga 3 CIG: Z1". When IdDocumento is
                        // missing, the text starts with the leading space of the next part. Data
                        // is cut and reordered as in aswDatiDDTParser and needs at least ten
                        // characters.
                        messaggio += string.Format("Rif.Doc. {0}", strValue);
                    }
                    if (dataNode != null && dataNode.FirstChild != null && !string.IsNullOrEmpty(dataNode.FirstChild.Value))
                    {
                        var strValue = dataNode.FirstChild.Value;
                        var _anno = strValue.Substring(0, 4);
                        var _mese = strValue.Substring(5, 2);
                        var _giorno = strValue.Substring(8, 2);
                        messaggio += string.Format(" del {0}/{1}/{2}", _giorno.PadLeft(2, '0'), _mese.PadLeft(2, '0'), _anno.PadLeft(4, '0'));
                    }
                    if (numItemNode != null && numItemNode.FirstChild != null && !string.IsNullOrEmpty(numItemNode.FirstChild.Value))
                    {
                        var strValue = numItemNode.FirstChild.Value;
                        messaggio += string.Format(" riga {0}", strValue);
                    }
                    if (codiceCommessaNode != null && codiceCommessaNode.FirstChild != null && !string.IsNullOrEmpty(codiceCommessaNode.FirstChild.Value))
                    {
                        var strValue = codiceCommessaNode.FirstChild.Value;
                        messaggio += string.Format(" CCC: {0}", strValue);
                    }
                    if (codiceCUPNode != null && codiceCUPNode.FirstChild != null && !string.IsNullOrEmpty(codiceCUPNode.FirstChild.Value))
                    {
                        var strValue = codiceCUPNode.FirstChild.Value;
                        messaggio += string.Format(" CUP: {0}", strValue);
                    }
                    if (codiceCIGNnode != null && codiceCIGNnode.FirstChild != null && !string.IsNullOrEmpty(codiceCIGNnode.FirstChild.Value))
                    {
                        var strValue = codiceCIGNnode.FirstChild.Value;
                        messaggio += string.Format(" CIG: {0}", strValue);
                    }

                    //attribuisco al messaggio la sua costante
                    if (!string.IsNullOrEmpty(messaggio))
                    {
                        // Prefixes the text with a code for its source tag, e.g. "CO*: Rif.Doc.
                        // 45"; a tag not listed here leaves the text unprefixed.
                        switch (tag)
                        {
                            case "DatiOrdineAcquisto":
                                messaggio = string.Format("{0}: {1}", "OA*", messaggio);
                                break;
                            case "DatiContratto":
                                messaggio = string.Format("{0}: {1}", "CO*", messaggio);
                                break;
                            case "DatiFattureCollegate":
                                messaggio = string.Format("{0}: {1}", "FC*", messaggio);
                                break;
                        }

                        //esiste il tag 
                        XmlElement innerNode = doc.CreateElement("OpzPreLinea" + tag);
                        XmlElement innerNode2 = doc.CreateElement("textDescrizione");
                        innerNode2.InnerText = messaggio;
                        innerNode.AppendChild(innerNode2);

                        //ho dei riferimenti specifici
                        if (numeroLineaRiferimento != -1)
                        {
                            // Every detail line whose NumeroLinea equals the reference is visited;
                            // a reference that matches no line leaves the element unattached.
                            for (int j = 0; j < dettagliLinea.Count; j++)
                            {
                                var numeroLinea = dettagliLinea.Item(j).SelectSingleNode("NumeroLinea");
                                if (numeroLinea != null && numeroLinea.FirstChild != null && !string.IsNullOrEmpty(numeroLinea.FirstChild.Value))
                                {
                                    var strValue = numeroLinea.FirstChild.Value;
                                    int intValue = -1;
                                    var res = int.TryParse(strValue, out intValue);
                                    if (res && intValue == numeroLineaRiferimento)
                                    {
                                        // innerNode is a single node, so each AppendChild moves
                                        // it: when NumeroLinea values repeat, the element ends up
                                        // under the last matching line.
                                        dettagliLinea.Item(j).AppendChild(innerNode);
                                    }
                                }

                            }
                        }
                        else  //non ho riferimenti specifici
                        {
                            //investo la prima linea
                            dettagliLinea.Item(0).AppendChild(innerNode);
                        }

                    }
                } //end for
            }
        }

        /// <summary>
        /// Returns the seller's IdCodice text as found, with no trimming or format check. A missing
        /// or empty tag and load errors end as an Exception, rewrapped like the other readers.
        /// </summary>
        public static string PartitaIvaCedentePrestatore(string pathFileFattura)
        {
            if (!File.Exists(pathFileFattura))
                throw new Exception("Errore durante la lettura della partita iva del cedente prestatore. Impossibile trovare il file: " + pathFileFattura);

            try
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(pathFileFattura);

                // The simplified invoice has its own root and no DatiAnagrafici level, so it is
                // tried when the standard path gives no match.
                var tagPIva = doc.XPath2SelectSingleNode("/*:FatturaElettronica/FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/IdFiscaleIVA/IdCodice");
                if (tagPIva == null)
                    tagPIva = doc.XPath2SelectSingleNode("/*:FatturaElettronicaSemplificata/FatturaElettronicaHeader/CedentePrestatore/IdFiscaleIVA/IdCodice");

                if (tagPIva != null && tagPIva.FirstChild != null)
                {
                    string value = tagPIva.FirstChild.Value;

                    if (!string.IsNullOrEmpty(value))
                    {
                        return value;
                    }
                    else
                        throw new Exception("Errore durante la lettura della partita iva del cedente prestatore. Partita iva vuota per il file " + pathFileFattura);

                }

                throw new Exception("Errore durante la lettura della partita iva del cedente prestatore. Impossibile trovare il tag IdCodice per il file " + pathFileFattura);
            }
            catch (Exception ex)
            {
                for (; ex.InnerException != null; ex = ex.InnerException) ;
                throw new Exception("Errore durante la lettura della partita iva del cedente prestatore: " + ex.Message + ". File: " + pathFileFattura);
            }

        }

        /// <summary>
        /// Maps a TipoDocumento code to its Italian label, and the order of the cases has no
        /// effect. An unknown code, or null, returns an empty string rather than throwing.
        /// </summary>
        public static string DescrizioneTipoDocumento(string codiceTipoDocumento)
        {
            var descrizione = string.Empty;

            switch (codiceTipoDocumento)
            {
                case "TD01":
                    descrizione = "Fattura"; break;
                case "TD02":
                    descrizione = "Acconto/Anticipo su Fattura"; break;
                case "TD03":
                    descrizione = "Acconto/Anticipo su Parcella"; break;
                case "TD04":
                    descrizione = "Nota di credito"; break;
                case "TD05":
                    descrizione = "Nota di debito"; break;
                case "TD06":
                    descrizione = "Parcella"; break;
                case "TD20":
                    descrizione = "Autofattura"; break;
                case "TD07":
                    descrizione = "Fattura Semplificata"; break;
                case "TD08":
                    descrizione = "Nota di Credito Semplificata"; break;
                case "TD09":
                    descrizione = "Nota di Debito Semplificata"; break;
            }

            return descrizione;
        }

        /// <summary>
        /// Converte un numero documento, potenzialmente alfanumerico, in un intero 
        /// </summary>
        /// <param name="numdoc"></param>
        /// <returns></returns>
        public static int NumdocToInt(string numdoc)
        {
            // Keeps only digits, so "FT-12/A" becomes 12. If there are no digits, or the number is
            // too big for an int, the result is int.MaxValue.
            var tmp = new string((numdoc.Where(c => Char.IsDigit(c))).ToArray());
            int numero = int.MaxValue;
            if (!int.TryParse(tmp, out numero))
                numero = int.MaxValue;
            return numero;
        }

        /// <summary>
        /// Drops the extension from the file name, so "IT01234_X.xml.p7m" becomes "IT01234_X.xml".
        /// Replace removes every occurrence of the extension text, so a ".p7m" elsewhere in the
        /// name is removed too.
        /// </summary>
        private static string nomeFileEstratto(string pathFatturaP7M)
        {
            var extension = Path.GetExtension(pathFatturaP7M);
            return Path.GetFileName(pathFatturaP7M).Replace(extension, "");
        }

        /// <summary>
        /// Called only right after a folder is created, so an existing folder keeps whatever
        /// permissions it already has. Folder ACLs exist only on Windows; elsewhere the folder
        /// keeps the permissions it was made with.
        /// </summary>
        private static void grantAccess(string fullPath)
        {
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                return;
            DirectoryInfo dInfo = new DirectoryInfo(fullPath);
            DirectorySecurity dSecurity = dInfo.GetAccessControl();
            // With PropagationFlags.InheritOnly, the Modify rule applies only to the files and
            // subfolders inside the folder, not to the folder itself. ObjectInherit and
            // ContainerInherit carry it to both kinds of children.
            dSecurity.AddAccessRule(new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, null)
            , FileSystemRights.Modify, InheritanceFlags.ObjectInherit | InheritanceFlags.ContainerInherit, PropagationFlags.InheritOnly, AccessControlType.Allow));
            dInfo.SetAccessControl(dSecurity);
        }


        #endregion
    }
}
