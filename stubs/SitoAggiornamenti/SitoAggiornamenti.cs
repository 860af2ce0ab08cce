// Stand-in for the Viewer's update site (127.0.0.1:18083): it serves the files of a folder of its own,
// the version file (FatturaGlobal.FileAggiornamento) and the installers it names.
using System.IO;
using System.Net;

namespace StandIn
{
    public class SitoAggiornamenti : ServerLocale
    {
        readonly string _cartella;

        public SitoAggiornamenti(string cartella, int porta = 18083) : base(porta)
        {
            _cartella = cartella;
        }

        public static void Main(string[] args)
        {
            int porta = args.Length > 1 ? int.Parse(args[1]) : 18083;
            Esegui(new SitoAggiornamenti(args.Length > 0 ? args[0] : "aggiornamenti", porta), porta);
        }

        protected override Risposta Gestisci(HttpListenerRequest richiesta, string corpo)
        {
            var file = Path.Combine(_cartella, Path.GetFileName(richiesta.Url.AbsolutePath));
            if (richiesta.HttpMethod != "GET" || !File.Exists(file))
                return null;
            return new Risposta { Tipo = "application/octet-stream", Corpo = File.ReadAllBytes(file) };
        }
    }
}
