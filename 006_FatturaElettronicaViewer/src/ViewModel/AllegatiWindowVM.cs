/*
 * Shows the attachments of one body of an invoice, the body chosen by BodyIndex. The user can open
 * them from a temp copy or save them to a chosen file. The invoice is loaded once, into
 * _jalnorixFattura. Allegati copies that body's attachments in the same order, and removal depends
 * on that order. Adding or removing an attachment edits the ordinary or simplified model in
 * memory. salvaFattura then writes the model over the to-send file, reads the file back and
 * refills the list, so what the user sees is always what was written.
 */
using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;
using FatturaElettronicaLogic;
using FatturaElettronicaLogic.Models;
using FatturaElettronicaLogic.Models.JalnorixFattura;
using FatturaElettronicaViewer.Support;
using Microsoft.Win32;
using System;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Xml;
using AllegatoOrdinaria = FatturaElettronica.Ordinaria.FatturaElettronicaBody.Allegati.Allegati;
using AllegatoSemplificata = FatturaElettronica.Semplificata.FatturaElettronicaBody.Allegati.Allegati;

namespace FatturaElettronicaViewer.ViewModel
{
    /// <summary>
    /// View model of the attachments window: the attachments of the invoice's body, to open or
    /// save; for an invoice still to send they can also be added and removed, and the invoice
    /// file is written again.
    /// </summary>
    public class AllegatiWindowVM : NotifyUIBase
    {
        private FatturaLogic _logic;
        private AllegatiWindow _window;
        private ProfiloUtente _profilo;
        private FatturaMetadata _fattura;
        /// <summary>
        /// The parsed invoice that every handler reads and edits. It stays null until
        /// caricaAllegati finishes, and each save replaces it with the file read back from disk.
        /// </summary>
        private JalnorixFattura _jalnorixFattura;

        public AllegatiWindowVM(AllegatiWindow window, ProfiloUtente profilo, FatturaMetadata fattura)
        {
            _window = window;
            _profilo = profilo;
            _fattura = fattura;
            _logic = new FatturaLogic(this);
            Allegati = new ObservableCollection<Allegato>();
            // caricaAllegati is async void, so the constructor returns before the attachments
            // arrive. A load error shows up as a dialog and is not thrown to the caller.
            caricaAllegati();
        }

        /// <summary>
        /// Filled by mostraAllegati in the model's own order, so row n here is attachment n of the
        /// body.
        /// </summary>
        public ObservableCollection<Allegato> Allegati { get; private set; }

        public Allegato AllegatoSelezionato { get; set; }

        /// <summary>
        /// Only an invoice still to send can be changed, and not a signed (.p7m) file, whose
        /// signature would break.
        /// </summary>
        public bool Modificabile
        {
            get { return _fattura.StatoFattura == StatoFattura.DaInviare && !_fattura.NomeFile.EndsWith(".p7m", StringComparison.OrdinalIgnoreCase); }
        }

        public async void BtnApri_Click(object sender, RoutedEventArgs e)
        {
            if (AllegatoSelezionato == null) return;
            try
            {
                // The temp file takes the attachment's own name, so a second attachment with the
                // same name overwrites the first copy.
                string path = Path.Combine(FatturaGlobal.TempPath, AllegatoSelezionato.NomeAttachemnt);
                File.WriteAllBytes(path, AllegatoSelezionato.Attachment);
                Process.Start(path);
            }
            catch (Exception ex)
            {
                await Dialoghi.Mostra(_window, "Errore apertura allegato", ex.Message);
            }
        }

        public async void BtnSalva_Click(object sender, RoutedEventArgs e)
        {
            if (AllegatoSelezionato == null) return;
            var dlg = new SaveFileDialog();
            dlg.FileName = AllegatoSelezionato.NomeAttachemnt;
            // ShowDialog returns a nullable bool, so a cancel and a null result both skip the
            // write.
            if (dlg.ShowDialog() == true)
            {
                try
                {
                    File.WriteAllBytes(dlg.FileName, AllegatoSelezionato.Attachment);
                }
                catch (Exception ex)
                {
                    await Dialoghi.Mostra(_window, "Errore salvataggio allegato", ex.Message);
                }
            }
        }

