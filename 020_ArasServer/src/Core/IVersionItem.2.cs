/*
 * Versioning hook that updates given properties on items of one type, using generation and target
 * ids.
 */
namespace Aras.Server.Core
{
    internal interface IVersionItem
    {
        // Versioning

        void FloatItems(ItemTypeInfo versionedItemType, ItemTypeInfo itemTypeToFloat, string[] propertiesToUpdate, string[] allGenerationsIds, string[] idsToUpdate);
    }
}
