/*
 * Serializes merge requests per item key across transactions. A static table maps each locked key
 * to its owning Transaction, and each manager records in _txnOwned the keys its own transaction
 * holds. Lock waits until it can claim a key, and Unlock releases every claimed key from the
 * shared table at once.
 */
using Aras.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Globalization;
using System.Threading;

namespace Aras.Server.Core
{
    internal class MergeSynchronizationMgr
    {
        private const int DeadlockTimeout = 60000; // 60 seconds
        private readonly Transaction _parent;
        private readonly Hashtable _txnOwned;
        private static readonly Hashtable SynchHash = new Hashtable();

        internal MergeSynchronizationMgr(Transaction txn)
        {
            _parent = txn;
            _txnOwned = new Hashtable();
        }

        internal void Lock(string key)
        {
            var dtStart = DateTime.Now;
            // A key this manager already owns returns at once, so repeated Lock calls with the
            // same key do not block on themselves.
            while (!_txnOwned.Contains(key))
            {
                lock (SynchHash)
                {
                    if (!SynchHash.Contains(key))
                    {
                        SynchHash.Add(key, _parent);
                        _txnOwned.Add(key, null);
                    }
                }

                if (!_txnOwned.Contains(key))
                {
                    // Spin wait and give some time to other threads
                    Thread.Sleep(0);
                    // Thread.Sleep(0) only gives up the rest of the time slice, so the loop keeps
                    // polling the shared table until the owner unlocks or the 60-second timeout
                    // throws.
                    var ts = DateTime.Now - dtStart;
                    if (ts.TotalMilliseconds > DeadlockTimeout)
                    {
                        throw new Exception(string.Format(CultureInfo.InvariantCulture, 
                                                          "Potential deadlock when trying to synchronize merge requests for item with key = {0}", key));
                    }
                }
            }
        }

        internal void Unlock() 
        {
            var keysEnumerator = _txnOwned.Keys.GetEnumerator();
            while (keysEnumerator.MoveNext())
            {
                var key = Conversions.ToString(keysEnumerator.Current);

                lock (SynchHash)
                {
                    SynchHash.Remove(key);
                }
            }
        }
    }
}
