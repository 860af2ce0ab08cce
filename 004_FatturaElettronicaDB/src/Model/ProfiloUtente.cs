/*
 * Holds one user profile, mapped to the ProfiloUtente table and bound to the UI through
 * NotifyUIBase: VAT number, credential fields, export paths and export options. Property values
 * live in the base class store through GetValue and SetValue. Most setters also raise a change for
 * NomeProfiloSalvato, which appends an asterisk while the profile is unsaved. Data-annotation
 * attributes carry the validation rules, and GetNomeDB derives the per-year database file name
 * from the VAT number.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data.Linq.Mapping;
using TableAttribute = System.Data.Linq.Mapping.TableAttribute;
using ColumnAttribute = System.Data.Linq.Mapping.ColumnAttribute;
using FatturaElettronicaCommon;

namespace FatturaElettronicaDB.Model
{
    [Table(Name = "ProfiloUtente")]
    public class ProfiloUtente : NotifyUIBase
    {
        #region Db

        [Column(DbType = "INTEGER", Name = "Id", IsPrimaryKey = true, IsDbGenerated = true)]
        [Key]
        public int Id { get; set; }

        [Column(DbType = "INTEGER", Name = "Posizione")]
        public int Posizione { get; set; }

        [Column(DbType = "TEXT", Name = "NomeProfilo")]
        [Required(ErrorMessage = "Nome Profilo obbligatorio")]
        public string NomeProfilo
        {
            get { return GetValue(() => NomeProfilo); }
            // Raises NomeProfiloSalvato as well, because that display string embeds the name.
            set {
                SetValue(() => NomeProfilo, value);
                RaisePropertyChanged(() => NomeProfiloSalvato);
            }
        }

        /// <summary>
        /// Reads the stored name and appends " *" when Saved is false, e.g. Profilo1 unsaved shows
        /// Profilo1 *. The other setters raise this property so the marker refreshes.
        /// </summary>
        public string NomeProfiloSalvato
        {
            get { return GetValue(() => NomeProfilo) + (Saved ? "" : " *"); }
        }

        [Column(DbType = "INTEGER", Name = "ServizioIntegrato")]
        public bool ServizioIntegrato
        {
            get { return GetValue(() => ServizioIntegrato); }
            // Every assignment overwrites the credential fields: true fills UsernameAruba and
            // PasswordAruba with fixed strings, and false clears them. Switching off therefore
            // discards what was typed, and switching on replaces it. The setter then raises
            // changes for itself and for CampiCredenzialiVisibili, which hides the credential
            // fields while the integrated service is on.
            set
            {
                SetValue(() => ServizioIntegrato, value);
                if (value)
                {
                    UsernameAruba = "<USERNAME>";
                    PasswordAruba = "<PASSWORD>";
                }
                else
                {
                    UsernameAruba = String.Empty;
                    PasswordAruba = String.Empty;
                }
                RaisePropertyChanged(() => ServizioIntegrato);
                RaisePropertyChanged(() => CampiCredenzialiVisibili);
            }
        }

        [NotMapped]
        public bool CampiCredenzialiVisibili { get { return !ServizioIntegrato; } }

        /// <summary>
        /// Required rejects empty strings by default, so after ServizioIntegrato is set to false
        /// this field and PasswordAruba must be filled in again before the profile validates.
        /// </summary>
        [Column(DbType = "TEXT", Name = "UsernameAruba")]
        [Required(ErrorMessage = "Username obbligatorio")]
        public string UsernameAruba
        {
            get { return GetValue(() => UsernameAruba); }
            set
            {
                SetValue(() => UsernameAruba, value);
                RaisePropertyChanged(() => NomeProfiloSalvato);
            }
        }

        [Column(DbType = "TEXT", Name = "PasswordAruba")]
        [Required(ErrorMessage = "Password obbligatoria")]
        public string PasswordAruba
        {
            get { return GetValue(() => PasswordAruba); }
            set
            {
                SetValue(() => PasswordAruba, value);
                RaisePropertyChanged(() => NomeProfiloSalvato);
            }
        }

        [Column(DbType = "TEXT", Name = "Credenziali")]
        public string Credenziali
        {
            get { return GetValue(() => Credenziali); }
            set
            {
                SetValue(() => Credenziali, value);
                RaisePropertyChanged(() => NomeProfiloSalvato);
            }
        }

        [Column(DbType = "TEXT", Name = "Dominio")]
        public string Dominio
        {
            get { return GetValue(() => Dominio); }
            set
            {
                SetValue(() => Dominio, value);
                RaisePropertyChanged(() => NomeProfiloSalvato);
            }
        }

        /// <summary>
        /// Accepts exactly eleven digits: 12345678901 passes, while ten digits or any letter or
        /// space fails.
        /// </summary>
        [Column(DbType = "TEXT", Name = "PartitaIva")]
        [Required(ErrorMessage = "Partita Iva Obbligatoria")]
        [RegularExpression("^[0-9]{11}$", ErrorMessage = "La partita iva deve contenere 11 cifre")]
        public string PartitaIva
        {
            get { return GetValue(() => PartitaIva); }
            set
            {
                SetValue(() => PartitaIva, value);
                RaisePropertyChanged(() => NomeProfiloSalvato);
            }
        }

        /// <summary>
        /// The EmailAddress validator accepts null, so an unset Pec passes this check.
        /// </summary>
        [Column(DbType = "TEXT", Name = "Pec")]
        [EmailAddress(ErrorMessage = "Il formato della mail inserita non è corretto")]
        public string Pec
        {
            get { return GetValue(() => Pec); }
            set
            {
                SetValue(() => Pec, value);
                RaisePropertyChanged(() => NomeProfiloSalvato);
            }
        }

        [Column(DbType = "TEXT", Name = "PathFattureDaInviare")]
        public string PathFattureDaInviare
        {
            get { return GetValue(() => PathFattureDaInviare); }
            set
            {
                SetValue(() => PathFattureDaInviare, value);
                RaisePropertyChanged(() => NomeProfiloSalvato);
            }
        }

        [Column(DbType = "TEXT", Name = "PathFattureInviateEsporta")]
        public string PathFattureInviateEsporta
        {
            get { return GetValue(() => PathFattureInviateEsporta); }
            set
            {
                SetValue(() => PathFattureInviateEsporta, value);
                RaisePropertyChanged(() => NomeProfiloSalvato);
            }
        }

        [Column(DbType = "TEXT", Name = "PathFattureRicevuteEsporta")]
        public string PathFattureRicevuteEsporta
        {
            get { return GetValue(() => PathFattureRicevuteEsporta); }
            set
            {
                SetValue(() => PathFattureRicevuteEsporta, value);
                RaisePropertyChanged(() => NomeProfiloSalvato);
            }
        }

        [Column(DbType = "INTEGER", Name = "AutomatizzaEsportazione")]
        public bool AutomatizzaEsportazione
        {
            get { return GetValue(() => AutomatizzaEsportazione); }
            set
            {
                SetValue(() => AutomatizzaEsportazione, value);
                // Turning automation off also forces CreaSottocartella to false by calling
                // SetValue directly, bypassing the CreaSottocartella setter, so the subfolder
                // option cannot stay on without automation. Turning automation on leaves
                // CreaSottocartella as it was.
                if (!value)
                {
                    SetValue(() => CreaSottocartella, false);
                }
                RaisePropertyChanged(() => NomeProfiloSalvato);
            }
        }
        
        [Column(DbType = "INTEGER", Name = "RinominaFileEsportati")]
        public bool RinominaFileEsportati        
        {
            get { return GetValue(() => RinominaFileEsportati); }
            set
            {
                SetValue(() => RinominaFileEsportati, value);
                RaisePropertyChanged(() => NomeProfiloSalvato);
            }
        }

        [Column(DbType = "INTEGER", Name = "CreaSottocartella")]
        public bool CreaSottocartella        
        {
            get { return GetValue(() => CreaSottocartella); }
            set
            {
                SetValue(() => CreaSottocartella, value);
                RaisePropertyChanged(() => NomeProfiloSalvato);
            }
        }

        #endregion Db

        #region NoDb

        /// <summary>
        /// Builds the yearly database file name from PartitaIva, e.g. 12345678901 and 2024 give
        /// 12345678901_2024.sqlite.
        /// </summary>
        public string GetNomeDB(int anno)
        {
            return this.PartitaIva + "_" + anno + ".sqlite";
        }

        public bool GetIsSalvato()
        {
            return Saved;
        }

        /// <summary>
        /// Updates the Saved flag and raises NomeProfiloSalvato, so the asterisk appears or
        /// disappears in the bound display.
        /// </summary>
        public void SetIsSalvato(bool isSalvato)
        {
            Saved = isSalvato;
            RaisePropertyChanged(() => NomeProfiloSalvato);
        }

        #endregion NoDb
    }
}
