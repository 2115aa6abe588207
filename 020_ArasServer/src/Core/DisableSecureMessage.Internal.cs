/*
 * Handles a request to disable a SecureMessage. It checks the request item's type and id, then
 * reads the message's id and disabled_by_id back through GetItemInternal. It builds a bare User
 * element that carries the current user's id and passes both elements to
 * SSVCManager.DisableSecureMessage. The result document then replaces the contents of outDom. Each
 * check or read that fails throws an InnovatorServerException whose text comes from ErrorLookup.
 */
using Aras.Server.SSVC;
using System;
using System.Globalization;
using System.Xml;

namespace Aras.Server.Core
{
    /// <summary>
    /// Marks a SecureMessage as erased by the current user and returns the update result.
    /// </summary>
    internal class DisableSecureMessage : CCProxy, IInternalMethod
    {
        internal DisableSecureMessage(CallContext callContext) : base(callContext) { }

        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var ssvcManager = new SSVCManager(CCO);
            // The request is checked and the stored message read before DisableSecureMessage runs,
            // so a wrong type, a missing id or a failed get throws before anything is changed.
            var messageItem = GetMessageItem(inDom);
            // SSVCManager reads only the id of the user item.
            var userItem = XML.CreateNewXMLDocument("<Item type='User'/>").DocumentElement;
            userItem.SetAttribute("id", CCO.Variables.GetUserID());

            var resultDom = ssvcManager.DisableSecureMessage(userItem, messageItem);

            // RemoveAll clears outDom first because an XmlDocument allows only one document
            // element, and appending a second root would throw.
            outDom.RemoveAll();
            // A node from another document can't be appended directly, so ImportNode with deep set
            // to true copies the whole result tree into outDom.
            outDom.AppendChild(outDom.ImportNode(resultDom.DocumentElement, true));
        }

        /// <summary>
        /// Reads the stored message, so its disabled_by_id is the one in the database.
        /// </summary>
        private XmlElement GetMessageItem(XmlDocument requestDocument)
        {
            var requestItem = CCO.XML.GetNotNullRequestItem(requestDocument);
            // The type check is ordinal and ignores case, so "securemessage" passes. Any other
            // type, or no type attribute at all, throws.
            if (!string.Equals(requestItem.GetAttribute("type"), "SecureMessage", StringComparison.OrdinalIgnoreCase))
            {
                throw new InnovatorServerException(CCO.ErrorLookup.Lookup("SSVC_InvalidTypeAttributeValue"));
            }

            var messageId = CCO.XML.GetItemProperty(requestItem, "id");
            if (string.IsNullOrEmpty(messageId))
            {
                throw new InnovatorServerException(CCO.ErrorLookup.Lookup("SSVC_ItemShouldHaveId"));
            }

            // The select list limits the read to id and disabled_by_id. The id is set with
            // SetAttribute on the next line rather than placed in the XML text, so its characters
            // are escaped.
            var getRequest = XML.CreateNewXMLDocument("<Item type='SecureMessage' action='get' select='id,disabled_by_id'/>");
            getRequest.DocumentElement.SetAttribute("id", messageId);
            var getResult = XML.CreateNewXMLDocument();
            CCO.GetItem.GetItemInternal(getRequest, getResult);
            if (XML.HasAnyFault(getResult))
            {
                // The fault string of the get result fills the SSVC_FailedToGetMessage format,
                // which is formatted with the invariant culture.
                throw new InnovatorServerException(String.Format(CultureInfo.InvariantCulture, CCO.ErrorLookup.Lookup("SSVC_FailedToGetMessage"),
                    XML.GetFaultStringInternal(getResult)));
            }

            return CCO.XML.GetNotNullResponseItem(getResult);
        }
    }
}
