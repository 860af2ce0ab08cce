/*
 * Tests the handling of invoices waiting to be sent: copying them from source folders into the
 * year's outgoing folder, deleting one, and loading one metadata row per body, as well as the
 * profile list and HTML rendering. Sources are written into the per-test folder Cartella, as text
 * through Sorgente or as signed .p7m bytes. Results are read from
 * FatturaGlobal.FattureDaInviarePath. The error text returned through out parameters is checked by
 * substring, so only the file names it mentions matter.
 */
using FatturaElettronicaCommon;
using FatturaElettronicaDB;
using FatturaElettronicaDB.Model;
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace FatturaElettronicaLogic.Tests
{
    public class FattureDaInviareTest : Dati
    {
        /// <summary>
        /// Writes the text to a file in Cartella and returns its full path for the test to pass on.
        /// </summary>
        string Sorgente(string nome, string testo)
        {
            var percorso = Path.Combine(Cartella, nome);
            File.WriteAllText(percorso, testo);
            return percorso;
        }

        [Fact]
        public void ListaProfiliUtente_InOrdineDiPosizioneESalvati()
        {
            // Profiles go into the global database, which Dispose does not clean, hence the
            // finally block below. B is inserted before A, so the expected A-then-B order must
            // come from Posizione, not from insertion order.
            var secondo = new ProfiloUtente { NomeProfilo = "B" + Piva, PartitaIva = Piva, Posizione = -1, UsernameAruba = "u", PasswordAruba = "p" };
            var primo = new ProfiloUtente { NomeProfilo = "A" + Piva, PartitaIva = Piva, Posizione = -2, UsernameAruba = "u", PasswordAruba = "p" };
            using (var db = GlobalDbContext.Instance())
            {
                db.ProfiliUtente.Add(secondo);
                db.ProfiliUtente.Add(primo);
                db.SaveChanges();
            }
            try
            {
                // Filtering on this test's VAT number leaves out any other profiles kept in the
                // same database.
                var miei = Logic.ListaProfiliUtente().Where(p => p.PartitaIva == Piva).ToList();

                Assert.Equal(new[] { "A" + Piva, "B" + Piva }, miei.Select(p => p.NomeProfilo));
                // Profiles loaded from the database count as saved, unlike a newly built
                // ProfiloUtente.
                Assert.All(miei, p => Assert.True(p.GetIsSalvato()));
            }
            finally
            {
                using (var db = GlobalDbContext.Instance())
                {
                    db.ProfiliUtente.RemoveRange(db.ProfiliUtente.Where(p => p.PartitaIva == Piva));
                    db.SaveChanges();
                }
            }
        }

        [Fact]
        public void CopiaFattureDaInviare_CopiaLeNuoveDelleAnnoEDellaPartitaIva()
        {
            // Six sources: a plain and a signed invoice for this VAT number and year, one from the
            // year before, one for another VAT number, one broken XML and one text file.
            Sorgente("a.xml", Fattura(Piva, "1", new DateTime(Anno, 3, 1)));
            File.WriteAllBytes(Path.Combine(Cartella, "b.xml.p7m"), P7m(Fattura(Piva, "2", new DateTime(Anno, 3, 2))));
            Sorgente("altroanno.xml", Fattura(Piva, "3", new DateTime(Anno - 1, 3, 2)));
            Sorgente("altrapiva.xml", Fattura("01234567890", "4", new DateTime(Anno, 3, 2)));
            Sorgente("rotta.xml", "<non chiuso");
            Sorgente("note.txt", "non una fattura");
            string errori;

            Logic.CopiaFattureDaInviare(Piva, new[] { Cartella }, Anno, out errori);

            var copiate = Directory.GetFiles(FatturaGlobal.FattureDaInviarePath(Piva, Anno)).Select(Path.GetFileName).OrderBy(n => n);
            // Only the two matching invoices are copied, the signed one included, so its year and
            // VAT number are read through the envelope.
            Assert.Equal(new[] { "a.xml", "b.xml.p7m" }, copiate);
            // Unreadable XML is reported by file name, while an invoice of another year is skipped
            // without a message.
            Assert.Contains("rotta.xml", errori);
            Assert.DoesNotContain("altroanno", errori);

            // The source now carries number 9, and a folder that does not exist is added to the
            // list.
            File.WriteAllText(Path.Combine(Cartella, "a.xml"), Fattura(Piva, "9", new DateTime(Anno, 3, 1)));
            Logic.CopiaFattureDaInviare(Piva, new[] { Cartella, Path.Combine(Cartella, "manca") }, Anno, out errori);

            // The missing folder is reported, and the copy already in place keeps number 1, so a
            // second run does not overwrite a file it copied before.
            Assert.Contains("manca", errori);
            Assert.Contains("<Numero>1</Numero>", File.ReadAllText(Path.Combine(FatturaGlobal.FattureDaInviarePath(Piva, Anno), "a.xml")));
        }

        [Fact]
        public void EliminaFileDaInviare_NonTornaAllaCopiaSeguente()
        {
            Sorgente("a.xml", Fattura(Piva, "1", new DateTime(Anno, 3, 1)));
            string errori;
            Logic.CopiaFattureDaInviare(Piva, new[] { Cartella }, Anno, out errori);

            // After the deletion, the next copy must not bring the file back from the source,
            // which itself stays in place.
            Logic.EliminaFileDaInviare(Profilo, Anno, "a.xml");
            Logic.CopiaFattureDaInviare(Piva, new[] { Cartella }, Anno, out errori);

            Assert.Empty(Logic.CaricaMetadataFattureDaInviare(Piva, Anno, out errori));
            Assert.True(File.Exists(Path.Combine(Cartella, "a.xml")));
        }

        [Fact]
        public void CaricaMetadataFattureDaInviare_UnaRigaPerBodyValidataEFileIllegibiliRiportati()
        {
            var cartella = FatturaGlobal.FattureDaInviarePath(Piva, Anno);
            // Files are written straight into the outgoing folder without the copy step: one with
            // two bodies, a signed one, one with an invalid document type and a broken one.
            File.WriteAllText(Path.Combine(cartella, "due.xml"), Fattura(Piva, "5", new DateTime(Anno, 2, 1), bodies: 2));
            File.WriteAllBytes(Path.Combine(cartella, "firmata.xml.p7m"), P7m(Fattura(Piva, "6", new DateTime(Anno, 2, 2))));
            File.WriteAllText(Path.Combine(cartella, "errata.xml"), Fattura(Piva, "7", new DateTime(Anno, 2, 3), tipo: "TD99"));
            File.WriteAllText(Path.Combine(cartella, "rotta.xml"), "<FatturaElettronica>");
            string errori;

            var righe = Logic.CaricaMetadataFattureDaInviare(Piva, Anno, out errori);

            // There is one row per body, in file-name order; the two-body file gives two rows with
            // BodyIndex 0 and 1.
            Assert.Equal(new[] { "due.xml", "due.xml", "errata.xml", "firmata.xml.p7m" }, righe.Select(r => r.NomeFile));
            Assert.Equal(new[] { 0, 1 }, righe.Where(r => r.NomeFile == "due.xml").Select(r => r.BodyIndex));
            Assert.True(righe.Single(r => r.NomeFile == "firmata.xml.p7m").OkVisible);
            // An invoice that parses but fails validation still gets a row with its error count,
            // and it is not listed among unreadable files.
            Assert.True(righe.Single(r => r.NomeFile == "errata.xml").NumeroErrori > 0);
            Assert.Contains("rotta.xml", errori);
            Assert.DoesNotContain("errata.xml", errori);
        }

        [Fact]
        public void CreaHtml_TrasformaIlTestoXmlConIlFoglioDiStile()
        {
            var percorso = Sorgente("anteprima.xml", Fattura(Piva, "FT-12", new DateTime(Anno, 1, 1)).Replace("</DatiGenerali>",
                "<DatiDDT><NumeroDDT>D-45</NumeroDDT><DataDDT>2025-03-18</DataDDT><RiferimentoNumeroLinea>2</RiferimentoNumeroLinea></DatiDDT></DatiGenerali>" +
                "<DatiBeniServizi><DettaglioLinee><NumeroLinea>1</NumeroLinea><Descrizione>Prima riga</Descrizione></DettaglioLinee>" +
                "<DettaglioLinee><NumeroLinea>2</NumeroLinea><Descrizione>Seconda riga</Descrizione></DettaglioLinee></DatiBeniServizi>"));
            FatturaGlobal.ASWParseFattXmlFile(percorso);

            // The stylesheet is read from the test output folder and applied to the XML text
            // rather than to a path.
            var html = Logic.CreaHtml(File.ReadAllText(percorso), File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FoglioStileAssoSoftware.xsl")));

            Assert.Contains("FT-12", html);
            var ddt = html.IndexOf("DDT D-45 del 18/03/2025");
            // InRange checks that the DDT text falls after the first line's description and before
            // the second's, so the DDT is shown just ahead of the line it refers to, with its date
            // as day/month/year.
            Assert.InRange(ddt, html.IndexOf("Prima riga"), html.IndexOf("Seconda riga"));
        }
    }
}
