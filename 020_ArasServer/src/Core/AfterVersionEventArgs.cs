/*
 * Holds, for handlers run after versioning, the item type id, the new item's id and the ids of
 * every new version, all fixed at construction.
 */
namespace Aras.Server.Core
{
    public class AfterVersionEventArgs
    {
        internal AfterVersionEventArgs(string typeId, string newItemId, string[] idsOfNewVersions)
        {
            this.TypeId = typeId;
            this.NewItemId = newItemId;
            this.NewItemsIds = idsOfNewVersions;
        }

        internal string TypeId { get; private set; }

        public string NewItemId { get; private set; }

        internal string[] NewItemsIds { get; private set; }
    }
}
