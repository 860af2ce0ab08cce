/*
 * Code-based Entity Framework 6 configuration that registers the System.Data.SQLite ADO.NET and
 * EF6 provider factories and provider services. It also registers a resolver that maps a
 * connection object to its factory.
 */
using System.Data.Common;
using System.Data.Entity;
using System.Data.Entity.Core.EntityClient;
using System.Data.Entity.Infrastructure;

using System.Data.Entity.Core.Common;
using System.Data.SQLite;
using System.Data.SQLite.EF6;

namespace FatturaElettronicaDB
{
    public class SQLiteConfiguration : DbConfiguration
    {
        public SQLiteConfiguration ()
        {
            // Connect all the entity provider services
            SetProviderFactory("System.Data.SQLite", SQLiteFactory.Instance);
            SetProviderFactory("System.Data.SQLite.EF6", SQLiteProviderFactory.Instance);
            // The provider services come from the EF6 factory but are registered under the
            // System.Data.SQLite invariant name.
            SetProviderServices("System.Data.SQLite", (DbProviderServices)SQLiteProviderFactory.Instance.GetService(typeof(DbProviderServices)));
            // The netstandard build of SQLiteConnection does not name its factory, so EF is told it.
            SetProviderFactoryResolver(new SQLiteFactoryResolver());
        }
    }

    public class SQLiteFactoryResolver : IDbProviderFactoryResolver
    {
        /// <summary>
        /// Returns the SQLite factory for SQLite connections and the entity factory for
        /// EntityConnection; any other connection type gets null.
        /// </summary>
        public DbProviderFactory ResolveProviderFactory(DbConnection connection)
        {
            if (connection is SQLiteConnection)
                return SQLiteFactory.Instance;
            if (connection is EntityConnection)
                return EntityProviderFactory.Instance;
            return null;
        }
    }
}
