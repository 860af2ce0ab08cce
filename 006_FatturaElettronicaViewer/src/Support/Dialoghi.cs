using MahApps.Metro.Controls;
using MahApps.Metro.Controls.Dialogs;
using System.Threading.Tasks;

namespace FatturaElettronicaViewer.Support
{
    /// <summary>
    /// The message dialog of the settings, send, notification and attachment windows, with the
    /// settings the other view models use.
    /// </summary>
    public static class Dialoghi
    {
        public static Task<MessageDialogResult> Mostra(MetroWindow window, string titolo, string messaggio, MessageDialogStyle dialogStyle = MessageDialogStyle.Affirmative, string affirmativaButtonText = "Ok", string negativeButtonText = "Annulla")
        {
            var settings = new MetroDialogSettings()
            {
                AffirmativeButtonText = affirmativaButtonText,
                NegativeButtonText = negativeButtonText,
                ColorScheme = MetroDialogColorScheme.Accented,
                DialogResultOnCancel = MessageDialogResult.Canceled
            };
            return DialogManager.ShowMessageAsync(window, titolo, messaggio, dialogStyle, settings);
        }
    }
}
