/*
 * Serves server metadata, such as item types, properties, lists, identities, relationship types,
 * methods, lifecycle and workflow data, variables and modification-date summaries, from one
 * ItemCache per database name that lives in the ASP.NET application cache. Most getters build an
 * ArrayList key whose first element names the lookup and hand it, with a loader delegate, to a
 * driver method. The driver appends the session language code, returns a hit, or runs the loader
 * against the database and stores whatever it returns. Every key an instance stores is recorded so
 * RollBackAllServerCaches can undo it. Ids cleared with tracking are gathered and reported by
 * AddCacheMessage.
 */
#region Using directives

using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml;

using Aras.IOME;
using Aras.Server.Core.MetaDataInfo;
using Aras.Server.Security;
using Aras.Utils;
using Aras.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
using Aras.I18NUtils;
using Aras.Common;

#endregion

namespace Aras.Server.Core
{
    /// <summary>
    /// Holds per-instance state in _keysAdded and _idsModified, so each instance tracks only the
    /// cache writes and invalidations made through it. The ItemCache it reads and writes is shared
    /// by every instance working against the same database.
    /// </summary>
    public class Cache : CCProxy, IStorage, ICache
    {
        /// <summary>
        /// Each of these constants is the second element of one metadata-date cache key built in
        /// GetItemsMetadataFromCache or GetLastModifiedSearchModeDate. ClearCachedItemDates passes
        /// the same values to ClearCacheByID when a related item type changes.
        /// </summary>
        private const string TypeCacheRelationshipTypeId = "76381576909211E296CE0B586188709B";
        private const string TypeCacheFormId = "2EC22FE2B2C222222E22CF2D22AC22C2";
        private const string TypeCacheListDatesId = "4EC44FE4B4C444444E44CF4D44AC44C4";
        private const string TypeCacheIdentityDatesId = "36F92EC1A0CF43C1801F50510D86FEAD";
        private const string TypeCacheItemTypeDatesId = "3EC33FE3B3C333333E33CF3D33AC33C3";
        private const string TypeCacheClientMethodId = "6E02B71E7A6E4FF38A9866C27837906D";
        private const string TypeCacheLastModifiedSearchModeDateId = "BAD4F21DBF1C41B8B14BD3060FF5E8F5";

        internal Cache(CallContext callContext)
            : base(callContext)
        {
        }

        #region ICache Implementation

        /// <summary>
        /// The explicit ICache members below only forward to the internal methods of the same name,
        /// so the caching behaviour lives in those methods.
        /// </summary>
        ItemTypeInfo ICache.GetItemTypeFromCache(CriteriaType criteriaType, string criteria)
        {
            return this.GetItemTypeFromCache(criteriaType, criteria);
        }

        PropertyInfo ICache.GetPropertyInfoFromCache(string sourceId, string propName)
        {
            return this.GetPropertyInfoFromCache(sourceId, propName);
        }

        IdentityInfo ICache.GetIdentityInfoFromCache(CriteriaType criteriaType, string criteriaValue)
        {
            return this.GetIdentityInfoFromCache(criteriaType, criteriaValue);
        }

        XmlElement ICache.CacheDriverStringToXmlElement(string name, Cache.GetXmlElementValueForStringArgument fcn, string arg1)
        {
            return this.CacheDriverStringToXmlElement(name, fcn, arg1);
        }

        PropertiesList ICache.GetPropertiesListFromCache(string sourceId)
        {
            return this.GetPropertiesListFromCache(sourceId);
        }

        HistoryTemplateInfo ICache.GetHistoryTemplateInfoFromCache(string id)
        {
            return this.GetHistoryTemplateInfoFromCache(id);
        }

        LCSInfo ICache.GetLCSFromCache(string id)
        {
            // Maps to GetLCSFromCache_New, which returns the LCSInfo object, not to the obsolete
            // GetLCSFromCache that returns XML.
            return this.GetLCSFromCache_New(id);
        }

        ItemTypeInfo ICache.GetItemTypeFromCache(XmlElement item)
        {
            return this.GetItemTypeFromCache(item);
        }

        SystemEventHandlersList ICache.GetSystemEventHandlersFromCache(SystemEvent systemEvent)
        {
            return this.GetSystemEventHandlersFromCache(systemEvent);
        }

        ItemTypeInfo ICache.TryGetItemTypeFromCache(CriteriaType criteriaType, string criteria)
        {
            return this.TryGetItemTypeFromCache(criteriaType, criteria);
        }

        HistoryActionInfo ICache.GetHistoryActionInfoFromCache(string id)
        {
            return this.GetHistoryActionInfoFromCache(id);
        }

        TeamIdentitiesList ICache.GetTeamIdentitiesFromCache(string sourceId)
        {
            return this.GetTeamIdentitiesFromCache(sourceId);
        }

        LCMapInfo ICache.GetLcMapFromCache(string id)
        {
            return this.GetLcMapFromCache(id);
        }

        CacheMethodInfo ICache.GetMethodInfoFromCache(string methodId)
        {
            return this.GetMethodInfoFromCache(methodId);
        }

        void ICache.ClearCachedItem(string itemTypeName, string[] idlist)
        {
            this.ClearCachedItem(itemTypeName, idlist);
        }

        void ICache.ClearCachedItemInternal(string itemTypeName, string itemId)
        {
            this.ClearCachedItemInternal(itemTypeName, itemId);
        }

        void ICache.ClearPropertiesInCache(string sourceId)
        {
            this.ClearPropertiesInCache(sourceId);
        }

        PropertyInfo ICache.GetPropertyInfoByIdFromCache(string sourceId, string propId)
        {
            return this.GetPropertyInfoByIdFromCache(sourceId, propId);
        }

        PermissionsList ICache.GetAllowedPermissionsListFromCache(string itemTypeId)
        {
            return this.GetAllowedPermissionsListFromCache(itemTypeId);
        }

        LanguagesList ICache.GetLanguagesListFromCache()
        {
            return this.GetLanguagesListFromCache();
        }

        VarInfo ICache.GetVarInfoFromCache(string name, string id)
        {
            return this.GetVarInfoFromCache(name, id);
        }

        ListInfo ICache.GetListFromCache(string id, CriteriaType accessType)
        {
            return this.GetListFromCache(id, accessType);
        }

        IList<Aras.Server.Core.MetaDataInfo.ServerEventInfo> ICache.GetEventFromCache(string itemTypeId, string serverEventName)
        {
            return this.GetEventFromCache(itemTypeId, serverEventName);
        }

        RelTypesList ICache.GetRelTypesListFromCache(string sourceId, bool includeForAlls)
        {
            return this.GetRelTypesListFromCache(sourceId, includeForAlls);
        }

        RelTypesList ICache.GetUsedasRelTypesListFromCache(string relatedId)
        {
            return this.GetUsedasRelTypesListFromCache(relatedId);
        }

        RelationshipTypeInfo ICache.GetRelTypeInfoFromCache(CriteriaForRelationshipType criteriaType, string criteriaValue)
        {
            return this.GetRelTypeInfoFromCache(criteriaType, criteriaValue);
        }

        PropertyInfo ICache.GetPropertyInfoFromCache(string itemTypeId, string propertyName, string languageCode)
        {
            return this.GetPropertyInfoFromCache(itemTypeId, propertyName, languageCode);
        }

        #endregion

        /// <summary>
        /// Returns the single ItemCache stored under the database name in HttpRuntime.Cache,
        /// creating it on first use. Because HttpRuntime.Cache is application-wide, all requests
        /// and sessions on the same database share this one cache.
        /// </summary>
        private Aras.IOME.ItemCache GetDatabaseCache()
        {
            // Fast path without locking. When the cache already exists, no application lock is
            // taken.
            ItemCache cache = (ItemCache)HttpRuntime.Cache[this.CCO.DB.DatabaseName];
            if (cache != null)
            {
                return cache;
            }

            try
            {
                // Double-checked creation: the lookup is repeated under the application lock so
                // that two concurrent first calls cannot each create and store a separate
                // ItemCache.
                this.CCO.ApplicationII.Lock();
                cache = (ItemCache)HttpRuntime.Cache[this.CCO.DB.DatabaseName];

                if (cache == null)
                {
                    cache = new ItemCache();
                    HttpRuntime.Cache[this.CCO.DB.DatabaseName] = cache;
                }
            }
            finally
            {
                // Unlock sits in finally so the application lock is released even if the lookup or
                // the store throws.
                this.CCO.ApplicationII.Unlock();
            }

            return cache;
        }

        # region Server side cache driver

        /// <summary>
        /// Single-key wrapper over the batch driver. It passes no batch loader, so the miss is
        /// always served by fcn. With one key the result array has exactly one element, which may
        /// be null when the loader found nothing.
        /// </summary>
        private Aras.IOME.ICacheable CacheDriverICacheable(ArrayList key, Cache.GetICacheableValue fcn)
        {
            ICacheable[] iCacheables = this.CacheDriverICacheable(new[] { key }, fcn, null);
            ICacheable result = null;
            if (iCacheables.Length > 0)
            {
                result = iCacheables[0];
            }
            return result;
        }

        /// <summary>
        /// Returns the cached objects for all keys, loading misses through fcn when exactly one key
        /// is missing, or through fcn2 otherwise. Hits are added to the result first and loaded
        /// values after them. When hits and misses are mixed, the result order therefore differs
        /// from the order of keys.
        /// </summary>
        private Aras.IOME.ICacheable[] CacheDriverICacheable(IEnumerable<ArrayList> keys, Cache.GetICacheableValue fcn, Cache.GetICacheableValues fcn2)
        {
            ItemCache cache = this.GetDatabaseCache();
            var result = new List<ICacheable>();
            var keysToLoad = new List<ArrayList>();

            // The language code is read once and appended to every key. The same lookup in two
            // languages thus occupies two cache entries.
            I18nSessionContext context = I18nSessionContext.Current;
            string languageCode = null;
            if (context != null)
                languageCode = context.GetLanguageCode();

            // First retrieve all cachable objects from the session cache
            foreach (ArrayList key in keys)
            {
                // AddLangCd2Keys mutates the caller's ArrayList, so after this call the key
                // carries one extra trailing element. Loaders read key fields by position from the
                // front, so the appended language does not shift them.
                if (context != null)
                    Cache.AddLangCd2Keys(key, languageCode);

                // Null values are stored like any other, so a cached null counts as a hit. A
                // lookup that found nothing is not repeated against the database until the entry
                // is removed.
                if (cache.ContainsKey(key))
                {
                    result.Add((ICacheable)cache.GetItem(key));
                }
                else
                {
                    keysToLoad.Add(key);
                }
            }
            // Second retrieve and cache all items which is not in the session cache yet
            // Some returned objects may be null against their keys
            if (keysToLoad.Count > 0)
            {
                var additionalcacheables = new Aras.IOME.ICacheable[keysToLoad.Count];
                // One missing key with a single-value loader uses fcn. Any other combination needs
                // fcn2. For example, two missing keys with fcn2 null reach the ArgumentException
                // below.
                if (keysToLoad.Count == 1 && fcn != null)
                {
                    additionalcacheables[0] = fcn(keysToLoad[0]);
                }
                else if (fcn2 != null)
                {
                    // The batch loader's results are paired with keysToLoad by index. It must
                    // therefore return one entry per key, in the same order.
                    additionalcacheables = fcn2(keysToLoad.ToArray());
                }
                else
                {
                    throw new ArgumentException("Incorrect input parameters");
                }

                for (int i = 0; i < additionalcacheables.Length; i++)
                {
                    var keysToLoadItem = keysToLoad[i];
                    var cacheableToStore = additionalcacheables[i];
                    result.Add(cacheableToStore);

                    if (this.CCO.Logger.debuglogp())
                    {
                        this.CCO.Logger.debuglog("cachedriver-key", cache.DescribeKey(keysToLoadItem));
                        this.CCO.Logger.debuglog("cachedriver-value", cacheableToStore);
                    }
                    // Stores the loaded value, null included, and records the key so
                    // RollBackAllServerCaches can remove it later.
                    cache.SetItem(keysToLoadItem, cacheableToStore);
                    this._keysAdded.Add(keysToLoadItem);
                }
            }
            return result.ToArray();
        }

        /// <summary>
        /// String counterpart of the ICacheable driver for a single key. Unlike
        /// CacheNotNullStringDriver, it stores whatever fcn returns, including null. A null result
        /// is therefore cached and served on later calls.
        /// </summary>
        private string CacheDriverString(ArrayList key, Cache.GetStringValue fcn)
        {
            // Appends the language code only when an I18nSessionContext exists. Without a context
            // the key keeps its original length.
            Cache.AddLangCd2Keys(key);
            ItemCache cache = null;
            cache = this.GetDatabaseCache();
            if (cache.ContainsKey(key))
            {
                return Conversions.ToString(cache.GetItem(key));
            }
            string value = null;
            value = fcn(key);
            if (this.CCO.Logger.debuglogp())
            {
                this.CCO.Logger.debuglog("cachedriver-key", cache.DescribeKey(key));
                this.CCO.Logger.debuglog("cachedriver-value", value);
            }
            cache.SetItem(key, value);
            this._keysAdded.Add(key);
            return value;
        }

