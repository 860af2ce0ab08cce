// Stand-in support shared by the three service stand-ins of the Viewer (provider, licence, update site; the other two reference this project):
// a small HTTP server that listens on the loopback address only.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;

namespace StandIn
{
    public class Risposta
    {
        public int Stato = 200;
        public string Tipo = "application/json; charset=utf-8";
        public byte[] Corpo;

        public static Risposta Json(object valore, int stato = 200)
        {
            return new Risposta { Stato = stato, Corpo = Encoding.UTF8.GetBytes(new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.Serialize(valore)) };
        }

        public static Risposta Errore(int stato, string codice, string descrizione)
        {
            return Json(new Dictionary<string, object> { { "codice", codice }, { "descrizione", descrizione } }, stato);
        }
    }

    public abstract class ServerLocale
    {
        readonly HttpListener _listener = new HttpListener();

        protected ServerLocale(int porta)
        {
            _listener.Prefixes.Add("http://127.0.0.1:" + porta + "/");
        }

        protected abstract Risposta Gestisci(HttpListenerRequest richiesta, string corpo);

        public void Avvia()
        {
            _listener.Start();
            new Thread(() =>
            {
                while (_listener.IsListening)
                {
                    HttpListenerContext c;
                    try { c = _listener.GetContext(); }
                    catch (Exception) { return; }
                    ThreadPool.QueueUserWorkItem(_ => rispondi(c));
                }
            }) { IsBackground = true }.Start();
        }

        public void Ferma()
        {
            _listener.Close();
        }

        void rispondi(HttpListenerContext c)
        {
            Risposta r;
            try
            {
                string corpo;
                using (var reader = new StreamReader(c.Request.InputStream, Encoding.UTF8))
                    corpo = reader.ReadToEnd();
                r = Gestisci(c.Request, corpo) ?? Risposta.Errore(404, "0404", "Risorsa non trovata: " + c.Request.Url.AbsolutePath);
            }
            catch (Exception ex)
            {
                r = Risposta.Errore(500, "0500", ex.Message);
            }
            c.Response.StatusCode = r.Stato;
            c.Response.ContentType = r.Tipo;
            c.Response.ContentLength64 = r.Corpo.Length;
            c.Response.OutputStream.Write(r.Corpo, 0, r.Corpo.Length);
            c.Response.Close();
        }

        // Runs a stand-in from the command line until the process is stopped.
        protected static void Esegui(ServerLocale server, int porta)
        {
            server.Avvia();
            Console.WriteLine("In ascolto su http://127.0.0.1:" + porta + "/");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
