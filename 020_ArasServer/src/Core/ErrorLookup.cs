/*
 * Turns a message name into display text. It reads the UserMessage item of that name, falls back
 * to a Messages/<name>.xml template, and caches the resulting element per name. When no text is
 * found, the name itself is returned. The Lookup overloads then fill {0}-style placeholders with
 * invariant-culture formatting. Initialize has to be called after construction, because the
 * services it sets are used by every lookup.
 */
using System;
using System.Globalization;
using System.Security;
using System.Xml;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Server.Core
{
    public class ErrorLookup : CCProxy, IErrorLookup
    {
        ILogger logger;
        ICache cache;
        IGetItemProxy getItem;
        IXml xml;
        /// <summary>
        /// The constructor leaves all four services unset; Initialize supplies them.
        /// </summary>
        internal ErrorLookup(CallContext callContext) : base(callContext) { }

        [SuppressMessage("Microsoft.Maintainability", "CA1500:VariableNamesShouldNotMatchFieldNames", MessageId = "getItem")]
        internal void Initialize(ILogger Logger, ICache Cache, IGetItemProxy GetItem, IXml Xml)
        {
            logger = Logger;
            cache = Cache;
            getItem = GetItem;
            xml = Xml;
        }


        #region "IErrorLookup Members"

        public string Lookup(string name)
        {
            return LookupMessage(name);
        }

        public string Lookup(string name, string par1)
        {
            return ComposeMessage(name, par1, "", "", 1);
        }

        public string Lookup(string name, string par1, string par2)
        {
            return ComposeMessage(name, par1, par2, "", 2);
        }

        public string Lookup(string name, object par1, string par2, string par3)
        {
            return ComposeMessage(name, par1, par2, par3, 3);
        }

        /// <summary>
        /// The params overload formats with any number of arguments. As with the fixed overloads,
        /// placeholders that exceed the arguments make String.Format throw a FormatException.
        /// </summary>
        public string Lookup(string name, params object[] parameters)
        {
            var msg = LookupMessage(name);
            if (!String.IsNullOrEmpty(msg))
                return String.Format(CultureInfo.InvariantCulture, msg, parameters);
            else return msg;
        }
        #endregion

        /// <summary>
        /// reps selects how many of the three arguments reach String.Format. An empty result skips
        /// formatting, but a message that fell back to its name is still formatted, which leaves a
        /// name without braces unchanged.
        /// </summary>
        private string ComposeMessage(string name, object par1, object par2, object par3, int reps)
        {
            var msg = LookupMessage(name);
            if (!string.IsNullOrEmpty(msg))
            {
                switch (reps)
                {
                    case 0:
                        break;
                    case 1:
                        msg = String.Format(CultureInfo.InvariantCulture, msg, par1);
                        break;
                    case 2:
                        msg = String.Format(CultureInfo.InvariantCulture, msg, par1, par2);
                        break;
                    case 3:
                        msg = String.Format(CultureInfo.InvariantCulture, msg, par1, par2, par3);
                        break;
                }
            }
            return msg;
        }

        private XmlElement LookupMessage_Internal(string name)
        {
            // The name is XML-escaped before it is placed in the query, so characters such as < or
            // & cannot alter the request.
            var request = XML.CreateNewXMLDocument("<Item type='UserMessage'><name>" + SecurityElement.Escape(name) + "</name></Item>");
            var response = XML.CreateNewXMLDocument("<Empty />");

            getItem.GetItemInternal(request, response);

            // Any fault, including the query finding nothing, triggers the file template fallback.
            // Template errors are only logged.
            if (XML.HasAnyFault(response))
            {
                string messageTemplatePath = "Messages/" + name + ".xml";
                XmlDocument messageTemplate = null;

                try
                {
                    messageTemplate = xml.GetTemplate(messageTemplatePath);
                    logger.debuglog("ErrorLookup", messageTemplatePath);
                }
                catch (Exception ex)
                {
                    logger.debuglog("ErrorLookupFailure", ex.Message + ": " + messageTemplatePath);
                }

                if (messageTemplate != null)
                {
                    return xml.GetNotNullResponseItem(messageTemplate);
                }
            }

            // Without a usable template, a faulted response yields null, which LookupMessage
            // treats as no text.
            return XML.HasAnyFault(response) ? null : xml.GetNotNullResponseItem(response);
        }

        private string LookupMessage(string name)
        {
            // The cache keys entries by name under "LookupMessageItem" and calls
            // LookupMessage_Internal to load missing ones.
            var dtMsg = cache.CacheDriverStringToXmlElement("LookupMessageItem", LookupMessage_Internal, name);
            var msg = "";
            if (dtMsg != null)
            {
                msg = XML.GetNodeElement(dtMsg, "text");
            }
            // An empty or missing text falls back to the name. For example, an unknown
            // "SendEmail_UserNotFound" is returned as "SendEmail_UserNotFound".
            if (string.IsNullOrEmpty(msg))
            {
                return name;
            }
            return msg;
        }
    }
}
