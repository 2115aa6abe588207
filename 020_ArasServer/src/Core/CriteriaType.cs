namespace Aras.Server.Core
{
    /// <summary>
    /// Whether a criteria value is an id or a name. The callers name the two criteria in several
    /// ways; each of those names stands for one of them.
    /// </summary>
    internal enum CriteriaType
    {
        Id,
        Name,

        ID = Id,
        ById = Id,
        ByID = Id,
        _ById = Id,
        IDStr = Id,
        trueId = Id,
        ItemId = Id,
        ItemTypeId = Id,
        FileId = Id,
        ListId = Id,
        None = Id,

        ByName = Name,
        NameStr = Name,
        StringName = Name,
        OfName = Name,
        TypeName = Name,
        ItemType = Name,
        ItemTypeName = Name,
        InnovatorType = Name,
        IdOrName = Name,
        ListName = Name,
        ActivationKey = Name
    }
}
