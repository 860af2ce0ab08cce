// Stand-in for the vendor's licence service that the Viewer's FatturaLogic asks to validate the profiles'
// activation codes (127.0.0.1:18082). It refuses every code, always.
using System.Net;

namespace StandIn
{
    public class ServizioLicenze : ServerLocale
    {
        public ServizioLicenze(int porta = 18082) : base(porta)
        {
        }

        public static void Main(string[] args)
        {
            int porta = args.Length > 0 ? int.Parse(args[0]) : 18082;
            Esegui(new ServizioLicenze(porta), porta);
        }

        protected override Risposta Gestisci(HttpListenerRequest richiesta, string corpo)
        {
            return Risposta.Errore(403, "0403", "Codice di attivazione non valido");
        }
    }
}
