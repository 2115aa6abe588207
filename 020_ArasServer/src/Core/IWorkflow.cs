/*
 * Starts workflows either from ref-passed request and response documents, or for listed item ids
 * with a workflow map id.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace Aras.Server.Core
{
  internal interface IWorkflow
  {
    void StartWorkflow(ref XmlDocument itemDom, ref XmlDocument responseDom);
    void StartWorkflow(ItemTypeInfo itemTypeInfo, IList<String> idlist, String workflowMapId);
  }
}
