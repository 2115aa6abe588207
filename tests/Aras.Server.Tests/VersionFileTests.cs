/*
 * Runs the LoadVersionFile SOAP action through Utilities.ApplySoapAction and checks that the
 * answer has no fault and an Update whose Interval is 24.
 */
using System.Xml;
using Aras.Server.Core;
using Xunit;

namespace Aras.Server.Tests
{
    public class VersionFileTests
    {
        [Fact]
        public void TheLoadVersionFileActionAnswersTheUpdateInfo()
        {
            var outDom = new XmlDocument();
            Server.NewCallContext().Utilities.ApplySoapAction("LoadVersionFile", XML.CreateNewXMLDocument("<Item/>"), outDom, true);
            Assert.False(XML.HasAnyFault(outDom));
            Assert.Equal("24", outDom.SelectSingleNode("//Result/Update/Interval").InnerText);
        }
    }
}
