using System.Collections;
using System.Collections.Generic;
using System.Web;

using Aras.Server.Core.EventData;

namespace Aras.Server.Core
{
    /// <summary>
    /// Event data after deletion: the root id and all affected ids.
    /// </summary>
    public class OnAfterDeleteEventArgs : IEventArgs
    {
        private string _id;
        private IList<string> _idList;

        internal OnAfterDeleteEventArgs(string id, IList<string> allIdsToProcess) 
        {
            _id = id;
            _idList = allIdsToProcess;
        }

        /// <summary>
        /// Id of Root Item which Delete method applied
        /// </summary>
        public string Id
        {
            get
            {
                return _id;
            }
        }

        /// <summary>
        /// Enumeration of all ids which will be affected by Deletion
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
