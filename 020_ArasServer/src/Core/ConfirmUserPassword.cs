/*
 * Rejects a request whose password and confirm_password both exist and differ by writing a general
 * server fault to outDom; if either is missing, no check is made.
 */
using System.Xml;

namespace Aras.Server.Core
{
    internal class ConfirmUserPassword : CCProxy, IInternalMethod
    {
        internal ConfirmUserPassword(CallContext callContext) : base(callContext)
        {
        }

        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var item = this.CCO.XML.GetNotNullRequestItem(inDom);
            var password = XML.GetNodeElement(item, "password");
            var confirmPassword = XML.GetNodeElement(item, "confirm_password");
            if (password != null && confirmPassword != null && password != confirmPassword)
            {
                var msg = this.CCO.ErrorLookup.Lookup("Main_PassConfPassNoMatch");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, msg);
            }
        }
    }
}