        /// <summary>
        /// Integer variant of the string driver. The loaded value is always stored, and a hit is
        /// converted back with Conversions.ToInteger.
        /// </summary>
        private int CacheDriverInteger(ArrayList key, Cache.GetIntegerValue fcn)
        {
            Cache.AddLangCd2Keys(key);
            ItemCache cache = this.GetDatabaseCache();
            if (cache.ContainsKey(key))
            {
                return Conversions.ToInteger(cache.GetItem(key));
            }
            int value = 0;
            value = fcn(key);
            if (this.CCO.Logger.debuglogp())
            {
                this.CCO.Logger.debuglog("cachedriver-key", cache.DescribeKey(key));
                this.CCO.Logger.debuglog("cachedriver-value", value);
            }
            cache.SetItem(key, value);
            this._keysAdded.Add(key);
            return value;
        }

        /// <summary>
        /// Caches only non-null strings. A cached null counts as a miss and triggers a reload, and
        /// a null from fcn is returned without being stored. Lookups that find nothing therefore
        /// reach the database on every call, while an empty string is cached like any other value.
        /// </summary>
        private string CacheNotNullStringDriver(ArrayList key, Cache.GetStringValue fcn)
        {
            Cache.AddLangCd2Keys(key);
            ItemCache cache = null;
            string value = null;
            cache = this.GetDatabaseCache();
            if (cache.ContainsKey(key))
            {
                value = Conversions.ToString(cache.GetItem(key));
                if (value != null)
                {
                    return value;
                }
            }
            value = fcn(key);
            if (value == null)
            {
                return value;
            }
            if (this.CCO.Logger.debuglogp())
            {
                this.CCO.Logger.debuglog("Ncachedriver-key", cache.DescribeKey(key));
                this.CCO.Logger.debuglog("Ncachedriver-value", value);
            }
            cache.SetItem(key, value);
            this._keysAdded.Add(key);
            return value;
        }
        /// <summary>
        /// Builds the key [name, arg1, language] itself and passes the loader only arg1, not the
        /// key. Null results are neither returned from the cache nor stored, as in
        /// CacheNotNullStringDriver.
        /// </summary>
        internal string CacheDriverStringToString(string name, Cache.GetStringValueForStringArgument fcn, string arg1)
        {
            var key = new ArrayList(3);
            ItemCache cache = this.GetDatabaseCache();
            string value = null;
            key.Add(name);
            key.Add(arg1);
            Cache.AddLangCd2Keys(key);
            if (cache.ContainsKey(key))
            {
                value = Conversions.ToString(cache.GetItem(key));

                if (value != null)
                {
                    return value;
                }
            }
            value = fcn(arg1);
            if (value == null)
            {
                return value;
            }
            if (this.CCO.Logger.debuglogp())
            {
                this.CCO.Logger.debuglog("cachedriver1-key", cache.DescribeKey(key));
                this.CCO.Logger.debuglog("cachedriver1-value", value);
            }
            cache.SetItem(key, value);
            this._keysAdded.Add(key);
            return value;
        }

        /// <summary>
        /// Same null-skipping pattern as CacheDriverStringToXmlElement's string twin, but the
        /// cached value is an XmlElement. The element returned is the cached instance itself.
        /// </summary>
        internal XmlElement CacheDriverStringToXmlElement(string name, Cache.GetXmlElementValueForStringArgument fcn, string arg1)
        {
            var key = new ArrayList(3);
            ItemCache cache = this.GetDatabaseCache();
            XmlElement value = null;
            key.Add(name);
            key.Add(arg1);
            Cache.AddLangCd2Keys(key);
            if (cache.ContainsKey(key))
            {
                value = (XmlElement)cache.GetItem(key);

                if (value != null)
                {
                    return value;
                }
            }
            value = fcn(arg1);
            if (value == null)
            {
                return value;
            }
            if (this.CCO.Logger.debuglogp())
            {
                this.CCO.Logger.debuglog("cachedriver1-key", cache.DescribeKey(key));
                this.CCO.Logger.debuglog("cachedriver1-value", value);
            }
            cache.SetItem(key, value);
            this._keysAdded.Add(key);
            return value;
        }

        /// <summary>
        /// Looks up the current I18nSessionContext. When there is none, the key is left unchanged.
        /// </summary>
        private static void AddLangCd2Keys(ArrayList keys)
        {
            I18nSessionContext context = I18nSessionContext.Current;
            if (context != null)
                Cache.AddLangCd2Keys(keys, context.GetLanguageCode());
        }

        /// <summary>
        /// Appends languageCode as the last key element, even when it is null. Only a null key list
        /// is skipped.
        /// </summary>
        private static void AddLangCd2Keys(ArrayList keys, string languageCode)
        {
            if (keys == null)
                return;
            keys.Add(languageCode);
        }

        #endregion

        /// <summary>
        /// Key is ["itemtype_cache_levels", ctName], plus the language when a context exists. The
        /// count is computed once per key and then served from the cache.
        /// </summary>
        internal int ItemTypeCacheLevels(string ctName)
        {
            var key = new ArrayList(2);
            key.Add("itemtype_cache_levels");
            key.Add(ctName);
            return this.CacheDriverInteger(key, new Cache.GetIntegerValue(this.itemtype_cache_levels_DB));
        }

        /// <summary>
        /// Reads the "levels" attribute of the cache_query XML stored on the named ItemType. When
        /// the ItemType item type has no cache_query property at all, it falls back to fixed
        /// defaults.
        /// </summary>
        private int itemtype_cache_levels_DB(ArrayList key)
        {
            string ctName = Conversions.ToString(key[1]);
            InnovatorDBCommandParameterCollection pars;
            // This query only tests whether a property named cache_query exists on the ItemType
            // item type, and Eof means it does not.
            InnovatorDataSet res = this.InnDatabase.ExecuteSelectCommand(("SELECT i.name,p.name FROM " + this.InnDatabase.GetTableName("PROPERTY")) + " p,"
                + this.InnDatabase.GetTableName("ITEMTYPE") + (" i  WHERE i.name = 'ItemType' AND p.source_id = i.id AND p.name" +
                                                               " = 'cache_query'"));
            if (res.Eof)
            {
                // Fallback when cache_query is absent: "Form", compared case-sensitively, gets 3
                // and every other type gets 1.
                if (Operators.CompareString(ctName, "Form", false) == 0)
                {
                    return 3;
                }
                return 1;
            }
            pars = new InnovatorDBCommandParameterCollection();
            pars.Add("@name", InnovatorDataType.string_, ctName);
            res = this.InnDatabase.ExecuteSelectCommand(("SELECT cache_query FROM " + this.InnDatabase.GetTableName("ITEMTYPE")) + " i  WHERE i.name=@name", pars);
            string sql = Conversions.ToString(res["cache_query", ""]);
            XmlDocument cacheQueryDom = CreateXMLDocument();
            // LoadXml requires the stored cache_query text to be well-formed XML with a root
            // element carrying the levels attribute.
            cacheQueryDom.LoadXml(sql);

            XmlElement docEl = cacheQueryDom.DocumentElement;
            string levels = docEl.GetAttribute("levels");
            return Conversions.ToInteger(levels);
        }

        /// <summary>
        /// Reads the ["GetItem", type, id] entry written by StoreItemCached directly from the
        /// ItemCache. It adds no language code and never loads from the database, so a miss is left
        /// to ItemCache.GetItem.
        /// </summary>
        public XmlElement GetItemCached(string ctName, string itemId)
        {
            var key = new ArrayList(3);
            key.Add("GetItem");
            key.Add(ctName);
            key.Add(itemId);
            return (XmlElement)GetDatabaseCache().GetItem(key);
        }

        /// <summary>
        /// Stores a copy of result under ["GetItem", type attribute, id attribute]. This is the
        /// same key shape GetItemCached reads, with no language element.
        /// </summary>
        internal void StoreItemCached(XmlElement result)
        {
            var response = CreateXMLDocument();
            // Reparsing OuterXml into a new document detaches the cached element from the caller's
            // document. Later edits to result therefore do not change the cached copy.
            response.LoadXml(result.OuterXml);
            var key = new ArrayList(3);
            key.Add("GetItem");
            key.Add(result.GetAttribute("type"));
            key.Add(result.GetAttribute("id"));
            var cache = GetDatabaseCache();
            if (this.CCO.Logger.debuglogp())
            {
                this.CCO.Logger.debuglog("storeitem_cached", cache.DescribeKey(key));
            }
            // SetItem overwrites any existing entry. Recording the key means
            // RollBackAllServerCaches removes it outright rather than restoring an earlier value.
            cache.SetItem(key, response.DocumentElement);
            this._keysAdded.Add(key);
        }

