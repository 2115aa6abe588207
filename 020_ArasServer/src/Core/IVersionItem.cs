/*
 * Single operation that floats items of one type relative to a versioned item type.
 */
namespace Aras.Server.Core
{
    internal interface IVersionItem
    {
        void FloatItems(ItemTypeInfo versionedItemType, ItemTypeInfo itemTypeToFloat, string[] propertiesToUpdate, string[] allGenerationsIds, string[] idsToUpdate);
    }
}
