using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using Xunit;

namespace Aras.Net.Tests
{
    public class CookieContainerProviderTests
    {
        // A local server on a free port of 127.0.0.1: it sets a cookie on the first request and
        // answers each request with the cookie header it received.
        private static HttpListener StartServer(out Uri baseUri)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            baseUri = new Uri("http://127.0.0.1:" + port + "/");
            var listener = new HttpListener();
            listener.Prefixes.Add(baseUri.ToString());
            listener.Start();
            Task.Run(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = listener.GetContext(); } catch (HttpListenerException) { return; } catch (ObjectDisposedException) { return; }
                    string received = context.Request.Headers["Cookie"] ?? "";
                    if (received == "") context.Response.AppendHeader("Set-Cookie", "session=abc123; path=/");
                    using (var writer = new StreamWriter(context.Response.OutputStream)) writer.Write(received);
                }
            });
            return listener;
        }

        private static string Get(Uri uri, ICookieContainerProvider provider)
        {
            var request = (HttpWebRequest)ApplicationRequestProvider.Instance.GetWebRequest(uri, provider);
            using (var response = request.GetResponse())
            using (var reader = new StreamReader(response.GetResponseStream()))
                return reader.ReadToEnd();
        }

        [Fact]
        public void RequestsOfOnePerInstanceProviderShareTheServersCookie()
        {
            Uri baseUri;
            using (var listener = StartServer(out baseUri))
            {
                ICookieContainerProvider provider = CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider();
                Assert.Equal("", Get(new Uri(baseUri, "login"), provider));
                Assert.Equal("session=abc123", Get(new Uri(baseUri, "data"), provider));
                // Another instance starts with no cookies.
                Assert.Equal("", Get(new Uri(baseUri, "data"), CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider()));
                listener.Stop();
            }
        }

        [Fact]
        public void ContextBasedProvidersAreSharedPerServer()
        {
            Uri baseUri;
            using (var listener = StartServer(out baseUri))
            {
                Assert.Equal("", Get(new Uri(baseUri, "a/login"), CookieContainerProviderFactory.GetContextBasedCookieContainerProvider(new Uri(baseUri, "a/login"))));
                Assert.Equal("session=abc123", Get(new Uri(baseUri, "b/data"), CookieContainerProviderFactory.GetContextBasedCookieContainerProvider(new Uri(baseUri, "b/data"))));
                listener.Stop();
            }
        }
    }
}
