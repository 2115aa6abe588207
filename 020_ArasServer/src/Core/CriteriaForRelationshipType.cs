namespace Aras.Server.Core
{
    /// <summary>
    /// How a relationship type is looked up: by its own id, by the id of its relationship item type
    /// (relationship_id), or by its name. The callers name the three lookups in several ways.
    /// </summary>
    internal enum CriteriaForRelationshipType
    {
        Id,
        ItemTypeId,
        Name,

        ById = Id,

        ByItemTypeId = ItemTypeId,
        RelationshipTypeId = ItemTypeId,
        RelatedItemType = ItemTypeId,
        ByRelatedName = ItemTypeId,

        ByName = Name,
        ByParentName = Name,
        RelationshipType = Name
    }
}
