// Stand-in for the shop's REST API (api.php) that ValtaZa calls: a small HTTP server on
// http://localhost:81/WellaTro/REST/api.php/ that does the work on the files of its data folder
// (ftp/ folders, tmpFile/, Images/, table definitions, tables/, orders/, users.json).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ShopRestApi
{
    public class ShopServer : IDisposable
    {
        public const string Prefix = "http://localhost:81/WellaTro/REST/";
        readonly HttpListener listener = new HttpListener();
        readonly string root;
        readonly Dictionary<string, string> sessions = new Dictionary<string, string>(); // session cookie -> csrf
        readonly HashSet<string> temporary = new HashSet<string>(); // server files to delete once used

        public ShopServer(string dataFolder)
        {
            root = Path.GetFullPath(dataFolder);
            listener.Prefixes.Add(Prefix);
        }

        public static void Main(string[] args)
        {
            var folder = args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");
            new ShopServer(folder).Start();
            Console.WriteLine("Shop REST stand-in on " + Prefix + "api.php/ with data in " + folder);
            Thread.Sleep(Timeout.Infinite);
        }

        public void Start()
        {
            listener.Start();
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext ctx;
                    try { ctx = listener.GetContext(); } catch { return; }
                    Handle(ctx);
                }
            }) { IsBackground = true }.Start();
        }

        public void Dispose() { listener.Close(); }

        void Handle(HttpListenerContext ctx)
        {
            var response = ctx.Response;
            object reply;
            try
            {
                var body = new StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd();
                var req = JObject.Parse(body.Length == 0 ? "{}" : body);
                var cookie = ctx.Request.Cookies["PHPSESSID"];
                var csrf = cookie == null ? null : sessions.TryGetValue(cookie.Value, out var c) ? c : null;
                var path = ctx.Request.Url.AbsolutePath;
                if (path.EndsWith("/api.php/") && req["username"] != null)
                    reply = Login(req, response);
                else if (path.EndsWith("/api.php/") && csrf != null)
                {
                    sessions.Remove(cookie.Value);
                    reply = "Logout eseguito";
                }
                else if (path.EndsWith("/api.php/updateData") && csrf != null && csrf == ctx.Request.QueryString["csrf"])
                    reply = Update((string)req["func"], req["params"] as JObject);
                else
                {
                    response.StatusCode = 403;
                    reply = "Sessione o csrf non validi";
                }
            }
            catch (Exception ex)
            {
                reply = Result(1, ex.Message);
            }
            var bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(reply));
            response.ContentType = "application/json";
            response.ContentLength64 = bytes.Length;
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.Close();
        }

        string Login(JObject req, HttpListenerResponse response)
        {
            var users = JObject.Parse(File.ReadAllText(Path.Combine(root, "users.json")));
            var password = users.Value<string>((string)req["username"]);
            if (password == null || password != (string)req["password"])
                return "Credenziali non valide";
            var id = Guid.NewGuid().ToString("N");
            var csrf = "csrf_" + Guid.NewGuid().ToString("N");
            sessions[id] = csrf;
            response.AppendHeader("Set-Cookie", "PHPSESSID=" + id + "; path=/");
            return csrf;
        }

        static object Result(int status, string message, object data = null)
        {
            return new { status, message, data };
        }

        string Full(string name) { return Path.Combine(root, name); }

        object Update(string func, JObject p)
        {
            switch (func)
            {
                case "get_ftp_files_list": return ListFtp((string)p["ftp_subfolder"]);
                case "load_ftp_file": return LoadFtpFile((string)p["ftp_filename"], (string)p["server_filename"], (long)p["file_size"], (bool)p["delete_tmpFile"]);
                case "get_update_files": return SplitFile((string)p["serverFilename"]);
                case "update_table": return UpdateTable("tmpFile/" + (string)p["filename"], (string)p["json_table"]);
                case "process_orders": return ProcessOrders();
                default: return Result(1, "Funzione sconosciuta: " + func);
            }
        }

        object ListFtp(string subfolder)
        {
            var dir = new DirectoryInfo(Full(Path.Combine("ftp", subfolder)));
            if (!dir.Exists)
                return Result(1, "Cartella ftp non trovata: " + subfolder);
            var files = dir.GetFiles().OrderBy(f => f.Name).Select(f => new { size = f.Length, file = f.Name }).ToArray();
            return Result(0, files.Length + " file in " + subfolder, files);
        }

        object LoadFtpFile(string ftpFilename, string serverFilename, long fileSize, bool deleteTmpFile)
        {
            var source = Full(Path.Combine("ftp", ftpFilename));
            var target = Full(serverFilename);
            if (!File.Exists(source))
                return Result(1, "File ftp non trovato: " + ftpFilename);
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            File.Copy(source, target, true);
            var size = new FileInfo(target).Length;
            if (size != fileSize)
            {
                File.Delete(target);
                return Result(1, serverFilename + ": " + size + " bytes invece di " + fileSize);
            }
            if (deleteTmpFile)
                temporary.Add(serverFilename);
            return Result(0, serverFilename + " (" + size + " bytes)");
        }

        // A data file holds rows of several record types (first field); each type goes to its own server file.
        object SplitFile(string serverFilename)
        {
            if (!File.Exists(Full(serverFilename)))
                return Result(1, "File non trovato: " + serverFilename);
            var folder = serverFilename.Substring(0, serverFilename.LastIndexOf('/') + 1);
            var parts = new List<string>();
            foreach (var group in File.ReadAllLines(Full(serverFilename)).Where(l => l.Trim().Length > 0).GroupBy(l => l.Split(';')[0]))
            {
                var part = folder + group.Key + "_" + Path.GetFileName(serverFilename);
                File.WriteAllLines(Full(part), group);
                parts.Add(part);
                if (temporary.Contains(serverFilename))
                    temporary.Add(part);
            }
            if (temporary.Remove(serverFilename))
                File.Delete(Full(serverFilename));
            return Result(0, serverFilename + ": " + parts.Count + " file", parts);
        }

        // The table definition names, for each record type, the table and its columns.
        object UpdateTable(string serverFilename, string jsonTable)
        {
            if (!File.Exists(Full(serverFilename)))
                return Result(1, "File non trovato: " + serverFilename);
            var definitions = JObject.Parse(File.ReadAllText(Full(jsonTable)));
            var rows = new List<KeyValuePair<JToken, string[]>>();
            foreach (var line in File.ReadAllLines(Full(serverFilename)).Where(l => l.Trim().Length > 0))
            {
                var fields = line.Split(';');
                var definition = definitions[fields[0]];
                if (definition == null)
                    return Result(1, "Tipo record " + fields[0] + " non definito in " + jsonTable);
                if (fields.Length - 1 != definition["columns"].Count())
                    return Result(1, "Numero di campi errato: " + line);
                rows.Add(new KeyValuePair<JToken, string[]>(definition, fields.Skip(1).ToArray()));
            }
            foreach (var row in rows)
                Append((string)row.Key["table"], row.Key["columns"].Select(t => (string)t), row.Value);
            if (temporary.Remove(serverFilename))
                File.Delete(Full(serverFilename));
            return Result(0, rows.Count + " righe da " + serverFilename);
        }

        void Append(string table, IEnumerable<string> columns, IEnumerable<string> values)
        {
            var file = Full(Path.Combine("tables", table + ".csv"));
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            if (!File.Exists(file))
                File.AppendAllText(file, string.Join(";", columns) + "\n");
            File.AppendAllText(file, string.Join(";", values) + "\n");
        }

        // Each pending order is priced from the articoli table, written to the ordini table and moved to processed/.
        object ProcessOrders()
        {
            var lines = File.ReadAllLines(Full("tables/articoli.csv"));
            var header = lines[0].Split(';').ToList();
            var prices = new Dictionary<string, decimal>(); // a later row of the same article wins
            foreach (var f in lines.Skip(1).Select(l => l.Split(';')))
                prices[f[header.IndexOf("codice")]] = decimal.Parse(f[header.IndexOf("prezzo")], CultureInfo.InvariantCulture);
            var pending = Directory.GetFiles(Full("orders/pending"), "*.json").OrderBy(f => f).ToList();
            Directory.CreateDirectory(Full("orders/processed"));
            foreach (var file in pending)
            {
                var order = JObject.Parse(File.ReadAllText(file));
                decimal total = 0;
                foreach (var row in order["righe"])
                {
                    if (!prices.TryGetValue((string)row["codice"], out var price))
                        return Result(1, Path.GetFileName(file) + ": articolo sconosciuto " + row["codice"]);
                    total += price * (decimal)row["quantita"];
                }
                Append("ordini", new[] { "ordine", "cliente", "totale" }, new[] { Path.GetFileNameWithoutExtension(file), (string)order["cliente"], total.ToString(CultureInfo.InvariantCulture) });
                File.Move(file, Full("orders/processed/" + Path.GetFileName(file)));
            }
            return Result(0, pending.Count + " ordini elaborati");
        }
    }
}
