using System;
using System.IO;
using Aras.IOME;
using Aras.Server.Core;
using Xunit;

namespace Aras.Server.Tests
{
    /// <summary>
    /// A compiled method is cached under the checksum of its code, so an edit must change it.
    /// </summary>
    public class MethodChecksumTests
    {
        private static string Run(string code)
        {
            string bin = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bin");
            Directory.CreateDirectory(bin);
            foreach (string dll in new[] { "Aras.IOM.dll", "Aras.Server.dll" })
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, dll), Path.Combine(bin, dll), true);
            var method = new CacheMethodInfo("M2", "Label Method", "", "C#", code, code.Md5String16(), "");
            var outDom = XML.CreateNewXMLDocument();
            XML.MakeBordersImplementation(outDom);
            new Evaluator(Server.NewCallContext()).DoEval(method,
                XML.CreateNewXMLDocument("<Item type='Part' action='Label Method'/>"), outDom, EventSpecificData.None, null);
            return outDom.SelectSingleNode("//Result/Item[@type='Part']/name").InnerText;
        }

        [Fact]
        public void AMethodEditedOnlyInNonAsciiTextRunsItsNewCode()
        {
            Assert.Equal("Größe", Run("this.setProperty(\"name\", \"Größe\");\nreturn this;"));
            Assert.Equal("Grüße", Run("this.setProperty(\"name\", \"Grüße\");\nreturn this;"));
        }
    }
}
