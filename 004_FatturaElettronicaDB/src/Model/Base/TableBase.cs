using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using ColumnAttribute = System.Data.Linq.Mapping.ColumnAttribute;

namespace FatturaElettronicaDB.Model.Base
{
    /// <summary>
    /// Base of the tables written with raw SQL: date texts as stored in the TEXT columns, and the
    /// column/value lists of the [Column] properties (key columns left out) as SQL literals.
    /// </summary>
    public abstract class TableBase
    {
        const string FormatoDataOra = "yyyy-MM-dd HH:mm:ss";
        const string FormatoData = "yyyy-MM-dd";

        protected DateTime? stringToSystemDateTime(string text)
        {
            DateTime d;
            return DateTime.TryParseExact(text, FormatoDataOra, CultureInfo.InvariantCulture, DateTimeStyles.None, out d) ? d : (DateTime?)null;
        }

        protected string systemDateTimeToString(DateTime value)
        {
            return value.ToString(FormatoDataOra, CultureInfo.InvariantCulture);
        }

        protected DateTime? stringToSystemDate(string text)
        {
            DateTime d;
            return DateTime.TryParseExact(text, FormatoData, CultureInfo.InvariantCulture, DateTimeStyles.None, out d) ? d : (DateTime?)null;
        }

        protected string systemDateToString(DateTime value)
        {
            return value.ToString(FormatoData, CultureInfo.InvariantCulture);
        }

        /// <summary>Column name → SQL literal, in property order.</summary>
        protected Dictionary<string, string> propertiesNamesValues()
        {
            var result = new Dictionary<string, string>();
            foreach (var p in GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
            {
                var column = p.GetCustomAttribute<ColumnAttribute>(true);
                if (column == null || column.IsPrimaryKey || column.IsDbGenerated)
                    continue;
                result[column.Name ?? p.Name] = sqlLiteral(p.GetValue(this));
            }
            return result;
        }

        /// <summary>"COLUMN = literal" for each column, as joined after SET.</summary>
        protected List<string> editPropertiesNamesValues()
        {
            return propertiesNamesValues().Select(kv => kv.Key + " = " + kv.Value).ToList();
        }

        static string sqlLiteral(object value)
        {
            if (value == null) return "NULL";
            if (value is string s) return "'" + s.Replace("'", "''") + "'";
            if (value is bool b) return b ? "1" : "0";
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }
    }
}
