/*
 * Exercises the Utils host services: the splash screen, the clipboard, the text direction set from
 * the logged-in user's language, and the shell data object that describes dragged vault files and
 * streams their content. The UI pieces run through FormHost on an STA thread. The language and
 * vault tests answer HTTP with a LocalServer. The vault test swaps the current user's server
 * connection for one that gives URLs on that server, and restores it afterwards.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Text;
using Aras.IOM;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class HostTests
    {
        [Fact]
        public void TheSplashScreenShowsUntilItIsClosed()
        {
            FormHost.Run(form =>
            {
                ISplashScreenComIncoming splash = ((IUtilsComIncoming)new Utils()).CreateSplashScreen();
                splash.SetBounds(100, 100, 300, 80);
                splash.SetSubscriptionMessage("Loading");
                splash.MaximumProgressValue = 10;
                splash.CurrentProgressValue = 4;
                // The close is requested before the screen is shown; ShowSplashScreen then blocks
                // until that delay has passed, so the elapsed time must reach at least 250 ms.
                splash.CloseSplashScreen(300);
                Stopwatch shown = Stopwatch.StartNew();
                splash.ShowSplashScreen();
                Assert.InRange(shown.ElapsedMilliseconds, 250, 5000);
                // Showing and closing the screen leave the progress value as it was set.
                Assert.Equal(4, splash.CurrentProgressValue);
            });
        }

        [Fact]
        public void TextGoesToTheClipboardAndBack()
        {
            // The clipboard needs an STA thread, which FormHost provides.
            FormHost.Run(form =>
            {
                Utils utils = new Utils();
                utils.setClipboardData(null, "copied item");
                Assert.Equal("copied item", utils.getClipboardData("Text"));
            });
        }

        [Fact]
        public void TheUsersLanguageSetsTheTextDirection()
        {
            // A server whose session language is Hebrew and whose Language items say which way
            // each language is written.
            string language = "he";
            using (LocalServer server = new LocalServer(context =>
            {
                // The SOAPACTION header tells the login request apart from the query for Language
                // items. The language variable is read on every request, so changing it below
                // changes what the next login reports.
                string result = context.Request.Headers["SOAPACTION"] == "ValidateUser"
                    ? "<id>U1</id><i18nsessioncontext><language_code>" + language + "</language_code></i18nsessioncontext>"
                    : "<Item type='Language'><code>en</code><direction>ltr</direction></Item><Item type='Language'><code>he</code><direction>rtl</direction></Item><Item type='Language'><code>de</code></Item>";
                byte[] answer = Encoding.UTF8.GetBytes("<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body><Result>" + result + "</Result></SOAP-ENV:Body></SOAP-ENV:Envelope>");
                context.Response.OutputStream.Write(answer, 0, answer.Length);
            }))
            {
                HttpServerConnection connection = IomFactory.CreateHttpServerConnection(server.BaseUrl + "Server/InnovatorServer.aspx", "db", "admin", "pwd");
                connection.Login();
                IInnovatorUserComIncoming user = new Utils().CurrentInnovatorUser;
                // Init takes the session language and its Language item's direction, and publishes
                // that direction as the AppDomain's Direction data.
                user.Init("admin", "pwd", "db", connection, IomFactory.CreateInnovator(connection).getI18NSessionContext());
                Assert.Equal("rtl", AppDomain.CurrentDomain.GetData("Direction"));
                // Init also makes this connection the current user's connection.
                Assert.Same(connection, InnovatorUser.Current.ISConnection);

                // A language item without a direction is written left to right.
                language = "de";
                // A fresh connection logs in again so that the session carries the changed
                // language.
                connection = IomFactory.CreateHttpServerConnection(server.BaseUrl + "Server/InnovatorServer.aspx", "db", "admin", "pwd");
                connection.Login();
                user.Init("admin", "pwd", "db", connection, IomFactory.CreateInnovator(connection).getI18NSessionContext());
                Assert.Equal("ltr", AppDomain.CurrentDomain.GetData("Direction"));
            }
        }

        [Fact]
        public void DraggedVaultFilesAreDescribedToTheShell()
        {
            ShellDataObject data = (ShellDataObject)new Utils().CreateShellDataObject();
            data.AddFileInfo("a.txt", "F1", 10);
            data.AddFileInfo("b.txt", "F2", 20);
            data.InitDataObject();
            // FileGroupDescriptorW is the shell's list of dragged files: a 32-bit item count, then
            // one record per file with its UTF-16 name.
            MemoryStream descriptor = (MemoryStream)data.GetData("FileGroupDescriptorW");
            byte[] bytes = descriptor.ToArray();
            Assert.Equal(2, BitConverter.ToInt32(bytes, 0));
            Assert.Contains("b.txt", System.Text.Encoding.Unicode.GetString(bytes));
        }

        /// <summary>Gives each vault file's URL on one local server.</summary>
        private sealed class VaultFiles : IServerConnection
        {
            private readonly string baseUrl;

            internal VaultFiles(string baseUrl) { this.baseUrl = baseUrl; }

            /// <summary>
            /// Only getFileUrl gives a real answer; it builds the URL from the vault id alone and
            /// ignores the URL type.
            /// </summary>
            public string getFileUrl(string fileId, UrlType type) { return baseUrl + "vault/" + fileId; }
            public void CallAction(string actionName, System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom) { throw new NotSupportedException(); }
            public string getUserID() { return ""; }
            public string GetDatabaseName() { return ""; }
            public string GetValidateUserXmlResult() { return ""; }
            public void DownloadFile(Item fileItem, string fileName, bool overwrite) { }
        }

        [Fact]
        public void TheShellReadsADraggedVaultFilesContent()
        {
            byte[] content = Encoding.UTF8.GetBytes("vaulted text");
            using (LocalServer server = new LocalServer(context => context.Response.OutputStream.Write(content, 0, content.Length)))
            {
                IServerConnection before = InnovatorUser.Current.ISConnection;
                // Eight bytes let the test see whether Read writes past a 32-bit count.
                IntPtr count = Marshal.AllocHGlobal(8);
                try
                {
                    // The current user's connection is process-wide, so it is replaced for the
                    // read and put back in finally.
                    InnovatorUser.Current.ISConnection = new VaultFiles(server.BaseUrl);
                    ShellDataObject data = (ShellDataObject)new Utils().CreateShellDataObject();
                    data.AddFileInfo("a.txt", "F1", content.Length);
                    data.InitDataObject();
                    // FileContents gives a COM IStream that downloads the vault file from the URL
                    // that VaultFiles builds.
                    IStream stream = (IStream)data.GetData("FileContents");
                    byte[] read = new byte[content.Length];
                    // The shell passes a 32-bit count; the four bytes after it are not the stream's.
                    Marshal.WriteInt64(count, -1);
                    stream.Read(read, read.Length, count);
                    Assert.Equal(content, read);
                    // The count read, 12 bytes for 'vaulted text', fills only the first four
                    // bytes.
                    Assert.Equal(content.Length, Marshal.ReadInt32(count));
                    Assert.Equal(-1, Marshal.ReadInt32(count, 4));
                }
                finally
                {
                    Marshal.FreeHGlobal(count);
                    InnovatorUser.Current.ISConnection = before;
                }
            }
        }
    }
}
