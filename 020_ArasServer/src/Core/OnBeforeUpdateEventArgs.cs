using System.Collections.Generic;

using Aras.Server.Core.EventData;

namespace Aras.Server.Core
{
    /// <summary>
    /// Event data before update: the target id and all ids being processed.
    /// </summary>
    public class OnBeforeUpdateEventArgs : IEventArgs
    {
        IList<string> _idList;
      
        internal OnBeforeUpdateEventArgs(string id, IList<string> allIdsToProcess)
        {
            Id = id;
            _idList = allIdsToProcess;
        }

        /// <summary>
        /// Id of Item which Update method applicated
        /// </summary>
        public string Id { get; private set; }

        /// <summary>
        /// List of all items in file which were processed
        /// </summary>
        public IEnumerable<string> IdList
        {
            get
            {
                return _idList;
            }
        }
    }
}
