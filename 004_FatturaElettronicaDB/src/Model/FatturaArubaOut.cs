/*
 * Maps a sent invoice row of FatturaArubaOut, adding receiver details, the original file name and
 * a send date to the FatturaAruba fields. It builds INSERT and UPDATE SQL text from its property
 * values. Like FatturaArubaIn, it carries LINQ to SQL Column attributes alongside the Entity
 * Framework Key and NotMapped attributes. The aliases select the LINQ to SQL attribute types where
 * the two namespaces share names.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data.Linq.Mapping;
using TableAttribute = System.Data.Linq.Mapping.TableAttribute;
using ColumnAttribute = System.Data.Linq.Mapping.ColumnAttribute;
using System.Linq;

namespace FatturaElettronicaDB.Model
{
    [Table(Name = "FatturaArubaOut")]
    public class FatturaArubaOut : FatturaAruba
    {        
        [Column(DbType = "INTEGER", Name = "Id", IsPrimaryKey = true, IsDbGenerated = true)]
        [Key]
        public int? Id { get; set; }

        [Column(DbType = "TEXT", Name = "FilenameOriginale")]        
        public string FilenameOriginale { get; set; }
       
        [Column(DbType = "TEXT", Name = "ReceiverDescription")]
        public string ReceiverDescription { get; set; }

        [Column(DbType = "TEXT", Name = "ReceiverCountryCode")]
        public string ReceiverCountryCode { get; set; }

        [Column(DbType = "TEXT", Name = "ReceiverVatCode")]
        public string ReceiverVatCode { get; set; }

        [Column(DbType = "TEXT", Name = "ReceiverFiscalCode")]
        public string ReceiverFiscalCode { get; set; }

        /// <summary>
        /// Text column added by schema version 4, whose step copied LastUpdateDB into it for rows
        /// that already existed.
        /// </summary>
        [Column(DbType = "TEXT", Name = "DataInvioDB")]
        public string DataInvioDB { get; set; }

        /// <summary>
        /// Not mapped by Entity Framework; converts to and from DataInvioDB, giving
        /// DateTime.MinValue when the stored text converts to null.
        /// </summary>
        [NotMapped]
        public DateTime DataInvio
        {
            get
            {
                var d = this.stringToSystemDateTime(this.DataInvioDB);
                if (!d.HasValue) return DateTime.MinValue;

                return d.Value;
            }
            set
            {
                this.DataInvioDB = this.systemDateTimeToString(value);
            }
        }

        public string SqlAddCommand()
        {
            var properties = this.propertiesNamesValues();

            // Column names and values come from the same dictionary, whose Keys and Values share
            // one order, so the nth column matches the nth value.
            var sqlAdd = String.Format("INSERT INTO FatturaArubaOut ({0}) VALUES ({1})"
                                        , String.Join(",", properties.Keys)
                                        , String.Join(",", properties.Values));
            return sqlAdd;
        }

        public string SqlEditCommand()
        {
            var properties = this.editPropertiesNamesValues();

            // As in FatturaArubaIn, a null Id leaves nothing after "Id =", so this needs a row
            // that already has its Id.
            var sqlEdit = String.Format("UPDATE FatturaArubaOut SET {0} WHERE Id = {1}"
                                        , String.Join(",", properties)
                                        , this.Id);
            return sqlEdit;
        }

        /// <summary>
        /// Property names kept as text; each matches the Column Name given on its property above.
        /// </summary>
        public static string PROP_Id = "Id";        
        
        public static string PROP_ReceiverDescription = "ReceiverDescription";
        public static string PROP_ReceiverCountryCode = "ReceiverCountryCode";
        public static string PROP_ReceiverVatCode = "ReceiverVatCode";
        public static string PROP_ReceiverFiscalCode = "ReceiverFiscalCode";
    }
}
