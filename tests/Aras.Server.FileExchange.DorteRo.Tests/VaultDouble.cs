using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using Tests.Shared;

namespace Aras.Server.FileExchange.DorteRo.Tests
{
    /// <summary>
    /// A vault's TelrivexService.aspx as the provider reaches it: it keeps each request and answers
    /// as the vault page does, with a SOAP Body holding Response/Result "Ok".
    /// </summary>
    internal sealed class VaultDouble : IDisposable
    {
        private readonly LocalServer _server;
        internal readonly List<(string Path, string SoapAction, XmlDocument Body)> Requests = new List<(string, string, XmlDocument)>();

        internal VaultDouble()
        {
            _server = new LocalServer(context =>
            {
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
            });
            Url = _server.BaseUrl + "vault/vaultserver.aspx";
        }

        /// <summary>The vault's URL, as the Vault item's vault_url_pattern gives it.</summary>
        internal string Url { get; private set; }

        public void Dispose()
        {
            _server.Dispose();
        }
    }
}
