/*
 * Checks how InnovatorServerException.ToSoapFault writes a SOAP fault into a document. Fault reads
 * one child of /Envelope/Body/Fault in the SOAP 1.1 envelope namespace. The first test builds
 * faults from messages, one from the base type and one from a subclass. The second passes a ready
 * fault document, which must come back unchanged.
 */
using System.Xml;
using Aras.Server.Core;
using Xunit;

namespace Aras.Server.Tests
{
    public class SoapFaultTests
    {
        private static string Fault(XmlDocument dom, string name)
        {
            var ns = new XmlNamespaceManager(dom.NameTable);
            ns.AddNamespace("s", "http://schemas.xmlsoap.org/soap/envelope/");
            var node = dom.SelectSingleNode("/s:Envelope/s:Body/s:Fault/" + name, ns);
            // Answers null when the element is absent, so a missing field fails the Assert.Equal
            // instead of throwing here.
            return node == null ? null : node.InnerText;
        }

        [Fact]
        public void AnExceptionBecomesASoapFaultWithItsCodeMessageAndType()
        {
            var dom = new XmlDocument();
            new InnovatorServerException("Plain failure").ToSoapFault(dom);
            Assert.Equal("SOAP-ENV:Server", Fault(dom, "faultcode"));
            Assert.Equal("Plain failure", Fault(dom, "faultstring"));
            Assert.True(XML.HasNonZeroFault(dom));
            var exception = (XmlElement)dom.SelectSingleNode("//*[local-name()='exception']");
            // The exception element is found by local name whatever its namespace, and its af:type
            // attribute must carry the full .NET type name.
            Assert.Equal(typeof(InnovatorServerException).FullName, exception.GetAttribute("af:type"));

            new AmbiguousCriteriaException("Two criteria").ToSoapFault(dom);
            // The same dom is written again. For a subclass the faultcode becomes
            // 'SOAP-ENV:Server.' followed by the exception's type name.
            Assert.Equal("SOAP-ENV:Server.AmbiguousCriteriaException", Fault(dom, "faultcode"));
            Assert.Equal("Two criteria", XML.GetFaultStringInternal(dom));
        }

        [Fact]
        public void AFaultDocumentGivenToTheExceptionIsAnsweredAsItIs()
        {
            var given = new XmlDocument();
            XML.SetErrorMessage(given, FaultCodes.GetItem_NoItemsFound, "No items of type Part found.");
            var dom = new XmlDocument();
            new InnovatorServerException(given).ToSoapFault(dom);
            // The given fault, built with the GetItem_NoItemsFound code, must come back character
            // for character. It counts as a zero fault, not a non-zero one.
            Assert.Equal(given.OuterXml, dom.OuterXml);
            Assert.True(XML.HasZeroFault(dom));
            Assert.False(XML.HasNonZeroFault(dom));
        }
    }
}
