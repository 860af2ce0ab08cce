/*
 * Exercises the per-user SQLite database through UserDbContext and the shared profile database
 * through GlobalDbContext. Each user-database test works inside try on a file named by nuovoNome,
 * and in finally removes that file and its backups with elimina. Rows go in either through EF or
 * through the raw SQL that the model classes generate, and are read back the other way, so both
 * paths must agree on columns, quoting and dates.
 */
using System;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Reflection;
using FatturaElettronicaCommon;
using FatturaElettronicaDB;
using FatturaElettronicaDB.Model;
using Xunit;

namespace FatturaElettronica.Tests
{
    public class DbTests
    {
        static string nuovoNome()
        {
            // "T" plus eleven hex digits of a new GUID plus the year, e.g.
            // "T3f2a9c01b7e_2024.sqlite", so no two tests share a file.
            return "T" + Guid.NewGuid().ToString("N").Substring(0, 11) + "_2024.sqlite";
        }

        static void elimina(string nome)
        {
            // Pooled SQLite connections can keep the file open after the context is disposed;
            // clearing the pools first lets the delete succeed.
            SQLiteConnection.ClearAllPools();
            File.Delete(Path.Combine(FatturaGlobal.DatabasePath, nome));
            foreach (var f in Directory.GetFiles(Path.Combine(FatturaGlobal.DatabasePath, "Backup"), nome + ".*"))
                File.Delete(f);
        }

