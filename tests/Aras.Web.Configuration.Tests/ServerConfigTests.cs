/*
 * Exercises the ServerConfig base through a small subclass. The basic file holds a ConfigFilePath
 * redirect, and GetServerConfig resolves the main file from it and hands the parsed XmlDocument to
 * ParseXmlConfig. Repeated Gets return a cached instance until the main file changes. Each test
 * writes its files into a fresh temp folder or into the application folder. One test moves the
 * process working directory and restores it in a finally block.
 */
using System;
using System.IO;
using System.Threading;
using System.Xml;
using Xunit;

namespace Aras.Web.Configuration.Tests
{
    public class ServerConfigTests
    {
        // A configuration as the applications derive it: a basic file that may name the main file.
        private class SiteConfig : ServerConfig
        {
            internal string Name;

            private SiteConfig(string basicConfigFileName, string configFileName) : base(basicConfigFileName, configFileName) { }

            internal string MainFile { get { return ConfigFilePath; } }

            internal static SiteConfig Get(string basicFile, string defaultMainFile)
            {
                // GetServerConfig takes a factory that builds the instance, and the cast holds
                // because this factory only makes SiteConfig objects; the lambda ignores its
                // parameter.
                return (SiteConfig)GetServerConfig(basicFile, parameters => new SiteConfig(basicFile, defaultMainFile));
            }

            protected override void ParseXmlConfig(XmlDocument xmlConfig)
            {
                // Reads the name attribute of the root Innovator element. For a file without it,
                // SelectSingleNode returns null and this line throws.
                Name = xmlConfig.SelectSingleNode("/Innovator/@name").Value;
            }
        }

        private static string NewFolder()
        {
            // A GUID in "N" format is 32 hex digits without dashes, so each test gets its own
            // folder.
            string folder = Path.Combine(Path.GetTempPath(), "ServerConfigTests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        [Fact]
        public void BasicFileRedirectsToTheMainFileAndAChangeReloadsIt()
        {
            string folder = NewFolder();
            string basic = Path.Combine(folder, "innovator.xml");
            string main = Path.Combine(folder, "elsewhere.xml");
            File.WriteAllText(basic, "<ConfigFilePath value='" + main + "'/>");
            File.WriteAllText(main, "<Innovator name='first'/>");

            SiteConfig config = SiteConfig.Get(basic, "ServerConfig.xml");
            Assert.Equal(main, config.MainFile);
            Assert.Equal("first", config.Name);
            // A second Get with the same arguments returns the very same object, which shows the
            // configuration is cached.
            Assert.Same(config, SiteConfig.Get(basic, "ServerConfig.xml"));

            // Waiting past a second lets the rewrite get a later timestamp than the first write,
            // since a file time with one-second resolution can make an immediate rewrite look
            // unchanged.
            Thread.Sleep(1100);
            File.WriteAllText(main, "<Innovator name='second'/>");
            SiteConfig reloaded = null;
            // Polls up to 50 times, 100 ms apart (about 5 seconds), until Get returns an object
            // other than the cached one. If none comes, reloaded still holds the old config and
            // the name check fails on "first".
            for (int i = 0; i < 50 && (reloaded = SiteConfig.Get(basic, "ServerConfig.xml")) == config; i++) Thread.Sleep(100);
            Assert.Equal("second", reloaded.Name);
        }

        [Fact]
        public void AnEmptyRedirectKeepsTheMainFileInTheApplicationFolder()
        {
            string folder = NewFolder();
            string basic = Path.Combine(folder, "innovator.xml");
            File.WriteAllText(basic, "<ConfigFilePath value=''/>");
            // With an empty redirect, the default main file name is resolved against the
            // application folder, so the file is written there rather than beside the basic file.
            string main = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServerConfigTests-main.xml");
            File.WriteAllText(main, "<Innovator name='local'/>");

            SiteConfig config = SiteConfig.Get(basic, "ServerConfigTests-main.xml");
            // GetFullPath on both sides stops the comparison from failing on a relative and an
            // absolute form of the same path.
            Assert.Equal(Path.GetFullPath(main), Path.GetFullPath(config.MainFile));
            Assert.Equal("local", config.Name);
        }

        [Fact]
        public void ARelativeRedirectNamesAFileInTheApplicationFolder()
        {
            string folder = NewFolder();
            string basic = Path.Combine(folder, "innovator.xml");
            File.WriteAllText(basic, "<ConfigFilePath value='ServerConfigTests-redirected.xml'/>");
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServerConfigTests-redirected.xml"), "<Innovator name='redirected'/>");

            // As under a web host, the working directory is not the application folder.
            string workingDirectory = Environment.CurrentDirectory;
            // With the working directory in the temp folder, a name resolved against it would find
            // no file, so passing shows the application folder is used.
            Environment.CurrentDirectory = folder;
            try
            {
                Assert.Equal("redirected", SiteConfig.Get(basic, "ServerConfig.xml").Name);
            }
            finally
            {
                // Restored in finally so that a failing assert does not leave later tests running
                // in the temp folder.
                Environment.CurrentDirectory = workingDirectory;
            }
        }
    }
}
