/*
 * Maps one error row, linked to a notification message through MessageId, to the ErroreNotifica
 * table, with its code, description and suggestion. SqlAddCommand builds the SQL text that stores
 * the row. It takes the column names and values from the TableBase helper and joins each side with
 * commas.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data.Linq.Mapping;
using TableAttribute = System.Data.Linq.Mapping.TableAttribute;
using ColumnAttribute = System.Data.Linq.Mapping.ColumnAttribute;
using System.Linq;
using FatturaElettronicaDB.Model.Base;

namespace FatturaElettronicaDB.Model
{
    [Table(Name="ErroreNotifica")]
    public class ErroreNotifica : TableBase
    {
        [Column(DbType = "INTEGER", Name = "Id", IsPrimaryKey = true, IsDbGenerated = true)]
        [Key]
        public int Id { get; set; }

        [Column(DbType = "INTEGER", Name="MessageId")]
        public long MessageId { get; set; }

        [Column(DbType = "TEXT", Name="Codice")]
        public string Codice { get; set; }

        [Column(DbType = "TEXT", Name="Descrizione")]
        public string Descrizione { get; set; }

        [Column(DbType = "TEXT", Name="Suggerimento")]
        public string Suggerimento { get; set; }

        /// <summary>
        /// SQLite's INSERT OR REPLACE means a row that clashes with an existing primary key or
        /// unique constraint replaces that row instead of raising an error.
        /// </summary>
        public string SqlAddCommand()
        {
            var properties = this.propertiesNamesValues();

            var sqlAdd = String.Format("INSERT OR REPLACE INTO ErroreNotifica ({0}) VALUES ({1})"
                                        , String.Join(",", properties.Keys)
                                        , String.Join(",", properties.Values));
            return sqlAdd;
        }
    }
}