        [Fact]
        public void NuovoDatabaseUtenteScriveELeggeConEFEConLeQuerySql()
        {
            var nome = nuovoNome();
            try
            {
                using (var db = UserDbContext.Instance(nome))
                {
                    // The schema is a private static array of SQL statements, read by reflection;
                    // a new database is expected to record the array's length as its
                    // dbSchemaVersion.
                    var schema = (string[])typeof(UserDbContext).GetField("_dbSchema", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
                    Assert.Equal(schema.Length.ToString(), db.GetImpostazione("dbSchemaVersion"));

                    // The apostrophe checks that SqlAddCommand quotes text, so the name comes back
                    // unchanged when read through EF.
                    var ricevuta = new FatturaArubaIn { SenderDescription = "L'Ottica S.r.l.", Letta = true, InvoiceNumber = "15/A", InvoiceStatus = (int)InvoiceStatus.Ricevuta };
                    ricevuta.InvoiceDate = new DateTime(2024, 3, 10);
                    ricevuta.LastUpdate = new DateTime(2024, 3, 15, 10, 20, 30);
                    db.Database.ExecuteSqlCommand(ricevuta.SqlAddCommand());

                    var letta = db.FattureRicevute.Single();
                    Assert.Equal("L'Ottica S.r.l.", letta.SenderDescription);
                    Assert.True(letta.Letta);
                    Assert.False(letta.Stampata);
                    Assert.Equal(new DateTime(2024, 3, 15, 10, 20, 30), letta.LastUpdate);
                    // InvoiceDateMese is never assigned here, so it must come from InvoiceDate: 10
                    // March gives 3.
                    Assert.Equal(3, letta.InvoiceDateMese);
                    Assert.Equal(1, db.FattureRicevute.Count(f => f.Letta));

                    letta.Stampata = true;
                    letta.SenderDescription = "Ottica d'Italia";
                    db.Database.ExecuteSqlCommand(letta.SqlEditCommand());
                    // The literal doubles the apostrophe, as SQL string literals require, to match
                    // the edited name.
                    Assert.Equal(1, db.Database.SqlQuery<int>("SELECT COUNT(*) FROM FatturaArubaIn WHERE Stampata = 1 AND SenderDescription = 'Ottica d''Italia'").Single());

                    var notifica = new NotificaXml { MessageId = 77, NomeFile = "n.xml", TipoNotifica = "RC", DataMessaDisposizione = new DateTime(2024, 1, 2) };
                    // The same notification is added twice; because Single follows, the second add
                    // must neither fail nor create a second row.
                    db.Database.ExecuteSqlCommand(notifica.SqlAddCommand());
                    db.Database.ExecuteSqlCommand(notifica.SqlAddCommand());
                    notifica.Esito = "EC01";
                    db.Database.ExecuteSqlCommand(notifica.SqlEditCommand());
                    var notificaLetta = db.NotificheXml.Single();
                    Assert.Equal("EC01", notificaLetta.Esito);
                    Assert.Equal(new DateTime(2024, 1, 2), notificaLetta.DataMessaDisposizione);

                    // This row goes in through SaveChanges, while its status change goes through
                    // SqlEditCommand and is checked with a raw query on ArubaId.
                    db.FattureInviate.Add(new FatturaArubaOut { ArubaId = "A1", InvoiceNumber = "16", InvoiceStatus = (int)InvoiceStatus.Consegnata, DataInvio = new DateTime(2024, 3, 16) });
                    db.SaveChanges();
                    var inviata = db.FattureInviate.Single();
                    inviata.InvoiceStatus = (int)InvoiceStatus.Accettata;
                    db.Database.ExecuteSqlCommand(inviata.SqlEditCommand());
                    Assert.Equal((int)InvoiceStatus.Accettata, db.Database.SqlQuery<int>("SELECT InvoiceStatus FROM FatturaArubaOut WHERE ArubaId = 'A1'").Single());

                    // Setting the same key twice keeps only the latest value, and a key that was
                    // never set reads as null.
                    db.SetImpostazione("UltimaSincronizzazione", "2024-03-16");
                    db.SetImpostazione("UltimaSincronizzazione", "2024-03-17");
                    Assert.Equal("2024-03-17", db.GetImpostazione("UltimaSincronizzazione"));
                    Assert.Null(db.GetImpostazione("Mancante"));
                }
            }
            finally
            {
                elimina(nome);
            }
        }

        [Fact]
        public void DatabaseDellaVersione1VieneAggiornatoDopoUnBackup()
        {
            var nome = nuovoNome();
            var path = Path.Combine(FatturaGlobal.DatabasePath, nome);
            try
            {
                // A version-1 database is built by hand. It gets settings that record
                // defaultDbSchemaVersion 1 and dbSchemaVersion 3, only the first three schema
                // statements, and one row whose insert names neither Letta nor DataStampa.
                var schema = (string[])typeof(UserDbContext).GetField("_dbSchema", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
                SQLiteConnection.CreateFile(path);
                using (var conn = new SQLiteConnection("Data Source=" + path))
                {
                    conn.Open();
                    foreach (var sql in new[] { "CREATE TABLE Impostazioni (Id INTEGER PRIMARY KEY AUTOINCREMENT, Key TEXT NOT NULL, Value TEXT NOT NULL)",
                        "CREATE UNIQUE INDEX impostazioni_key_index ON Impostazioni(Key)",
                        "INSERT INTO Impostazioni(Key, Value) VALUES ('defaultDbSchemaVersion', '1'), ('dbSchemaVersion', '3')",
                        schema[0], schema[1], schema[2],
                        "INSERT INTO FatturaArubaIn (ArubaId, InvoiceNumber, InvoiceStatus, LastUpdateAnno, LastUpdateMese, IdSdi, InvoiceDateAnno, InvoiceDateMese) VALUES ('R1', '9', 11, 2018, 12, 5, 2018, 12)" })
                        new SQLiteCommand(sql, conn).ExecuteNonQuery();
                }

                // Opening the file through Instance must upgrade it to the full schema length,
                // give the old row Letta false and DataStampa 1 January 2019, and leave the
                // notifications empty.
                using (var db = UserDbContext.Instance(nome))
                {
                    Assert.Equal(schema.Length.ToString(), db.GetImpostazione("dbSchemaVersion"));
                    var vecchia = db.FattureRicevute.Single();
                    Assert.False(vecchia.Letta);
                    Assert.Equal(new DateTime(2019, 1, 1), vecchia.DataStampa);
                    Assert.Empty(db.NotificheXml.ToList());
                }
                // The expected backup name carries the old versions: defaultDbSchemaVersion 1 and
                // dbSchemaVersion 3 give ".defv1dbv3".
                Assert.True(File.Exists(Path.Combine(FatturaGlobal.DatabasePath, "Backup", nome + ".defv1dbv3")));
            }
            finally
            {
                elimina(nome);
            }
        }

        [Fact]
        public void DatabaseGlobaleSalvaIProfili()
        {
            // This test uses the shared global database. Six random digits plus five zeros, e.g.
            // "12345600000", make an eleven-digit PartitaIva that is unlikely to clash; Single
            // would throw on a duplicate. The profile is removed at the end.
            var piva = new Random().Next(100000, 999999).ToString() + "00000";
            using (var db = GlobalDbContext.Instance())
            {
                db.ProfiliUtente.Add(new ProfiloUtente { NomeProfilo = "Prova " + piva, PartitaIva = piva, ServizioIntegrato = true, RinominaFileEsportati = true });
                db.SaveChanges();
            }
            // A second context reads the profile back from the database rather than from the first
            // context's tracked entity.
            using (var db = GlobalDbContext.Instance())
            {
                var profilo = db.ProfiliUtente.Single(p => p.PartitaIva == piva);
                Assert.True(profilo.ServizioIntegrato);
                Assert.Equal(piva + "_2024.sqlite", profilo.GetNomeDB(2024));
                db.ProfiliUtente.Remove(profilo);
                db.SaveChanges();
            }
        }
    }
}
