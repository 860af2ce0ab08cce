/*
 * Holds one SQLite database per given name under FatturaGlobal.DatabasePath, with sent and
 * received invoices, their notifications, XML notifications, Aruba logins and activation codes.
 * The constructor builds a foreign-key-enabled connection to the named file. It passes that
 * connection to BaseDbContext together with the ordered schema steps and the index statements.
 * BaseDbContext backs up the file, runs the steps not yet applied, runs every index statement
 * (each uses IF NOT EXISTS) and stores the new version before Entity Framework sees the database.
 * Instance is the entry point, since the constructor is protected.
 */
using System.Data.Common;
using System.Data.Entity;
using System.IO;

using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;

namespace FatturaElettronicaDB
{
    public class UserDbContext : BaseDbContext
    {
        /// <summary>
        /// dbName is both the file name in the connection and the name BaseDbContext uses for its
        /// file check and backup, so both paths point at the same file.
        /// </summary>
        protected UserDbContext(string dbName)
            : base(new System.Data.SQLite.SQLiteConnection() { ConnectionString = new System.Data.SQLite.SQLiteConnectionStringBuilder() { DataSource = Path.Combine(FatturaGlobal.DatabasePath, dbName), ForeignKeys = true }.ConnectionString }, true, dbName, _dbSchema, _dbConstraints)
        { }

        /// <summary>
        /// Use this rather than the constructor; disposing the returned context also closes the
        /// connection it owns.
        /// </summary>
        public static UserDbContext Instance(string dbName)
        {
            var context = new UserDbContext(dbName);
            // With force false, Entity Framework runs its initializer only if it has not yet run
            // for this context type in the app domain; the tables already exist from the
            // constructor's raw SQL.
            context.Database.Initialize(false);
            return context;
        }

        /// <summary>
        /// Entity Framework takes the table name from the entity type, with pluralizing turned off
        /// in BaseDbContext, so FattureInviate reads the FatturaArubaOut table despite its
        /// different name.
        /// </summary>
        public DbSet<FatturaArubaOut> FattureInviate { get; set; }

        /// <summary>
        /// Rows that existed before schema version 4 had Letta and Stampata set to 0 and
        /// DataStampaDB set to a fixed date text.
        /// </summary>
        public DbSet<FatturaArubaIn> FattureRicevute { get; set; }

        /// <summary>
        /// The LoginAruba index names userName while the column is UserName; SQLite matches
        /// identifiers without regard to case, so the index is built on that column.
        /// </summary>
        public DbSet<LoginAruba> LoginAruba { get; set; }

        /// <summary>
        /// Rows that existed before schema version 5 got MessageId 0 from the column default.
        /// </summary>
        public DbSet<NotificaArubaOut> NotificheFattureInviate { get; set; }

        public DbSet<NotificaArubaIn> NotificheFattureRicevute { get; set; }

        public DbSet<CodiceAttivazione> CodiciAttivazione { get; set; }

        /// <summary>
        /// NotificaXml has UNIQUE(MessageId) ON CONFLICT REPLACE, so inserting a row whose
        /// MessageId is already present deletes the old row and keeps the new one; ErroreNotifica
        /// does the same for each MessageId and Codice pair.
        /// </summary>
        public DbSet<NotificaXml> NotificheXml { get; set; }

