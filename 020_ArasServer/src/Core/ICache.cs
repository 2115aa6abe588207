/*
 * Declares the metadata lookups of the server cache, each keyed by an id, a name or a criteria
 * pair. It also declares calls that clear cached entries, either for one item type's ids or for
 * one source's properties.
 */
using System.Collections.Generic;
using System.Xml;
using Aras.Server.Core.MetaDataInfo;

namespace Aras.Server.Core
{
    /// <summary>
    /// The metadata cache: item types, properties, relationship types, lists, identities,
    /// lifecycles, methods and events, each read from the database once and kept until cleared.
    /// </summary>
    internal interface ICache
    {
        /// <summary>
        /// CriteriaType has many alias names but only two values, so CriteriaType.ItemTypeName and
        /// CriteriaType.ItemType are both Name, and CriteriaType.FileId and CriteriaType.None are
        /// both Id.
        /// </summary>
        ItemTypeInfo GetItemTypeFromCache(CriteriaType criteriaType, string criteria);

        ItemTypeInfo GetItemTypeFromCache(XmlElement item);

        /// <summary>
        /// Takes the same criteria pair as the first GetItemTypeFromCache overload.
        /// </summary>
        ItemTypeInfo TryGetItemTypeFromCache(CriteriaType criteriaType, string criteria);

        PropertyInfo GetPropertyInfoFromCache(string sourceId, string propName);

        PropertyInfo GetPropertyInfoFromCache(string itemTypeId, string propertyName, string languageCode);

        PropertyInfo GetPropertyInfoByIdFromCache(string sourceId, string propId);

        PropertiesList GetPropertiesListFromCache(string sourceId);

        IdentityInfo GetIdentityInfoFromCache(CriteriaType criteriaType, string criteriaValue);

        XmlElement CacheDriverStringToXmlElement(string name, Cache.GetXmlElementValueForStringArgument fcn, string arg1);

        HistoryTemplateInfo GetHistoryTemplateInfoFromCache(string id);

        HistoryActionInfo GetHistoryActionInfoFromCache(string id);

        LCSInfo GetLCSFromCache(string id);

        LCMapInfo GetLcMapFromCache(string id);

        SystemEventHandlersList GetSystemEventHandlersFromCache(SystemEvent systemEvent);

        TeamIdentitiesList GetTeamIdentitiesFromCache(string sourceId);

        CacheMethodInfo GetMethodInfoFromCache(string methodId);

        /// <summary>
        /// Takes an array of ids of one item type, while ClearCachedItemInternal takes a single id.
        /// </summary>
        void ClearCachedItem(string itemTypeName, string[] idlist);

        void ClearCachedItemInternal(string itemTypeName, string itemId);

        void ClearPropertiesInCache(string sourceId);

        PermissionsList GetAllowedPermissionsListFromCache(string itemTypeId);

        LanguagesList GetLanguagesListFromCache();

        VarInfo GetVarInfoFromCache(string name, string id);

        /// <summary>
        /// accessType is a CriteriaType, so ListId and ListName pass the same values as Id and
        /// Name.
        /// </summary>
        ListInfo GetListFromCache(string id, CriteriaType accessType);

        IList<ServerEventInfo> GetEventFromCache(string itemTypeId, string serverEventName);

        RelTypesList GetRelTypesListFromCache(string sourceId, bool includeForAlls);

        RelTypesList GetUsedasRelTypesListFromCache(string relatedId);

        /// <summary>
        /// The aliases of CriteriaForRelationshipType map to three values. ByRelatedName and
        /// RelatedItemType equal ItemTypeId, so they look up by relationship item type id, not by
        /// name. ByParentName equals Name.
        /// </summary>
        RelationshipTypeInfo GetRelTypeInfoFromCache(CriteriaForRelationshipType criteriaType, string criteriaValue);
    }
}
