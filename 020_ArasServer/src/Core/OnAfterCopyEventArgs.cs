/*
 * Gives handlers run after a copy the copy results as a dictionary of CopiedItemInfo keyed by
 * string; the getter returns the very dictionary passed to the constructor.
 */
using System.Collections.Generic;

namespace Aras.Server.Core
{
    public class OnAfterCopyEventArgs
    {
        private Dictionary<string, CopiedItemInfo> _pCopyResults;

        /// <summary>
        /// Copy result of item "copy"
        /// </summary>
        public Dictionary<string, CopiedItemInfo> CopyResults
        {
            get
            {
                return this._pCopyResults;
            }
        }

        internal OnAfterCopyEventArgs(Dictionary<string, CopiedItemInfo> copyResults)
        {
            _pCopyResults = copyResults;
        }
    }
}
