/*
 * Serves SearchMode metadata: an AML get for every SearchMode item, or, when no item is requested,
 * a last-modified date document loaded from the cache.
 */
using System;
using System.Xml;

namespace Aras.Server.Core
{
    class SearchModeRequestController : ItemTypeRequestController
    {
        internal SearchModeRequestController(CallContext callContext, bool IfGetForm)  : base(callContext, IfGetForm, "applyaml") 
        { 
            this.Type = "SearchMode";
        }

        override protected string BuildRequestDom()
        {
            string request = "<AML><Item type='" + this.Type + "' action='get'></Item></AML>";
            return request;
        }

        override protected XmlDocument GetItemsMetadata()
        {
            XmlDocument outDom = XML.CreateNewXMLDocument();
            outDom.LoadXml(CCO.Cache.GetLastModifiedSearchModeDate());
            return outDom;
        }
    }
}
