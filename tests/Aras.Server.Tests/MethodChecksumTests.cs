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
            var outDom = XML.CreateNewXMLDocument();
            XML.MakeBordersImplementation(outDom);
            new Evaluator(Server.NewCallContext()).DoEval(MethodConfigTests.Method(code),
                XML.CreateNewXMLDocument("<Item type='Part' action='Test Method'/>"), outDom, EventSpecificData.None, null);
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