        /// <summary>
        /// Adds an "ids_modified" message listing the ids this instance cleared with tracking. The
        /// ids are joined by "|", so clearing "A" and "B" yields "A|B", with order following
        /// HashSet enumeration.
        /// </summary>
        public void AddCacheMessage(XmlDocument responseDom)
        {
            // The operating parameter defaults to "true" and is compared case-sensitively, so only
            // the exact value "true" enables the message.
            if (Operators.CompareString(Conversions.ToString(InnovatorApplication.GetOperatingParameter(this.CCO.SessionII, "add_cache_messages", "true")), "true", false) == 0)
            {
                // Nothing is added when this instance cleared no tracked ids.
                if (_idsModified.Count == 0)
                    return;

                // With a document supplied, the message is added only when a SOAP Body exists. The
                // path accepts both the SOAP envelope namespace and no namespace.
                if (responseDom != null)
                {
                    XmlNode bodyNode = responseDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]");
                    if (bodyNode == null)
                        return;
                }
                // The table holds a single entry, ids_modified. Each non-null value is written as
                // a message named after its key.
                var localNamesOfMsgs = new Hashtable();
                localNamesOfMsgs["ids_modified"] = string.Join("|", _idsModified);
                if (localNamesOfMsgs.Count > 0)
                {
                    IEnumerator enumerator = localNamesOfMsgs.Keys.GetEnumerator();
                    while (enumerator.MoveNext())
                    {
                        string key = Conversions.ToString(enumerator.Current);
                        object objVal = localNamesOfMsgs[key];
                        if (objVal != null)
                        {
                            XML.SetMessage(responseDom, key, objVal.ToString());
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Removes the entries for one id and also adds it to the modified-id list reported by
        /// AddCacheMessage.
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "ID")]
        public void ClearCacheByID(string comment, string itemId)
        {
            this.ClearCacheByID(comment, new[] { itemId }, true);
        }

        /// <summary>
        /// A null or empty list is ignored. Otherwise the ids are logged comma-joined, passed
        /// together to the cache's Remove, and, when addToModifiedList is set, added to
        /// _idsModified. Duplicates collapse there because it is a HashSet.
        /// </summary>
        internal void ClearCacheByID(string comment, string[] idlist, bool addToModifiedList)
        {
            if (idlist == null || idlist.Length == 0)
                return;
            string strID = string.Join(",", idlist);
            this.CCO.Logger.debuglog(comment, strID);
            this.GetDatabaseCache().Remove(idlist);
            if (addToModifiedList)
            {
                for (var i = 0; i <= idlist.Length - 1; i++)
                {
                    _idsModified.Add(idlist[i]);
                }
            }
        }

        /// <summary>
        /// Marked as obsolete since it has mandatory ref parameter and returns void.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.")]
        public void ClearCachedItem(ref string itemTypeName, ref string itemId)
        {
            this.ClearCachedItemInternal(itemTypeName, itemId);
        }

        /// <summary>
        /// Clears the item's own entries with tracking, then drops the date summaries that depend
        /// on the item type named by itemTypeName.
        /// </summary>
        internal void ClearCachedItemInternal(string itemTypeName, string itemId)
        {
            this.ClearCacheByID("ClearCachedItem:" + itemTypeName, itemId);
            this.ClearCachedItemDates(itemTypeName);
        }

        /// <summary>
        /// Maps a changed item type name, compared ordinally and case-sensitively, to the
        /// date-summary ids whose cached strings include that type's modification times. The checks
        /// are independent ifs, so every group that lists the name is applied. The date ids are not
        /// added to _idsModified.
        /// </summary>
        internal void ClearCachedItemDates(string itemTypeName)
        {
            // These types feed the ItemType dates query: properties, grid events, views, actions
            // and reports, client events, morphae, can-add and the history template chain. Their
            // changes therefore invalidate only the ItemType dates.
            if (string.Equals(itemTypeName, "Property", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Grid Event", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "View", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "TOC View", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Item Action", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Action", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Item Report", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Report", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Client Event", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Morphae", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Can Add", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "History Template", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "History Template Action", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "History Action", StringComparison.Ordinal)
                )
            {
                this.ClearCacheByID("ClearCachedItem: ItemTypeDates", new[] { TypeCacheItemTypeDatesId }, false);
            }

            // Identities appear in the ItemType dates query through CAN_ADD and RELATIONSHIP_VIEW
            // joins, so an identity change drops both the ItemType and Identity dates.
            if (string.Equals(itemTypeName, "Identity", StringComparison.Ordinal))
            {
                this.ClearCacheByID("ClearCachedItem: ItemTypeDates, IdentityDates", new[] { TypeCacheItemTypeDatesId, TypeCacheIdentityDatesId }, false);
            }

            // The RelationshipType dates query joins ITEMTYPE on related_id and includes
            // relationship grid events and views. These changes therefore drop both the ItemType
            // and RelationshipType dates.
            if (string.Equals(itemTypeName, "ItemType", StringComparison.Ordinal)
                || string.Equals(itemTypeName,"RelationshipType", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Relationship Grid Event", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Relationship View", StringComparison.Ordinal)
                )
            {
                this.ClearCacheByID("ClearCachedItem: ItemTypeDates, RelationshipTypeDates", new[] { TypeCacheItemTypeDatesId, TypeCacheRelationshipTypeId }, false);
            }


            // Method modification times appear in the form, ItemType, relationship-type and
            // client-method date queries, so a method change drops all four summaries.
            if (string.Equals(itemTypeName, "Method", StringComparison.Ordinal))
            {
                this.ClearCacheByID("ClearCachedItem: FormDates, ItemTypeDates, RelationshipTypeDates, ClientMethodDates", new[] { TypeCacheFormId, TypeCacheItemTypeDatesId, TypeCacheRelationshipTypeId, TypeCacheClientMethodId }, false);
            }

            // The form dates query includes LIST modification times for list-typed properties used
            // by fields. List, value and filter-value changes therefore drop the form dates as
            // well as the list dates.
            if (string.Equals(itemTypeName, "List", StringComparison.Ordinal) 
                || string.Equals(itemTypeName, "Value", StringComparison.Ordinal) 
                || string.Equals(itemTypeName, "Filter Value", StringComparison.Ordinal))
            {
                this.ClearCacheByID("ClearCachedItem: ListDates", new[] { TypeCacheFormId, TypeCacheListDatesId }, false);
            }

            // Form parts (events, bodies, fields and field events) feed the form dates query. The
            // ItemType dates are dropped here as well.
            if (string.Equals(itemTypeName, "Form", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Form Event", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Body", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Field", StringComparison.Ordinal)
                || string.Equals(itemTypeName, "Field Event", StringComparison.Ordinal)
                )
            {
                this.ClearCacheByID("ClearCachedItem: FormDates and ItemType Dates", new[] { TypeCacheFormId, TypeCacheItemTypeDatesId }, false);
            }
            // Search modes have their own last-modified entry, so only that one is dropped.
            if (string.Equals(itemTypeName, "SearchMode", StringComparison.Ordinal)) 
            {
                this.ClearCacheByID("ClearCachedItem: SearchModeDates", new[] { TypeCacheLastModifiedSearchModeDateId }, false);
            }
        }

        /// <summary>
        /// Clears a batch of ids with tracking. Unlike ClearCachedItemInternal, it leaves the date
        /// summaries untouched.
        /// </summary>
        internal void ClearCachedItem(string itemTypeName, string[] idlist)
        {
            this.ClearCacheByID("ClearCachedItem:" + itemTypeName, idlist, true);
        }

        /// <summary>
        /// Clears by source id with tracking, through the single-id ClearCacheByID overload.
        /// </summary>
        public void ClearPropertiesInCache(string sourceId)
        {
            this.ClearCacheByID("ClearPropertiesInCache", sourceId);
        }

        /// <summary>
        /// Marked as obsolete since it has mandatory ref parameter and returns void.
        /// </summary>
        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        public void ClearServerCache(string ctName, ref string id)
        {
            this.ClearServerCacheInternal(ctName, id);
        }

        internal void ClearServerCacheInternal(string ctName, string id)
        {
                this.ClearCacheByID("ClearServerCache:" + ctName, id);
        }

        /// <summary>
        /// Empties the whole per-database cache, which every session on this database shares, and
        /// resets MetaDataUpdateInfo first. Nothing is added to _idsModified.
        /// </summary>
        public void ClearAllServerCaches()
        {
            this.CCO.Logger.debuglog("ClearAllServerCaches", "");
            MetaDataUpdateInfo.Reset();
            this.GetDatabaseCache().Clear();
        }

        /// <summary>
        /// Removes every key this instance stored, in the order they were added. Entries stored by
        /// other instances are left as they are. The key list itself is not cleared, so a second
        /// call removes the same keys again.
        /// </summary>
        internal void RollBackAllServerCaches()
        {
            int keyIndex = 0;
            int keyCount = 0;
            ItemCache cache = null;
            keyCount = System.Linq.Enumerable.Count(this._keysAdded);
            cache = this.GetDatabaseCache();
            this.CCO.Logger.debuglog("RollBackAllServerCaches", Conversions.ToString(keyCount) + " keys");
            keyIndex = 0;
            // The loop bound is fixed before the loop starts. It covers keyCount keys, from index
            // 0 to keyCount - 1.
            while (keyIndex <= keyCount - 1)
            {
                cache.Remove(this._keysAdded[keyIndex]);
                keyIndex = checked(keyIndex + 1);
            }
        }

        /// <summary>
        /// An empty event name drops every entry tied to sourceId. A named event drops the
        /// three-element key [GetEventFromCache, sourceId, eventName] and also every entry tied to
        /// sourceId, so the cached per-type event list is reloaded in all languages.
        /// </summary>
        public void ClearServerEventsCache(string sourceId, string eventName)
        {
            this.CCO.Logger.debuglog("ClearServerEventsCache", sourceId + "," + eventName);
            ItemCache cache = this.GetDatabaseCache();
            if (string.IsNullOrEmpty(eventName))
            {
                cache.RemoveAllItems(sourceId);
                return;
            }
            var key = new ArrayList(3);
            key.Add("GetEventFromCache");
            key.Add(sourceId);
            key.Add(eventName);
            cache.Remove(key);
            cache.RemoveAllItems(sourceId);
        }

        /// <summary>
        /// Scans the cached property list of sourceId for an id match, ignoring case. It throws
        /// ItemNotFoundException rather than returning null when none matches.
        /// </summary>
        internal PropertyInfo GetPropertyInfoByIdFromCache(string sourceId, string propId)
        {
            PropertiesList props = this.GetPropertiesListFromCache(sourceId);
            for (var i = 0; i <= props.Count - 1; i++)
            {
                PropertyInfo prop = props[i];
                if (string.Equals(propId, prop.Id, StringComparison.OrdinalIgnoreCase))
                {
                    return prop;
                }
            }

            throw ItemNotFoundException.Create(this.CCO.ErrorLookup, new FailedItemDetails("Property", CriteriaType.Id, propId));
        }

        /// <summary>
        /// Matches the property name ignoring case and returns the first hit in list order. When no
        /// property matches, it throws ItemNotFoundException.
        /// </summary>
        internal PropertyInfo GetPropertyInfoFromCache(string sourceId, string propName)
        {
            PropertiesList props = this.GetPropertiesListFromCache(sourceId);
            for (var i = 0; i <= props.Count - 1; i++)
            {
                PropertyInfo prop = props[i];
                if (prop.Name.Equals(propName, StringComparison.OrdinalIgnoreCase))
                {
                    return prop;
                }
            }

            throw ItemNotFoundException.Create(this.CCO.ErrorLookup, new FailedItemDetails("Property",CriteriaType.Name, propName));
        }

        /// <summary>
        /// Unlike the two-argument overload, this one needs an exact ordinal match on both name and
        /// language code, and returns null when nothing matches.
        /// </summary>
        internal PropertyInfo GetPropertyInfoFromCache(string itemTypeId, string propertyName, string languageCode)
        {
            PropertiesList props = this.GetPropertiesListFromCache(itemTypeId);
            for (var i = 0; i <= props.Count - 1; i++)
            {
                PropertyInfo prop = props[i];
                if (string.Equals(prop.Name, propertyName, StringComparison.Ordinal)
                    && string.Equals(prop.Lang_code, languageCode, StringComparison.Ordinal))
                {
                    return prop;
                }
            }
            return null;
        }

        /// <summary>
        /// Builds a fresh standalone "&lt;Item /&gt;" element, which the obsolete GetLCSFromCache
        /// passes to ToXml.
        /// </summary>
        private XmlElement CreateMyItem()
        {
            XmlDocument result = CreateXMLDocument();
            result.LoadXml("<Item />");
            return result.DocumentElement;
        }

        /// <summary>
        /// Key ["GetAllowedPermissionsListFromCache", itemTypeId, language]. The loader builds a
        /// PermissionsList from the id at key[1].
        /// </summary>
        internal PermissionsList GetAllowedPermissionsListFromCache(string itemTypeId)
        {
            var key = new ArrayList(2);
            key.Add("GetAllowedPermissionsListFromCache");
            key.Add(itemTypeId);
            return (PermissionsList)CacheDriverICacheable(key, new Cache.GetICacheableValue(GetAllowedPermissionsListFromCache_DB));
        }

        private ICacheable GetAllowedPermissionsListFromCache_DB(ArrayList key)
        {
            return new PermissionsList(Conversions.ToString(key[1]), this, this.CCO.DB.InnDatabase);
        }

        /// <summary>
        /// Key ["GetPropertiesListFromCache", sourceId, language]. The same key is reused by the
        /// three property lookups above, so they share one loaded list per type.
        /// </summary>
        internal PropertiesList GetPropertiesListFromCache(string sourceId)
        {
            var key = new ArrayList(2);
            key.Add("GetPropertiesListFromCache");
            key.Add(sourceId);
            return (PropertiesList)CacheDriverICacheable(key, new Cache.GetICacheableValue(GetPropertiesFromCache_DB));
        }

        private ICacheable GetPropertiesFromCache_DB(ArrayList key)
        {
            return new PropertiesList(Conversions.ToString(key[1]), this.InnDatabase);
        }

        /// <summary>
        /// Throwing variant: a null result, including an unknown name, ends in
        /// ItemTypeNotFoundException.
        /// </summary>
        internal ItemTypeInfo GetItemTypeFromCache(CriteriaType criteriaType, string criteria)
        {
            return this.GetItemTypeFromCache_Implementation(criteriaType, criteria, true, null);
        }

        /// <summary>
        /// Non-throwing variant: an unknown name or id yields null. A null or empty criteria still
        /// throws.
        /// </summary>
        internal ItemTypeInfo TryGetItemTypeFromCache(CriteriaType criteriaType, string criteria)
        {
            return this.GetItemTypeFromCache_Implementation(criteriaType, criteria, false, null);
        }

        /// <summary>
        /// The type attribute wins over typeId. For example, an item with both type="Part" and
        /// typeId set is looked up by the name "Part".
        /// </summary>
        internal ItemTypeInfo GetItemTypeFromCache(XmlElement item)
        {
            string criteria = item.GetAttribute("type");
            CriteriaType criteriaType = CriteriaType.Id;
            if (!string.IsNullOrEmpty(criteria))
            {
                criteriaType = CriteriaType.Name;
            }
            else
            {
                criteria = item.GetAttribute("typeId");
                if(!string.IsNullOrEmpty(criteria))
                {
                    criteriaType = CriteriaType.Id;
                }
                else
                {
                    throw ServerExceptionFactory.Create(this.CCO.ErrorLookup, typeof(NeitherTypeNorTypeIdIsSpecifiedException),new FailedItemDetails(item), this.CCO.GetItem);
                }
            }
            return this.GetItemTypeFromCache_Implementation(criteriaType, criteria, true, item);
        }

        /// <summary>
        /// Resolves a name to an id through the cached name-to-id map, then loads the ItemTypeInfo
        /// under ["GetItemTypeFromCache", typeId, language]. Lookups by name and by id therefore
        /// share one cached entry per type.
        /// </summary>
        private ItemTypeInfo GetItemTypeFromCache_Implementation(CriteriaType criteriaType, string criteria, bool throwExceptionIfNotFound, XmlElement contextItem)
        {
            if(criteria == null)
            {
                throw new ArgumentNullException("criteria");
            }
            // This is an optimization to avoid useless db requests
            if(string.IsNullOrEmpty(criteria))
            {
                // An empty criteria throws ItemTypeNotFoundException even when
                // throwExceptionIfNotFound is false.
                throw ItemTypeNotFoundException.Create(this.CCO.ErrorLookup, criteriaType, criteria, contextItem);
            }
            string typeId = null;
            if(criteriaType == CriteriaType.Name)
            {
                // Resolves the name through GetItemTypeIdFromCache. An unknown name returns null,
                // so typeId stays null and no ItemTypeInfo is loaded.
                typeId = this.GetItemTypeIdFromCache(criteria);
            }
            // not else to avoid unreachable code warning
            if(criteriaType == CriteriaType.Id)
            {
                typeId = criteria;
            }
            // not else to avoid unreachable code warning
            if(criteriaType != CriteriaType.Name && criteriaType != CriteriaType.Id)
            {
                throw new ArgumentOutOfRangeException("criteriaType");
            }

            // For a missing id the loader's null is cached, so a repeated lookup of that id
            // returns null without querying again.
            ItemTypeInfo result = null;
            if (typeId != null)
            {
                ArrayList key = new ArrayList(2);
                key.Add("GetItemTypeFromCache");
                key.Add(typeId);
                result = (ItemTypeInfo)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetItemTypeFromCache_DB));
            }

            if (throwExceptionIfNotFound && result == null)
            {
                throw ItemTypeNotFoundException.Create(this.CCO.ErrorLookup, criteriaType, criteria, contextItem);
            }
            return result;
        }

        /// <summary>
        /// Uses the not-null driver, so only names that exist are cached. An unknown name queries
        /// the ItemType table on every call.
        /// </summary>
        private string GetItemTypeIdFromCache(string name)
        {
            var key = new ArrayList(
                new object[] {"GetItemTypeIdFromCache",name}
                );
            return this.CacheNotNullStringDriver(key, new Cache.GetStringValue(this.GetItemTypeIdFromCache_DB));
        }

        private string GetItemTypeIdFromCache_DB(ArrayList key)
        {
            string name = Conversions.ToString(key[1]);
            InnovatorDBCommandParameterCollection pars = new InnovatorDBCommandParameterCollection();

            pars.Add("@name", InnovatorDataType.string_, name);

            InnovatorDataSet ds = this.InnDatabase.ExecuteSelectCommand("SELECT [ID] FROM " + this.InnDatabase.GetTableName("ItemType") + " WHERE [NAME] = @name", pars);

            string result = null;
            if(!ds.Eof)
            {
                result = Conversions.ToString(ds["id"]);
            }
            // If there is no such element, no reason to cache anything. Whatever we do won't change anything on subsequent calls
            return result;
        }

        /// <summary>
        /// Key ["GetSystemEventHandlersFromCache", ServerEventsList.EventListFromCacheId, event
        /// type, language]. The loader reads the event type name back from key[2].
        /// </summary>
        internal SystemEventHandlersList GetSystemEventHandlersFromCache(SystemEvent systemEvent)
        {
            ArrayList key = new ArrayList(3);
            key.Add("GetSystemEventHandlersFromCache");
            key.Add(ServerEventsList.EventListFromCacheId);
            key.Add(systemEvent.EventType.ToString());
            return (SystemEventHandlersList)CacheDriverICacheable(key, new Cache.GetICacheableValue(GetSystemEventHandlersFromCache_DB));
        }

        private ICacheable GetSystemEventHandlersFromCache_DB(ArrayList key)
        {
            return SystemEventHandlersList.Create(Conversions.ToString(key[2]), this.InnDatabase);
        }

        /// <summary>
        /// The second key element is the fixed LanguagesList.LanguagesListFromCacheId, so there is
        /// one cached list per session language.
        /// </summary>
        internal LanguagesList GetLanguagesListFromCache()
        {
            var key = new ArrayList(
                new object[]
                    {"GetLanguagesFromCache",
                     LanguagesList.LanguagesListFromCacheId
                    });
            return (LanguagesList)CacheDriverICacheable(key, new Cache.GetICacheableValue(GetLanguagesFromCache_DB_New));
        }

        private Aras.IOME.ICacheable GetLanguagesFromCache_DB_New(ArrayList key)
        {
            return LanguagesList.Create(this.InnDatabase);
        }

        /// <summary>
        /// Same pattern as the languages list, keyed by LocalesList.LocalesListFromCacheId.
        /// </summary>
        internal LocalesList GetLocalesListFromCache()
        {
            var key = new ArrayList(
                new object[]
                    {"GetLocalesListFromCache",
                     LocalesList.LocalesListFromCacheId
                    });
            return (LocalesList)CacheDriverICacheable(key, new Cache.GetICacheableValue(GetLocalesFromCache_DB_New));
        }

        private Aras.IOME.ICacheable GetLocalesFromCache_DB_New(ArrayList key)
        {
            return LocalesList.Create(this.InnDatabase);
        }

        /// <summary>
        /// Loads the ItemTypeInfo and then fills in its default permission. For relationship types
        /// that use source access, the value comes from the source item type; otherwise it is read
        /// from the default Allowed_Permission row.
        /// </summary>
        private ICacheable GetItemTypeFromCache_DB(ArrayList key)
        {
            var value = ItemTypeInfo.Create(Conversions.ToString(key[1]), this.InnDatabase);
            if (value == null)
            {
                return null;
            }

            // Selects the related permission of the Allowed_Permission row flagged is_default for
            // this type. Rows whose related_id is null are excluded.
            string instance = "SELECT [RELATED_ID] " +
                                "FROM   " + this.InnDatabase.GetTableName("Allowed_Permission") + " " +
                                "WHERE  [SOURCE_ID] = @id " +
                                "       AND [IS_DEFAULT] = @is_default " +
                                "       AND [RELATED_ID] IS NOT NULL ";
            InnovatorDBCommandParameterCollection pars = new InnovatorDBCommandParameterCollection();
            pars.Clear();
            pars.Add("@id", InnovatorDataType.item_, value.Id);
            pars.Add("@is_default", InnovatorDataType.boolean_, "1");
            if (value.IsRelationshipAndUseSrcAccess)
            {
                // Looks up the relationship type by its item type id without throwing. When none
                // is found, the default permission and team keep whatever ItemTypeInfo.Create set.
                RelationshipTypeInfo relationshipTypeInfo = this.GetRelTypeInfoFromCache(CriteriaForRelationshipType.ItemTypeId, value.Id, false);
                if (relationshipTypeInfo != null)
                {
                    string sourceId = relationshipTypeInfo.Source_id;
                    if (!string.IsNullOrEmpty(sourceId))
                    {
                        // Loads the source type through the cache, so building one ItemTypeInfo
                        // can load and cache another. This call throws if the source type no
                        // longer exists. Only non-empty source values overwrite this type's
                        // permission and team.
                        ItemTypeInfo sourceItemTypeInfo = this.GetItemTypeFromCache(CriteriaType.Id, sourceId);
                        if(!string.IsNullOrEmpty(sourceItemTypeInfo.Default_permission_id))
                        {
                            value.Default_permission_id = sourceItemTypeInfo.Default_permission_id;
                        }
                        if(!string.IsNullOrEmpty(sourceItemTypeInfo.TeamId))
                        {
                            value.TeamId  = sourceItemTypeInfo.TeamId;
                        }
                    }
                    else
                    {
                        // A relationship type with no source id falls back to the same default
                        // Allowed_Permission lookup used for ordinary types.
                        InnovatorDataSet defaultPermission = this.InnDatabase.ExecuteSelectCommand(instance, pars);
                        if(!defaultPermission.Eof)
                        {
                            value.Default_permission_id = Conversions.ToString(defaultPermission["related_id"]);
                        }
                    }
                }
            }
            else
            {
                InnovatorDataSet defaultPermission = this.InnDatabase.ExecuteSelectCommand(instance, pars);
                if(!defaultPermission.Eof)
                {
                    value.Default_permission_id = Conversions.ToString(defaultPermission["related_id"]);
                }
            }
            return value;
        }

        /// <summary>
        /// A null or empty id returns null without touching the cache. Otherwise the key is
        /// ["GetLCSFromCache", id, language].
        /// </summary>
        internal LCSInfo GetLCSFromCache_New(string id)
        {
            if (string.IsNullOrEmpty(id))
            {
                return null;
            }
            ArrayList key = new ArrayList(2);
            key.Add("GetLCSFromCache");
            key.Add(id);
            return (LCSInfo)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetLCSFromCache_DB));
        }

