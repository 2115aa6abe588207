using System.Web;
using Aras.Server.Core;
using Xunit;

namespace Aras.Server.Tests
{
    public class ConfigurationTests
    {
        private class ServerConfig : InnovatorServerConfig
        {
            internal void Parse() { ParseXmlConfig(); }
        }

        [Fact]
        public void AWrongLicenceKeyRefusesTheDatabaseSettingsButNotTheDatabaseList()
        {
            var config = new ServerConfig();
            var context = Server.NewHttpContext();
            HttpContext.Current = context;
            try
            {
                config.Parse();
            }
            finally
            {
                HttpContext.Current = null;
            }

            Assert.Equal("License Key is invalid.", Assert.Throws<ServerConfigException>(() => config.GetDbXmlConfig("Test")).Message);
            Assert.Throws<ServerConfigException>(() => config.GetXmlConfig());
            Assert.Equal(-9999, context.Application["lic_count"]);
            Assert.Null(context.Application["lic_key"]);
            Assert.Equal("<DBList><DB id=\"Test\" /><DB id=\"Second\" /></DBList>", config.GetDBListAsXml());
        }

        [Fact]
        public void ConnectionsAndOperatingParametersAreReadFromTheControlFile()
        {
            var config = InnovatorServerConfig.GetServerConfig();

            Assert.Same(config, InnovatorServerConfig.GetServerConfig());
            Assert.Equal("<DBList><DB id=\"Test\" /><DB id=\"Second\" /></DBList>", config.GetDBListAsXml());
            Assert.Equal(90, config.GetOperatingParameter("CommandTimeout"));
            Assert.Equal("temp", config.GetOperatingParameter("temp_folder", "x"));
            Assert.Equal("x", config.GetOperatingParameter("missing", "x"));
        }
    }
}
