/*
 * Gives handlers run after an update the item's id publicly, plus the item type id and new item
 * ids visible only inside the assembly, all set once at construction.
 */
namespace Aras.Server.Core
{
    [System.Diagnostics.CodeAnalysis.SuppressMessage(
            "Microsoft.Naming",
            "CA1711:IdentifiersShouldNotHaveIncorrectSuffix")]
    public class OnAfterUpdateEventArgs
    {
        internal OnAfterUpdateEventArgs(string typeId, string id, string[] newItemids)
        {
            this.TypeId = typeId;
            this.Id = id;
            this.NewItemsIds = newItemids;
        }

        internal string TypeId { get; private set; }

        public string Id { get; private set; }

        internal string[] NewItemsIds { get; private set; }
    }
}
