/*
 * Maps one setting row of the Impostazioni table: a Key and its Value, both VARCHAR and both
 * Required, under a database-generated Id. It does not derive from TableBase and builds no SQL of
 * its own.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data.Linq.Mapping;
using TableAttribute = System.Data.Linq.Mapping.TableAttribute;
using ColumnAttribute = System.Data.Linq.Mapping.ColumnAttribute;

namespace FatturaElettronicaDB.Model
{
    [Table(Name = "Impostazioni")]
    public class Impostazione
    {
        [Column(DbType = "INTEGER", Name = "Id", IsPrimaryKey = true, IsDbGenerated = true)]
        [Key]
        public int Id { get; set; }

        [Column(DbType = "VARCHAR", Name = "Key")]
        [Required]
        public string Key { get; set; }

        [Column(DbType = "VARCHAR", Name = "Value")]
        [Required]
        public string Value { get; set; }
    }
}
