/*
 * Wraps either an ordinary or a simplified invoice from the FatturaElettronica library behind one
 * type. Each constructor keeps the library object, records which format it holds, and builds the
 * Header and Body wrappers from it once. FatturaDaFile picks the library type from the file's
 * transmission format and reads the XML into it. Validate sends the kept object to the validator
 * that matches the recorded format.
 */
using FatturaElettronica;
using FatturaElettronica.Defaults;
using FatturaElettronica.Ordinaria;
using FatturaElettronica.Semplificata;
using FatturaElettronica.Validators;
using FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFatturaBody;
using FatturaElettronicaLogic.Models.JalnorixFattura.JalnorixFatturaHeader;
using FatturaElettronicaLogic.Models.JalnorixFattura.Validator;
using FatturaElettronicaCommon;
using FluentValidation.Results;
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace FatturaElettronicaLogic.Models.JalnorixFattura
{
    public class JalnorixFattura
    {
        /// <summary>
        /// Exactly one of these two is set, matching _jalnorixFormatoFattura; the other stays null.
        /// </summary>
        private FatturaOrdinaria _fatturaOrdinaria;
        private FatturaSemplificata _fatturaSemplificata;

        private JalnorixFormatoFattura _jalnorixFormatoFattura;

        public JalnorixFattura(FatturaOrdinaria fattura)
        {
            _fatturaOrdinaria = fattura;
            _jalnorixFormatoFattura = JalnorixFormatoFattura.ordinaria;
            // Body wrappers keep the library's order, so Body[i] describes
            // FatturaElettronicaBody[i].
            Header = new JalnorixFatturaHeader.JalnorixFatturaHeader(fattura.FatturaElettronicaHeader);
            Body = new List<JalnorixFatturaBody.JalnorixFatturaBody>();
            foreach (var b in fattura.FatturaElettronicaBody)
            {
                Body.Add(new JalnorixFatturaBody.JalnorixFatturaBody(b));
            }
        }

        public JalnorixFattura(FatturaSemplificata fattura)
        {
            _fatturaSemplificata = fattura;
            _jalnorixFormatoFattura = JalnorixFormatoFattura.semplificata;
            Header = new JalnorixFatturaHeader.JalnorixFatturaHeader(fattura.FatturaElettronicaHeader);
            Body = new List<JalnorixFatturaBody.JalnorixFatturaBody>();
            foreach (var b in fattura.FatturaElettronicaBody)
            {
                Body.Add(new JalnorixFatturaBody.JalnorixFatturaBody(b));
            }
        }

        public JalnorixFormatoFattura JalnorixFormatoFattura
        {
            get
            {
                return _jalnorixFormatoFattura;
            }
        }

        /// <summary>
        /// Returns null when the file does not exist or when its format is none of FPA, FPR and
        /// FSM.
        /// </summary>
        public static JalnorixFattura FatturaDaFile(string filepath)
        {
            if (!File.Exists(filepath))
            {
                return null;
            }

            JalnorixFattura jalnorixFatt = null;

            // Only the first three characters are compared, upper-cased: a format value such as
            // "fpr12" becomes "FPR". The value must have at least three characters.
            string formatoTrasmissione = FatturaGlobal.FormatoTrasmissione(filepath).ToUpper().Substring(0, 3);

            // Whitespace and comments are skipped while the library reads the XML.
            XmlReaderSettings settings = new XmlReaderSettings();
            settings.IgnoreWhitespace = true;
            settings.IgnoreComments = true;

            switch (formatoTrasmissione)
            {
                case "FPA":
                    // FPA and FPR both produce an ordinary invoice. They differ only in the
                    // library instance used to create it: public administration for FPA, private
                    // parties for FPR.
                    FatturaOrdinaria fatt = FatturaOrdinaria.CreateInstance(Instance.PubblicaAmministrazione);
                    using (var r = XmlReader.Create(filepath, settings))
                    {
                        fatt.ReadXml(r);
                    }
                    jalnorixFatt = new JalnorixFattura(fatt);
                    break;

                case "FPR":
                    FatturaOrdinaria fattpr = FatturaOrdinaria.CreateInstance(Instance.Privati);
                    using (var r = XmlReader.Create(filepath, settings))
                    {
                        fattpr.ReadXml(r);
                    }
                    jalnorixFatt = new JalnorixFattura(fattpr);
                    break;

                case "FSM":
                    // FSM produces a simplified invoice, which later goes through the simplified
                    // validator.
                    FatturaSemplificata fattsm = FatturaSemplificata.CreateInstance(Instance.Semplificata);
                    using (var r = XmlReader.Create(filepath, settings))
                    {
                        fattsm.ReadXml(r);
                    }
                    jalnorixFatt = new JalnorixFattura(fattsm);
                    break;
            }

            return jalnorixFatt;
        }

        public JalnorixFatturaHeader.JalnorixFatturaHeader Header
        { get; }

        public List<JalnorixFatturaBody.JalnorixFatturaBody> Body
        { get; }

        public FatturaOrdinaria GetFatturaOrdinaria()
        {
            return _fatturaOrdinaria;
        }

        public FatturaSemplificata GetFatturaSemplificata()
        {
            return _fatturaSemplificata;
        }

        /// <summary>
        /// Each constructor sets the format, so exactly one branch runs. Ordinary invoices use the
        /// library's validator, and simplified ones use JalnorixFatturaSemplificataValidator.
        /// </summary>
        public ValidationResult Validate()
        {
            ValidationResult risValidaz = null;

            switch (_jalnorixFormatoFattura)
            {
                case JalnorixFormatoFattura.ordinaria:
                    var validatorOrd = new FatturaOrdinariaValidator();
                    risValidaz = validatorOrd.Validate(_fatturaOrdinaria);
                    break;

                case JalnorixFormatoFattura.semplificata:
                    var validatorSmp = new JalnorixFatturaSemplificataValidator();
                    risValidaz = validatorSmp.Validate(_fatturaSemplificata);
                    break;
            }

            return risValidaz;
        }
    }
}
