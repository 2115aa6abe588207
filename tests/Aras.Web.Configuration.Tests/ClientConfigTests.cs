using System;
using System.IO;
using Aras.Client.Core;
using Xunit;

namespace Aras.Web.Configuration.Tests
{
    /// <summary>
    /// The client's settings, read from the configuration files in the application folder. Reading
    /// them starts ASP.NET's runtime, after which Mono's WebRequest.Create no longer makes plain HTTP
    /// requests, so this test stays apart from the tests that send requests to the site.
    /// </summary>
    public class ClientConfigTests
    {
        [Fact]
        public void AConfigurationWithoutUiTailoringHasTheDefaultBanner()
        {
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "innovator.xml"), "<ConfigFilePath value=''/>");
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServerConfig.xml"), "<Innovator/>");
            ClientConfig config = ClientConfig.GetServerConfig();
            Assert.Equal(50, config.BannerHeight);
            Assert.Equal("", config.BannerUrl.OriginalString);
        }
    }
}
