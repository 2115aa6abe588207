using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Aras.ConversionFramework.Models.DAL
{
    /// <summary>
    /// Provides List functionality for relationship item typed collection.
    /// </summary>
    internal class RelationshipItemList<T, TSource, TRelated> : IList<T>
        where T : RelationshipItemContext<TSource, TRelated>, new() 
        where TSource : ItemContext, new() 
        where TRelated : ItemContext, new()
    {
        /// <summary>
        /// Specify relationship item type name for binding with server item.
        /// </summary>
        private string RelationshipTypeName {
            set;
            get;
        }

        /// <summary>
        /// Specify source item that contains relationship collection.
        /// </summary>
        private TSource SourceItem {
            get; 
            set;
        }

        /// <summary>
        /// Initializes a new RelationshipItemList instance.
        /// </summary>
        public RelationshipItemList(TSource sourceItem, string relationshipName)
        {
            this.SourceItem = sourceItem;
            this.RelationshipTypeName = relationshipName;
        }

        private IList<T> _list;
        /// <summary>
        /// Loads all items from server side and builds cache.
        /// </summary>
        internal void Bind()
        {
            // Rebinding always drops the existing cache first, so any items that were added but
            // not yet saved are lost from the list.
            this.Unbind();
            this._list = new List<T>();
            // Reads the relationships already present on the in-memory source item; this line
            // sends no new query.
            var items = this.SourceItem.Item.getRelationships(this.RelationshipTypeName);
            var count = items.getItemCount();
            for (int i = 0; i < count; i++)
            {
                var item = items.getItemByIndex(i);
                // Each wrapper points back to its source item through SourceID.
                var relationship = new T() { Item = item, SourceID = this.SourceItem };
                this._list.Add(relationship);
            }
        }

        /// <summary>
        /// Clears cache.
        /// </summary>
        internal void Unbind()
        {
            // Unbinding twice, or before any Bind, does nothing.
            if (this._list == null) return;
            this._list.Clear();
            this._list = null;
        }

        /// <summary>
        /// Prepares a cache before working with collection if cache has not been initialized.
        /// </summary>
        private void BindIfNotInitialized()
        {
            // The cache is filled lazily on first access, so the first member used on the list
            // triggers Bind.
            if (this._list == null) this.Bind();
        }

        #region IList<TEntry> Members

        /// <summary>
        /// Defines the specific index where relationship instance has added.
        /// </summary>
        public int IndexOf(T item)
        {
            // Equality comes from List.IndexOf on the wrapper objects, so a new wrapper around the
            // same server item will not match.
            this.BindIfNotInitialized();
            return this._list.IndexOf(item);
        }

        /// <summary>
        /// Adds item in specified index.
        /// </summary>
        public void Insert(int index, T item)
        {
            this.BindIfNotInitialized();
            // Insert marks the item as 'add', but Add does not, so the two methods leave the item
            // with different actions.
            item.Item.setAction("add");
            this.SourceItem.Item.addRelationship(item.Item);
            // The index only places the item in the local cache; it does not change its position
            // on the server item.
            this._list.Insert(index, item);
        }
        
        /// <summary>
        /// Removes an item by defined index.
        /// </summary>
        public void RemoveAt(int index)
        {
            throw new NotImplementedException("RemoveAt");
        }

        /// <summary>
        /// Runs access to relationship item instances by index.
        /// </summary>
        /// <exception cref="NotImplementedException">Unable to override item.</exception>
        public T this[int index]
        {
            get
            {
                this.BindIfNotInitialized();
                return this._list[index];
            }
            set
            {
                throw new NotImplementedException("T this[int index]");
            }
        }

        #endregion

        #region ICollection<TEntry> Members

        /// <summary>
        /// Adds an item in collection.
        /// </summary>
        public void Add(T item)
        {
            this.BindIfNotInitialized();
            // Links the item to the source item's relationships; nothing is sent to the server
            // here.
            this.SourceItem.Item.addRelationship(item.Item);
            this._list.Add(item);
        }

        /// <summary>
        /// Clears relationship collection.
        /// </summary>
        public void Clear()
        {
            throw new NotImplementedException("Clear");
        }

        /// <summary>
        /// Check if collection contains an item.
        /// </summary>
        public bool Contains(T item)
        {
            this.BindIfNotInitialized();
            return this._list.Contains(item);
        }

        /// <summary>
        /// Copy items from relationship collection into defined array.
        /// </summary>
        public void CopyTo(T[] array, int arrayIndex)
        {
            throw new NotImplementedException("CopyTo(T[] array, int arrayIndex)");
        }

        /// <summary>
        /// Returns amount of items in the collection.
        /// </summary>
        public int Count
        {
            get 
            {
                this.BindIfNotInitialized();
                return this._list.Count;
            }
        }

        /// <summary>
        /// Returns that collection is read only.
        /// </summary>
        public bool IsReadOnly
        {
            get 
            {
                // Reflects the backing List, which is always writable, even though Clear, Remove
                // and the indexer setter throw.
                this.BindIfNotInitialized();
                return this._list.IsReadOnly;
            }
        }

        /// <summary>
        /// Removes an item in collection.
        /// </summary>
        public bool Remove(T item)
        {
            throw new NotImplementedException("bool Remove(T item)");
        }

        #endregion

        #region IEnumerable<TEntry> Members

        /// <summary>
        /// Returns enumerator for relationship collection.
        /// </summary>
        public IEnumerator<T> GetEnumerator()
        {
            this.BindIfNotInitialized();
            return this._list.GetEnumerator();
        }

        #endregion
        #region IEnumerable Members

        /// <summary>
        /// Returns enumerator for relationship collection.
        /// </summary>
        IEnumerator IEnumerable.GetEnumerator()
        {
            this.BindIfNotInitialized();
            return ((IEnumerable)this._list).GetEnumerator();
        }

        #endregion
    }
}
