/*
 * Fetches a RelationshipType by name when the name parameter is non-empty, otherwise by id, and
 * wraps the AML from GetItemProxy in an AML root.
 */
using System;

namespace Aras.Server.Core
{
    class RelationshipTypeRequestController : ItemTypeRequestController
    {
        internal RelationshipTypeRequestController(CallContext callContext, bool IfGetRelationshipType) : base(callContext, IfGetRelationshipType, "applyaml") 
        {
            this.Type = "RelationshipType";
        }

        protected override string BuildRequestDom()
            {
            string searchBy;
            if (string.IsNullOrEmpty(CCO.Request.QueryString["name"]))
            {
                searchBy = "id";
            }
            else
            {
                searchBy = "name";
            }

            // With name empty or absent, the id parameter is used even if it is missing as well.
            string searchValue = CCO.Request.QueryString[searchBy];
            return "<AML>" + GetItemProxy.GetRelationshipTypeAml(searchValue, searchBy) + "</AML>";
        }
    }
}
