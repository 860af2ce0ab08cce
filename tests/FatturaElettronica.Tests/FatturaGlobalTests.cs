/*
 * Tests the static helpers of FatturaGlobal against copies of the sample invoices made by Dati.
 * Most tests copy a sample, sometimes edit its XML text with a string Replace to remove a tag or
 * plant a bad value, then call one helper. Each then checks the returned value or the exception
 * message. The p7m test builds its own signed file with BouncyCastle in firma, so it needs no
 * signed sample on disk.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using FatturaElettronicaCommon;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Xunit;

namespace FatturaElettronica.Tests
{
    public class FatturaGlobalTests
    {
        [Fact]
        public void PathFattureCreaLeCartelleSottoLaCartellaDati()
        {
            // A random "T" plus ten hex digits serves as the VAT number, so the created folders
            // are new. The finally block deletes that number's folder under AziendePath together
            // with everything in it.
            var piva = "T" + Guid.NewGuid().ToString("N").Substring(0, 10);
            var ricevute = FatturaGlobal.FattureRicevutePath(piva, 2024);
            try
            {
                Assert.True(Directory.Exists(ricevute));
                Assert.StartsWith(FatturaGlobal.AziendePath, ricevute);
                Assert.Contains("2024", ricevute);
                Assert.True(Directory.Exists(FatturaGlobal.DatabasePath));
                Assert.True(Directory.Exists(FatturaGlobal.TempPath));
            }
            finally
            {
                Directory.Delete(Path.Combine(FatturaGlobal.AziendePath, piva), true);
            }
        }

        [Fact]
        public void EstraiP7MRestituisceIlDocumentoFirmato()
        {
            var fpr = Dati.Copia(Dati.Fpr);
            var xml = Encoding.UTF8.GetBytes(File.ReadAllText(fpr));
            // The signed copy gets its own name ending in ".xml.p7m". Extraction is expected to
            // drop only ".p7m", giving IT01234567890_FPR02.xml in destinazione, and to write
            // exactly the signed bytes.
            var p7m = Path.Combine(Path.GetDirectoryName(fpr), "IT01234567890_FPR02.xml.p7m");
            File.WriteAllBytes(p7m, firma(xml));
            var destinazione = Path.Combine(Path.GetDirectoryName(p7m), "estratti");

            var estratto = FatturaGlobal.EstraiP7M(p7m, destinazione);

            Assert.Equal(Path.Combine(destinazione, "IT01234567890_FPR02.xml"), estratto);
            Assert.Equal(xml, File.ReadAllBytes(estratto));
            Assert.Equal("FPR12", FatturaGlobal.FormatoTrasmissione(estratto));

            // A plain XML file is not CMS data, so extraction from it must throw.
            var nonFirmato = Dati.Copia(Dati.Fpa);
            Assert.ThrowsAny<Exception>(() => FatturaGlobal.EstraiP7M(nonFirmato, destinazione));
        }

        /// <summary>
        /// Wraps the content in CMS SignedData, signed with a throwaway 1024-bit RSA key and a
        /// self-signed certificate. The certificate has the same name as issuer and subject and is
        /// valid from a day before now to a day after. Passing true to Generate encapsulates the
        /// content inside the signature, which is what lets EstraiP7M get the document back.
        /// </summary>
        static byte[] firma(byte[] contenuto)
        {
            var generatore = new RsaKeyPairGenerator();
            generatore.Init(new KeyGenerationParameters(new SecureRandom(), 1024));
            AsymmetricCipherKeyPair chiavi = generatore.GenerateKeyPair();
            var certificato = new X509V3CertificateGenerator();
            var nome = new X509Name("CN=Cedente di prova");
            certificato.SetSerialNumber(BigInteger.One);
            certificato.SetIssuerDN(nome);
            certificato.SetSubjectDN(nome);
            certificato.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            certificato.SetNotAfter(DateTime.UtcNow.AddDays(1));
            certificato.SetPublicKey(chiavi.Public);
            var cert = certificato.Generate(new Asn1SignatureFactory("SHA256WithRSA", chiavi.Private));
            var cms = new CmsSignedDataGenerator();
            cms.AddSigner(chiavi.Private, cert, CmsSignedGenerator.DigestSha256);
            return cms.Generate(new CmsProcessableByteArray(contenuto), true).GetEncoded();
        }

        [Theory]
        [InlineData(Dati.Fpa, "FPA12")]
        [InlineData(Dati.Fpr, "FPR12")]
        [InlineData(Dati.Fsm, "FSM10")]
        public void FormatoTrasmissioneLettoDalFile(string file, string atteso)
        {
            Assert.Equal(atteso, FatturaGlobal.FormatoTrasmissione(Dati.Copia(file)));
        }

        [Fact]
        public void FormatoTrasmissioneSconosciutoOFileMancante()
        {
            var path = Dati.Copia(Dati.Fpr);
            // Replacing the format value with XYZ99 leaves well-formed XML with an unknown format,
            // which must raise the recognisable message; a path that does not exist must throw as
            // well.
            File.WriteAllText(path, File.ReadAllText(path).Replace("<FormatoTrasmissione>FPR12", "<FormatoTrasmissione>XYZ99"));
            var ex = Assert.ThrowsAny<Exception>(() => FatturaGlobal.FormatoTrasmissione(path));
            Assert.Contains("Impossibile riconoscere il FormatoTrasmissione", ex.Message);
            Assert.ThrowsAny<Exception>(() => FatturaGlobal.FormatoTrasmissione(path + ".mancante"));
        }

        [Fact]
        public void DataDocumentoEPartitaIvaPerOrdinariaESemplificata()
        {
            Assert.Equal(new DateTime(2024, 3, 15), FatturaGlobal.DataDocumento(Dati.Copia(Dati.Fpr)));
            Assert.Equal(new DateTime(2024, 5, 2), FatturaGlobal.DataDocumento(Dati.Copia(Dati.Fsm)));
            Assert.Equal("01234567890", FatturaGlobal.PartitaIvaCedentePrestatore(Dati.Copia(Dati.Fpr)));
            Assert.Equal("09876543210", FatturaGlobal.PartitaIvaCedentePrestatore(Dati.Copia(Dati.Fsm)));

            var senzaData = Dati.Copia(Dati.Fpr);
            // Without the document's Data tag, DataDocumento must fail with a message that names
            // that tag.
            File.WriteAllText(senzaData, File.ReadAllText(senzaData).Replace("<Data>2024-03-15</Data>", ""));
            var ex = Assert.ThrowsAny<Exception>(() => FatturaGlobal.DataDocumento(senzaData));
            Assert.Contains("Impossibile trovare il tag Data", ex.Message);
        }

        [Fact]
        public void ASWParseTieneUnSoloRiferimentoDDTPerLineaEsistente()
        {
            var path = Dati.Copia(Dati.Fpr);
            File.WriteAllText(path, File.ReadAllText(path).Replace("<DatiDDT>",
                "<DatiOrdineAcquisto><RiferimentoNumeroLinea>1</RiferimentoNumeroLinea><IdDocumento>4500012</IdDocumento><Data>2025-03-02</Data><CodiceCIG>Z1A2B3C4D5</CodiceCIG></DatiOrdineAcquisto><DatiDDT>"));
            FatturaGlobal.ASWParseFattXmlFile(path);

            var doc = new XmlDocument();
            doc.Load(path);
            var riferimenti = doc.SelectNodes("//DatiDDT/RiferimentoNumeroLinea");
            Assert.Equal(1, riferimenti.Count);
            Assert.Equal("1", riferimenti[0].InnerText);
            Assert.Equal("DDT 7 del 10/03/2024", doc.SelectSingleNode("//DettaglioLinee[NumeroLinea='1']/OpzPreLineaDatiDDT/textDescrizione").InnerText);
            Assert.Equal("OA*: Rif.Doc. 4500012 del 02/03/2025 CIG: Z1A2B3C4D5", doc.SelectSingleNode("//DettaglioLinee[NumeroLinea='1']/OpzPreLineaDatiOrdineAcquisto/textDescrizione").InnerText);
            Assert.Equal("ordine.txt", doc.SelectSingleNode("//Allegati/NomeAttachment").InnerText);
        }

        [Fact]
        public void DescrizioneTipoDocumentoENumdocToInt()
        {
            // An unknown document code gives an empty string, not an exception. NumdocToInt reads
            // 12 from "FT-12/A" and maps a number with no digits to int.MaxValue.
            Assert.Equal("Fattura", FatturaGlobal.DescrizioneTipoDocumento("TD01"));
            Assert.Equal(string.Empty, FatturaGlobal.DescrizioneTipoDocumento("TD99"));
            Assert.Equal(12, FatturaGlobal.NumdocToInt("FT-12/A"));
            Assert.Equal(int.MaxValue, FatturaGlobal.NumdocToInt("SENZA"));
        }
    }
}
