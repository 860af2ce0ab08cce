/*
 * Maps a received invoice row of the FatturaArubaIn table for both LINQ to SQL attributes and
 * Entity Framework, and builds INSERT and UPDATE text from the values that the FatturaAruba
 * helpers return. The aliases pick the System.Data.Linq.Mapping Table and Column attributes, since
 * System.ComponentModel.DataAnnotations.Schema, also imported, defines types with the same names.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data.Linq.Mapping;
using TableAttribute = System.Data.Linq.Mapping.TableAttribute;
using ColumnAttribute = System.Data.Linq.Mapping.ColumnAttribute;

namespace FatturaElettronicaDB.Model
{
    [Table(Name = "FatturaArubaIn")]
    public class FatturaArubaIn : FatturaAruba
    {
        [Column(Name = "Id", IsDbGenerated = true, IsPrimaryKey = true, DbType = "INTEGER")]
        [Key]
        public int? Id { get; set; }

        [Column(Name = "SenderDescription", DbType = "TEXT")]
        public string SenderDescription { get; set; }

        [Column(Name = "SenderCountryCode", DbType = "TEXT")]
        public string SenderCountryCode { get; set; }

        [Column(Name = "SenderVatCode", DbType = "TEXT")]
        public string SenderVatCode { get; set; }

        [Column(Name = "SenderFiscalCode", DbType = "TEXT")]
        public string SenderFiscalCode { get; set; }

        /// <summary>
        /// Stored in an INTEGER column; the version 4 schema step set it to 0 on rows that already
        /// existed.
        /// </summary>
        [Column(Name = "Letta", DbType = "INTEGER")]
        public bool Letta { get; set; }

        [Column(Name = "Stampata", DbType = "INTEGER")]
        public bool Stampata { get; set; }

        [Column(Name = "DataStampaDB", DbType = "TEXT")]
        public string DataStampaDB { get; set; }

        /// <summary>
        /// Not mapped by Entity Framework: reads and writes the persisted DataStampaDB text, and
        /// when the conversion gives null the getter returns DateTime.MinValue instead.
        /// </summary>
        [NotMapped]
        public System.DateTime DataStampa { get { return stringToSystemDateTime(DataStampaDB) ?? (System.DateTime.MinValue); } set { DataStampaDB = systemDateTimeToString(value); } }

        public string SqlAddCommand()
        {
            // Mi restituice una lista di coppie chiave => valore dove la chiave
            // e' il nome tabella/campo e il valore il contenuto da inserire 
            Dictionary<string, string> fieldValue = propertiesNamesValues();

            // Keys and Values of one Dictionary enumerate in the same order, so each column name
            // lines up with its value.
            return string.Format("INSERT INTO FatturaArubaIn ({0}) VALUES ({1})", string.Join(",", fieldValue.Keys), string.Join(",", fieldValue.Values));
        }

        public string SqlEditCommand()
        {
            // Restituice le linee del comando come ad esempio
            // CAMPO = 'VALORE'
            // GIORNO = '01'
            List<string> linesCommand = editPropertiesNamesValues();
            // Id must hold a value here, because a null Id is formatted as empty text after "Id
            // =".
            return string.Format("UPDATE FatturaArubaIn SET {0} WHERE Id = {1}", string.Join(",", linesCommand), Id);
        }
    }
}
