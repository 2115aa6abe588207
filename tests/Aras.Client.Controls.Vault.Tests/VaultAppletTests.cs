/*
 * Exercises the VaultApplet control on a hosted form: reading and measuring local files, the
 * download list, and multipart upload to a local server. Each test instance gets its own temporary
 * folder, created in the constructor and deleted with its contents in Dispose; LocalFile writes
 * files there. The upload test captures what the server received into locals and asserts on them
 * after the server is disposed. Failures are read back through GetLastError.
 */
using System;
using System.IO;
using System.Text;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class VaultAppletTests : IDisposable
    {
        /// <summary>
        /// A fresh GUID in N format names the folder, so test instances do not share files.
        /// </summary>
        private readonly string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));

        public VaultAppletTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        private string LocalFile(string name, string text)
        {
            string path = Path.Combine(dir, name);
            File.WriteAllText(path, text);
            return path;
        }

        /// <summary>
        /// Each test gets a new VaultApplet that is already placed on the hosted form before its
        /// steps run.
        /// </summary>
        private static void WithVault(Action<VaultApplet> steps)
        {
            FormHost.Run(form =>
            {
                VaultApplet vault = new VaultApplet();
                form.Controls.Add(vault);
                steps(vault);
            });
        }

        [Fact]
        public void LocalFilesAreMeasuredAndRead()
        {
            string path = LocalFile("report.txt", "hello vault");
            WithVault(vault =>
            {
                Assert.True(vault.FileExists(path));
                Assert.Equal(dir, vault.GetParentDir(path));
                // 'hello vault' is 11 characters, and WriteAllText's default UTF-8 writes no byte
                // order mark, so the size is 11.
                Assert.Equal(11, vault.GetFileSize(path));
                Assert.Equal("065EE65F0AA49423CC75336292A8CB24", vault.GetFileChecksum(path));
                Assert.Equal("hello vault", vault.ReadText(path, "utf-8"));
                // ReadBase64 takes an offset and a count: offset 2 with count 3 of 'hello vault'
                // is 'llo', returned in base64.
                Assert.Equal(Convert.ToBase64String(Encoding.ASCII.GetBytes("llo")), vault.ReadBase64(path, 2, 3));
                Assert.True(vault.FileOpenRead(path));
                vault.FileClose();
                Assert.False(vault.FileOpenRead(path + ".none"));
                // A failed open returns false and leaves its reason for GetLastError.
                Assert.Equal("File does not exist", vault.GetLastError());
            });
        }

        [Fact]
        public void AFileAddressListedTwiceForDownloadIsRefused()
        {
            WithVault(vault =>
            {
                Assert.True(vault.AddFileToDownloadList("http://127.0.0.1/a.txt", "a.txt"));
                // The second call is refused because the address is already listed, even though
                // the local name differs.
                Assert.False(vault.AddFileToDownloadList("http://127.0.0.1/a.txt", "b.txt"));
            });
        }

        [Fact]
        public void ListedFilesArePostedWithThePagesHeadersAndCookies()
        {
            string first = LocalFile("a.txt", "first file");
            string second = LocalFile("b.txt", "second file");
            string body = null, header = null, cookie = null, contentType = null;
            using (LocalServer server = new LocalServer(context =>
            {
                contentType = context.Request.ContentType;
                header = context.Request.Headers["DATABASE"];
                cookie = context.Request.Cookies["ASP.NET_SessionId"].Value;
                body = new StreamReader(context.Request.InputStream).ReadToEnd();
                byte[] answer = Encoding.UTF8.GetBytes("<Result>stored</Result>");
                context.Response.OutputStream.Write(answer, 0, answer.Length);
            }))
            {
                WithVault(vault =>
                {
                    vault.SetClientData("DATABASE", "Main");
                    // With the type Cookie, the value reaches the server as a cookie rather than a
                    // header, as the handler reads it.
                    vault.SetPolyClientData("ASP.NET_SessionId", "s42", "Cookie");
                    Assert.True(vault.AddFileToList("F1", first));
                    Assert.True(vault.AddFileToList("F2", second));
                    // A path that does not exist is refused by AddFileToList.
                    Assert.False(vault.AddFileToList("F3", first + ".none"));
                    Assert.True(vault.SendFiles(server.BaseUrl + "vaultserver.aspx"));
                    Assert.Equal("<Result>stored</Result>", vault.GetResponse());
                });
            }
            // These run after the server is disposed and read the values its handler stored.
            Assert.StartsWith("multipart/form-data; boundary=", contentType);
            Assert.Equal("Main", header);
            Assert.Equal("s42", cookie);
            // Each part carries the field name, the file's own name, application/octet-stream and
            // the raw file text followed by CRLF.
            Assert.Contains("name=\"F1\"; filename=\"a.txt\"\r\nContent-Type: application/octet-stream\r\n\r\nfirst file\r\n", body);
            Assert.Contains("name=\"F2\"; filename=\"b.txt\"\r\nContent-Type: application/octet-stream\r\n\r\nsecond file\r\n", body);
        }

        [Fact]
        public void ARefusedUploadIsReportedAsTheLastError()
        {
            string file = LocalFile("a.txt", "first file");
            using (LocalServer server = new LocalServer(context => context.Response.StatusCode = 403))
            {
                WithVault(vault =>
                {
                    vault.AddFileToList("F1", file);
                    Assert.False(vault.SendFiles(server.BaseUrl + "vaultserver.aspx"));
                    // A 403 makes SendFiles return false, and the status's reason phrase becomes
                    // the last error.
                    Assert.Equal("Forbidden", vault.GetLastError());
                });
            }
        }
    }
}
