/*
 * Edits the user's profiles through one GlobalDbContext that stays open as long as the window. The
 * constructor attaches the existing profiles, and new or deleted profiles are only marked on the
 * context. Salva runs the data-annotation rules on every profile before it calls SaveChanges, so
 * one invalid profile blocks the save of all of them. Each change of ProfiloSelezionato, and each
 * successful save, reloads that profile's activation lots. Chiudi must be called when the window
 * closes, to dispose the context.
 */
using FatturaElettronicaCommon;
using FatturaElettronicaDB;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic;
using FatturaElettronicaLogic.Models;
using FatturaElettronicaViewer.Support;
using MahApps.Metro.Controls.Dialogs;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Windows;

namespace FatturaElettronicaViewer.ViewModel
{
    /// <summary>
    /// View model of the settings window: the user's profiles, edited, added and removed in the
    /// global database and saved together once they pass their validation rules, and the
    /// activation codes of the selected profile.
    /// </summary>
    public class ImpostazioniWindowVM : NotifyUIBase
    {
        private FatturaLogic _logic;
        private ImpostazioniWindow _window;
        /// <summary>
        /// Tracks every pending add, remove and edit until BtnSalva_Click saves them.
        /// </summary>
        private GlobalDbContext _db;
        private ProfiloUtente _profiloSelezionato;
        private string _nuovoCodice = string.Empty;

        public ImpostazioniWindowVM(ImpostazioniWindow window)
        {
            _window = window;
            _logic = new FatturaLogic(this);
            _db = GlobalDbContext.Instance();
            // The profiles of the main window's tree, in its order, attached so that Salva writes
            // their edits.
            Profili = new ObservableCollection<ProfiloUtente>(_logic.ListaProfiliUtente());
            foreach (var p in Profili)
            {
                _db.ProfiliUtente.Attach(p);
            }
            Lotti = new ObservableCollection<LottoFatture>();
            // Setting the property, rather than the field, loads the lots of the first profile;
            // with no profiles it is null and Lotti stays empty.
            ProfiloSelezionato = Profili.FirstOrDefault();
        }

        public ObservableCollection<ProfiloUtente> Profili { get; private set; }

        public ObservableCollection<LottoFatture> Lotti { get; private set; }

        public ProfiloUtente ProfiloSelezionato
        {
            get { return _profiloSelezionato; }
            set
            {
                _profiloSelezionato = value;
                RaisePropertyChanged(() => ProfiloSelezionato);
                caricaLotti();
            }
        }

        public string NuovoCodice
        {
            get { return _nuovoCodice; }
            set
            {
                _nuovoCodice = value;
                RaisePropertyChanged(() => NuovoCodice);
            }
        }

        public void BtnNuovo_Click(object sender, RoutedEventArgs e)
        {
            // The new profile's Posizione is one past the highest: positions 1, 2 and 5 give 6,
            // and an empty list gives 1. Its Id stays 0 until it is saved, so caricaLotti skips
            // it.
            var p = new ProfiloUtente { NomeProfilo = "Nuovo profilo", Posizione = Profili.Count == 0 ? 1 : Profili.Max(x => x.Posizione) + 1 };
            _db.ProfiliUtente.Add(p);
            Profili.Add(p);
            ProfiloSelezionato = p;
        }

        public async void BtnElimina_Click(object sender, RoutedEventArgs e)
        {
            var p = _profiloSelezionato;
            if (p == null) return;
            var res = await Dialoghi.Mostra(_window, "Elimina profilo", string.Format("Eliminare il profilo {0}? L'eliminazione diventa definitiva con Salva.", p.NomeProfilo), MessageDialogStyle.AffirmativeAndNegative, "Elimina", "Annulla");
            if (res != MessageDialogResult.Affirmative) return;
            // Removing a profile that was added and never saved only stops the context from
            // tracking it, so nothing reaches the database.
            _db.ProfiliUtente.Remove(p);
            Profili.Remove(p);
            ProfiloSelezionato = Profili.FirstOrDefault();
        }

        public async void BtnSalva_Click(object sender, RoutedEventArgs e)
        {
            var errori = new List<string>();
            foreach (var p in Profili)
            {
                var risultati = new List<ValidationResult>();
                // With the last argument true, every validation attribute is checked, not only the
                // required fields.
                if (!Validator.TryValidateObject(p, new ValidationContext(p), risultati, true))
                {
                    // Each message names its profile, for example "Nuovo profilo: " followed by
                    // the rule's error.
                    errori.AddRange(risultati.Select(r => string.Format("{0}: {1}", p.NomeProfilo, r.ErrorMessage)));
                }
            }
            if (errori.Count > 0)
            {
                await Dialoghi.Mostra(_window, "Errori Profili", string.Join("\r\n", errori));
                return;
            }
            try
            {
                _db.SaveChanges();
            }
            catch (Exception ex)
            {
                // The innermost exception's message is shown, since that is the deepest cause in
                // the chain.
                while (ex.InnerException != null)
                {
                    ex = ex.InnerException;
                }
                await Dialoghi.Mostra(_window, "Errore salvataggio profili", ex.Message);
                return;
            }
            foreach (var p in Profili)
            {
                // Profiles are marked as saved only after SaveChanges succeeds, which is what
                // BtnAggiungiCodice_Click checks.
                p.SetIsSalvato(true);
            }
            // A profile that was just inserted now has an Id, so its lots can be loaded.
            caricaLotti();
        }

        /// <summary>
        /// Stores the typed code in the profile's database of the current year; the licence
        /// service then tells which lot of invoices it activates.
        /// </summary>
        public async void BtnAggiungiCodice_Click(object sender, RoutedEventArgs e)
        {
            var p = _profiloSelezionato;
            if (p == null || string.IsNullOrWhiteSpace(_nuovoCodice)) return;
            // The code goes into a database named after the profile, so the profile must exist and
            // be saved first.
            if (p.Id == 0 || !p.GetIsSalvato())
            {
                await Dialoghi.Mostra(_window, "Codice Attivazione", "Salvare il profilo prima di inserire il codice di attivazione.");
                return;
            }
            try
            {
                // The database is the one for the current calendar year, so a code entered in
                // January goes to the new year's database.
                using (var db = UserDbContext.Instance(p.GetNomeDB(DateTime.Now.Year)))
                {
                    // The code is trimmed before it is stored: "  ABC " is stored as "ABC".
                    db.CodiciAttivazione.Add(new CodiceAttivazione { Codice = _nuovoCodice.Trim() });
                    db.SaveChanges();
                }
            }
            catch (Exception ex)
            {
                await Dialoghi.Mostra(_window, "Errore salvataggio codice", ex.Message);
                return;
            }
            // The box is cleared only on success, so after an error the user can retry the same
            // code.
            NuovoCodice = string.Empty;
            caricaLotti();
        }

        public void Chiudi()
        {
            _db.Dispose();
        }

        private async void caricaLotti()
        {
            // The list is cleared even when no profile is selected, or the selected one has Id 0,
            // so stale lots never remain.
            Lotti.Clear();
            var p = _profiloSelezionato;
            if (p == null || p.Id == 0) return;
            try
            {
                foreach (var l in await _logic.GetCodiciAttivazioneUtente(p))
                {
                    Lotti.Add(l);
                }
            }
            catch (Exception ex)
            {
                await Dialoghi.Mostra(_window, "Errore codici attivazione", ex.Message);
            }
        }
    }
}
