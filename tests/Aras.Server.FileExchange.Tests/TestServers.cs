using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Hosting;
using Tests.Shared;

namespace Tests.FileExchange
{
    /// <summary>Debian's pyftpdlib as an FTPS server on 127.0.0.1 (explicit TLS, one user), started and stopped by the test.</summary>
    internal sealed class FtpsServer : IDisposable
    {
        internal const string User = "fex", Password = "fexpwd";
        internal readonly string Root = Path.Combine(Path.GetTempPath(), "ftps-" + Guid.NewGuid().ToString("N"));
        internal readonly int Port = LocalServer.FreePort();
        internal readonly X509Certificate2 Certificate;
        private readonly Process _process;

        internal FtpsServer()
        {
            Directory.CreateDirectory(Root);
            string cert = Path.Combine(Root, "..", Path.GetFileName(Root) + ".pem");
            string script = Path.Combine(Path.GetDirectoryName(typeof(FtpsServer).Assembly.Location), "ftps_server.py");
            _process = Process.Start(new ProcessStartInfo("/usr/bin/python3", string.Join(" ", script, Root, Port, cert, User, Password))
            { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
            if (_process.StandardOutput.ReadLine() != "ready")
                throw new InvalidOperationException("FTPS server did not start: " + _process.StandardError.ReadToEnd());
            // The server's log is read and dropped, so that a full pipe never blocks it.
            _process.ErrorDataReceived += delegate { };
            _process.BeginErrorReadLine();
            Certificate = new X509Certificate2(Encoding.ASCII.GetBytes(File.ReadAllText(cert).Split(new[] { "-----BEGIN PRIVATE KEY-----" }, StringSplitOptions.None)[0]));
            File.Delete(cert);
            // The test process trusts this server's own certificate and no other.
            ServicePointManager.ServerCertificateValidationCallback = (sender, certificate, chain, errors) => certificate != null && certificate.GetCertHashString() == Certificate.GetCertHashString();
        }

        internal string Host
        {
            get { return "ftp://127.0.0.1:" + Port; }
        }

        public void Dispose()
        {
            if (!_process.HasExited) _process.Kill();
            _process.WaitForExit(5000);
            Directory.Delete(Root, true);
        }
    }

    /// <summary>A local HTTP listener in the place of the server: records each POST and answers with a SOAP envelope.</summary>
    internal sealed class ServerListener : IDisposable
    {
        internal readonly string Url;
        internal readonly BlockingCollection<(string SoapAction, string User, string Body)> Requests = new BlockingCollection<(string, string, string)>();
        private readonly LocalServer _server;

        internal ServerListener()
        {
            _server = new LocalServer(context =>
            {
                string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                string action = context.Request.Headers["SOAPAction"];
                Requests.Add((action, context.Request.Headers["AUTHUSER"], body));
                string result = action == "GetItem" ? "<Item type='FileType' id='FT1'><mimetype>text/plain</mimetype></Item>" : "<Item type='FileExchangeTxn'/>";
                byte[] answer = Encoding.UTF8.GetBytes("<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body><Result>" + result + "</Result></SOAP-ENV:Body></SOAP-ENV:Envelope>");
                context.Response.ContentType = "text/xml";
                context.Response.OutputStream.Write(answer, 0, answer.Length);
            });
            Url = _server.BaseUrl + "Server/InnovatorServer.aspx";
        }

        /// <summary>The next request with the given SOAP action, within 30 seconds.</summary>
        internal string Next(string soapAction)
        {
            var until = DateTime.UtcNow.AddSeconds(30);
            while (Requests.TryTake(out var request, until - DateTime.UtcNow > TimeSpan.Zero ? until - DateTime.UtcNow : TimeSpan.Zero))
                if (request.SoapAction == soapAction) return request.Body;
            throw new TimeoutException("No " + soapAction + " request");
        }

        public void Dispose()
        {
            _server.Dispose();
        }
    }

    /// <summary>A vault request as the page hands it on: the caller's AUTHUSER, AUTHPASSWORD and DATABASE headers.</summary>
    internal sealed class VaultWorkerRequest : SimpleWorkerRequest
    {
        internal VaultWorkerRequest(string physicalDir) : base("/Vault", physicalDir, "TelrivexService.aspx", "", TextWriter.Null)
        {
        }

        public override string[][] GetUnknownRequestHeaders()
        {
            return new[] { new[] { "AUTHUSER", "admin" }, new[] { "AUTHPASSWORD", "5ebe2294ecd0e0f08eab7690d2a6ee69" }, new[] { "DATABASE", "Main" } };
        }

        internal static HttpContext Context(string localPath, string serverUrl)
        {
            var context = new HttpContext(new VaultWorkerRequest(localPath));
            context.Application["LocalPath"] = localPath;
            context.Application["vault_tree_config"] = new[] { "1", "2", "29" };
            context.Application["AppServerURL"] = serverUrl;
            context.Application["cache_flush_interval"] = "60";
            return context;
        }
    }
}
