/*
 * Starts workflows, either from request and response documents or for a list of ids using a map
 * id.
 */
using System.Xml;
using System.Collections.Generic;

namespace Aras.Server.Core
{
    internal interface IWorkflow
    {
        void StartWorkflow(ref XmlDocument itemDom, ref XmlDocument responseDom);

        void StartWorkflow(ItemTypeInfo itemTypeInfo, IList<string> idlist, string workflowMapId);
    }
}
