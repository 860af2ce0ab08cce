/*
 * Maps a notification and its outcome to the NotificaXml table and builds the SQL that inserts or
 * updates it. Each date lives in a text column and is reached through an unmapped nullable
 * DateTime property. The reception and delivery setters also fill integer year and month columns,
 * so the three columns stay together only when written through those properties. SqlAddCommand
 * replaces clashing rows. SqlEditCommand updates rows by MessageId rather than by Id.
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
    [Table(Name="NotificaXml")]
    public class NotificaXml : Base.TableBase
    {
        [Column(DbType = "INTEGER", Name = "Id", IsPrimaryKey = true, IsDbGenerated = true)]
        [Key]
        public int Id { get; set; }

        [Column(DbType = "INTEGER", Name="MessageId")]
        public long MessageId { get; set; }

        [Column(DbType = "INTEGER", Name="IdentificativoSdi")]
        public long IdentificativoSdi { get; set; }

        [Column(DbType = "TEXT", Name="NomeFile")]
        public string NomeFile { get; set; }

        /// <summary>
        /// These are the same two-letter codes that DescrizioneNotifica.Descrizione turns into
        /// text.
        /// </summary>
        [Column(DbType = "TEXT", Name="TipoNotifica")]
        public string TipoNotifica { get; set; } //RC, NS, MC, NE, MT, EC, SE, DT, AT

        [Column(DbType="TEXT", Name="Esito")]
        public string Esito { get; set; }

        [Column(DbType = "TEXT", Name="EsitoNumeroFattura")]
        public string EsitoNumeroFattura { get; set; }

        [Column(DbType = "INTEGER", Name="EsitoAnnoFattura")]
        public int EsitoAnnoFattura { get; set; }
        
        [Column(DbType = "INTEGER", Name="EsitoPosizioneFattura")]
        public int EsitoPosizioneFattura { get; set; }
        
        [Column(DbType = "TEXT", Name="EsitoDescrizione")]
        public string EsitoDescrizione { get; set; }

        [Column(DbType = "TEXT", Name="Descrizione")]
        public string Descrizione { get; set; }

        [Column(DbType = "TEXT", Name="Hash")]
        public string Hash { get; set; }

        /// <summary>
        /// The DataOraRicezione setter writes this string; assigning it directly leaves the Anno
        /// and Mese columns unchanged.
        /// </summary>
        [Column(DbType = "TEXT", Name="DataOraRicezioneDB")]
        public string DataOraRicezioneDB { get; set; }

        [Column(DbType = "INTEGER", Name="DataOraRicezioneAnno")]
        public int DataOraRicezioneAnno { get; set; }

        [Column(DbType = "INTEGER", Name="DataOraRicezioneMese")]
        public int DataOraRicezioneMese { get; set; }

        [NotMapped]
        public DateTime? DataOraRicezione
        {
            // Passes the helper's nullable result straight through, unlike NotificaAruba, which
            // swaps a missing value for DateTime.MinValue.
            get{
                return stringToSystemDateTime(DataOraRicezioneDB);
            }
            set
            {
                // Splits one value into three columns: a value with Year 2020 and Month 3 stores
                // its text form, Anno 2020 and Mese 3. Null stores null, 0 and 0, so zero marks a
                // missing date in the integer columns.
                if (value.HasValue)
                {
                    DataOraRicezioneDB = systemDateTimeToString(value.Value);
                    DataOraRicezioneAnno = value.Value.Year;
                    DataOraRicezioneMese = value.Value.Month;
                }
                else
                {
                    DataOraRicezioneDB = null;
                    DataOraRicezioneAnno = 0;
                    DataOraRicezioneMese = 0;
                }
            }
        }

        [Column(DbType = "TEXT", Name="DataOraConsegnaDB")]
        public string DataOraConsegnaDB { get; set; }

        [Column(DbType = "INTEGER", Name = "DataOraConsegnaAnno")]
        public int DataOraConsegnaAnno { get; set; }

        [Column(DbType = "INTEGER", Name = "DataOraConsegnaMese")]
        public int DataOraConsegnaMese { get; set; }

        [NotMapped]
        public DateTime? DataOraConsegna
        {
            get
            {
                return stringToSystemDateTime(DataOraConsegnaDB);
            }
            set
            {
                // Applies the same three-column rule as DataOraRicezione to the consegna columns.
                if (value.HasValue)
                {
                    DataOraConsegnaDB = systemDateTimeToString(value.Value);
                    DataOraConsegnaAnno = value.Value.Year;
                    DataOraConsegnaMese = value.Value.Month;
                }
                else
                {
                    DataOraConsegnaDB = null;
                    DataOraConsegnaAnno = 0;
                    DataOraConsegnaMese = 0;
                }
            }
        }

        [Column(DbType = "TEXT", Name = "DataMessaDisposizioneDB")]
        public string DataMessaDisposizioneDB { get; set; }

        [NotMapped]
        public DateTime? DataMessaDisposizione
        {
            get
            {
                // Uses the date-only helpers rather than the date-time ones used by the other two
                // dates, and has no year or month columns to keep in step.
                return this.stringToSystemDate(DataMessaDisposizioneDB);
            }
            set
            {
                if (value.HasValue)
                {
                    DataMessaDisposizioneDB = systemDateToString(value.Value);                    
                }
                else
                {
                    DataMessaDisposizioneDB = null;
                }
            }
        }

        [Column(DbType = "TEXT", Name="DestinatarioCodice")]
        public string DestinatarioCodice { get; set; }

        [Column(DbType = "TEXT", Name = "DestinatarioDescrizione")]
        public string DestinatarioDescrizione { get; set; }

        public string SqlAddCommand()
        {
            var properties = this.propertiesNamesValues();

            // INSERT OR REPLACE lets a row that clashes with an existing key or unique constraint
            // be replaced instead of raising an error.
            var sqlAdd = String.Format("INSERT OR REPLACE INTO NotificaXml ({0}) VALUES ({1})"
                                        , String.Join(",", properties.Keys)
                                        , String.Join(",", properties.Values));
            return sqlAdd;
        }

        public string SqlEditCommand()
        {
            var properties = this.editPropertiesNamesValues();

            // Updates every row that has this MessageId, not just the row with this Id.
            var sqlEdit = String.Format("UPDATE NotificaXml SET {0} WHERE MessageId = {1}"
                                        , String.Join(",", properties)
                                        , this.MessageId);
            return sqlEdit;
        }
    }
}