        private ICacheable GetLCSFromCache_DB(ArrayList key)
        {
            return LCSInfo.Create(Conversions.ToString(key[1]), this.InnDatabase);
        }

        internal HistoryTemplateInfo GetHistoryTemplateInfoFromCache(string id)
        {
            var key = new ArrayList(2);
            key.Add("GetHistoryTemplateInfoFromCache");
            key.Add(id);
            return (HistoryTemplateInfo)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetHistoryTemplateInfoFromCache_DB));
        }

        private ICacheable GetHistoryTemplateInfoFromCache_DB(ArrayList key)
        {
            return HistoryTemplateInfo.Create(Conversions.ToString(key[1]), this.CCO);
        }

        internal HistoryActionInfo GetHistoryActionInfoFromCache(string id)
        {
            ArrayList key = new ArrayList(2);
            key.Add("GetHistoryActionInfoFromCache");
            key.Add(id);
            return (HistoryActionInfo)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetHistoryActionInfoFromCache_DB));
        }

        private ICacheable GetHistoryActionInfoFromCache_DB(ArrayList key)
        {
            return HistoryActionInfo.Create(this.CCO, Conversions.ToString(key[1]), this.InnDatabase);
        }

        /// <summary>
        /// The third key element, "id" or "name", keeps lookups by id and by name in separate
        /// entries even when the values coincide. Criteria types other than Name and Id throw
        /// ArgumentOutOfRangeException.
        /// </summary>
        internal WorkflowMapInfo GetWorkflowMapInfoFromCache(CriteriaType criteriaType, string criteriaValue)
        {
            var key = new ArrayList(3);
            switch (criteriaType)
            {
                case CriteriaType.Name:
                case CriteriaType.Id:
                    key.Add("GetWorkflowMapInfoFromCache");
                    key.Add(criteriaValue);
                    if(criteriaType == CriteriaType.Id)
                    {
                        key.Add("id");
                    }
                    else
                    {
                        key.Add("name");
                    }
                    return (WorkflowMapInfo)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetWorkflowMapInfoFromCache_DB));
            }
            throw new ArgumentOutOfRangeException("criteriaType");
        }

        /// <summary>
        /// Turns the "id"/"name" marker at key[2] back into a CriteriaType. Any value other than
        /// "name", compared ignoring case, is treated as Id.
        /// </summary>
        private ICacheable GetWorkflowMapInfoFromCache_DB(ArrayList key)
        {
            string keyValue = Conversions.ToString(key[2]);
            CriteriaType id;
            if (string.Equals("name", keyValue, StringComparison.OrdinalIgnoreCase))
            {
                id = CriteriaType.Name;
            }
            else
            {
                id = CriteriaType.Id;
            }
            return WorkflowMapInfo.Create(this.CCO, id, Conversions.ToString(key[1]));
        }

        /// <summary>
        /// Same key layout and criteria handling as GetWorkflowMapInfoFromCache: value, then "id"
        /// or "name", then the language.
        /// </summary>
        internal IdentityInfo GetIdentityInfoFromCache(CriteriaType criteriaType, string criteriaValue)
        {
            var key = new ArrayList(3);
            switch (criteriaType)
            {
                case CriteriaType.Name:
                case CriteriaType.Id:
                    key.Add("GetIdentityInfoFromCache");
                    key.Add(criteriaValue);
                    if(criteriaType == CriteriaType.Id)
                    {
                        key.Add("id");
                    }
                    else
                    {
                        key.Add("name");
                    }
                    return (IdentityInfo)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetIdentityInfoFromCache_DB));
            }
            throw new ArgumentOutOfRangeException("criteriaType");
        }

        /// <summary>
        /// A null or empty source id yields a new empty list and nothing is cached.
        /// </summary>
        internal TeamIdentitiesList GetTeamIdentitiesFromCache(string sourceId)
        {
            if (string.IsNullOrEmpty(sourceId))
            {
                return new TeamIdentitiesList();
            }
            ArrayList key = new ArrayList(2);
            key.Add("GetTeamInfoFromCache");
            key.Add(sourceId);
            return (TeamIdentitiesList)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetTeamIdentitiesFromCache_DB));
        }

        private ICacheable GetTeamIdentitiesFromCache_DB(ArrayList key)
        {
            return new TeamIdentitiesList(this.CCO, Conversions.ToString(key[1]));
        }

        /// <summary>
        /// Uses the same marker decoding as the workflow-map loader. Only "name", compared ignoring
        /// case, selects CriteriaType.Name.
        /// </summary>
        private ICacheable GetIdentityInfoFromCache_DB(ArrayList key)
        {
            string keyValue = Conversions.ToString(key[2]);
            CriteriaType id;
            if (string.Equals("name", keyValue, StringComparison.OrdinalIgnoreCase))
            {
                id = CriteriaType.Name;
            }
            else
            {
                id = CriteriaType.Id;
            }
            return IdentityInfo.Create(Conversions.ToString(key[1]), id, this.InnDatabase);
        }

        /// <summary>
        /// Key ["GetLifeCycleMapsFromCache", sourceId, language]. The list is built from the source
        /// id at key[1].
        /// </summary>
        internal LCMapsList GetLcMapsFromCache(string sourceId)
        {
            ArrayList key = new ArrayList(2);
            key.Add("GetLifeCycleMapsFromCache");
            key.Add(sourceId);
            return (LCMapsList)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetLifeCycleMapsFromCache_DB));
        }

        private ICacheable GetLifeCycleMapsFromCache_DB(ArrayList key)
        {
            return new LCMapsList(this.CCO, Conversions.ToString(key[1]), this.InnDatabase);
        }

        internal LCStatesList GetLcStatesFromCache(string sourceId)
        {
            ArrayList key = new ArrayList(2);
            key.Add("GetLCStatesFromCache");
            key.Add(sourceId);
            return (LCStatesList)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetLCStatesFromCache_DB));
        }

        private ICacheable GetLCStatesFromCache_DB(ArrayList key)
        {
            return new LCStatesList(this.CCO, Conversions.ToString(key[1]), this.InnDatabase);
        }

        internal LCMapInfo GetLcMapFromCache(string id)
        {
            ArrayList key = new ArrayList(2);
            key.Add("GetLCMapFromCache");
            key.Add(id);
            return (LCMapInfo)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetLCMapFromCache_DB));
        }

        private ICacheable GetLCMapFromCache_DB(ArrayList key)
        {
            return LCMapInfo.Create(this.CCO, Conversions.ToString(key[1]), this.InnDatabase);
        }

        /// <summary>
        /// Key ["GetActivityTemplateListFromCache", workflowMapId, language]. The template list for
        /// one workflow map is built once and then served from the cache.
        /// </summary>
        internal ActivityTemplateList GetActivityTemplateListFromCache(string workflowMapId)
        {
            ArrayList key = new ArrayList(2);
            key.Add("GetActivityTemplateListFromCache");
            key.Add(workflowMapId);
            return (ActivityTemplateList)CacheDriverICacheable(key, new Cache.GetICacheableValue(GetActivityTemplateListFromCache_DB));
        }

        private ICacheable GetActivityTemplateListFromCache_DB(ArrayList key)
        {
            return new ActivityTemplateList(this.CCO, Conversions.ToString(key[1]));
        }

        /// <summary>
        /// Caches an ObjectInfo under ["GetObjectInfo", key, language]. defaultValue is only used
        /// when the entry is missing. Once an entry exists, later calls return the stored value and
        /// ignore defaultValue.
        /// </summary>
        internal ObjectInfo GetObjectInfo(string key, object defaultValue)
        {
            if (string.IsNullOrEmpty(key))
            {
                return null;
            }
            var keys1 = new ArrayList(2);
            keys1.Add("GetObjectInfo");
            keys1.Add(key);

            // keys2 is captured by the loader lambda. The lambda ignores the cache key it receives
            // and builds the ObjectInfo from the caller's key and defaultValue.
            var keys2 = new ArrayList(2);
            keys2.Add(key);
            keys2.Add(defaultValue);
            return (ObjectInfo)CacheDriverICacheable(keys1, (_keys) => Cache.GetObjectInfo(keys2));
        }

        private static ObjectInfo GetObjectInfo(ArrayList keys)
        {
            return new ObjectInfo
            {
                Key = keys[0].ToString(),
                Value = keys[1]
            };
        }

        /// <summary>
        /// Key ["GetVarInfoFromCache", name, fixed id, id or "", language]. A null id becomes "",
        /// so calls without an id share one entry per name. An empty name returns null without
        /// caching.
        /// </summary>
        internal VarInfo GetVarInfoFromCache(string name, string id = null)
        {
            if (string.IsNullOrEmpty(name))
            {
                return null;
            }
            var key = new ArrayList(3);
            key.Add("GetVarInfoFromCache");
            key.Add(name);
            key.Add("679A68AF3B5C404FB5991EC619689ABC");
            key.Add(id ?? "");
            return (VarInfo)CacheDriverICacheable(key, new Cache.GetICacheableValue(GetVarFromCache_DB_new));
        }

        /// <summary>
        /// Reads the variable name from key[1] and the id from key[3], skipping the fixed element
        /// at key[2].
        /// </summary>
        private ICacheable GetVarFromCache_DB_new(ArrayList key)
        {
            return VarInfo.Create(Conversions.ToString(key[1]), (string)key[3], this.InnDatabase);
        }

        /// <summary>
        /// Key ["GetSequenceInfoFromCache", id, language]. A null or empty id returns null without
        /// touching the cache.
        /// </summary>
        internal SequenceInfo GetSequenceInfoFromCache(string id)
        {
            if (string.IsNullOrEmpty(id))
            {
                return null;
            }
            var key = new ArrayList(2);
            key.Add("GetSequenceInfoFromCache");
            key.Add(id);
            return (SequenceInfo)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetSequenceInfoFromCache_DB));
        }

        private ICacheable GetSequenceInfoFromCache_DB(ArrayList key)
        {
            return SequenceInfo.Create(this.CCO, Conversions.ToString(key[1]), this.InnDatabase);
        }

        /// <summary>
        /// Returns the default workflow id for item type id. Because CacheDriverString stores every
        /// result, the empty string for "no default" is cached too, and repeated calls do not query
        /// again.
        /// </summary>
        public string GetDefaultWorkflowFromCache(string id)
        {
            if (string.IsNullOrEmpty(id))
            {
                return null;
            }
            var key = new ArrayList(2);
            key.Add("GetAllowedWorkflowFromCache");
            key.Add(id);
            return this.CacheDriverString(key, this.GetDefaultWorkflowFromCache_DB);
        }

        private string GetDefaultWorkflowFromCache_DB(ArrayList key)
        {
            string id = Conversions.ToString(key[1]);
            // Starts as string.Empty, so a type without a default allowed workflow yields ""
            // rather than null.
            string result = string.Empty;
            string sql = " SELECT [RELATED_ID] " + " FROM " + this.InnDatabase.GetTableName("ALLOWED_WORKFLOW") + " WHERE [SOURCE_ID] = @id AND [IS_DEFAULT] = @is_default";
            InnovatorDBCommandParameterCollection pars = new InnovatorDBCommandParameterCollection();
            pars.Add("@id", InnovatorDataType.item_, id);
            pars.Add("@is_default", InnovatorDataType.boolean_, "1");
            InnovatorDataSet existRes = this.InnDatabase.ExecuteSelectCommand(sql, pars);
            if (!existRes.Eof)
            {
                result = Conversions.ToString(existRes["related_id", ""]);
            }
            return result;
        }

        /// <summary>
        /// Picks one of the date summaries by parsing type as CacheDatesType, which Enum.TryParse
        /// does case-sensitively. For example, "Form" yields the FormDates summary, while "form",
        /// "Unknown" or any unparsable text falls to the default and returns the ItemType dates.
        /// </summary>
        internal string GetItemsMetadataFromCache(string type)
        {
            if (string.IsNullOrEmpty(type))
            {
                return null;
            }
            var key = new ArrayList(2);
            var parsedCacheDatesType = CacheDatesType.Unknown;
            if (!Enum.TryParse(type, out parsedCacheDatesType))
                parsedCacheDatesType = CacheDatesType.Unknown;

            switch (parsedCacheDatesType)
            {
                case CacheDatesType.Form:
                    key.Add("FormDates");
                    key.Add(TypeCacheFormId);
                    return CacheDriverString(key, GetFormDates_DB);
                case CacheDatesType.List:
                    key.Add("ListDates");
                    key.Add(TypeCacheListDatesId);
                    return CacheDriverString(key, GetListsMetadata_DB);
                case CacheDatesType.RelationshipType:
                    key.Add("RelationshipTypeDates");
                    key.Add(TypeCacheRelationshipTypeId);
                    return CacheDriverString(key, GetRelationshipTypeDates_DB);
                case CacheDatesType.Identity:
                    key.Add("IdentityDates");
                    key.Add(TypeCacheIdentityDatesId);
                    return CacheDriverString(key, GetIdentitiesMetadata_DB);
                case CacheDatesType.Method:
                    key.Add("ClientMethodDates");
                    key.Add(TypeCacheClientMethodId);
                    return CacheDriverString(key, GetClientMethodsMetadata_DB);
                // The default branch also covers types with no summary of their own.
                // ClearCachedItemDates drops this summary for most metadata types.
                default:
                    key.Add("ItemTypeDates");
                    key.Add(TypeCacheItemTypeDatesId);
                    return CacheDriverString(key, GetItemTypeDates_DB);
            }
        }

        /// <summary>
        /// Key ["LastModifiedSearchModeDate", its constant, language]. It is dropped by
        /// ClearCachedItemDates when a SearchMode changes.
        /// </summary>
        internal string GetLastModifiedSearchModeDate()
        {
            var key = new ArrayList(2);
            key.Add("LastModifiedSearchModeDate");
            key.Add(TypeCacheLastModifiedSearchModeDateId);
            return CacheDriverString(key, GetLastModifiedSearchModeDate_DB);
        }

        /// <summary>
        /// Yields one row per item type, with its name, id and the latest modification time. The
        /// row is the type's own or that of any related definition row reached by the unions. The
        /// rows are packed by PackItemsMetadataResponse.
        /// </summary>
        private string GetItemTypeDates_DB(ArrayList key)
        {
            // Each union branch maps a dependent row (property, view, action, report, method, grid
            // event, identity, history template piece) to its owning item type id. MAX then
            // reduces the rows to the newest date per type.
            return PackItemsMetadataResponse(
                InnDatabase.ExecuteSelectCommand(
                    //name, id, modified_on
                    @"select t.NAME, batch.id, max(batch.modon) from (
select [id] id, [MODIFIED_ON] modon from [ITEMTYPE] 
union all 
select [source_id] id, [modified_on] modon from [PROPERTY] 
union all 
select [source_id] id, [modified_on] modon from [CAN_ADD] 
union all 
select [source_id] id, [modified_on] modon from [MORPHAE] 
union all 
select [source_id] id, [modified_on] modon from [VIEW] 
union all 
select [source_id] id, [modified_on] modon from [TOC_VIEW] 
union all 
select [source_id] id, [modified_on] modon from [RELATIONSHIPTYPE] 
union all 
select [source_id] id, [modified_on] modon from [CLIENT_EVENT] 
union all 
select [source_id] id, [modified_on] modon from [ITEM_ACTION] 
union all 
select [source_id] id, [modified_on] modon from [ITEM_REPORT] 
union all 
select it_presentconfig.SOURCE_ID id, presentconfig.MODIFIED_ON modon from [ITPresentationConfiguration] it_presentconfig 
INNER JOIN [PresentationConfiguration] presentconfig ON presentconfig.ID = it_presentconfig.RELATED_ID 
union all 
select item_report.SOURCE_ID id, report.MODIFIED_ON modon from [ITEM_REPORT] item_report 
INNER JOIN [REPORT] report ON report.ID = item_report.RELATED_ID 
union all 
select item_report.SOURCE_ID id, method.MODIFIED_ON modon from [ITEM_REPORT] item_report 
INNER JOIN [REPORT] report ON report.ID = item_report.RELATED_ID 
INNER JOIN [METHOD] method ON method.ID = report.METHOD 
union all 
select item_action.SOURCE_ID id, actn.MODIFIED_ON modon from [ITEM_ACTION] item_action 
INNER JOIN [ACTION] actn ON actn.ID = item_action.RELATED_ID 
union all 
select item_action.SOURCE_ID id, method.MODIFIED_ON modon from [ITEM_ACTION] item_action 
INNER JOIN [ACTION] actn ON actn.ID = item_action.RELATED_ID 
INNER JOIN [METHOD] method ON method.ID = actn.METHOD 
union all 
select property.[SOURCE_ID] id, grEvent.MODIFIED_ON modon from [Property] property
INNER JOIN [GRID_EVENT] grEvent ON grEvent.[SOURCE_ID] = property.[ID]
union all 
select property.[SOURCE_ID] id, method.MODIFIED_ON modon from [Property] property
INNER JOIN [GRID_EVENT] actn ON actn.[SOURCE_ID] = property.[ID]
INNER JOIN [METHOD] method ON method.[ID] = actn.[RELATED_ID]
union all 
select can_add.[SOURCE_ID] id, ident.MODIFIED_ON modon from [CAN_ADD] can_add
INNER JOIN [IDENTITY] ident ON ident.[ID] = can_add.[RELATED_ID]
union all 
select reltype.[SOURCE_ID] id, rview.MODIFIED_ON modon from [RELATIONSHIPTYPE] reltype
INNER JOIN [RELATIONSHIP_VIEW] rview ON rview.[SOURCE_ID] = reltype.[ID]
union all 
select reltype.[SOURCE_ID] id, ident.MODIFIED_ON modon from [RELATIONSHIPTYPE] reltype 
INNER JOIN [RELATIONSHIP_VIEW] rview ON rview.[SOURCE_ID] = reltype.[ID] 
INNER JOIN [IDENTITY] ident ON ident.[ID] = rview.[RELATED_ID] 
union all 
select reltype.[SOURCE_ID] id, rgevent.MODIFIED_ON modon from [RELATIONSHIPTYPE] reltype 
INNER JOIN [RELATIONSHIP_GRID_EVENT] rgevent ON rgevent.[SOURCE_ID] = reltype.[ID] 
union all 
select it.id id, ht.MODIFIED_ON modon from [ITEMTYPE] it
INNER JOIN [HISTORY_TEMPLATE] ht on it.HISTORY_TEMPLATE = ht.ID

union all 
select it.id id, hta.MODIFIED_ON modon from [ITEMTYPE] it
INNER JOIN [HISTORY_TEMPLATE] ht on it.HISTORY_TEMPLATE = ht.ID
INNER JOIN [HISTORY_TEMPLATE_ACTION] hta on hta.SOURCE_ID = ht.ID

union all 
select it.id id, ha.MODIFIED_ON modon from innovator.ITEMTYPE it
INNER JOIN [HISTORY_TEMPLATE] ht on it.HISTORY_TEMPLATE = ht.ID
INNER JOIN [HISTORY_TEMPLATE_ACTION] hta on hta.SOURCE_ID = ht.ID
INNER JOIN [HISTORY_ACTION] ha on ha.ID = hta.RELATED_ID

union all 
select reltype.[SOURCE_ID] id, rgmethod.MODIFIED_ON modon from [RELATIONSHIPTYPE] reltype
INNER JOIN [RELATIONSHIP_GRID_EVENT] rgevent ON rgevent.[SOURCE_ID]  = reltype.[ID]
INNER JOIN [METHOD] rgmethod ON rgmethod.[ID] = rgevent.[RELATED_ID]
) as batch
inner join [ITEMTYPE] t on batch.id = t.id 
group by batch.id, t.NAME 
order by t.NAME"
                        )
                    );
        }

        /// <summary>
        /// Per relationship type, takes the latest of its own date, its related item type's date,
        /// its grid events and their methods, and its relationship views.
        /// </summary>
        private string GetRelationshipTypeDates_DB(ArrayList key)
        {
            return PackItemsMetadataResponse(
                InnDatabase.ExecuteSelectCommand(
                    //name, id, modified_on
                    @"select t.NAME, batch.id, max(batch.modon) from (
select [id] id, [MODIFIED_ON] modon from innovator.[RELATIONSHIPTYPE] 
union all 
select reltype.[id] id, itype.[MODIFIED_ON] modon from innovator.[ITEMTYPE] itype 
INNER JOIN innovator.[RELATIONSHIPTYPE] reltype on itype.ID = reltype.RELATED_ID 
union all 
select reltype.[ID] id, rgevent.MODIFIED_ON modon from innovator.[RELATIONSHIPTYPE] reltype 
INNER JOIN innovator.[RELATIONSHIP_GRID_EVENT] rgevent ON rgevent.[SOURCE_ID]  = reltype.[ID] 
union all 
select reltype.[ID] id, rgmethod.MODIFIED_ON modon from [RELATIONSHIPTYPE] reltype
INNER JOIN [RELATIONSHIP_GRID_EVENT] rgevent ON rgevent.[SOURCE_ID]  = reltype.[ID]
INNER JOIN [METHOD] rgmethod ON rgmethod.[ID] = rgevent.[RELATED_ID]
union all 
select reltype.[ID] id, rview.MODIFIED_ON modon from [RELATIONSHIPTYPE] reltype
INNER JOIN [RELATIONSHIP_VIEW] rview ON rview.[SOURCE_ID] = reltype.[ID]
) as batch 
inner join innovator.[RELATIONSHIPTYPE] t on batch.id = t.id 
group by batch.id, t.NAME 
order by t.NAME "
                        )
                    );
        }

        /// <summary>
        /// Per form, takes the latest date across the form, its events and their methods, bodies,
        /// fields, field events and their methods, and lists bound to list-typed properties of its
        /// fields.
        /// </summary>
        private string GetFormDates_DB(ArrayList key)
        {
            // These four bound values are the property data types whose data_source points at a
            // LIST row in the last union branch.
            var pars = new InnovatorDBCommandParameterCollection();
            pars.Add("@list", InnovatorDataType.string_, "list");
            pars.Add("@color_list", InnovatorDataType.string_, "color list");
            pars.Add("@filter_list", InnovatorDataType.string_, "filter list");
            pars.Add("@mv_list", InnovatorDataType.string_, "mv_list");
            return PackItemsMetadataResponse(
                InnDatabase.ExecuteSelectCommand(
                    //name, id, modified_on
                    @"SELECT f.Name, 
       frm.id, 
       MAX(frm.modon) 
FROM   (SELECT [id]          id, 
               [MODIFIED_ON] modon 
        FROM   [FORM] 
        UNION ALL 
        SELECT [source_id]   id, 
               [modified_on] modon 
        FROM   [FORM_EVENT] 
        UNION ALL 
        SELECT frme.[source_id] id, 
               m.[modified_on]  modon 
        FROM   [FORM_EVENT] frme 
               LEFT JOIN [METHOD] AS m 
                 ON m.ID = frme.RELATED_ID 
        UNION ALL 
        SELECT [source_id]   id, 
               [modified_on] modon 
        FROM   [BODY] 
        UNION ALL 
        SELECT body.[source_id]    id, 
               field.[MODIFIED_ON] modon 
        FROM   [BODY] AS body 
               INNER JOIN [FIELD] AS field 
                 ON body.ID = field.SOURCE_ID 
        UNION ALL 
        SELECT body.[source_id] id, 
               fe.[MODIFIED_ON] modon 
        FROM   [BODY] AS body 
               INNER JOIN [FIELD] AS field 
                 ON body.ID = field.SOURCE_ID 
               INNER JOIN [FIELD_EVENT] AS fe 
                 ON field.ID = fe.SOURCE_ID 
        UNION ALL 
        SELECT body.[source_id] id, 
               m.[MODIFIED_ON]  modon 
        FROM   [BODY] AS body 
               LEFT JOIN [FIELD] AS field 
                 ON body.ID = field.SOURCE_ID 
               INNER JOIN [FIELD_EVENT] AS fe 
                 ON field.ID = fe.SOURCE_ID 
               LEFT JOIN [METHOD] AS m 
                 ON m.ID = fe.RELATED_ID 
        UNION ALL 
        SELECT body.[source_id]  id, 
               lst.[MODIFIED_ON] modon 
        FROM   [BODY] AS body 
               INNER JOIN [FIELD] AS field 
                 ON body.ID = field.SOURCE_ID 
               INNER JOIN [PROPERTY] AS pt 
                 ON field.PROPERTYTYPE_ID = pt.ID 
               INNER JOIN [LIST] lst 
                 ON lst.ID = pt.DATA_SOURCE 
        WHERE  pt.DATA_TYPE = @list or pt.DATA_TYPE = @color_list or pt.DATA_TYPE = @filter_list or pt.DATA_TYPE = @mv_list ) AS frm 
       INNER JOIN [FORM] f 
         ON frm.id = f.ID 
GROUP  BY frm.id, 
          f.NAME 
ORDER  BY f.NAME ", pars)
                    );
        }

        /// <summary>
        /// Per list, takes the latest date across the list and its value and filter-value rows.
        /// </summary>
        private string GetListsMetadata_DB(ArrayList key)
        {
            return PackItemsMetadataResponse(
                InnDatabase.ExecuteSelectCommand(
                    //name, id, modified_on
                    @"select l.NAME, lst.id, MAX(lst.modon) from (
select [ID] id, [MODIFIED_ON] modon from [LIST] 
union all 
select [SOURCE_ID] id, [MODIFIED_ON] modon from [VALUE] 
union all 
select [SOURCE_ID] id, [MODIFIED_ON] modon from [FILTER_VALUE] 
) as lst 
inner join [LIST] as l on lst.id = l.ID 
group by lst.id, l.NAME 
order by l.NAME "
                        )
                    );
        }

        /// <summary>
        /// One row per identity with its own modification date. No grouping or ordering is applied.
        /// </summary>
        private string GetIdentitiesMetadata_DB(ArrayList key)
        {
            string innSql = "select [NAME], [ID], [MODIFIED_ON] from [IDENTITY]";
            return PackItemsMetadataResponse(InnDatabase.ExecuteSelectCommand(innSql));
        }

        /// <summary>
        /// Limited to current JavaScript methods, so server-side methods and older generations are
        /// not listed.
        /// </summary>
        private string GetClientMethodsMetadata_DB(ArrayList key)
        {
            string innSql = "select [NAME], [ID], [MODIFIED_ON] from [METHOD] where [IS_CURRENT] = 1 and [METHOD_TYPE] = 'JavaScript'";
            return PackItemsMetadataResponse(InnDatabase.ExecuteSelectCommand(innSql));
        }

        /// <summary>
        /// Wraps the latest SEARCHMODE modification time in a Result element inside the envelope
        /// built by XML.MakeBordersImplementation, and returns the document's outer XML.
        /// </summary>
        private string GetLastModifiedSearchModeDate_DB(ArrayList key)
        {
            InnovatorDataSet dataSet = InnDatabase.ExecuteSelectCommand("select Max([MODIFIED_ON]) from [SEARCHMODE]");
            XmlDocument cDom = XML.CreateNewXMLDocument();
            XmlElement rootElem = XML.MakeBordersImplementation(cDom);
            XmlElement resultElem = (XmlElement)rootElem.AppendChild(cDom.CreateElement("Result"));
            DateTime lastModifiedDate = default(DateTime);
            if (!dataSet.Eof)
            {
                // When no search modes exist, MAX returns NULL and the default DateTime is kept.
                // The Result text is then "0001-01-01T00:00:00.00".
                object dataElement = (!(dataSet[0].Equals(DBNull.Value)) && dataSet[0] != null) ? dataSet[0] : lastModifiedDate;
                lastModifiedDate = Conversions.ToDate(dataElement);
            }
            resultElem.InnerXml = lastModifiedDate.ToString("yyyy-MM-ddTHH:mm:ss.ff", CultureInfo.InvariantCulture);
            return cDom.OuterXml;
        }

        /// <summary>
        /// Backslashes are escaped before quotes. Otherwise the backslash added for a quote would
        /// be doubled. For example, a"b\c becomes a\"b\\c.
        /// </summary>
        private static string EscapeSpecialCharacters(string data)
        {
            data = data.Replace(@"\", @"\\");
            data = data.Replace("\"", "\\\"");
            return data;
        }

        /// <summary>
        /// Turns rows of (name, id, date) into a JavaScript array literal with unquoted keys. For
        /// example, one row yields [{name:"Part",id:"&lt;id&gt;",modified_on:"&lt;date&gt;"}]. Only
        /// the name is escaped; the id is inserted as read. An empty result set yields [].
        /// </summary>
        internal static string PackItemsMetadataResponse(IInnovatorDataSet data)
        {
            DateTime lDate = default(DateTime);
            string id = null;
            string eName = null;
            string timeStamp = null;
            StringBuilder sbJS = new StringBuilder();
            sbJS.Append("[");
            int colIndex, rowCount;
            colIndex = 0;
            rowCount = data.RowsNumber;
            // colIndex counts rows, running from 0 to RowsNumber - 1. The data set cursor advances
            // with MoveNext at the end of each pass.
            while (colIndex <= rowCount - 1)
            {
                eName = EscapeSpecialCharacters(data[0].ToString());
                id = data[1].ToString();
                // A null date reuses lDate, which still holds the previous row's date, or the
                // default DateTime for the first row.
                object elValObj = (!(data[2].Equals(DBNull.Value)) && data[2] != null) ? data[2] : lDate;
                lDate = Conversions.ToDate(elValObj);
                // The format keeps two fractional digits and uses the invariant culture, so the
                // text does not depend on the server's locale.
                timeStamp = lDate.ToString("yyyy-MM-ddTHH:mm:ss.ff", CultureInfo.InvariantCulture);
                if (colIndex != 0)
                {
                    sbJS.Append(",");
                }
                sbJS.Append("{name:\"" + eName + "\",id:\"" + id + "\",modified_on:\"" + timeStamp + "\"}");
                data.MoveNext();
                colIndex++;
            }
            sbJS.Append("]");
            return sbJS.ToString();
        }

        /// <summary>
        /// Any access type other than Id is stored as "name", so this method never rejects a
        /// criteria type. A null or empty id returns null.
        /// </summary>
        internal ListInfo GetListFromCache(string id, CriteriaType accessType)
        {
            if (string.IsNullOrEmpty(id))
            {
                return null;
            }
            var key = new ArrayList(3);
            key.Add("GetListFromCache");
            key.Add(id);
            if (accessType == CriteriaType.Id)
            {
                key.Add("id");
            }
            else
            {
                key.Add("name");
            }
            return (ListInfo)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetListFromCache_DB));
        }

        /// <summary>
        /// Decodes the marker at key[2]. Only "name", ignoring case, selects a lookup by name.
        /// </summary>
        private ICacheable GetListFromCache_DB(ArrayList key)
        {
            string keyValue = Conversions.ToString(key[2]);
            CriteriaType id;
            if ("name".Equals(keyValue, StringComparison.OrdinalIgnoreCase))
            {
                id = CriteriaType.Name;
            }
            else
            {
                id = CriteriaType.Id;
            }
            return ListInfo.Create(Conversions.ToString(key[1]), id, this.InnDatabase);
        }

        /// <summary>
        /// Filters the cached per-type event list with an ordinal, case-sensitive event-name match.
        /// It returns a new list, empty when nothing matches.
        /// </summary>
        internal IList<ServerEventInfo> GetEventFromCache(string itemTypeId, string serverEventName)
        {
            List<ServerEventInfo> matchingServerEvents = new List<ServerEventInfo>();
            ServerEventsList serverEventsList = this.GetServerEventsFromCache(itemTypeId);
            for (var i = 0; i <= serverEventsList.Count - 1; i++)
            {
                ServerEventInfo serverEvent = serverEventsList[i];
                if (string.Equals(serverEventName, serverEvent.ServerEventName, StringComparison.Ordinal))
                {
                    matchingServerEvents.Add(serverEvent);
                }
            }
            return matchingServerEvents;
        }

        /// <summary>
        /// The whole event list for one item type is cached under ["GetServerEventsFromCache",
        /// itemTypeId, language]. Every event-name query for that type is served from it.
        /// </summary>
        internal ServerEventsList GetServerEventsFromCache(string itemTypeId)
        {
            ArrayList key = new ArrayList(2);
            key.Add("GetServerEventsFromCache");
            key.Add(itemTypeId);
            return (ServerEventsList)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetEventFromCache_DB));
        }

        private ICacheable GetEventFromCache_DB(ArrayList key)
        {
            return ServerEventsList.Create(this.InnDatabase, Conversions.ToString(key[1]));
        }

        private string GetMethodIDByNameFromCache_DB(ArrayList key)
        {
            // name is not a primary key in the Method table, so only the current version is selected
            string innSql = "SELECT [ID] " + "FROM   " + this.InnDatabase.GetTableName("Method") + " WHERE  [NAME] = @name " + "       AND is_current = @is_current ";
            InnovatorDBCommandParameterCollection pars = new InnovatorDBCommandParameterCollection();
            pars.Add("@name", InnovatorDataType.string_, Conversions.ToString(key[1]));
            pars.Add("@is_current", InnovatorDataType.boolean_, "1");
            InnovatorDataSet result = this.InnDatabase.ExecuteSelectCommand(innSql.ToString(), pars);
            // Returning "" instead of null for a missing method makes CacheNotNullStringDriver
            // cache the miss. Unknown names are therefore not queried again until the entry is
            // removed.
            if (result.Eof)
            {
                return "";
            }
            else
            {
                return Conversions.ToString(result["id", ""]);
            }
        }

        /// <summary>
        /// An empty name returns null without caching. Otherwise the current method's id, or "", is
        /// cached under ["GetMethodIDByNameFromCache", name, language].
        /// </summary>
        internal string GetMethodIdByNameFromCache(string name)
        {
            if (string.IsNullOrEmpty(name))
            {
                return null;
            }
            ArrayList key = new ArrayList(2);
            key.Add("GetMethodIDByNameFromCache");
            key.Add(name);
            return this.CacheNotNullStringDriver(key, this.GetMethodIDByNameFromCache_DB);
        }

        /// <summary>
        /// Throws ItemNotFoundException when no method exists. Because the loader's null is cached,
        /// later calls for the same id throw again without querying.
        /// </summary>
        internal CacheMethodInfo GetMethodInfoFromCache(string methodId)
        {
            if (string.IsNullOrEmpty(methodId))
            {
                return null;
            }
            var key = new ArrayList(2);
            key.Add("GetMethodFromCache");
            key.Add(methodId);
            var result = (CacheMethodInfo)CacheDriverICacheable(key, new Cache.GetICacheableValue(GetMethodFromCache_DB));
            if (result == null)
            {
                throw ItemNotFoundException.Create(this.CCO.ErrorLookup, new FailedItemDetails("Method", CriteriaType.Id, methodId));
            }
            return result;
        }

        private ICacheable GetMethodFromCache_DB(ArrayList key)
        {
            return CacheMethodInfo.Create(Conversions.ToString(key[1]), this.CCO, this.InnDatabase);
        }

        /// <summary>
        /// Builds a CacheMethodInfo straight from an item's XML without using the cache or the
        /// database. It returns null unless id, name and method_type are all present.
        /// </summary>
        internal static CacheMethodInfo MethodInfoAsIfFromCache(XmlElement item)
        {
            string id = item.GetAttribute("id");
            string methodName = XML.GetNodeElement(item, "name");
            string createdOn = XML.GetNodeElement(item, "created_on");
            string modifiedOn = XML.GetNodeElement(item, "modified_on");
            string methodType = XML.GetNodeElement(item, "method_type");
            string method = XML.GetNodeElement(item, "method_code");
            string executionAllowedTo = XML.GetNodeElement(item, "execution_allowed_to");
            if (string.IsNullOrEmpty(id) || string.IsNullOrEmpty(methodName) || string.IsNullOrEmpty(methodType))
            {
                return null;
            }
            // Missing method code is treated as an empty body, so the hash and the stored code are
            // never null.
            if (method == null)
            {
                method = "";
            }
            // The timestamp prefers modified_on, then created_on, and falls back to the current
            // UTC time when neither is present.
            DateTime lmDateTime = DateTime.UtcNow;
            if (modifiedOn != null)
            {
                lmDateTime = DateTimeConverter.ParseFromLocal(null, modifiedOn);
            }
            else if (createdOn != null)
            {
                lmDateTime = DateTimeConverter.ParseFromLocal(null, createdOn);
            }
            string hash = method.Md5String16();
            string lmDateTimeStr = DateTimeConverter.ToLocalString(null, lmDateTime);
            return new CacheMethodInfo(id, methodName, lmDateTimeStr, methodType, method, hash, executionAllowedTo);
        }

        private RelTypesList GetRelTypesListFromDb(string wherecondition, InnovatorDBCommandParameterCollection pars)
        {
            return RelTypesList.Create(wherecondition, pars, this.InnDatabase);
        }

        /// <summary>
        /// Caches the cleaned revision label under ["GetRevisionValue", id, language]. A null
        /// result is cached as well, because CacheDriverString stores nulls.
        /// </summary>
        internal string GetRevisionValue(string revisionId)
        {
            if (string.IsNullOrEmpty(revisionId))
            {
                return null;
            }
            var key = new ArrayList(2);
            key.Add("GetRevisionValue");
            key.Add(revisionId);
            return this.CacheDriverString(key, this.GetRevisionValue_DB);
        }

        /// <summary>
        /// Built lazily on first use and kept per instance. It matches runs of two or more spaces.
        /// </summary>
        private Regex _varRedundantSpacesRegEx;

        private Regex RedundantSpacesRegEx
        {
            get
            {
                if (_varRedundantSpacesRegEx == null)
                    _varRedundantSpacesRegEx = new Regex(" {2,}", RegexOptions.Compiled);
                return _varRedundantSpacesRegEx;
            }
        }


        /// <summary>
        /// Selects the revision only when it is neither null nor empty. The value is then trimmed
        /// and inner space runs collapsed, so "  A   B " becomes "A B".
        /// </summary>
        private string GetRevisionValue_DB(ArrayList key)
        {
            string id = Conversions.ToString(key[1]);
            string sql = " SELECT revision " + " FROM " + this.InnDatabase.GetTableName("Revision") + " WHERE id=@id"
                + " AND NULLIF(revision,'') IS NOT NULL";
            InnovatorDBCommandParameterCollection pars = new InnovatorDBCommandParameterCollection();
            pars.Add("@id", InnovatorDataType.item_, id);
            InnovatorDataSet existRes = this.InnDatabase.ExecuteSelectCommand(sql, pars);
            string result = null;
            if (!existRes.Eof)
            {
                result = Conversions.ToString(existRes["revision", ""]);
            }

            if (result != null)
            {
                result = RedundantSpacesRegEx.Replace(result.Trim(), " ");
            }
            return result;
        }

        /// <summary>
        /// includeForAlls is part of the key, so the lists with and without source-less
        /// relationship types are cached separately. An empty source id returns null.
        /// </summary>
        internal RelTypesList GetRelTypesListFromCache(string sourceId, bool includeForAlls)
        {
            if (string.IsNullOrEmpty(sourceId))
            {
                return null;
            }
            var key = new ArrayList(3);
            key.Add("GetRelListFromCache");
            key.Add(sourceId);
            key.Add(includeForAlls);
            return (RelTypesList)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetRelTypesListFromCache_DB));
        }

        private ICacheable GetRelTypesListFromCache_DB(ArrayList key)
        {
            string id = Conversions.ToString(key[1]);
            bool all = Conversions.ToBoolean(key[2]);
            var pars = new InnovatorDBCommandParameterCollection();
            pars.Add("@id", InnovatorDataType.item_, id);
            string condition = "(rt.source_id=@id)";
            if (all)
            {
                condition = "(" + condition + " or (rt.source_id is null))";
            }
            return this.GetRelTypesListFromDb(condition, pars);
        }

        /// <summary>
        /// Lists the relationship types whose related item type is relatedId, cached under
        /// ["GetUsedasRelFromCache", relatedId, language].
        /// </summary>
        internal RelTypesList GetUsedasRelTypesListFromCache(string relatedId)
        {
            if (string.IsNullOrEmpty(relatedId))
            {
                return null;
            }
            var key = new ArrayList(2);
            key.Add("GetUsedasRelFromCache");
            key.Add(relatedId);
            return (RelTypesList)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetUsedasRelFromCache_DB));
        }

        private ICacheable GetUsedasRelFromCache_DB(ArrayList key)
        {
            string id = Conversions.ToString(key[1]);
            var pars = new InnovatorDBCommandParameterCollection();
            pars.Add("@id", InnovatorDataType.item_, id);
            return this.GetRelTypesListFromDb("rt.related_id=@id", pars);
        }

        internal RelationshipTypeInfo GetRelTypeInfoFromCache(CriteriaForRelationshipType criteriaType, string criteriaValue)
        {
            return this.GetRelTypeInfoFromCache(criteriaType, criteriaValue, true);
        }

        /// <summary>
        /// Encodes the criteria as "id", "relationship_id" or "name" in the third key element, and
        /// the loader maps that back to a column. With throwException false, a missing relationship
        /// type returns null, and that null is cached.
        /// </summary>
        internal RelationshipTypeInfo GetRelTypeInfoFromCache(CriteriaForRelationshipType criteriaType, string criteriaValue, bool throwException)
        {
            string criteria = null;
            if (criteriaType == CriteriaForRelationshipType.Id)
            {
                criteria = "id";
            }
            else if (criteriaType == CriteriaForRelationshipType.ItemTypeId)
            {
                criteria = "relationship_id";
            }
            else if (criteriaType == CriteriaForRelationshipType.Name)
            {
                criteria = "name";
            }
            else
            {
                throw new ArgumentOutOfRangeException("criteriaType");
            }
            var key = new ArrayList(3);
            key.Add("GetRelTypeFromCache");
            key.Add(criteriaValue);
            key.Add(criteria);
            var result = (RelationshipTypeInfo)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetRelTypeFromCache_DB));
            if (throwException && result == null)
            {
                throw RelationshipTypeNotFoundException.Create(this.CCO.ErrorLookup, criteria, criteriaValue);
            }
            return result;
        }

        /// <summary>
        /// Chooses the column from the access-type marker. Ids bind as item parameters and names as
        /// string parameters. Any marker other than "id" or "relationship_id" is treated as a name.
        /// </summary>
        private ICacheable GetRelTypeFromCache_DB(ArrayList key)
        {
            string criteriaValue = Conversions.ToString(key[1]);
            string accessType = Conversions.ToString(key[2]);
            string condition = null;
            var pars = new InnovatorDBCommandParameterCollection();
            if ("id".Equals(accessType, StringComparison.OrdinalIgnoreCase))
            {
                condition = "rt.id";
                pars.Add("@id", InnovatorDataType.item_);
            }
            else if ("relationship_id".Equals(accessType, StringComparison.OrdinalIgnoreCase))
            {
                condition = "rt.relationship_id";
                pars.Add("@id", InnovatorDataType.item_);
            }
            else
            {
                condition = "rt.name";
                pars.Add("@id", InnovatorDataType.string_);
            }

            // The parameter's value is set after the type-specific Add. The collection has exactly
            // one parameter at index 0 here.
            pars[0].Value = criteriaValue;
            condition = condition + " = @id"; 
            RelTypesList results = RelTypesList.Create(condition, pars, this.InnDatabase);
            // Only the first matching row is returned. When nothing matches, null is returned and
            // then cached by the driver.
            if (results.Count > 0)
            {
                return results[0];
            }
            return null;
        }

        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.")]
        public void ClearRelTypes(ref string id)
        {
            this.ClearRelTypesInternal(id);
        }

        /// <summary>
        /// Delegates to ItemCache.RemoveAllItems with the id. The removal is not recorded in
        /// _idsModified.
        /// </summary>
        internal void ClearRelTypesInternal(string id)
        {
            this.GetDatabaseCache().RemoveAllItems(id);
        }

        /// <summary>
        /// Clears the whole per-database cache through ClearAllServerCaches, then writes an "Ok"
        /// response message.
        /// </summary>
        internal void ClearCache(XmlDocument outDom)
        {
            this.ClearAllServerCaches();
            this.MakeResponseMessage(outDom, "Ok");
        }

        /// <summary>
        /// Writes the current contents of the per-database cache into the envelope that
        /// MakeBordersInternal creates in outDom.
        /// </summary>
        public void DatabaseCacheXml(XmlDocument outDom)
        {
            var root = CCProxy.MakeBordersInternal(outDom);
            this.GetDatabaseCache().PrintCacheToXml(root);
        }

        /// <summary>
        /// Only checks that both documents are non-null. Nothing is read from inDom or written to
        /// outDom.
        /// </summary>
        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public void CacheDiag(XmlDocument inDom, XmlDocument outDom)
        {
            if (inDom == null)
            {
                throw new ArgumentNullException("inDom");
            }

            if (outDom == null)
            {
                throw new ArgumentNullException("outDom");
            }
        }

        /// <summary>
        /// Only the exact, case-sensitive name "ApplicationXML" returns a document, the server
        /// configuration XML. Any other name yields null.
        /// </summary>
        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public XmlDocument GetCacheInfo(string varName)
        {
            if (Operators.CompareString(varName, "ApplicationXML", false) == 0)
            {
                InnovatorServerConfig newApp = InnovatorServerConfig.GetServerConfig();
                return newApp.GetXmlConfig();
            }
            return null;
        }

        #region deprecated methods (methods with outdated signature that should be deleted in the future)

        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        [Obsolete("Obsolete starting from 9.3 SP5. Use ItemTypeIsCached instead")]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "ctName")]
        public bool itemtype_is_cached(string ctName)
        {
            return false;
        }

        [Obsolete("Obsolete starting from 9.3 SP5. Use ItemTypeCacheLevels instead")]
        public int itemtype_cache_levels(string ctName)
        {
            return this.ItemTypeCacheLevels(ctName);
        }

        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        [Obsolete("Obsolete starting from 9.3 SP5. Use ItemTypeIsCachedM instead.")]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "maxLevel")]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "ctName")]
        public bool itemtype_is_cached_m(string ctName, int maxLevel)
        {
            return false;
        }

        [Obsolete("Obsolete starting from 9.3 SP5. Use GetItemCached instead.")]
        public XmlElement getitem_cached(string ctName, string itemId)
        {
            return this.GetItemCached(ctName, itemId);
        }

        [Obsolete("Obsolete starting from 9.3 SP5. Use StoreItemCached instead")]
        public void storeitem_cached(System.Xml.XmlElement result)
        {
            this.StoreItemCached(result);
        }

        [Obsolete("Obsolete starting from 9.3 SP5. Use AddCacheMessage instead.")]
        public void add_cache_messages(ref XmlDocument responseDom)
        {
            this.AddCacheMessage(responseDom);
        }

        [Obsolete("Obsolete starting from 9.3. Do not use in server core.")]
        public XmlElement GetPropertyByIdFromCache(string sourceId, string propId)
        {
            PropertyInfo prop = this.GetPropertyInfoByIdFromCache(sourceId, propId);
            if (prop != null)
            {
                return prop.ToXml(XML.CreateNewXMLDocument());
            }
            return null;
        }

        [Obsolete("Obsolete starting from 9.3. Do not use in server core.")]
        public XmlElement GetPropertyFromCache(string sourceId, string propName)
        {
            PropertyInfo prop = this.GetPropertyInfoFromCache(sourceId, propName);
            return prop.ToXml(XML.CreateNewXMLDocument());
        }

        /// <summary>
        /// The key's first element, "GetPropertiesFromCache", differs from the one used by
        /// GetPropertiesListFromCache. This path therefore keeps its own cached copy of the same
        /// property list.
        /// </summary>
        [Obsolete("Obsolete starting from 9.3. Do not use in server core.")]
        public ArrayList GetPropertiesFromCache(string sourceId)
        {
            ArrayList key = new ArrayList(
                new object[] { "GetPropertiesFromCache", sourceId }
                );
            return ((PropertiesList)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetPropertiesFromCache_DB))).ToArrayList();
        }

        /// <summary>
        /// accessType must be exactly "name" or "id", compared case-sensitively. Anything else
        /// throws before the lookup.
        /// </summary>
        [Obsolete("Obsolete starting from 9.3. Do not use in server core.")]
        public XmlElement GetItemTypeFromCache(ref string typeId, ref string accessType)
        {
            CriteriaType criteriaType = CriteriaType.Id;
            if (Operators.CompareString(accessType, "name", false) == 0)
            {
                criteriaType = CriteriaType.Name;
            }
            else if (Operators.CompareString(accessType, "id", false) == 0)
            {
                criteriaType = CriteriaType.Id;
            }
            else
            {
                throw new ArgumentOutOfRangeException("accessType");
            }
            XmlDocument cDom = XML.CreateNewXMLDocument();
            return this.GetItemTypeFromCache_Implementation(criteriaType, typeId,true, null).GetInstanceContentAsXmlElement(this.CCO, cDom);
        }

        [Obsolete("Obsolete starting from 9.3. Do not use in server core.")]
        public ArrayList GetLanguagesFromCache()
        {
            ArrayList key = new ArrayList(1);
            key.Add("GetLanguagesFromCache");
            key.Add("E1D3E4EDDF954A9880136036745D2676");
            return ((LanguagesList)this.CacheDriverICacheable(key, this.GetLanguagesFromCache_DB_New)).ToArrayList();
        }

        [Obsolete("Obsolete starting from 9.3. Do not use in server core.")]
        public XmlElement GetLCSFromCache(string id)
        {
            if (string.IsNullOrEmpty(id))
            {
                return null;
            }
            ArrayList key = new ArrayList(2);
            key.Add("GetLCSFromCache");
            key.Add(id);
            return ((LCSInfo)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetLCSFromCache_DB))).ToXml(this.CreateMyItem());
        }

        [Obsolete("Obsolete starting from 9.3. Do not use in server core.")]
        public XmlElement GetVarFromCache(string name)
        {
            VarInfo varFromCache = this.GetVarInfoFromCache(name);
            if (varFromCache == null)
            {
                return null;
            }
            var doc = CreateXMLDocument();
            return varFromCache.ToXml(doc);
        }

        /// <summary>
        /// Passes accessType into the key unchanged. The loader treats any value except "name",
        /// ignoring case, as a lookup by id.
        /// </summary>
        [Obsolete("Obsolete starting from 9.3. Do not use in server core.")]
        public XmlElement GetListFromCache(string id, string accessType)
        {
            if (string.IsNullOrEmpty(id))
            {
                return null;
            }
            var key = new ArrayList(3);
            key.Add("GetListFromCache");
            key.Add(id);
            key.Add(accessType);
            var doc = CreateXMLDocument();
            return ((ListInfo)this.CacheDriverICacheable(key,(Cache.GetICacheableValue) this.GetListFromCache_DB)).ToXml(doc);
        }

        /// <summary>
        /// Uses the three-element key ["GetEventFromCache", id, name], which ClearServerEventsCache
        /// removes. The loader reads only key[1], so the list holds all events of the type
        /// regardless of name.
        /// </summary>
        [Obsolete("Obsolete starting from 9.3. Do not use in server core.")]
        public ArrayList GetEventFromCache_New(ref string id, ref string name)
        {
            ArrayList key = new ArrayList(3);
            key.Add("GetEventFromCache");
            key.Add(id);
            key.Add(name);
            return ((ServerEventsList)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetEventFromCache_DB))).ToArrayList();
        }

        /// <summary>
        /// Unlike GetMethodInfoFromCache, a missing method yields null here instead of an
        /// exception.
        /// </summary>
        [Obsolete("Obsolete starting from 9.3. Do not use in server core.")]
        public XmlElement GetMethodFromCache(ref string methodId)
        {
            if (string.IsNullOrEmpty(methodId))
            {
                return null;
            }
            var key = new ArrayList(2);
            key.Add("GetMethodFromCache");
            key.Add(methodId);
            var doc = CreateXMLDocument();
            var result = (CacheMethodInfo) CacheDriverICacheable(key, new Cache.GetICacheableValue(GetMethodFromCache_DB));
            if (result == null)
            {
                return null;
            }
            return result.ToXml(doc);
        }

        [Obsolete("Obsolete starting from 9.3. Do not use in server core.")]
        public IList GetRelListFromCache(ref string sourceId, bool includeForAlls)
        {
            if (string.IsNullOrEmpty(sourceId))
            {
                return null;
            }
            ArrayList key = new ArrayList(3);
            key.Add("GetRelListFromCache");
            key.Add(sourceId);
            key.Add(includeForAlls);
            return ((RelTypesList)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetRelTypesListFromCache_DB))).ToArrayListOfXmlElements();
        }

        [Obsolete("Obsolete starting from 9.3. Do not use in server core.")]
        public IList GetUsedasRelFromCache(ref string relatedId)
        {
            if (string.IsNullOrEmpty(relatedId))
            {
                return null;
            }
            var key = new ArrayList(2);
            key.Add("GetUsedasRelFromCache");
            key.Add(relatedId);
            RelTypesList result = (RelTypesList)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetUsedasRelFromCache_DB));
            if (result != null)
            {
                return result.ToArrayListOfXmlElements();
            }
            return null;
        }

        [Obsolete("Obsolete starting from 9.3. Do not use in server core.")]
        public XmlElement GetRelTypeFromCache(ref string relationshipId, ref string accessType)
        {
            var key = new ArrayList(3);
            key.Add("GetRelTypeFromCache");
            key.Add(relationshipId);
            key.Add(accessType);
            RelationshipTypeInfo value = (RelationshipTypeInfo)this.CacheDriverICacheable(key, new Cache.GetICacheableValue(this.GetRelTypeFromCache_DB));
            if (value != null)
            {
                XmlDocument cDom = CreateXMLDocument();
                return value.ToXml(cDom);
            }
            return null;
        }

        #endregion

        #region IStorage implementation

        /// <summary>
        /// Returns the value stored for key. On a miss, GetObjectInfo stores and returns an
        /// ObjectInfo whose Value is null.
        /// </summary>
        object IStorage.GetObject(string key)
        {
            return this.GetObjectInfo(key, null).Value;
        }

        /// <summary>
        /// The existing entry is removed first because GetObjectInfo only stores defaultValue on a
        /// miss. Without the removal, the old value would be kept.
        /// </summary>
        void IStorage.SetObject(string key, object value)
        {
            this.RemoveObjectImpl(key);
            this.GetObjectInfo(key, value);
        }
        /// <summary>
        /// Passes the storage key as an id with tracking. It is therefore also added to the
        /// ids_modified list reported by AddCacheMessage.
        /// </summary>
        private void RemoveObjectImpl(string key)
        {
            ClearCachedItem(null, new[] { key });
        }

        void IStorage.RemoveObject(string key)
        {
            this.RemoveObjectImpl(key);
        }

        /// <summary>
        /// The same database name that GetDatabaseCache uses as the HttpRuntime.Cache key.
        /// </summary>
        string IStorage.StorageId
        {
            get { return this.CallContext.DB.DatabaseName; }
        }

        BaseCallContext IStorage.GetCallContext()
        {
            return this.CallContext;
        }

        #endregion

        /// <summary>
        /// Names parsed from the type argument of GetItemsMetadataFromCache. Unknown, or any
        /// unparsed name, selects the ItemType dates summary.
        /// </summary>
        private enum CacheDatesType
        {
            Unknown,
            Form,
            List,
            RelationshipType,
            Identity,
            Method,
        }

        /// <summary>
        /// Loader signatures for the driver methods. Each takes the cache key, already extended
        /// with the language code, except the string-argument forms, which receive a single value.
        /// </summary>
        private delegate bool GetBooleanValue(ArrayList key);
        private delegate ICacheable GetICacheableValue(ArrayList key);
        private delegate ICacheable[] GetICacheableValues(ArrayList[] keys);
        private delegate int GetIntegerValue(ArrayList key);
        private delegate string GetStringValue(ArrayList key);
        internal delegate string GetStringValueForStringArgument(string str);
        internal delegate XmlElement GetXmlElementValueForStringArgument(string str);


        /// <summary>
        /// Keys stored by this instance, in insertion order, for RollBackAllServerCaches to remove.
        /// </summary>
        private readonly List<ArrayList> _keysAdded = new List<ArrayList>();

        /// <summary>
        /// Ids cleared with tracking by this instance. AddCacheMessage joins them into the
        /// ids_modified message.
        /// </summary>
        private readonly HashSet<string> _idsModified = new HashSet<string>();
    }
}
