using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Xml;

namespace Aras.IOME
{
    /// <summary>
    /// The metadata cache of one database, shared by all requests. A key is a list of values (the
    /// loader's name, ids or names, and the language code); an entry is dropped when an id in its
    /// key, or an id the cached ICacheable depends on, is removed.
    /// </summary>
    internal class ItemCache
    {
        private const char KeySeparator = '\u0001';

        private readonly object _sync = new object();
        private readonly Dictionary<string, Entry> _items = new Dictionary<string, Entry>(StringComparer.Ordinal);

        private class Entry
        {
            internal object Value;
            internal HashSet<string> Ids;
        }

        internal bool ContainsKey(IList key)
        {
            lock (_sync)
            {
                return _items.ContainsKey(ToKeyString(key));
            }
        }

        internal object GetItem(IList key)
        {
            Entry entry;
            lock (_sync)
            {
                return _items.TryGetValue(ToKeyString(key), out entry) ? entry.Value : null;
            }
        }

        internal void SetItem(IList key, object value)
        {
            var ids = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (object part in key)
            {
                if (part != null)
                {
                    ids.Add(Convert.ToString(part, CultureInfo.InvariantCulture));
                }
            }
            var cacheable = value as ICacheable;
            if (cacheable != null)
            {
                foreach (string id in cacheable.GetGuidsItemDependsOn() ?? new string[0])
                {
                    if (!string.IsNullOrEmpty(id))
                    {
                        ids.Add(id);
                    }
                }
            }
            lock (_sync)
            {
                _items[ToKeyString(key)] = new Entry { Value = value, Ids = ids };
            }
        }

        /// <summary>
        /// Removes the one entry stored under key.
        /// </summary>
        internal void Remove(ArrayList key)
        {
            lock (_sync)
            {
                _items.Remove(ToKeyString(key));
            }
        }

        /// <summary>
        /// Removes every entry whose key holds one of the ids or whose value depends on one.
        /// </summary>
        internal void Remove(string[] ids)
        {
            lock (_sync)
            {
                var toRemove = new List<string>();
                foreach (var pair in _items)
                {
                    foreach (string id in ids)
                    {
                        if (id != null && pair.Value.Ids.Contains(id))
                        {
                            toRemove.Add(pair.Key);
                            break;
                        }
                    }
                }
                foreach (string key in toRemove)
                {
                    _items.Remove(key);
                }
            }
        }

        /// <summary>
        /// Removes every entry that depends on id.
        /// </summary>
        internal void RemoveAllItems(string id)
        {
            Remove(new[] { id });
        }

        internal void Clear()
        {
            lock (_sync)
            {
                _items.Clear();
            }
        }

        /// <summary>
        /// Lists the entries under root, one element per entry with its key and the value's type.
        /// </summary>
        internal void PrintCacheToXml(XmlElement root)
        {
            lock (_sync)
            {
                foreach (var pair in _items)
                {
                    XmlElement entry = root.OwnerDocument.CreateElement("entry");
                    entry.SetAttribute("key", pair.Key.TrimEnd(KeySeparator).Replace(KeySeparator, ','));
                    entry.SetAttribute("type", pair.Value.Value == null ? string.Empty : pair.Value.Value.GetType().FullName);
                    root.AppendChild(entry);
                }
            }
        }

        /// <summary>
        /// The key as text for the debug log.
        /// </summary>
        internal string DescribeKey(IList key)
        {
            var parts = new string[key.Count];
            for (int i = 0; i < key.Count; i++)
            {
                parts[i] = Convert.ToString(key[i], CultureInfo.InvariantCulture);
            }
            return "[" + string.Join(",", parts) + "]";
        }

        private static string ToKeyString(IList key)
        {
            var sb = new StringBuilder();
            foreach (object part in key)
            {
                sb.Append(Convert.ToString(part, CultureInfo.InvariantCulture)).Append(KeySeparator);
            }
            return sb.ToString();
        }
    }
}
