/*
 * Finds the server event handlers registered for an item type, including those inherited through
 * its morphae source item types, and runs each one through ApplyItem.ExecuteMethodById. Any fault
 * left in the response document is raised as an InnovatorServerException. Version 1 handlers run
 * once for each entry of the document-to-argument dictionary. They receive that entry's request
 * document, which may first be replaced by a full "get" of the item. Version 2 handlers run once,
 * with a blank Item document and the first entry's value as their argument. The OnXxx helpers
 * build that dictionary for specific events and then call Execute. GetInheritedServerEvents
 * returns the inherited Server Event items with their method code removed.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Aras.Server.Security;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    internal class ServerEvents : IServerEvents
    {
        #region Fields

        /// <summary>
        /// Event names that may have at most one matching handler. Execute throws before running
        /// anything if more than one handler matches one of these names.
        /// </summary>
        private static string[] _listOfOnXXXServerEvents = new string[] { "onGet", "onAdd", "onDelete", "onUpdate" };

        private CallContext _callContext;
        /// <summary>
        /// Each Execute that finds handlers pushes one entry and pops it in a finally block. The
        /// stack depth therefore equals how many handler runs are currently nested through this
        /// instance, including handlers that call back into it.
        /// </summary>
        private readonly Stack<int> _serverEventsStack = new Stack<int>(); //required to avoid recursive call of server events and infinite loops
        #endregion

        #region Constructors

        internal ServerEvents(CallContext callContext)
        {
            _callContext = callContext;
        }

        #endregion

        #region Interface methods

        /// <summary>
        /// These explicit interface members only forward to the internal overloads of the same
        /// name.
        /// </summary>
        void IServerEvents.Execute(ItemTypeInfo itemTypeInfo, string eventName, EventSpecificData eventSpecificData, Dictionary<XmlDocument, object> eventDataCollection, bool doRunServerEvents, MetaDataInfo.ServerEventVersion serverEventVersionToExecute)
        {
            Execute(itemTypeInfo, eventName, eventSpecificData, eventDataCollection, doRunServerEvents, serverEventVersionToExecute);
        }

        bool IServerEvents.Execute(XmlDocument responseDom, ItemTypeInfo itemTypeInfo, string eventName, EventSpecificData eventSpecificData, Dictionary<XmlDocument, object> eventDataCollection, bool doRunServerEvents, MetaDataInfo.ServerEventVersion serverEventVersionToExecute)
        {
            return this.Execute(responseDom, itemTypeInfo, eventName, eventSpecificData, eventDataCollection, doRunServerEvents, serverEventVersionToExecute);
        }
        void IServerEvents.Execute(ItemTypeInfo itemTypeInfo, string eventName, EventSpecificData eventSpecificData, Dictionary<XmlDocument, object> eventDataCollection, bool doRunServerEvents)
        {
            Execute(itemTypeInfo, eventName, eventSpecificData, eventDataCollection, doRunServerEvents);
        }
        #endregion

        internal Stack<int> ServerEventsStack
        {
            get { return _serverEventsStack; }
        }
        #region Methods

        /// <summary>
        /// Uses a fresh response document and handlers of every version. Whether any handler was
        /// found is discarded.
        /// </summary>
        internal void Execute(ItemTypeInfo itemTypeInfo, string eventName, EventSpecificData eventSpecificData, Dictionary<XmlDocument, object> eventDataCollection, bool doRunServerEvents)
        {
            Execute(XML.CreateNewXMLDocument(), itemTypeInfo, eventName, eventSpecificData, eventDataCollection, doRunServerEvents, MetaDataInfo.ServerEventVersion.All);
        }

        internal void Execute(ItemTypeInfo itemTypeInfo, string eventName, EventSpecificData eventSpecificData, Dictionary<XmlDocument, object> eventDataCollection, bool doRunServerEvents, MetaDataInfo.ServerEventVersion serverEventVersionToExecute)
        {
            Execute(XML.CreateNewXMLDocument(), itemTypeInfo, eventName, eventSpecificData, eventDataCollection, doRunServerEvents, serverEventVersionToExecute);
        }

        /// <summary>
        /// See EventSpecificData enum
        /// </summary>
        /// <returns>True if at least one server event was executed</returns>
        internal bool Execute(XmlDocument responseDom, ItemTypeInfo itemTypeInfo, string eventName, EventSpecificData eventSpecificData, Dictionary<XmlDocument, object> eventDataCollection, bool doRunServerEvents, MetaDataInfo.ServerEventVersion serverEventVersionToExecute)
        {
            // Handlers from morphae sources come first, then the item type's own handlers, in the
            // order GetServerEventsToExecute collects them.
            IList<MetaDataInfo.ServerEventInfo> serverEventsToExecute = GetServerEventsToExecute(itemTypeInfo, _callContext.Cache, eventName, serverEventVersionToExecute);
            // Returns false without touching the stack when no handler is registered.
            if (serverEventsToExecute.Count == 0) return false;

            // The count includes handlers that the IsRequired/doRunServerEvents test below would
            // skip. For example, onGet with one inherited handler and one own handler throws even
            // if neither would run.
            if (serverEventsToExecute.Count > 1 && System.Array.IndexOf(_listOfOnXXXServerEvents, eventName) != -1)
            {
                XmlDocument outDom = XML.CreateNewXMLDocument();
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "More than one " + eventName + " event handlers are defined for ItemType with id " + itemTypeInfo.Id);
                throw new InnovatorServerException(outDom);
            }

            try{
                _serverEventsStack.Push(1);
                foreach (MetaDataInfo.ServerEventInfo serverEventInfo in serverEventsToExecute) //should never be null
                {
                    // A required handler runs even when doRunServerEvents is false. Handlers whose
                    // version is neither Version1 nor Version2 are passed over without error.
                    if (serverEventInfo.IsRequired || doRunServerEvents)
                    {
                        if (serverEventInfo.ServerEventVersion == MetaDataInfo.ServerEventVersion.Version1)
                        {
                            ExecuteVersion1(responseDom, itemTypeInfo, serverEventInfo, eventSpecificData, eventDataCollection);
                        }
                        else if (serverEventInfo.ServerEventVersion == MetaDataInfo.ServerEventVersion.Version2)
                        {
                            ExecuteVersion2(responseDom, serverEventInfo, eventSpecificData, eventDataCollection);
                        }
                    }
                }
            } finally {
                _serverEventsStack.Pop();
            }
            // True means handlers were found, not that any of them actually ran.
            return true;
        }

        /// <summary>
        /// Runs the method once, however many entries the collection holds. The method gets a blank
        /// Item document as input. Its argument is the value of the first entry in dictionary
        /// enumeration order, or null if the collection is empty.
        /// </summary>
        private void ExecuteVersion2(XmlDocument responseDom, MetaDataInfo.ServerEventInfo serverEventInfo, EventSpecificData eventSpecificData, Dictionary<XmlDocument, object> eventDataCollection)
        {
            // In the version 2, data passed as an eventDataCollection serves as args.

            XmlDocument outDom = XML.CreateNewXMLDocument();
            outDom.LoadXml("<Item />");
            object arg = null;

            // Get single event data.
            foreach (KeyValuePair<XmlDocument, object> item in eventDataCollection)
            {
                arg = item.Value;
                break;
            }

            _callContext.ApplyItem.ExecuteMethodById(serverEventInfo.RelatedId, outDom, responseDom, eventSpecificData, arg);

            // responseDom is shared across all handlers of one Execute call. A fault here stops
            // the remaining handlers, and the finally block in Execute still pops the stack.
            if (XML.HasAnyFault(responseDom))
            {
                throw new InnovatorServerException(responseDom);
            }
        }

        /// <summary>
        /// Runs the method once per collection entry. Each entry's key document is changed in
        /// place, so a handler that runs later in the same Execute loop sees the replaced content.
        /// </summary>
        private void ExecuteVersion1(XmlDocument responseDom, ItemTypeInfo itemTypeInfo, MetaDataInfo.ServerEventInfo serverEventInfo, EventSpecificData eventSpecificData, Dictionary<XmlDocument, object> eventDataCollection)
        {
            string serverEventName = serverEventInfo.ServerEventName;

            foreach (KeyValuePair<XmlDocument, object> item in eventDataCollection)
            {
                XmlDocument inDom = item.Key;

                // Execute passes only Version1 handlers here, so this is true for every event name
                // except onAfterGet.
                bool hasOldServerEventsOnGetFix = serverEventInfo.ServerEventVersion == MetaDataInfo.ServerEventVersion.Version1 && !string.Equals(serverEventName, "onAfterGet", System.StringComparison.Ordinal);

                if (hasOldServerEventsOnGetFix)
                {
                    XmlNode node = _callContext.XML.GetNotNullRequestItem(inDom);
                    // A request item that carries just type and id is replaced by the item fetched
                    // with a get, so the handler sees full item data.
                    if (IsNodeContainsOnlyTypeAndId(node))
                    {
                        XmlDocument getDom = XML.CreateNewXMLDocument();
                        XmlElement nodeElm = node as XmlElement;

                        // Type and id are set as attribute values, so they are escaped by the DOM
                        // and cannot change the structure of the query.
                        XmlElement getItemElm = getDom.CreateElement("Item");
                        getItemElm.SetAttribute("type", nodeElm.GetAttribute("type"));
                        getItemElm.SetAttribute("id", nodeElm.GetAttribute("id"));
                        getItemElm.SetAttribute("action", "get");
                        getDom.AppendChild(getItemElm);

                        bool grantFileAdmins = false;
                        Identity fileAdminIdentity = null;
                        if (string.Equals(itemTypeInfo.Name, "File"))
                        {
                            //Actual only for the "File" itemtype.
                            //Note: Hack - to fix issue with perssion check in the "get" for the "File".
                            //In AML 5.0 events got itemtype serevr event parameter with actual data.
                            //That is why we have to do "get" for items to be sure that we have proper node.
                            //This call can be expensive but such a tatic will not be used any more
                            fileAdminIdentity = Identity.GetByName("File Administrators");
                            // For the File item type, the File Administrators identity is granted
                            // around the get. It is revoked in the finally block only when
                            // GrantIdentity returned true, so an identity that was not granted
                            // here is left as it was.
                            grantFileAdmins = Aras.Server.Security.Permissions.GrantIdentity(fileAdminIdentity);
                        }
                        try
                        {
                            // The get result is written into inDom, and the item node is then
                            // taken from that response.
                            _callContext.GetItem.GetItemInternal(getDom, inDom);
                        }
                        finally
                        {
                            //revoke file administrator if granted
                            if (grantFileAdmins)
                            {
                                Aras.Server.Security.Permissions.RevokeIdentity(fileAdminIdentity);
                            }
                        }

                        node = _callContext.XML.GetNotNullResponseItem(inDom);
                    }

                    // Copy events keep their document as it is. For every other event, the
                    // document element is replaced by the request item node or the fetched
                    // response item node.
                    if (!string.Equals(serverEventName, "onBeforeCopy", System.StringComparison.Ordinal) &&
                        !string.Equals(serverEventName, "onAfterCopy", System.StringComparison.Ordinal))
                    {
                        inDom.ReplaceChild(node, inDom.DocumentElement);
                    }
                }

                XmlDocument arg = inDom;

                if (serverEventInfo.ServerEventVersion == MetaDataInfo.ServerEventVersion.Version2)
                {
                    arg = XML.CreateNewXMLDocument();
                    arg.LoadXml("<Item />");
                }

                // The entry's value is passed as the event-specific argument, for example an
                // OnBeforeUpdateEventArgs built by OnBeforeUpdate.
                _callContext.ApplyItem.ExecuteMethodById(serverEventInfo.RelatedId, arg, responseDom, eventSpecificData, item.Value);

                if (XML.HasAnyFault(responseDom))
                {
                    throw new InnovatorServerException(responseDom);
                }
            }
        }

        /// <summary>
        /// Recurses depth-first over Morphae_source_ids, so a source's own sources are listed
        /// before it. The version filter applies at every level. For example, with Version2
        /// requested, a source holding two V1 handlers and one V2 handler contributes only the V2
        /// one.
        /// </summary>
        internal static IList<MetaDataInfo.ServerEventInfo> GetServerEventsToExecute(ItemTypeInfo itemTypeInfo, Cache cache, string eventName, MetaDataInfo.ServerEventVersion serverEventVersionToExecute)
        {
            List<MetaDataInfo.ServerEventInfo> serverEventsToExecute = new List<MetaDataInfo.ServerEventInfo>();

            //get server events for an interface itemtype sources
            foreach (string morphae_source_id in itemTypeInfo.Morphae_source_ids)
            {
                ItemTypeInfo interfaceItemType = cache.GetItemTypeFromCache(CriteriaType.ID, morphae_source_id);
                serverEventsToExecute.AddRange(GetServerEventsToExecute(interfaceItemType, cache, eventName, serverEventVersionToExecute));
            }

            //get server events for an itemtype
            IList<MetaDataInfo.ServerEventInfo> serverEventsForItemType = cache.GetEventFromCache(itemTypeInfo.Id, eventName);
            if (serverEventsForItemType.Count > 0)
            {
                if (serverEventVersionToExecute == MetaDataInfo.ServerEventVersion.All)
                {
                    serverEventsToExecute.AddRange(serverEventsForItemType);
                }
                else
                {
                    // Add server events based on version.
                    serverEventsToExecute.AddRange(serverEventsForItemType.Where(serverEventInfo => (serverEventInfo.ServerEventVersion == serverEventVersionToExecute)));
                }
            }

            return serverEventsToExecute;
        }

        /// <summary>
        /// Runs onAfterCopy handlers unconditionally through _callContext.ServerEvents, with the
        /// copied items list wrapped in OnAfterCopyEventArgs. It then calls XML.CopyXmlDocument on
        /// responseDom and inDom. inDom keeps its original document element because copy events
        /// skip the replacement in ExecuteVersion1.
        /// </summary>
        internal void OnAfterCopy(ItemTypeInfo itemTypeInfo, XmlDocument inDom, XmlDocument responseDom, CopiedItemsList copiedItemsList)
        {
            OnAfterCopyEventArgs eventArgs = new OnAfterCopyEventArgs(copiedItemsList);
            Dictionary<XmlDocument, object> eventDataCollection = new Dictionary<XmlDocument, object>();
            eventDataCollection.Add(inDom, eventArgs);

            _callContext.ServerEvents.Execute(itemTypeInfo, "onAfterCopy", EventSpecificData.OnAfterCopy, eventDataCollection, true);

            XML.CopyXmlDocument(responseDom, inDom);
        }

        /// <summary>
        /// Runs the onBeforeVersion handlers once per versioned item, each time rewriting the id
        /// attribute of the same request item. With three entries the handlers run three times, and
        /// itemDom is left holding the third item's id.
        /// </summary>
        internal void OnBeforeVersion(ItemTypeInfo itemTypeInfo, XmlDocument itemDom, IList<System.Collections.Specialized.ListDictionary> versionedItemsWithProperties)
        {
            XmlElement itemNode = _callContext.XML.GetNotNullRequestItem(itemDom);

            //For many sources versioning each source should be passed to onBeforeVersion (it follows 6.0 behavior)
            for (int i = 0; i <= versionedItemsWithProperties.Count - 1; i++)
            {
                itemNode.SetAttribute("id", Conversions.ToString(versionedItemsWithProperties[i]["id"])); //change item id to move parameters to onBeforeVersion
                Dictionary<XmlDocument, object> eventDataCollection = new Dictionary<XmlDocument, object>();
                eventDataCollection.Add(itemDom, null);
                Execute(itemTypeInfo, "onBeforeVersion", EventSpecificData.None, eventDataCollection, true, MetaDataInfo.ServerEventVersion.All);
            }
        }

        /// <summary>
        /// Argument objects are keyed by old id, and each one carries its new id plus the full list
        /// of new ids. If any version 1 handler exists, each fetched item gets its own document
        /// paired with its arguments. Otherwise a single blank Item document is paired with
        /// arguments whose own new id is empty.
        /// </summary>
        internal void OnAfterVersion(ItemTypeInfo itemTypeInfo, Dictionary<string, string> oldIdsNewIdsDictionary)
        {
            IList<MetaDataInfo.ServerEventInfo> serverEventsToExecute = GetServerEventsToExecute(itemTypeInfo, _callContext.Cache, "onAfterVersion", MetaDataInfo.ServerEventVersion.All);
            if (serverEventsToExecute.Count == 0) return;

            Dictionary<string, object> items = new Dictionary<string, object>(oldIdsNewIdsDictionary.Count);
            string[] allNewItemsIds = oldIdsNewIdsDictionary.Values.ToArray();
            foreach (KeyValuePair<string, string> item in oldIdsNewIdsDictionary)
            {
                items.Add(item.Key, new AfterVersionEventArgs(itemTypeInfo.Id, item.Value, allNewItemsIds));
            }

            //Check whether any version 1 event exists:
            bool isV1EventExist = false;
            foreach (MetaDataInfo.ServerEventInfo serverEventInfo in serverEventsToExecute)
            {
                if (serverEventInfo.ServerEventVersion == MetaDataInfo.ServerEventVersion.Version1)
                {
                    isV1EventExist = true;
                    break;
                }
            }

            Dictionary<XmlDocument, object> eventDataCollection = new Dictionary<XmlDocument, object>();
            if (isV1EventExist)
            {
                string[] oldItemsIds = items.Keys.ToArray();
                //Get new items:
                XmlDocument newItemsDom = XML.CreateNewXMLDocument();
                // Items are fetched by the old ids and then ordered to match oldItemsIds.
                _callContext.GetItem.FillItem(itemTypeInfo, oldItemsIds, null, "1", null, null, null, newItemsDom);
                Dictionary<string, XmlNode> newItemsOrdered = Utilities.OrderResult(itemTypeInfo, oldItemsIds, newItemsDom);

                foreach (KeyValuePair<string, XmlNode> item in newItemsOrdered)
                {
                    XmlDocument inDom = XML.CreateNewXMLDocument();
                    inDom.AppendChild(inDom.ImportNode(item.Value, true));
                    // Lookup by key requires that OrderResult returns keys that are old ids
                    // present in items.
                    eventDataCollection.Add(inDom, items[item.Key]);
                }
            }
            else
            {
                XmlDocument newItemsDom = XML.CreateNewXMLDocument();
                newItemsDom.LoadXml("<Item />");
                eventDataCollection.Add(newItemsDom, new AfterVersionEventArgs(itemTypeInfo.Id, string.Empty, allNewItemsIds));
            }

            Execute(itemTypeInfo, "onAfterVersion", EventSpecificData.OnAfterVersion, eventDataCollection, true);
        }

        /// <summary>
        /// A single entry pairs the request document with the item id and the ids being updated.
        /// doRunServerEvents decides whether non-required handlers run.
        /// </summary>
        internal void OnBeforeUpdate(ItemTypeInfo itemTypeInfo, XmlDocument inDom, string itemId, string[] idsToUpdate, bool doRunServerEvents)
        {
            Dictionary<XmlDocument, object> eventDataCollection = new Dictionary<XmlDocument, object>();
            eventDataCollection.Add(inDom, new OnBeforeUpdateEventArgs(itemId, idsToUpdate));
            Execute(itemTypeInfo, "onBeforeUpdate", EventSpecificData.OnBeforeUpdate, eventDataCollection, doRunServerEvents);
        }

        /// <summary>
        /// Same approach as OnAfterVersion. With a version 1 handler present, each item is fetched
        /// in idsToProcess order into its own document. Otherwise one blank Item document carries a
        /// null item id. Version 2 handlers only ever see the first entry's arguments.
        /// </summary>
        internal void OnAfterUpdate(ItemTypeInfo itemTypeInfo, Cache cache, GetItemProxy getItem, string[] idsToProcess, bool doRunServerEvents)
        {
            IList<MetaDataInfo.ServerEventInfo> serverEventsToExecute = GetServerEventsToExecute(itemTypeInfo, cache, "onAfterUpdate", MetaDataInfo.ServerEventVersion.All);
            if (serverEventsToExecute.Count == 0) return;

            //Check whether any version 1 event exists:
            bool isV1EventExist = false;
            foreach (MetaDataInfo.ServerEventInfo serverEventInfo in serverEventsToExecute)
            {
                if (serverEventInfo.ServerEventVersion == MetaDataInfo.ServerEventVersion.Version1)
                {
                    isV1EventExist = true;
                    break;
                }
            }
            Dictionary<XmlDocument, object> eventDataCollection = new Dictionary<XmlDocument, object>();

            if (isV1EventExist)
            {
                XmlDocument outDom = XML.CreateNewXMLDocument();
                // The fourth FillItem argument is "1" or "0" depending on doRunServerEvents.
                getItem.FillItem(itemTypeInfo, idsToProcess, null, (doRunServerEvents ? "1" : "0").ToString(), null, null, null, outDom); 
                Dictionary<string, XmlNode> nodesToProcessInOrder = Utilities.OrderResult(itemTypeInfo, idsToProcess, outDom);

                foreach (KeyValuePair<string, XmlNode> item in nodesToProcessInOrder)
                {
                    outDom = XML.CreateNewXMLDocument();
                    outDom.AppendChild(outDom.ImportNode(item.Value, true));
                    eventDataCollection.Add(outDom, new OnAfterUpdateEventArgs(itemTypeInfo.Id, item.Key, idsToProcess));
                }

            }
            else
            {
                XmlDocument outDom = XML.CreateNewXMLDocument();
                outDom.LoadXml("<Item />");
                eventDataCollection.Add(outDom, new OnAfterUpdateEventArgs(itemTypeInfo.Id, null, idsToProcess));
            }

            Execute(itemTypeInfo, "onAfterUpdate", EventSpecificData.OnAfterUpdate, eventDataCollection, doRunServerEvents);
        }

        /// <summary>
        /// onBeforeDelete handlers always run, because doRunServerEvents is passed as true.
        /// </summary>
        internal void OnBeforeDelete(ItemTypeInfo itemTypeInfo, XmlDocument inDom, string[] idsToProcess)
        {
            Dictionary<XmlDocument, object> eventDataCollection = new Dictionary<XmlDocument, object>();
            eventDataCollection.Add(inDom, new OnBeforeDeleteEventArgs(null, idsToProcess));
            Execute(itemTypeInfo, "onBeforeDelete", EventSpecificData.OnBeforeDelete, eventDataCollection, true);
        }

        /// <summary>
        /// True for an element like &lt;Item type="Part" id="..."/&gt;. False if there is any
        /// further attribute, such as action, or any child element. Text content does not make it
        /// false.
        /// </summary>
        private static bool IsNodeContainsOnlyTypeAndId(XmlNode node)
        {
            if (node != null && node.Attributes["type"] != null && node.Attributes["id"] != null && node.Attributes.Count == 2 && node.SelectSingleNode("*") == null)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Rejects any type other than "ItemType", compared case-insensitively. An unknown id
        /// writes a fault with the GetItem_NoItemsFound code into outDom and returns without
        /// throwing.
        /// </summary>
        internal void GetInheritedServerEvents(XmlElement item, XmlDocument outDom)
        {
            string type = item.GetAttribute("type");
            if (!string.Equals(type, "ItemType", System.StringComparison.OrdinalIgnoreCase))
            {
                throw new InnovatorServerException("Item 'type' attribute can have only 'ItemType' value.");
            }

            string itemId = item.GetAttribute("id");
            ItemTypeInfo itemType = null;
            try
            {
                itemType = _callContext.Cache.GetItemTypeFromCache(CriteriaType.ID, itemId);
            }
            catch (ItemTypeNotFoundException exc)
            {
                exc.ToSoapFault(outDom);
                XML.SetFaultCode(outDom, FaultCodes.GetItem_NoItemsFound);
                return;
            }

            // Passing true leaves out the item type's own events, so only events inherited from
            // morphae sources, at any depth, are returned.
            IEnumerable<MetaDataInfo.ServerEventsList> serverEventsLists = GetInheritedServerEventsRecursive(itemType, true);
            // With no inherited event lists, outDom is left unchanged.
            if (serverEventsLists.Count() == 0) return;

            // Getting events themselves 
            List<string> eventsToLoadIds = new List<string>();
            foreach (MetaDataInfo.ServerEventsList serverEventsList in serverEventsLists)
            {
                for (int i = 0; i <= serverEventsList.Count - 1; i++)
                {
                    string relatedId = serverEventsList[i].Id;
                    // Ids are de-duplicated in first-seen order, so an event inherited through
                    // several sources is loaded once.
                    if (!eventsToLoadIds.Contains(relatedId))
                    {
                        eventsToLoadIds.Add(relatedId);
                    }
                }
            }
            ItemTypeInfo serverEventItemType = _callContext.Cache.GetItemTypeFromCache(CriteriaType.Name, "Server Event");
            _callContext.GetItem.FillItem(serverEventItemType, eventsToLoadIds, null, null, null, null, null, outDom);

            // method_code is not needed to be sent to the client
            XmlNodeList methodCodeNodes = outDom.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='Server Event']/related_id/Item[@type='Method']/method_code");
            foreach (XmlNode itemToStripNode in methodCodeNodes)
            {
                itemToStripNode.ParentNode.RemoveChild(itemToStripNode);
            }

            // Sorting result by div_order
            Utilities.OrderResult(serverEventItemType, eventsToLoadIds.ToArray(), outDom);
        }

        /// <summary>
        /// Sources are visited before the current item type, so the lists run from the deepest
        /// source outwards. The flag applies only to the top call; every recursive call includes
        /// its own events.
        /// </summary>
        private IEnumerable<MetaDataInfo.ServerEventsList> GetInheritedServerEventsRecursive(ItemTypeInfo itemTypeInfo, bool ignoreEventsFromPassedItemType)
        {
            List<MetaDataInfo.ServerEventsList> eventsLists = new List<MetaDataInfo.ServerEventsList>();

            foreach (string morphaeSourceId in itemTypeInfo.Morphae_source_ids)
            {
                ItemTypeInfo morphaeSource = _callContext.Cache.GetItemTypeFromCache(CriteriaType.ID, morphaeSourceId);
                eventsLists.AddRange(GetInheritedServerEventsRecursive(morphaeSource, false));
            }

            if (!ignoreEventsFromPassedItemType)
            {
                eventsLists.Add(_callContext.Cache.GetServerEventsFromCache(itemTypeInfo.Id));
            }

            return eventsLists;
        }

        #endregion
    }
}
