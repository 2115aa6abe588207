using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Xml;

namespace Aras.Server.FileExchange.DorteRo.Tests
{
    /// <summary>
    /// A vault's TelrivexService.aspx as the provider reaches it: it keeps each request and answers
    /// as the vault page does, with a SOAP Body holding Response/Result "Ok".
    /// </summary>
    internal sealed class VaultDouble : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        internal readonly List<(string Path, string SoapAction, XmlDocument Body)> Requests = new List<(string, string, XmlDocument)>();

        internal VaultDouble()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Url = "http://127.0.0.1:" + port + "/vault/vaultserver.aspx";
            _listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            _listener.Start();
            _listener.BeginGetContext(OnRequest, null);
        }

        /// <summary>The vault's URL, as the Vault item's vault_url_pattern gives it.</summary>
        internal string Url { get; private set; }

        private void OnRequest(IAsyncResult result)
        {
            HttpListenerContext context;
            try
            {
                context = _listener.EndGetContext(result);
            }
            catch (Exception)
            {
                return;
            }
            _listener.BeginGetContext(OnRequest, null);

            var body = new XmlDocument();
            using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
            {
                body.LoadXml(reader.ReadToEnd());
            }
            lock (Requests)
            {
                Requests.Add((context.Request.Url.AbsolutePath, context.Request.Headers["SOAPAction"], body));
            }
            byte[] reply = Encoding.UTF8.GetBytes("<SOAP-ENV:Body xmlns:SOAP-ENV=\"http://schemas.xmlsoap.org/soap/envelope/\"><Response><Result>Ok</Result></Response></SOAP-ENV:Body>");
            context.Response.ContentType = "text/xml";
            context.Response.OutputStream.Write(reply, 0, reply.Length);
            context.Response.Close();
        }

        public void Dispose()
        {
            _listener.Close();
        }
    }
}
