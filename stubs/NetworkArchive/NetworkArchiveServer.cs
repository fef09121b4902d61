// Stand-in for the network archive web service (fpfnet1.asmx) that ELBERIA's class.SQL reaches
// through its SOAP proxy com.cysalin.web.fpfnet1. It is not the archive and not its sign-in service:
// it listens on 127.0.0.1 over HTTPS (class.SQL builds an https:// address), answers GetTocken, the
// archive sign-in, always with a refusal in the <error> form class.SQL reads, and answers every other
// operation with a SOAP fault, since no token is ever issued. The certificate is a self-signed one for
// 127.0.0.1 made with the openssl tool when the server starts; its public part is written as
// fpfnet1.cer so a client can pin it.
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Security;
using System.Text;
using System.Threading;

namespace NetworkArchive
{
    public sealed class NetworkArchiveServer : IDisposable
    {
        public const string Refusal = "Accesso all'archivio di rete rifiutato: il servizio di accesso non rilascia token";
        const string Ns = "http://tempuri.org/";

        readonly TcpListener _listener;
        readonly Thread _thread;
        volatile bool _stopping;

        public X509Certificate2 Certificate { get; private set; }
        public int Port { get { return ((IPEndPoint)_listener.LocalEndpoint).Port; } }
        /// <summary>Value for URL_Rete in the parameters file: class.SQL adds https:// and fpfnet1.asmx.</summary>
        public string UrlRete { get { return "127.0.0.1:" + Port + "/"; } }
        public int Requests;

        /// <param name="port">0 picks a free port.</param>
        /// <param name="certDir">folder for the certificate files (fpfnet1.cer is the public part).</param>
        public NetworkArchiveServer(int port, string certDir)
        {
            Certificate = MakeCertificate(certDir);
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            _thread = new Thread(Loop) { IsBackground = true, Name = "NetworkArchive" };
            _thread.Start();
        }

        static X509Certificate2 MakeCertificate(string dir)
        {
            Directory.CreateDirectory(dir);
            string key = Path.Combine(dir, "fpfnet1.key.pem"), pem = Path.Combine(dir, "fpfnet1.pem"), pfx = Path.Combine(dir, "fpfnet1.pfx");
            Run("req -x509 -newkey rsa:2048 -nodes -days 30 -subj /CN=127.0.0.1 -addext subjectAltName=IP:127.0.0.1 -keyout \"" + key + "\" -out \"" + pem + "\"");
            // 3DES/SHA1 so that Mono's PKCS#12 reader can open it.
            Run("pkcs12 -export -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 -passout pass:fpfnet1 -inkey \"" + key + "\" -in \"" + pem + "\" -out \"" + pfx + "\"");
            var cert = new X509Certificate2(pfx, "fpfnet1", X509KeyStorageFlags.Exportable);
            File.WriteAllBytes(Path.Combine(dir, "fpfnet1.cer"), cert.Export(X509ContentType.Cert));
            return cert;
        }

        static void Run(string args)
        {
            var psi = new ProcessStartInfo("openssl", args) { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true };
            using (var p = Process.Start(psi))
            {
                string err = p.StandardError.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0) throw new InvalidOperationException("openssl " + args + ": " + err);
            }
        }

        void Loop()
        {
            while (!_stopping)
            {
                TcpClient client;
                try { client = _listener.AcceptTcpClient(); }
                catch { if (_stopping) return; continue; }
                ThreadPool.QueueUserWorkItem(_ => Serve(client));
            }
        }

        void Serve(TcpClient client)
        {
            try
            {
                using (client)
                using (var ssl = new SslStream(client.GetStream(), false))
                {
                    ssl.AuthenticateAsServer(Certificate, false, SslProtocols.Tls12, false);
                    string head = ReadHead(ssl);
                    if (head == null) return;
                    Interlocked.Increment(ref Requests);
                    int length = 0; string action = ""; bool expect = false;
                    foreach (var line in head.Split(new[] { "\r\n" }, StringSplitOptions.None))
                    {
                        int c = line.IndexOf(':');
                        if (c < 0) continue;
                        string name = line.Substring(0, c).Trim().ToLowerInvariant(), value = line.Substring(c + 1).Trim();
                        if (name == "content-length") length = int.Parse(value);
                        else if (name == "soapaction") action = value.Trim('"');
                        else if (name == "expect" && value.ToLowerInvariant() == "100-continue") expect = true;
                    }
                    if (expect) Write(ssl, "HTTP/1.1 100 Continue\r\n\r\n");
                    var body = new byte[length];
                    for (int read = 0; read < length;)
                    {
                        int n = ssl.Read(body, read, length - read);
                        if (n <= 0) break;
                        read += n;
                    }
                    string op = action.Substring(action.LastIndexOf('/') + 1);
                    string status, xml;
                    if (op == "GetTocken")
                    {
                        status = "200 OK";
                        xml = Envelope("<GetTockenResponse xmlns=\"" + Ns + "\"><GetTockenResult>" +
                              SecurityElement.Escape("<error>" + Refusal + "</error>") + "</GetTockenResult></GetTockenResponse>");
                    }
                    else
                    {
                        status = "500 Internal Server Error";
                        xml = Envelope("<soap:Fault><faultcode>soap:Client</faultcode><faultstring>" +
                              SecurityElement.Escape(op + ": token non valido, nessun token rilasciato") + "</faultstring></soap:Fault>");
                    }
                    byte[] payload = Encoding.UTF8.GetBytes(xml);
                    // Each connection carries one request and is then closed, whereas an ASP.NET
                    // web service hosted on IIS keeps HTTP/1.1 connections open for further
                    // requests unless the client asks otherwise.
                    Write(ssl, "HTTP/1.1 " + status + "\r\nContent-Type: text/xml; charset=utf-8\r\nContent-Length: " + payload.Length + "\r\nConnection: close\r\n\r\n");
                    ssl.Write(payload, 0, payload.Length);
                    ssl.Flush();
                }
            }
            catch (Exception ex)
            {
                if (!_stopping) Console.Error.WriteLine("NetworkArchive: " + ex.Message);
            }
        }

        static string Envelope(string inner)
        {
            return "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\" " +
                   "xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"><soap:Body>" +
                   inner + "</soap:Body></soap:Envelope>";
        }

        static string ReadHead(Stream s)
        {
            var sb = new StringBuilder();
            int b;
            while ((b = s.ReadByte()) >= 0)
            {
                sb.Append((char)b);
                if (sb.Length >= 4 && sb[sb.Length - 1] == '\n' && sb.ToString(sb.Length - 4, 4) == "\r\n\r\n") return sb.ToString();
                if (sb.Length > 65536) return null;
            }
            return null;
        }

        static void Write(Stream s, string text)
        {
            byte[] b = Encoding.ASCII.GetBytes(text);
            s.Write(b, 0, b.Length);
        }

        public void Dispose()
        {
            _stopping = true;
            _listener.Stop();
        }
    }

    static class Program
    {
        // NetworkArchive.exe [port] [certificate folder]
        static int Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8089;
            string dir = args.Length > 1 ? args[1] : AppDomain.CurrentDomain.BaseDirectory;
            using (var server = new NetworkArchiveServer(port, dir))
            {
                Console.WriteLine("NetworkArchive stand-in: https://" + server.UrlRete + "fpfnet1.asmx, certificate " + Path.Combine(Path.GetFullPath(dir), "fpfnet1.cer"));
                Console.WriteLine("GetTocken always refuses. Ctrl+C to stop.");
                Thread.Sleep(Timeout.Infinite);
            }
            return 0;
        }
    }
}
