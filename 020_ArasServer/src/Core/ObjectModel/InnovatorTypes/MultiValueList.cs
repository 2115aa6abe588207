/*
 * A value-type IList<T> wrapping a List<T> that is created on first use, so a
 * default(MultiValueList<T>) with a null field behaves as an empty list instead of throwing. Every
 * member calls Init before delegating to the inner list. Because the struct holds a reference,
 * plain assignment copies share one inner list once it exists. Copies taken before the first Init
 * each end up with their own list. The copy constructor instead builds an independent list with
 * the same items.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Server.Core.ObjectModel.InnovatorTypes
{
    [SuppressMessage("Microsoft.Performance", "CA1815:OverrideEqualsAndOperatorEqualsOnValueTypes")]
    [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Multi")]
    [SuppressMessage("Microsoft.Naming", "CA1710:IdentifiersShouldHaveCorrectSuffix")]
    internal struct MultiValueList<T> : IList<T>
    {
        /// <summary>
        /// Null until the first member call on this instance; Init is the only place besides the
        /// copy constructor that assigns it.
        /// </summary>
        private List<T> _list;

        /// <summary>
        /// Runs on the struct instance it is called on, so on a temporary copy the new list is lost
        /// with that copy.
        /// </summary>
        private void Init()
        {
            if (_list == null)
            {
                _list = new List<T>();
            }
        }

        /// <summary>
        /// Enumerating obj runs Init on the parameter copy only, so an uninitialized source stays
        /// unchanged and yields an empty new list.
        /// </summary>
        public MultiValueList(MultiValueList<T> obj)
        {
            _list = new List<T>();
            foreach (T item in obj)
            {
                _list.Add(item);
            }
        }

        public int IndexOf(T item)
        {
            Init();
            return _list.IndexOf(item);
        }

        public void Insert(int index, T item)
        {
            Init();
            _list.Insert(index, item);
        }

        public void RemoveAt(int index)
        {
            Init();
            _list.RemoveAt(index);
        }

        public T this[int index]
        {
            get
            {
                Init();
                return _list[index];
            }
            set
            {
                Init();
                _list[index] = value;
            }
        }

        public void Add(T item)
        {
            Init();
            _list.Add(item);
        }

        public void Clear()
        {
            Init();
            _list.Clear();
        }

        public bool Contains(T item)
        {
            Init();
            return _list.Contains(item);
        }

        public void CopyTo(T[] array, int arrayIndex)
        {
            Init();
            _list.CopyTo(array, arrayIndex);
        }

        public int Count
        {
            get { Init(); return _list.Count; }
        }

        public bool IsReadOnly
        {
            // A List<T> seen as IList<T> reports false, so the wrapper is always writable.
            get { Init(); return ((IList<T>)_list).IsReadOnly; }
        }

        public bool Remove(T item)
        {
            Init();
            return _list.Remove(item);
        }

        public IEnumerator<T> GetEnumerator()
        {
            // The usual List<T> enumerator, which throws if the list is changed while enumerating.
            Init();
            return _list.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            Init();
            return _list.GetEnumerator();
        }
    }
}
