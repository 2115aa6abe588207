using System;
using System.Collections;
using System.Reflection;
using System.Xml;
using Aras.Server.Core;
using Aras.Server.SSVC;
using Xunit;

namespace Aras.Server.Tests
{
    public class BuiltInMethodTests
    {
        // A Method item of type Internal names its class in method_code; ApplyItemProxy makes it.
        private static XmlDocument Run(string className, string aml)
        {
            var callContext = Server.NewCallContext();
            var create = typeof(ApplyItemProxy).GetMethod("GetIMainInDomOutDom", BindingFlags.NonPublic | BindingFlags.Instance);
            var method = (IInternalMethod)create.Invoke(callContext.ApplyItem, new object[] { className });
            var outDom = XML.CreateNewXMLDocument();
            XML.MakeBordersImplementation(outDom);
            method.Main(XML.CreateNewXMLDocument(aml), outDom, null);
            return outDom;
        }

        [Fact]
        public void TheFileItemTypeCannotBecomeAPolymorphicMember()
        {
            Assert.Throws<NotSupportedException>(() => Run("MorphaeOnBeforeAddAndUpdate",
                "<Item type='Morphae' action='add'><related_id>8052A558B9084D41B9F11805E464F443</related_id></Item>"));
            var outDom = Run("MorphaeOnBeforeAddAndUpdate", "<Item type='Morphae' action='add'><related_id>0123456789ABCDEF0123456789ABCDEF</related_id></Item>");
            Assert.False(XML.HasAnyFault(outDom));
        }

        [Fact]
        public void ResettingTheSpecialLicenceCacheEmptiesIt()
        {
            var cache = (IDictionary)typeof(SSVCManager).GetField("dbToLicenseInfo", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            typeof(SSVCManager).GetMethod("GetLicenseInfo", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { "Test" });
            Assert.NotEmpty(cache);
            Run("ResetSpecialLicenseCache", "<Item type='Method' action='ResetSpecialLicenseCache'/>");
            Assert.Empty(cache);
        }
    }
}
