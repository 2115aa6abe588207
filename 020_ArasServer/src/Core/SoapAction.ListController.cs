/*
 * Requests a List by the escaped id query parameter, together with either its Value or its Filter
 * Value relationships, as chosen by valType.
 */
using System;
using System.Collections.Generic;

namespace Aras.Server.Core
{
    class ListRequestController : ItemTypeRequestController
    {
        internal ListRequestController(CallContext callContext, bool IfGetForm) : base(callContext, IfGetForm, "applyaml")
        {
            this.Type = "List";
        }

        protected override string BuildRequestDom()
        {
            string request = "<AML><Item type='" + this.Type + "' idlist='" + System.Security.SecurityElement.Escape(this.CCO.Request.QueryString["id"]) +
                        "' action='get' select='name'><Relationships>";

            string valType = this.CCO.Request.QueryString["valType"];
            // Only valType equal to value, ignoring case, selects Value rows; any other value,
            // including an absent one, selects Filter Value rows with their filter column.
            if (string.Equals(valType, "value", StringComparison.OrdinalIgnoreCase))
            {
                request += "<Item type='Value' action='get' select='value,label,sort_order' />";
            }
            else
            {
                request += "<Item type='Filter Value' action='get' select='value,label,sort_order,filter' />";
            }
            return request + "</Relationships></Item></AML>";
        }
    }
}
