/*
 * Builds the query for a client method: the name, type and code of the current JavaScript Method
 * whose id comes from the query string, escaped for XML.
 */
using System;

namespace Aras.Server.Core
{
    class ClientMethodRequestController : ItemTypeRequestController
    {
        internal ClientMethodRequestController(CallContext callContext, bool ifGet) : base(callContext, ifGet, "applyaml")
        {
            this.Type = "Method";
        }

        protected override string BuildRequestDom()
        {
            String request = "<AML><Item type='Method' action='get' select='name,method_type,method_code'>";
            request += "<id>" + System.Security.SecurityElement.Escape(CCO.Request.QueryString["id"]) + "</id><is_current condition='eq'>1</is_current><method_type condition='eq'>JavaScript</method_type>";
            return request + "</Item></AML>";
        }
    }
}
