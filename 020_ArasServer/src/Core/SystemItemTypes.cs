/*
 * Exposes one shared instance holding a fixed set of system item types, each carrying only its
 * name.
 */
namespace Aras.Server.Core
{
    /// <summary>
    /// The system item types the server code names (CallContext.ItemTypes).
    /// </summary>
    internal sealed class SystemItemTypes
    {
        /// <summary>
        /// The only instance, since the constructor is private; every caller reads the same four
        /// objects.
        /// </summary>
        internal static readonly SystemItemTypes Instance = new SystemItemTypes();

        internal readonly SystemItemType ItemType = new SystemItemType("ItemType");
        internal readonly SystemItemType User = new SystemItemType("User");
        internal readonly SystemItemType File = new SystemItemType("File");
        internal readonly SystemItemType Form = new SystemItemType("Form");

        private SystemItemTypes()
        {
        }

        internal sealed class SystemItemType
        {
            internal SystemItemType(string name)
            {
                this.Name = name;
            }

            /// <summary>
            /// Set only by the constructor, so a SystemItemType's name never changes.
            /// </summary>
            internal string Name { get; private set; }
        }
    }
}
