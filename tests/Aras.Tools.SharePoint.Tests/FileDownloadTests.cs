using System;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using System.Web.Hosting;
using Aras.Utils;
using Tests.Shared;
using Xunit;

namespace Aras.Tools.SharePoint.Tests
{
    /// <summary>A document passed on from the library's server into a page's response.</summary>
    public class FileDownloadTests
    {
        /// <summary>
        /// The page side, in an application domain of its own: ASP.NET's response takes over the
        /// configuration of the domain it runs in, where the other tests read the site's address.
        /// </summary>
        public sealed class Page : MarshalByRefObject
        {
            internal static readonly Lazy<Page> Domain = new Lazy<Page>(() => (Page)AppDomain.CreateDomain("page", null, AppDomain.CurrentDomain.SetupInformation)
                .CreateInstanceAndUnwrap(typeof(Page).Assembly.FullName, typeof(Page).FullName));

            /// <summary>Passes the document on and returns what the response sent to its client.</summary>
            public string Download(string url, bool clientGone)
            {
                var client = new Client { Gone = clientGone };
                HttpResponse response = new HttpContext(client).Response;
                response.BufferOutput = !clientGone;
                FileDownload.DownloadFile(new Uri(url), response, null);
                response.Flush();
                return client.Sent.ToString();
            }
        }

        /// <summary>The page's connection to its client: records what the response sends.</summary>
        private sealed class Client : SimpleWorkerRequest
        {
            internal readonly StringBuilder Sent = new StringBuilder();
            internal bool Gone;

            internal Client() : base("/", "/", "page.aspx", "", TextWriter.Null) { }

            public override void SendKnownResponseHeader(int index, string value)
            {
                Sent.Append(GetKnownResponseHeaderName(index) + ": " + value + "\n");
            }

            public override void SendResponseFromMemory(byte[] data, int length)
            {
                if (Gone) throw new HttpException("The client has gone.");
                Sent.Append(Encoding.UTF8.GetString(data, 0, length));
            }
        }

        private static LocalServer ChunkedServer()
        {
            return new LocalServer(c =>
            {
                c.Response.SendChunked = true;
                byte[] body = Encoding.UTF8.GetBytes("chunked text");
                c.Response.OutputStream.Write(body, 0, body.Length);
            });
        }

        [Fact]
        public void PassesOnADocumentSentWithoutALength()
        {
            using (LocalServer server = ChunkedServer())
            {
                string sent = Page.Domain.Value.Download(server.BaseUrl + "a.txt", false);
                Assert.DoesNotContain("Content-Length", sent);
                Assert.EndsWith("chunked text", sent);
            }
        }

        [Fact]
        public void ReleasesTheConnectionWhenTheClientHasGone()
        {
            using (LocalServer server = ChunkedServer())
            {
                // More downloads than connections to one server: each must give its connection back.
                for (int i = 0; i < 3; i++)
                {
                    Assert.True(Task.Run(() => Assert.Throws<HttpException>(() => Page.Domain.Value.Download(server.BaseUrl + "a.txt", true))).Wait(10000));
                }
            }
        }
    }
}