        /// <summary>
        /// Steps run by position: the stored dbSchemaVersion is how many have already run, and a
        /// complete database is at 21. Append only, since removing or reordering entries would make
        /// existing files skip steps or run the wrong ones. A file at version 6 runs the entries
        /// from the DataInvioDB ALTER through ErroreNotifica and is then set to 21. The DELETE
        /// steps act on Impostazioni, which the base default schema creates before any of these
        /// steps; SQLite matches the upper-case table name regardless of case.
        /// </summary>
        static string[] _dbSchema = new[]
        {
            // Nella versione 1 persistevano le fatture inviate e ricevute
            "CREATE TABLE FatturaArubaOut (Id INTEGER PRIMARY KEY AUTOINCREMENT, ArubaId TEXT, InvoiceType TEXT, Filename TEXT, FilenameOriginale TEXT, Username TEXT, LastUpdateDB TEXT, LastUpdateAnno INTEGER, LastUpdateMese INTEGER, IdSdi INTEGER, ReceiverDescription TEXT, ReceiverCountryCode TEXT, ReceiverVatCode TEXT, ReceiverFiscalCode TEXT, InvoiceDateDB TEXT, InvoiceDateAnno INTEGER, InvoiceDateMese INTEGER, InvoiceNumber TEXT, InvoiceStatus INTEGER)",
            "CREATE TABLE FatturaArubaIn (Id INTEGER PRIMARY KEY AUTOINCREMENT, ArubaId TEXT, InvoiceType TEXT, Filename TEXT, Username TEXT, LastUpdateDB TEXT, LastUpdateAnno INTEGER, LastUpdateMese INTEGER, IdSdi INTEGER, SenderDescription TEXT, SenderCountryCode TEXT, SenderVatCode TEXT, SenderFiscalCode TEXT, InvoiceDateDB TEXT, InvoiceDateAnno INTEGER, InvoiceDateMese INTEGER, InvoiceNumber TEXT, InvoiceStatus INTEGER)",
            "CREATE TABLE LoginAruba (Id INTEGER PRIMARY KEY AUTOINCREMENT, AccessToken TEXT, TokenType TEXT, ExpiresIn INTEGER, RefreshToken TEXT, ClientId TEXT, UserName TEXT, Issued TEXT, Expires TEXT)",

            // Nella versione 2 persistevano le notifiche delle fatture inviate e ricevute
            "CREATE TABLE NotificaArubaIn (Id INTEGER PRIMARY KEY AUTOINCREMENT, DateDB TEXT, DocType TEXT, Filename TEXT, InvoiceId TEXT, NotificationDateDB TEXT, Number TEXT, Result TEXT, AnnoFattura INTEGER, MeseFattura INTEGER, NomeFileOriginale TEXT, NomeFileAruba TEXT)",
            "CREATE TABLE NotificaArubaOut (Id INTEGER PRIMARY KEY AUTOINCREMENT, DateDB TEXT, DocType TEXT, Filename TEXT, InvoiceId TEXT, NotificationDateDB TEXT, Number TEXT, Result TEXT, AnnoFattura INTEGER, MeseFattura INTEGER, NomeFileOriginale TEXT, NomeFileAruba TEXT)",

            // Nella versione 3 aggiunto tabella per la gestione del codice di attivazione
            "CREATE TABLE CodiceAttivazione (Id INTEGER PRIMARY KEY AUTOINCREMENT, Codice TEXT)",
            // Fine Versione 3

            // Nella versione 4 aggiunto campo per data invio reale, separato dalla data di aggiornamento (LastUpdate) che invece viene
            // aggiornata ad ogni sincronizzazione.
            // Aggiunti anche campi per la gestione della lettura delle fatture ricevute
            "ALTER TABLE FatturaArubaOut ADD COLUMN DataInvioDB TEXT",
            "UPDATE FatturaArubaOut SET DataInvioDB = LastUpdateDB",
            "ALTER TABLE FatturaArubaIn ADD COLUMN Letta INTEGER",
            "UPDATE FatturaArubaIn SET Letta = 0",
            "ALTER TABLE FatturaArubaIn ADD COLUMN Stampata INTEGER",
            "UPDATE FatturaArubaIn SET Stampata = 0",
            "ALTER TABLE FatturaArubaIn ADD COLUMN DataStampaDB TEXT",
            "UPDATE FatturaArubaIn SET DataStampaDB = '2019-01-01 00:00:00'",
            "DELETE FROM IMPOSTAZIONI WHERE Key='UltimaRichiestaArubaOutGetByFilename'",
            "DELETE FROM IMPOSTAZIONI WHERE Key='UltimaRichiestaArubaOutFindByUsername'",
            "DELETE FROM IMPOSTAZIONI WHERE Key='UltimaRichiestaArubaInFindByUsername'",
            // FINE Versione 4

            // Nella versione 5 notifiche aggiunto codice univoco sdi
            "ALTER TABLE NotificaArubaIn ADD COLUMN MessageId INTEGER DEFAULT 0",
            "ALTER TABLE NotificaArubaOut ADD COLUMN MessageId INTEGER DEFAULT 0",
            // Fine Versione 5

            // Nella Versione 6 aggiunto tabelle per memorizzazione notifiche xml
            "CREATE TABLE NotificaXml (Id INTEGER PRIMARY KEY AUTOINCREMENT, MessageId INTEGER, IdentificativoSdi INTEGER, NomeFile TEXT, TipoNotifica TEXT, Esito TEXT, EsitoNumeroFattura TEXT, EsitoAnnoFattura INTEGER, EsitoPosizioneFattura INTEGER, EsitoDescrizione TEXT, Descrizione TEXT, Hash TEXT, DataOraRicezioneDB TEXT, DataOraRicezioneAnno INTEGER, DataOraRicezioneMese INTEGER, DataOraConsegnaDB TEXT, DataOraConsegnaAnno INTEGER, DataOraConsegnaMese INTEGER, DataMessaDisposizioneDB TEXT, DestinatarioCodice TEXT, DestinatarioDescrizione TEXT, UNIQUE(MessageId) ON CONFLICT REPLACE)",
            "CREATE TABLE ErroreNotifica (Id INTEGER PRIMARY KEY AUTOINCREMENT, MessageId INTEGER, Codice TEXT, Descrizione TEXT, Suggerimento TEXT, UNIQUE(MessageId, Codice) ON CONFLICT REPLACE)"
        };

