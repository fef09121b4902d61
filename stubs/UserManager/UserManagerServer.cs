// Stand-in for the licence server's UserManager SOAP service (namespace http://www.melredex.net),
// on 127.0.0.1 only. It holds no accounts, so it authenticates nobody: GetAssetsByAuthenticate
// always answers with a client block whose IsAuthenticated is false and no assets. The other
// operations of the contract are not called by the plug-in and get a SOAP fault.
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;

namespace UserManagerStub
{
    public class UserManagerServer : IDisposable
    {
        const string Ns = "http://www.melredex.net";
        const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
        readonly HttpListener listener = new HttpListener();

        public UserManagerServer(string prefix)
        {
            if (!prefix.EndsWith("/")) prefix += "/";
            listener.Prefixes.Add(prefix);
        }

        public void Start()
        {
            listener.Start();
            new Thread(Loop) { IsBackground = true }.Start();
        }

        void Loop()
        {
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); }
                catch (Exception) { return; }
                try { Handle(ctx); }
                catch (Exception ex) { Console.Error.WriteLine("UserManager stand-in: " + ex.Message); }
            }
        }

        void Handle(HttpListenerContext ctx)
        {
            XmlDocument req = new XmlDocument();
            using (StreamReader sr = new StreamReader(ctx.Request.InputStream, Encoding.UTF8))
                req.LoadXml(sr.ReadToEnd());
            XmlNamespaceManager nsm = new XmlNamespaceManager(req.NameTable);
            nsm.AddNamespace("s", SoapNs);
            nsm.AddNamespace("m", Ns);
            XmlElement op = req.SelectSingleNode("/s:Envelope/s:Body/*", nsm) as XmlElement;

            string body;
            int status = 200;
            if (op != null && op.NamespaceURI == Ns && op.LocalName == "GetAssetsByAuthenticate")
            {
                XmlNode user = op.SelectSingleNode("m:username", nsm);
                Console.WriteLine("UserManager stand-in: GetAssetsByAuthenticate user '" + (user == null ? "" : user.InnerText) + "' -> not authenticated");
                body = "<GetAssetsByAuthenticateResponse xmlns=\"" + Ns + "\"><GetAssetsByAuthenticateResult>"
                     + "<Cliente><IsAuthenticated>false</IsAuthenticated></Cliente>"
                     + "</GetAssetsByAuthenticateResult></GetAssetsByAuthenticateResponse>";
            }
            else
            {
                status = 500;
                body = "<s:Fault><faultcode>s:Client</faultcode><faultstring>Operation "
                     + System.Security.SecurityElement.Escape(op == null ? "" : op.LocalName) + " not provided by the stand-in</faultstring></s:Fault>";
            }

            byte[] bytes = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?><s:Envelope xmlns:s=\"" + SoapNs + "\"><s:Body>" + body + "</s:Body></s:Envelope>");
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.Close();
        }

        public void Dispose()
        {
            listener.Close();
        }
    }
}
