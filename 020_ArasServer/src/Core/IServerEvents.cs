using System.Collections.Generic;
using System.Xml;
using Aras.Server.Core.MetaDataInfo;

namespace Aras.Server.Core
{
    /// <summary>
    /// Runs the server events of an item type that are bound to an event name.
    /// </summary>
    internal interface IServerEvents
    {
        void Execute(ItemTypeInfo itemTypeInfo, string eventName, EventSpecificData eventSpecificData, Dictionary<XmlDocument, object> eventDataCollection, bool doRunServerEvents, ServerEventVersion serverEventVersionToExecute);

        /// <summary>
        /// Writes the first fault into responseDom and returns false when one occurs.
        /// </summary>
        bool Execute(XmlDocument responseDom, ItemTypeInfo itemTypeInfo, string eventName, EventSpecificData eventSpecificData, Dictionary<XmlDocument, object> eventDataCollection, bool doRunServerEvents, ServerEventVersion serverEventVersionToExecute);

        void Execute(ItemTypeInfo itemTypeInfo, string eventName, EventSpecificData eventSpecificData, Dictionary<XmlDocument, object> eventDataCollection, bool doRunServerEvents);
    }
}
