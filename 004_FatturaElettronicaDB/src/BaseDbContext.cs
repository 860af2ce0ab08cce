using System.Collections.Generic;
using System.Data.Common;
using System.Data.Entity;
using System.IO;

using FatturaElettronicaCommon;

using System.Data.SQLite;

namespace FatturaElettronicaDB
{
    public class BaseDbContext : DbContext
    {
        string _dbConnectionString;
        // Al primo avvio si crea il database e si eseguono gli aggiornamenti
        // dello schema per le nuove installazioni.
        string[] _defaultDbSchema = new[]
        {
            "CREATE TABLE Impostazioni (Id INTEGER PRIMARY KEY AUTOINCREMENT, Key TEXT NOT NULL, Value TEXT NOT NULL)"
        };
        // I constraints dei campi devono essere inseriti anche quando si
        // crea un nuovo database per installazione
        string[] _defaultDbConstraints = new[]
        {
            "CREATE UNIQUE INDEX IF NOT EXISTS impostazioni_key_index ON Impostazioni(Key)"
        };

        string[] _dbSchema;
        string[] _dbConstraints;

        string _dbName;

        public BaseDbContext(DbConnection existingConnection, bool contextOwnsConnection, string dbName, string[] schemaUpdates, string[] constraintsUpdates)
            : base(existingConnection, contextOwnsConnection)
        {
            _dbName = dbName;
            _dbConnectionString = existingConnection.ConnectionString;
            _dbSchema = schemaUpdates;
            _dbConstraints = constraintsUpdates;

            createUpdateDatabase(dbName);
        }

        protected override void OnModelCreating(DbModelBuilder modelBuilder)
        {
            //Remove the table name pluralizer - so now entities with EDMX models don't get pluralised
            modelBuilder.Conventions.Remove<System.Data.Entity.ModelConfiguration.Conventions.PluralizingTableNameConvention>();

            base.OnModelCreating(modelBuilder);
        }

        void createUpdateDatabase(string dbName)
        {
            string dbPath = Path.Combine(FatturaGlobal.DatabasePath, dbName);

            int fileDbDefaultSchemaVersion = 0;
            int fileDbSchemaVersion = 0;

            if (File.Exists(dbPath))
            {
                // Apro il file e verifico innanzitutto se sono presenti gli ultimi aggiornamenti
                // dello schema interno di default e del nostro schema di database
                int.TryParse(GetImpostazione("defaultDbSchemaVersion"), out fileDbDefaultSchemaVersion);
                int.TryParse(GetImpostazione("dbSchemaVersion"), out fileDbSchemaVersion);
            }
            else
            {
                // Il file di database non esiste, viene creato e gli aggiornamenti
                // dello schema vengono scritti nel database creato
                SQLiteConnection.CreateFile(dbPath);
            }

            if (fileDbDefaultSchemaVersion < _defaultDbSchema.Length ||
                fileDbSchemaVersion < _dbSchema.Length)
            {
                // Devo aggiornare lo schema del database
                // Prima però faccio un backup del database attuale per non perdere le
                // operazioni fatte
                string path = Path.Combine(FatturaGlobal.DatabasePath, "Backup");
                string backupFileName = string.Format("{0}.defv{1}dbv{2}", _dbName, fileDbDefaultSchemaVersion, fileDbSchemaVersion);

                Directory.CreateDirectory(path);
                File.Copy(Path.Combine(FatturaGlobal.DatabasePath, _dbName), Path.Combine(path, backupFileName), true);
            }

            using (var connection = new SQLiteConnection(_dbConnectionString))
            {
                connection.Open();

                // Creo lo schema del database nel caso il file sia stato appena creato.
                for (int i = fileDbDefaultSchemaVersion; i < _defaultDbSchema.Length; i++)
                {
                    SQLiteCommand command = new SQLiteCommand(_defaultDbSchema[i], connection);
                    command.ExecuteNonQuery();
                }

                // I constraints vengono eseguiti come se fossero aggiornamenti dello schema, ma sono
                // sempre eseguiti, perché quando si crea un nuovo database per installazione non vengono
                // creati automaticamente
                foreach (string constr in _defaultDbConstraints)
                {
                    SQLiteCommand command = new SQLiteCommand(constr, connection);
                    command.ExecuteNonQuery();
                }

                // Eseguo gli aggiornamenti per il database del programma.
                for (int i = fileDbSchemaVersion; i < _dbSchema.Length; i++)
                {
                    SQLiteCommand command = new SQLiteCommand(_dbSchema[i], connection);
                    command.ExecuteNonQuery();
                }

                // I constraints vengono eseguiti come se fossero aggiornamenti dello schema, ma sono
                // sempre eseguiti, perché quando si crea un nuovo database per installazione non vengono
                // creati automaticamente
                foreach (string constr in _dbConstraints)
                {
                    SQLiteCommand command = new SQLiteCommand(constr, connection);
                    command.ExecuteNonQuery();
                }

                connection.Close();
            }

            // Salvo le versioni dello schema nella tabella Impostazioni
            if (_defaultDbSchema.Length > fileDbDefaultSchemaVersion)
                SetImpostazione("defaultDbSchemaVersion", _defaultDbSchema.Length.ToString());

            if (_dbSchema.Length > fileDbSchemaVersion)
                SetImpostazione("dbSchemaVersion", _dbSchema.Length.ToString());
        }

        public string GetImpostazione(string key)
        {
            using (var connection = new SQLiteConnection(_dbConnectionString))
            {
                string value = null;

                connection.Open();

                SQLiteCommand command = new SQLiteCommand("SELECT Value FROM Impostazioni WHERE Key = @key", connection);
                command.Parameters.AddWithValue("@key", key ?? string.Empty);
                var reader = command.ExecuteReader();
                if (reader != null && reader.Read())
                {
                    value = reader.GetString(0);
                }
                reader.Close();

                connection.Close();

                return value;
            }
        }

        public void SetImpostazione(string key, string value)
        {
            string command = "INSERT OR REPLACE INTO Impostazioni(Key, Value) VALUES (@key, @value)";

            using (var connection = new SQLiteConnection(_dbConnectionString))
            {
                connection.Open();

                var sqlCommand = new SQLiteCommand(command, connection);
                sqlCommand.Parameters.AddWithValue("@key", key ?? string.Empty);
                sqlCommand.Parameters.AddWithValue("@value", value ?? string.Empty);
                sqlCommand.ExecuteNonQuery();

                connection.Close();
            }
        }

    }
}
