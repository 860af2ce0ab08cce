using System.ComponentModel.DataAnnotations;
using System.Data.Linq.Mapping;
using System.Linq;

using FatturaElettronicaDB.Model.Base;

namespace FatturaElettronicaDB.Model
{
    [Table(Name = "CodiceAttivazione")]
    public class CodiceAttivazione : TableBase
    {
        [Column(Name = "Id", IsDbGenerated = true, IsPrimaryKey = true, DbType = "INTEGER")]
        [Key]
        public int Id { get; set; }

        [Column(Name = "Codice", DbType = "TEXT")]
        public string Codice { get; set; }

        /// <summary>
        /// Prende in input le proprieta di questa istanza e
        /// genera la stringa sql per l'aggiunta ell'elemento
        /// alla tabella
        /// </summary>
        /// <returns>La stringa da utilizzare per l'aggiunta nel db</returns>
        public string SqlAddCommand()
        {
            // Mi restituice una lista di coppie chiave => valore dove la chiave
            // e' il nome tabella/campo e il valore il contenuto da inserire 
            var fieldValue = propertiesNamesValues();

            return string.Format("INSERT INTO CodiceAttivazione ({0}) VALUES ({1})", string.Join(",", fieldValue.Keys), string.Join(",", fieldValue.Values));
        }

        /// <summary>
        /// Preso in input l'id dell'elemento e le proprieta comprese le modifiche,
        /// genero la stringa da utilizzare per l'aggiornamento del database
        /// </summary>
        /// <returns>La stringa da utilizzare per l'aggiornamento nel db</returns>
        public string SqlEditCommand()
        {
            // Restituisce le linee del comando come ad esempio
            // CAMPO = 'VALORE'
            // GIORNO = '01'
            var linesCommand = editPropertiesNamesValues();
            return string.Format("UPDATE CodiceAttivazione SET {0} WHERE Id = {1}", string.Join(",", linesCommand), Id);
        }
    }
}
