using System;
using System.Collections.Generic;

using Aras.Server.Core.EventData;

namespace Aras.Server.Core
{
    /// <summary>
    /// Event data after add. The id list is exposed read-only as IEnumerable, but the caller's list
    /// is stored as-is without a copy here. The related id is visible only inside the assembly.
    /// </summary>
    public class OnAfterAddEventArgs : IEventArgs
    {
        private string _id;
        private IList<string> _idList;
        private string _typeId;
        private string _relatedId;

        internal OnAfterAddEventArgs(string typeId, string id, IList<string> idListToProcess, string relatedId)
        {
            _typeId = typeId;
            _id = id;
            _idList = idListToProcess;
            _relatedId = relatedId;
        }

        /// <summary>
        /// Id list of processed Items
        /// </summary>
        public IEnumerable<string> IdList
        {
            get
            {
                return _idList;
            }
        }

        /// <summary>
        /// Id of Item Type which item has
        /// </summary>
        public string TypeId
        {
            get
            {
                return _typeId;
            }
        }

        /// <summary>
        /// Id of related Item
        /// </summary>
        internal string RelatedId
        {
            get
            {
                return _relatedId;
            }
        }

        /// <summary>
        /// Id of processed Item
        /// </summary>
        public string Id
        {
            get
            {
                return _id;
            }
        }
    }
}