        // I constraints sono eseguiti sempre, intervallati da quelli
        // dello schema incrementali che sono eseguiti solo al primo avvio
        static string[] _dbConstraints = new[]
        {
            // Indexes FATTURE RICEVUTE
            "CREATE INDEX IF NOT EXISTS FatturaArubaIn_ArubaId ON FatturaArubaIn (ArubaId)",
            "CREATE INDEX IF NOT EXISTS FatturaArubaIn_Filename ON FatturaArubaIn (Filename)",
            "CREATE INDEX IF NOT EXISTS FatturaArubaIn_InvoiceNumber ON FatturaArubaIn (InvoiceNumber)",
            "CREATE INDEX IF NOT EXISTS FatturaArubaIn_SenderVatCode ON FatturaArubaIn (SenderVatCode)",
            "CREATE INDEX IF NOT EXISTS FatturaArubaIn_SenderDescription ON FatturaArubaIn (SenderDescription)",

            // Indexes FATTURE INVIATE
            "CREATE INDEX IF NOT EXISTS FatturaArubaOut_ArubaId ON FatturaArubaOut (ArubaId)",
            "CREATE INDEX IF NOT EXISTS FatturaArubaOut_InvoiceNumber ON FatturaArubaOut (InvoiceNumber)",
            "CREATE INDEX IF NOT EXISTS FatturaArubaOut_Filename ON FatturaArubaOut (Filename)",
            "CREATE INDEX IF NOT EXISTS FatturaArubaOut_FilenameOriginale ON FatturaArubaOut (FilenameOriginale)",
            "CREATE INDEX IF NOT EXISTS FatturaArubaOut_ReceiverVatCode ON FatturaArubaOut (ReceiverVatCode)",
            "CREATE INDEX IF NOT EXISTS FatturaArubaOut_ReceiverDescription ON FatturaArubaOut (ReceiverDescription)",

            // Indexes LOGIN ARUBA
            "CREATE INDEX IF NOT EXISTS LoginAruba_userName ON LoginAruba (userName)",

            // Indexes NOTIFICHE RICEVUTE
            "CREATE INDEX IF NOT EXISTS NotificaArubaIn_DocType ON NotificaArubaIn (DocType)",
            "CREATE INDEX IF NOT EXISTS NotificaArubaIn_Number ON NotificaArubaIn (Number)",
            "CREATE INDEX IF NOT EXISTS NotificaArubaIn_Filename ON NotificaArubaIn (Filename)",
            "CREATE INDEX IF NOT EXISTS NotificaArubaIn_NomeFileAruba ON NotificaArubaIn (NomeFileAruba)",

            // Indexes NOTIFICHE INVIATE
            "CREATE INDEX IF NOT EXISTS NotificaArubaOut_DocType ON NotificaArubaOut (DocType)",
            "CREATE INDEX IF NOT EXISTS NotificaArubaOut_Number ON NotificaArubaOut (Number)",
            "CREATE INDEX IF NOT EXISTS NotificaArubaOut_Filename ON NotificaArubaOut (Filename)",
            "CREATE INDEX IF NOT EXISTS NotificaArubaOut_NomeFileAruba ON NotificaArubaOut (NomeFileAruba)",

            "CREATE INDEX IF NOT EXISTS NotificaArubaIn_InvoiceId ON NotificaArubaIn (InvoiceId)",
            "CREATE INDEX IF NOT EXISTS NotificaArubaOut_InvoiceId ON NotificaArubaOut (InvoiceId)"
        };
    }
}
