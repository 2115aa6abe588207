using System;
using System.IO;
using System.Net;
using Tests.Shared;
using Xunit;

namespace Aras.Net.Tests
{
    public class CookieContainerProviderTests
    {
        // A local server on a free port of 127.0.0.1: it sets a cookie on the first request and
        // answers each request with the cookie header it received.
        private static LocalServer StartServer()
        {
            return new LocalServer(context =>
            {
                string received = context.Request.Headers["Cookie"] ?? "";
                if (received == "") context.Response.AppendHeader("Set-Cookie", "session=abc123; path=/");
                byte[] bytes = System.Text.Encoding.UTF8.GetBytes(received);
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            });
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
            using (var server = StartServer())
            {
                var baseUri = new Uri(server.BaseUrl);
                ICookieContainerProvider provider = CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider();
                Assert.Equal("", Get(new Uri(baseUri, "login"), provider));
                Assert.Equal("session=abc123", Get(new Uri(baseUri, "data"), provider));
                // Another instance starts with no cookies.
                Assert.Equal("", Get(new Uri(baseUri, "data"), CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider()));
            }
        }

        [Fact]
        public void ContextBasedProvidersAreSharedPerServer()
        {
            using (var server = StartServer())
            {
                var baseUri = new Uri(server.BaseUrl);
                Assert.Equal("", Get(new Uri(baseUri, "a/login"), CookieContainerProviderFactory.GetContextBasedCookieContainerProvider(new Uri(baseUri, "a/login"))));
                Assert.Equal("session=abc123", Get(new Uri(baseUri, "b/data"), CookieContainerProviderFactory.GetContextBasedCookieContainerProvider(new Uri(baseUri, "b/data"))));
            }
        }
    }
}
