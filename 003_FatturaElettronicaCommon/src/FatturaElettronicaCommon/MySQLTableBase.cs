/*
 * Converts between DateTime and yyyy-MM-dd text; SQLDateToDateTime reads year, month and day at
 * fixed positions, ignoring separators and anything after them.
 */
using System;

namespace FatturaElettronicaCommon
{
    public class MySQLTableBase
    {
        public DateTime SQLDateToDateTime(string sqlDate)
        {
            int anno = int.Parse(sqlDate.Substring(0, 4));
            int mese = int.Parse(sqlDate.Substring(5, 2));
            int giorno = int.Parse(sqlDate.Substring(8, 2));

            return new DateTime(anno, mese, giorno);
        }

        public string DateTimeToSQLDate(DateTime dtDate)
        {
            return dtDate.ToString("yyyy-MM-dd");
        }

        public MySQLTableBase(){ }
    }
}
