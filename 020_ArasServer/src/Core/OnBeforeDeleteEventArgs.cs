using System.Collections.Generic;

using Aras.Server.Core.EventData;

namespace Aras.Server.Core
{
	/// <summary>
	/// Event data before deletion: the root id and every id that will be processed.
	/// </summary>
	public class OnBeforeDeleteEventArgs : IEventArgs
	{
        private string _id;
        private IList<string> _idList;

		internal OnBeforeDeleteEventArgs(string id, IList<string> allIdsToProcess)
		{
			_id = id;
			_idList = allIdsToProcess;
		}

        /// <summary>
        /// Id of Item which Delete method applicated
        /// </summary>
        public string Id
        {
			get
			{
				return _id;
			}
		}

        /// <summary>
        /// Ids of all items to process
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
