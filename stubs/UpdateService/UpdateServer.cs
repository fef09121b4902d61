// Stand-in for the update and licence web service that 008 LiveUpdates calls. It answers the
// request DTOs posted by ServiceStack's XmlServiceClient ({base}xml/reply/{Dto}) from the data in
// updates.xml, serves the files in files/, and always refuses licence activation.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace UpdateService
{
    public class UpdateServer : IDisposable
    {
        const string ResponseNamespace = "http://schemas.datacontract.org/2004/07/valvivex.it.LiveUpdates";

        readonly HttpListener _listener = new HttpListener();
        readonly XDocument _data;
        readonly string _folder;

        public string BaseUrl { get; private set; }

        public List<string> RegisteredUsers { get; } = new List<string>();

        public UpdateServer(int port, string dataFile)
        {
            _data = XDocument.Load(dataFile);
            _folder = Path.GetDirectoryName(Path.GetFullPath(dataFile));
            BaseUrl = "http://127.0.0.1:" + port + "/checkupdates/";
            _listener.Prefixes.Add(BaseUrl);
        }

        public static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        public void Start()
        {
            _listener.Start();
            new Thread(Loop) { IsBackground = true }.Start();
        }

        void Loop()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = _listener.GetContext(); }
                catch (Exception) { return; }
                try { Handle(ctx); }
                catch (Exception ex)
                {
                    Console.Error.WriteLine(ex.Message);
                    ctx.Response.StatusCode = 500;
                }
                ctx.Response.Close();
            }
        }

        void Handle(HttpListenerContext ctx)
        {
            string path = ctx.Request.Url.AbsolutePath.Substring(new Uri(BaseUrl).AbsolutePath.Length);
            if (path.StartsWith("files/"))
            {
                string file = Path.Combine(_folder, "files", Path.GetFileName(path));
                if (!File.Exists(file)) { ctx.Response.StatusCode = 404; return; }
                byte[] content = File.ReadAllBytes(file);
                ctx.Response.OutputStream.Write(content, 0, content.Length);
                return;
            }
            if (!path.StartsWith("xml/reply/")) { ctx.Response.StatusCode = 404; return; }

            string dto = path.Substring("xml/reply/".Length);
            XElement request = XElement.Load(ctx.Request.InputStream);
            Func<string, string> field = name => (string)request.Elements().FirstOrDefault(e => e.Name.LocalName == name);
            Console.WriteLine("{0} {1}", dto, field("ProductCode"));

            var answer = Answer(dto, field);
            if (answer == null) { ctx.Response.StatusCode = 404; return; }

            XNamespace ns = ResponseNamespace;
            var xml = new XElement(ns + (dto + "Response"),
                answer.OrderBy(a => a.Key, StringComparer.Ordinal)
                      .Where(a => a.Value != null)
                      .Select(a => new XElement(ns + a.Key, a.Value)));
            byte[] body = Encoding.UTF8.GetBytes(xml.ToString(SaveOptions.DisableFormatting));
            ctx.Response.ContentType = "application/xml";
            ctx.Response.OutputStream.Write(body, 0, body.Length);
        }

        Dictionary<string, string> Answer(string dto, Func<string, string> field)
        {
            string code = field("ProductCode");
            XElement product = _data.Root.Elements("product").FirstOrDefault(p => (string)p.Attribute("code") == code);
            switch (dto)
            {
                case "Check":
                    if (product != null && Version.Parse(field("ProductVersion")) < Version.Parse((string)product.Attribute("version")))
                        return new Dictionary<string, string> { { "Status", "ToUpdate" }, { "Message", (string)product.Attribute("message") }, { "Link", BaseUrl + (string)product.Attribute("link") } };
                    return new Dictionary<string, string> { { "Status", "Updated" } };
                case "CheckSettings":
                    XElement settings = _data.Root.Elements("settings").FirstOrDefault(p => (string)p.Attribute("product") == code);
                    if (settings != null)
                        return new Dictionary<string, string> { { "Status", "ToUpdate" }, { "Message", (string)settings.Attribute("message") }, { "Link", BaseUrl + "files/" + (string)settings.Attribute("file") }, { "Overwrite", (string)settings.Attribute("overwrite") } };
                    return new Dictionary<string, string> { { "Status", "Updated" } };
                case "RegisterUser":
                    if (product != null && !string.IsNullOrEmpty(field("Mail")))
                    {
                        RegisteredUsers.Add(field("Mail"));
                        return new Dictionary<string, string> { { "Status", "OK" } };
                    }
                    return new Dictionary<string, string> { { "Status", "Error" } };
                case "SetProductLicenseVersion":
                    return new Dictionary<string, string> { { "Status", product != null && !string.IsNullOrEmpty(field("License")) ? "Submitted" : "Error" } };
                case "ActivationLicense":
                    return new Dictionary<string, string> { { "Status", "Error" }, { "Message", "Attivazione licenza rifiutata" } };
                case "CheckActivationLicense":
                    return new Dictionary<string, string> { { "Status", "ToActivate" }, { "Message", "Licenza non attivata" } };
            }
            return null;
        }

        public void Dispose()
        {
            _listener.Close();
        }
    }
}
