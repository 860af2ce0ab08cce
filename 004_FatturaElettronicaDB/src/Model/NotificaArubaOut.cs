/*
 * Maps outgoing notifications to the NotificaArubaOut table by adding the Id key to the shared
 * NotificaAruba fields. It builds INSERT and UPDATE statements from the TableBase name and value
 * helpers.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Data.Linq.Mapping;
using System.Linq;

namespace FatturaElettronicaDB.Model
{
    [Table(Name = "NotificaArubaOut")]
    public class NotificaArubaOut : NotificaAruba
    {
        [Column(DbType = "INTEGER", Name = "Id", IsPrimaryKey = true, IsDbGenerated = true)]
        [Key]
        public int? Id { get; set; }

        public string SqlAddCommand()
        {
            var properties = this.propertiesNamesValues();

            var sqlAdd = String.Format("INSERT INTO NotificaArubaOut ({0}) VALUES ({1})"
                                        , String.Join(",", properties.Keys)
                                        , String.Join(",", properties.Values));
            return sqlAdd;
        }

        /// <summary>
        /// Joins the assignment pairs from editPropertiesNamesValues into the SET list and targets
        /// the row by Id, so it is meant for an instance whose Id was read from the table.
        /// </summary>
        public string SqlEditCommand()
        {
            var properties = this.editPropertiesNamesValues();

            var sqlEdit = String.Format("UPDATE NotificaArubaOut SET {0} WHERE Id = {1}"
                                        , String.Join(",", properties)
                                        , this.Id);
            return sqlEdit;
        }
    }
}
