using System;
using System.Diagnostics;
using System.IO;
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
                splash.CloseSplashScreen(300);
                Stopwatch shown = Stopwatch.StartNew();
                splash.ShowSplashScreen();
                Assert.InRange(shown.ElapsedMilliseconds, 250, 5000);
                Assert.Equal(4, splash.CurrentProgressValue);
            });
        }

        [Fact]
        public void TextGoesToTheClipboardAndBack()
        {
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
            using (LocalServer server = new LocalServer(context =>
            {
                string result = context.Request.Headers["SOAPACTION"] == "ValidateUser"
                    ? "<id>U1</id><i18nsessioncontext><language_code>he</language_code></i18nsessioncontext>"
                    : "<Item type='Language'><code>en</code><direction>ltr</direction></Item><Item type='Language'><code>he</code><direction>rtl</direction></Item>";
                byte[] answer = Encoding.UTF8.GetBytes("<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body><Result>" + result + "</Result></SOAP-ENV:Body></SOAP-ENV:Envelope>");
                context.Response.OutputStream.Write(answer, 0, answer.Length);
            }))
            {
                HttpServerConnection connection = IomFactory.CreateHttpServerConnection(server.BaseUrl + "Server/InnovatorServer.aspx", "db", "admin", "pwd");
                connection.Login();
                IInnovatorUserComIncoming user = new Utils().CurrentInnovatorUser;
                user.Init("admin", "pwd", "db", connection, IomFactory.CreateInnovator(connection).getI18NSessionContext());
                Assert.Equal("rtl", AppDomain.CurrentDomain.GetData("Direction"));
                Assert.Same(connection, InnovatorUser.Current.ISConnection);
            }
        }

        [Fact]
        public void DraggedVaultFilesAreDescribedToTheShell()
        {
            ShellDataObject data = (ShellDataObject)new Utils().CreateShellDataObject();
            data.AddFileInfo("a.txt", "F1", 10);
            data.AddFileInfo("b.txt", "F2", 20);
            data.InitDataObject();
            MemoryStream descriptor = (MemoryStream)data.GetData("FileGroupDescriptorW");
            byte[] bytes = descriptor.ToArray();
            Assert.Equal(2, BitConverter.ToInt32(bytes, 0));
            Assert.Contains("b.txt", System.Text.Encoding.Unicode.GetString(bytes));
        }
    }
}
