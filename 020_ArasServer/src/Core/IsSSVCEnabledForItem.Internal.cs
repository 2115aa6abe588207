/*
 * Answers whether SSVC is enabled for the requested item and writes the lowercase text of
 * SSVCManager.IsSSVCEnabled's result as the output. The item's config_id is taken from the request
 * when present. Otherwise it is read from the database by the item's id, and a request with
 * neither throws.
 */
#pragma warning disable 1591

using System;
using System.Globalization;
using System.Security;
using System.Web.Script.Serialization;
using System.Xml;
using Aras.Server.SSVC;

namespace Aras.Server.Core
{
    internal class IsSSVCEnabledForItem : CCProxy, IInternalMethod
    {
        internal IsSSVCEnabledForItem(CallContext callContext) : base(callContext)
        {
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1308:NormalizeStringsToUppercase")]
        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var ssvcManager = new SSVCManager(CCO);
            var item = CCO.XML.GetNotNullRequestItem(inDom);
            var itemTypeName = item.GetAttribute("type");
            var configId = CCO.XML.GetItemProperty(item, "config_id");

            if (String.IsNullOrEmpty(configId))
            {
                var id = item.GetAttribute("id");
                if (String.IsNullOrEmpty(id))
                {
                    throw new InnovatorServerException(CCO.ErrorLookup.Lookup("SSVC_IdNotSpecifiedInItem"));
                }
                configId = GetItemConfigId(itemTypeName, id);
            }

            var result = ssvcManager.IsSSVCEnabled(itemTypeName, configId);
            // Lowercasing with the invariant culture gives the same text on every server locale,
            // so a value that prints as True is returned as true.
            XML.SetResultInternal(outDom, result.ToString().ToLower(CultureInfo.InvariantCulture));
        }

        private string GetItemConfigId(string type, string id)
        { 
            var tempDoc = XML.CreateNewXMLDocument();
            var request = XML.CreateNewXMLDocument();
            // Only config_id is selected, and the request carries serverEvents='0' for this
            // internal lookup.
            request.LoadXml(string.Format(CultureInfo.InvariantCulture, "<Item type='{0}' action='get' id='{1}' select='config_id' serverEvents='0' />", SecurityElement.Escape(type), SecurityElement.Escape(id)));

            CCO.GetItem.GetItemInternal(request, tempDoc);
            // A non-zero fault becomes an exception carrying its fault string; any other fault
            // returns null, which is then passed on as the config id.
            if (XML.HasAnyFault(tempDoc))
            {
                if (XML.HasNonZeroFault(tempDoc))
                {
                    throw new InnovatorServerException(string.Format(CultureInfo.InvariantCulture, CCO.ErrorLookup.Lookup("SSVC_FailedCheckIfSSVCEnabled"), XML.GetFaultStringInternal(tempDoc)));
                }
                return null;
            }

            var item = CCO.XML.GetNotNullResponseItem(tempDoc);
            return CCO.XML.GetItemProperty(item, "config_id");
        }
    }
}
