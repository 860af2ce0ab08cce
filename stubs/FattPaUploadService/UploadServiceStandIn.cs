// Stand-in for the provider's SOAP upload service of electronic invoices (UploadFatturaPa,
// UploadFatturaPaSigned, ListFatturaPA), which FattPaWS.UploadServiceClient calls. It listens on
// loopback only, checks the credentials of each call (user in the Authorization header, password
// in the Expect header; Mono's HTTP client drops that value and sends no password, so there only
// the user is checked), keeps the uploaded invoices in a folder and
// lists them with the state kept beside each file (<file>.stato, "inCarico" at first).
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography.Pkcs;
using System.Text;
using System.Threading;
using System.Xml.Linq;

public sealed class UploadServiceStandIn : IDisposable
{
    static readonly XNamespace Ns = "http://uploadservice.fatturapa.arubapec.it/";
    static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
    readonly HttpListener listener = new HttpListener();
    readonly string dir, user, password;

    public UploadServiceStandIn(string prefix, string dir, string user, string password)
    {
        this.dir = dir; this.user = user; this.password = password;
        Directory.CreateDirectory(dir);
        listener.Prefixes.Add(prefix);
    }

    public void Start()
    {
        listener.Start();
        new Thread(() => { while (listener.IsListening) { try { Handle(listener.GetContext()); } catch (Exception e) when (e is HttpListenerException || e is ObjectDisposedException) { } } }) { IsBackground = true }.Start();
    }

    public void Dispose() { listener.Close(); }

    void Handle(HttpListenerContext c)
    {
        XElement op, ret;
        try
        {
            op = XDocument.Load(c.Request.InputStream).Root.Element(Soap + "Body").Elements().First();
            ret = Answer(op, c.Request.Headers["Authorization"], c.Request.Headers["Expect"]);
        }
        catch (Exception e)
        {
            Reply(c, 500, new XElement(Soap + "Fault", new XElement("faultcode", "soap:Server"), new XElement("faultstring", e.Message)));
            return;
        }
        Reply(c, 200, new XElement(Ns + (op.Name.LocalName + "Response"), new XAttribute(XNamespace.Xmlns + "ns2", Ns), ret));
    }

    XElement Answer(XElement op, string authUser, string authPassword)
    {
        var sentPassword = (authPassword ?? "").Split(',').Select(v => v.Trim()).Where(v => v.ToLowerInvariant() != "100-continue").ToArray();
        if (authUser != user || sentPassword.Length > 0 && sentPassword[0] != password)
            return Result("0001", "Utente non autorizzato");
        switch (op.Name.LocalName)
        {
            case "UploadFatturaPa":
            case "UploadFatturaPaSigned":
                return Upload(Convert.FromBase64String((string)op.Element("filetosend") ?? ""), op.Name.LocalName == "UploadFatturaPaSigned");
            case "ListFatturaPA":
                var ret = Result("0000", "Lista fatture");
                foreach (var f in Directory.GetFiles(dir).Where(f => !f.EndsWith(".stato")).OrderBy(f => f))
                    ret.Add(new XElement("fatturapalist", new XElement("filename", Path.GetFileName(f)), new XElement("status", File.ReadAllText(f + ".stato").Trim())));
                return ret;
            default:
                throw new InvalidOperationException("Operazione sconosciuta: " + op.Name.LocalName);
        }
    }

    XElement Upload(byte[] file, bool signed)
    {
        XElement fattura;
        try
        {
            var xml = file;
            if (signed) { var cms = new SignedCms(); cms.Decode(file); xml = cms.ContentInfo.Content; }
            fattura = XDocument.Load(new MemoryStream(xml)).Root;
            if (fattura.Name.LocalName != "FatturaElettronica") throw new FormatException();
        }
        catch (Exception)
        {
            return Result("0002", "Il file inviato non è una fattura elettronica");
        }
        var id = fattura.Descendants("IdTrasmittente").FirstOrDefault();
        var name = (string)id?.Element("IdPaese") + (string)id?.Element("IdCodice") + "_"
            + (Directory.GetFiles(dir, "*.stato").Length + 1).ToString("00000") + (signed ? ".xml.p7m" : ".xml");
        File.WriteAllBytes(Path.Combine(dir, name), file);
        File.WriteAllText(Path.Combine(dir, name + ".stato"), "inCarico");
        var ret = Result("0000", "Fattura caricata");
        ret.Add(new XElement("uploadFilename", name));
        return ret;
    }

    static XElement Result(string code, string description)
    {
        return new XElement("return", new XElement("description", description), new XElement("returnCode", code), new XElement("returnValue"));
    }

    static void Reply(HttpListenerContext c, int status, XElement body)
    {
        var bytes = Encoding.UTF8.GetBytes(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XElement(Soap + "Body", body)).ToString(SaveOptions.DisableFormatting));
        c.Response.StatusCode = status;
        c.Response.ContentType = "text/xml; charset=utf-8";
        c.Response.OutputStream.Write(bytes, 0, bytes.Length);
        c.Response.Close();
    }

    // FattPaUploadService.exe <folder> <user> <password>
    static void Main(string[] args)
    {
        using (var s = new UploadServiceStandIn("http://127.0.0.1:18080/", args[0], args[1], args[2]))
        {
            s.Start();
            Console.WriteLine("In ascolto; Invio per fermare.");
            Console.ReadLine();
        }
    }
}
