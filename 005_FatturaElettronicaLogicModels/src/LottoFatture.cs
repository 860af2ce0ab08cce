/*
 * Observable record of one batch of invoices: VAT number, year, batch number, invoice count and a
 * code. Every property keeps its value through the base class's GetValue/SetValue, keyed by the
 * property expression, and raises a change notification after each set so bound views refresh. The
 * parameterless constructor leaves every value unset. The other constructor fills all five through
 * the setters, so each assignment also notifies.
 */
using FatturaElettronicaCommon;
using System.Linq.Expressions;

namespace FatturaElettronicaLogic.Models
{
    public class LottoFatture : NotifyUIBase
    {
        public LottoFatture()
        { }

        public LottoFatture(string piva, int anno, int lotto, int numfatt, string codice)
        {
            PartitaIva = piva;
            Anno = anno;
            Lotto = lotto;
            NumeroFatture = numfatt;
            Codice = codice;
        }

        public string PartitaIva
        {
            get
            {
                return GetValue(() => PartitaIva);
            }
            set
            {
                SetValue(() => PartitaIva, value);
                RaisePropertyChanged(() => PartitaIva);
            }
        }

        public int Anno
        {
            get
            {
                return GetValue(() => Anno);
            }
            set
            {
                SetValue(() => Anno, value);
                RaisePropertyChanged(() => Anno);
            }
        }

        public int Lotto
        {
            get
            {
                return GetValue(() => Lotto);
            }
            set
            {
                SetValue(() => Lotto, value);
                RaisePropertyChanged(() => Lotto);
            }
        }

        public int NumeroFatture
        {
            get
            {
                return GetValue(() => NumeroFatture);
            }
            set
            {
                SetValue(() => NumeroFatture, value);
                RaisePropertyChanged(() => NumeroFatture);
            }
        }

        public string Codice
        {
            get
            {
                return GetValue(() => Codice);
            }
            set
            {
                SetValue(() => Codice, value);
                RaisePropertyChanged(() => Codice);
            }
        }
    }
}