        public async void BtnAggiungi_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new OpenFileDialog();
            if (dlg.ShowDialog() != true) return;
            try
            {
                string nome = Path.GetFileName(dlg.FileName);
                // The format is the extension in upper case with the dot removed: "report.pdf"
                // gives "PDF", and a file with no extension gives an empty format.
                string formato = Path.GetExtension(nome).TrimStart('.').ToUpper();
                byte[] contenuto = File.ReadAllBytes(dlg.FileName);
                // When the ordinary model is null, the code edits the simplified one instead.
                var ordinaria = _jalnorixFattura.GetFatturaOrdinaria();
                if (ordinaria != null)
                {
                    // The new attachment is appended to the end of the list of the body that is
                    // shown.
                    ordinaria.FatturaElettronicaBody[_fattura.BodyIndex].Allegati.Add(new AllegatoOrdinaria { NomeAttachment = nome, FormatoAttachment = formato, Attachment = contenuto });
                }
                else
                {
                    _jalnorixFattura.GetFatturaSemplificata().FatturaElettronicaBody[_fattura.BodyIndex].Allegati.Add(new AllegatoSemplificata { NomeAttachment = nome, FormatoAttachment = formato, Attachment = contenuto });
                }
                salvaFattura();
            }
            catch (Exception ex)
            {
                await Dialoghi.Mostra(_window, "Errore aggiunta allegato", ex.Message);
            }
        }

        public async void BtnRimuovi_Click(object sender, RoutedEventArgs e)
        {
            if (AllegatoSelezionato == null) return;
            var res = await Dialoghi.Mostra(_window, "Rimuovi allegato", string.Format("Rimuovere l'allegato {0}?", AllegatoSelezionato.NomeAttachemnt), MahApps.Metro.Controls.Dialogs.MessageDialogStyle.AffirmativeAndNegative, "Rimuovi", "Annulla");
            // Negative, and Canceled (the dialog's result on cancel), both leave the invoice
            // unchanged.
            if (res != MahApps.Metro.Controls.Dialogs.MessageDialogResult.Affirmative) return;
            try
            {
                // The index is valid in the model because the list mirrors it: the third row gives
                // RemoveAt(2).
                int indice = Allegati.IndexOf(AllegatoSelezionato);
                var ordinaria = _jalnorixFattura.GetFatturaOrdinaria();
                if (ordinaria != null)
                {
                    ordinaria.FatturaElettronicaBody[_fattura.BodyIndex].Allegati.RemoveAt(indice);
                }
                else
                {
                    _jalnorixFattura.GetFatturaSemplificata().FatturaElettronicaBody[_fattura.BodyIndex].Allegati.RemoveAt(indice);
                }
                salvaFattura();
            }
            catch (Exception ex)
            {
                await Dialoghi.Mostra(_window, "Errore rimozione allegato", ex.Message);
            }
        }

        /// <summary>
        /// Writes the changed invoice back over its to-send file and reads its attachments again.
        /// </summary>
        private void salvaFattura()
        {
            // The file goes back into the to-send folder of the profile's VAT number and the
            // invoice's year, the same file that Modificabile allows to change.
            string path = Path.Combine(FatturaGlobal.FattureDaInviarePath(_profilo.PartitaIva, _fattura.Anno), _fattura.NomeFile);
            // The using closes the writer before the file is read back; otherwise the read could
            // meet a locked or unflushed file.
            using (var writer = XmlWriter.Create(path, new XmlWriterSettings { Indent = true }))
            {
                var ordinaria = _jalnorixFattura.GetFatturaOrdinaria();
                if (ordinaria != null)
                    ordinaria.WriteXml(writer);
                else
                    _jalnorixFattura.GetFatturaSemplificata().WriteXml(writer);
            }
            // Reading the file back makes the model and the list match exactly what was written.
            _jalnorixFattura = JalnorixFattura.FatturaDaFile(path);
            mostraAllegati();
        }

        private async void caricaAllegati()
        {
            try
            {
                // The body read for the preview is used when there is one; else the invoice is
                // read from its local file, or downloaded.
                _jalnorixFattura = _fattura.GetJalnorixFattura();
                if (_jalnorixFattura == null)
                {
                    // The remote download runs only when the local load returns null.
                    _jalnorixFattura = await _logic.CaricaFatturaLocale(_profilo, _fattura) ?? await _logic.CaricaFatturaRemoto(_profilo, _fattura);
                }
                mostraAllegati();
            }
            catch (Exception ex)
            {
                await Dialoghi.Mostra(_window, "Errore caricamento allegati", ex.Message);
            }
        }

        private void mostraAllegati()
        {
            // Clearing first keeps each refill from adding duplicates after a save.
            Allegati.Clear();
            foreach (var a in _jalnorixFattura.Body[_fattura.BodyIndex].Allegati)
            {
                Allegati.Add(new Allegato { NomeAttachemnt = a.NomeAttachment, AlgoritmoCompressione = a.AlgoritmoCompressione, FormatoAttachment = a.FormatoAttachment, DescrizioneAttachment = a.DescrizioneAttachment, Attachment = a.Attachment });
            }
        }
    }
}
