/*
 * Holds the program-wide SQLite database of user profiles. The constructor builds a connection to
 * the global database file with foreign keys on and hands it, with the static schema steps, to
 * BaseDbContext. BaseDbContext creates or upgrades the file before Entity Framework uses it.
 * Instance is the way in, since the constructor is protected.
 */
using System.Data.Common;
using System.Data.Entity;
using System.IO;

using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;

namespace FatturaElettronicaDB
{
    public class GlobalDbContext : BaseDbContext
    {
        /// <summary>
        /// The context owns this connection, so disposing the context closes it; BaseDbContext also
        /// reuses its connection string for its own raw SQL connections.
        /// </summary>
        protected GlobalDbContext()
            : base(new System.Data.SQLite.SQLiteConnection() { ConnectionString = new System.Data.SQLite.SQLiteConnectionStringBuilder() { DataSource = Path.Combine(FatturaGlobal.DatabasePath, FatturaGlobal.NomeDatabaseGlobal), ForeignKeys = true }.ConnectionString }, true, FatturaGlobal.NomeDatabaseGlobal, _dbSchema, _dbConstraints)
        { }

        public static GlobalDbContext Instance()
        {
            var context = new GlobalDbContext();
            context.Database.Initialize(false);
            return context;
        }

        public DbSet<ProfiloUtente> ProfiliUtente { get; set; }

        /// <summary>
        /// Each entry is one schema step, and the stored dbSchemaVersion counts those already run,
        /// so append new steps only at the end: a file stored at version 3 runs entries 3 to 8 and
        /// is then set to 9.
        /// </summary>
        static string[] _dbSchema = new[]
        {
            "CREATE TABLE ProfiloUtente (Id INTEGER PRIMARY KEY AUTOINCREMENT, Posizione INTEGER, ServizioIntegrato INTEGER, NomeProfilo TEXT, PartitaIva TEXT, UsernameAruba TEXT, PasswordAruba TEXT, Credenziali TEXT, Dominio TEXT, Pec TEXT, PathFattureDaInviare TEXT)",
            "ALTER TABLE ProfiloUtente ADD COLUMN PathFattureInviateEsporta TEXT",
            "ALTER TABLE ProfiloUtente ADD COLUMN PathFattureRicevuteEsporta TEXT",
            "ALTER TABLE ProfiloUtente ADD COLUMN AutomatizzaEsportazione INTEGER",
            "UPDATE ProfiloUtente SET AutomatizzaEsportazione = 0",
            "ALTER TABLE ProfiloUtente ADD COLUMN CreaSottocartella INTEGER",
            "UPDATE ProfiloUtente SET CreaSottocartella = 0",
            "ALTER TABLE ProfiloUtente ADD COLUMN RinominaFileEsportati INTEGER",
            "UPDATE ProfiloUtente SET RinominaFileEsportati = 1"
        };

        // I constraints sono eseguiti sempre, intervallati da quelli
        // dello schema incrementali che sono eseguiti solo al primo avvio
        static string[] _dbConstraints = new string[]
        {
        };
    }
}
