/*
 * Builds the list of method descriptions registered as handlers for one system event and exposes
 * it through IList. The constructor reads the handler links for the event from the cache and
 * resolves each link's related id to cached method info. It then wraps the result in a
 * ReadOnlyCollection. Every other member forwards to that wrapper, so reads work normally but any
 * call that would change the list throws NotSupportedException.
 */
using System;
using System.Collections.Generic;
using Aras.VisualBasic;
using System.Collections.ObjectModel;

namespace Aras.Server.Core
{
    class SystemEventHandlerCollection : IList<CacheMethodInfo>
    {
        private readonly IList<CacheMethodInfo> _handlerList;
        /// <summary>
        /// If either the SystemEventHandler or SystemEvent item type is absent from the cache, no
        /// handlers are read and the collection is simply empty.
        /// </summary>
        internal SystemEventHandlerCollection(ICache cache, IDatabase db, SystemEvent systemEvent)
        {
            List<CacheMethodInfo> lst = new List<CacheMethodInfo>();

            ItemTypeInfo handlerIt = cache.TryGetItemTypeFromCache(CriteriaType.Name, "SystemEventHandler");
            ItemTypeInfo systemEventIt = cache.TryGetItemTypeFromCache(CriteriaType.Name, "SystemEvent");
            if (handlerIt != null && systemEventIt != null)
            {
                SystemEventHandlersList sehl = cache.GetSystemEventHandlersFromCache(systemEvent);
                // Handlers are added in the order the cached list holds them; with a count of zero
                // the loop body never runs.
                for (int i = 0; i <= sehl.Count - 1; i++)
                {
                    lst.Add(cache.GetMethodInfoFromCache(sehl[i].RelatedId));
                }
            }
            // Wrapping here fixes the contents for the lifetime of this object.
            _handlerList = new ReadOnlyCollection<CacheMethodInfo>(lst);
        }

        /// <summary>
        /// The wrapped list is read-only, so this and the other mutators throw
        /// NotSupportedException.
        /// </summary>
        public void Add(CacheMethodInfo itm)
        {
            _handlerList.Add(itm);
        }

        public void Clear()
        {
            _handlerList.Clear();
        }

        public bool Contains(CacheMethodInfo itm)
        {
            return _handlerList.Contains(itm);
        }

        public void CopyTo(CacheMethodInfo[] array, int arrayIndex)
        {
            _handlerList.CopyTo(array, arrayIndex);
        }

        public int Count
        {
            get { return _handlerList.Count; }
        }

        public bool IsReadOnly
        {
            // Always true, because the wrapped list is a ReadOnlyCollection.
            get { return _handlerList.IsReadOnly; }
        }

        public bool Remove(CacheMethodInfo itm)
        {
            return _handlerList.Remove(itm);
        }

        public IEnumerator<CacheMethodInfo> GetEnumerator()
        {
            return _handlerList.GetEnumerator();
        }

        public int IndexOf(CacheMethodInfo itm)
        {
            return _handlerList.IndexOf(itm);
        }

        public void Insert(int index, CacheMethodInfo itm)
        {
            _handlerList.Insert(index, itm);
        }

        public CacheMethodInfo this[int index]
        {
            get { return _handlerList[index];}
            // Reading by index works, but assigning throws NotSupportedException.
            set { _handlerList[index] = value;}
        }

        public void RemoveAt(int index)
        {
            _handlerList.RemoveAt(index);
        }

        /// <summary>
        /// Supplies the non-generic enumerator that the explicit IEnumerable implementation below
        /// returns.
        /// </summary>
        public System.Collections.IEnumerator GetEnumerator1()
        {
            return ((System.Collections.IEnumerable)_handlerList).GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator1();
        }
    }
}
