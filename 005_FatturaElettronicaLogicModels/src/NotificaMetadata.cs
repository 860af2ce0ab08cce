/*
 * Exposes a stored notification record to the UI as read-only text, reading each property straight
 * from the wrapped NotificaAruba on every access. A wrapped record is needed, and the
 * parameterless constructor leaves it null.
 */
using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;
using System.Linq.Expressions;

namespace FatturaElettronicaLogic.Models
{
    public class NotificaMetadata : NotifyUIBase
    {
        private NotificaAruba _notificaAruba;

        public NotificaMetadata()
        {
        }

        public NotificaMetadata(NotificaAruba notificaAruba)
        {
            _notificaAruba = notificaAruba;
        }

        public string NomeNotifica
        {
            get
            {
                // Example: file "N.xml" with DocType "RC" gives "<date dd/MM/yyyy HH:mm:ss> -
                // N.xml - [RC] " followed by the description looked up for RC.
                return string.Format("{0} - {1} - [{2}] {3}", _notificaAruba.Date.ToString("dd/MM/yyyy HH:mm:ss"), NomeFile, _notificaAruba.DocType, DescrizioneNotifica.Descrizione(_notificaAruba.DocType));
            }
        }

        public string NomeFile
        {
            get
            {
                return _notificaAruba.Filename;
            }
        }

        public string DocType
        {
            get
            {
                return _notificaAruba.DocType;
            }
        }

        public string NomeFileLocale
        {
            get
            {
                return _notificaAruba.LocalFilename;
            }
        }
    }
}
