/*
 * Byte-sized scope for floating: ItemsInCurrentConfiguration is 0 and AllItems is 1.
 */
namespace Aras.Server.Core
{
    internal enum ItemsAffectedByFloating : byte
    {
        ItemsInCurrentConfiguration,
        AllItems
    }
}
