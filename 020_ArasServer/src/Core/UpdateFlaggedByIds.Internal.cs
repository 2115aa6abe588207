/*
 * Sets or clears the current user's flag on a secure message and returns the change description
 * from SSVCManager.UpdateFlaggedByIds. Main loads the message through the incoming request, loads
 * the current user's User item, and reads the flag before calling the manager. Each helper throws
 * InnovatorServerException on bad input or a failed get, so no update runs unless all three
 * succeed.
 */
using Aras.Server.SSVC;
using System;
using System.Globalization;
using System.Linq;
using System.Web;
using System.Xml;

namespace Aras.Server.Core
{
    internal class UpdateFlaggedByIds : CCProxy, IInternalMethod
    {
        internal UpdateFlaggedByIds(CallContext callContext) : base(callContext) { }

        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var ssvcManager = new SSVCManager(CCO);
            var messageItem = GetMessageItem(inDom);
            var user = GetUserItem();
            var flag = GetFlag(inDom);

            var changeDescriptionDom = ssvcManager.UpdateFlaggedByIds(user, messageItem, flag);

            outDom.RemoveAll();
            // The manager's document root is deep-copied into the emptied output.
            outDom.AppendChild(outDom.ImportNode(changeDescriptionDom.DocumentElement, true));
        }


        private bool GetFlag(XmlDocument inDom)
        {
            var item = CCO.XML.GetNotNullRequestItem(inDom);
            var flagValue = item.GetAttribute("flag");
            // Only "1", "+1" and "-1" are accepted; a missing flag attribute reads as an empty
            // string and throws like any other value.
            if (flagValue == "1" | flagValue == "+1")
                return true;
            if (flagValue == "-1")
                return false;
            throw new InnovatorServerException(CallContext.ErrorLookup.Lookup("SSVC_InvalidFlagValue"));
        }

        private XmlElement GetMessageItem(XmlDocument requestDocument)
        {
            var currentItem = CallContext.XML.GetNotNullRequestItem(requestDocument);
            var returnDoc = XML.CreateNewXMLDocument();

            var currentItemType = currentItem.GetAttribute("type");
            // The type check ignores case, so "securemessage" passes as well.
            if (!string.Equals(currentItemType, "SecureMessage", StringComparison.OrdinalIgnoreCase) &&
                !string.Equals(currentItemType, "StoredSecureMessage", StringComparison.OrdinalIgnoreCase))
            {
                throw new InnovatorServerException(CallContext.ErrorLookup.Lookup("SSVC_InvalidTypeAttributeValue"));
            }

            var currentItemId = CallContext.XML.GetItemProperty(currentItem, "id");
            if (string.IsNullOrEmpty(currentItemId))
            {
                throw new InnovatorServerException(CallContext.ErrorLookup.Lookup("SSVC_ItemShouldHaveId"));
            }

            // The incoming request document itself is executed as the get, so whatever it asks for
            // is what the manager receives.
            CallContext.GetItem.GetItemInternal(requestDocument, returnDoc);

            if (XML.HasAnyFault(returnDoc))
            {
                throw new InnovatorServerException(String.Format(CultureInfo.InvariantCulture, CallContext.ErrorLookup.Lookup("SSVC_FailedToGetMessage"),
                    XML.GetFaultStringInternal(returnDoc)));
            }

            return CallContext.XML.GetNotNullRequestItem(returnDoc);
        }

        private XmlElement GetUserItem()
        {
            var requestDoc = XML.CreateNewXMLDocument();
            var userId = CallContext.Variables.GetUserID();
            requestDoc.LoadXml("<Item type='User' action='get' select='keyed_name'/>");
            // Setting id through SetAttribute lets the DOM escape it instead of building it into
            // the markup string.
            requestDoc.DocumentElement.SetAttribute("id", userId);

            var resultDoc = XML.CreateNewXMLDocument();
            CallContext.GetItem.GetItemInternal(requestDoc, resultDoc);

            if (XML.HasAnyFault(resultDoc))
            {
                throw new InnovatorServerException(String.Format(CultureInfo.InvariantCulture, CallContext.ErrorLookup.Lookup("SSVC_FailedToGetUserItemById"),
                    userId, XML.GetFaultStringInternal(resultDoc)));
            }

            // keyed_name is the only property selected for the user.
            return CallContext.XML.GetNotNullRequestItem(resultDoc);
        }
    }
}
