/*
 * Decides the SQL value that permission_id gets when an item is copied. Ordinary items get either
 * a command parameter or SQL null. Relationships that use the source's access take the
 * permission_id of the already-copied source item through a subquery. The method writes the new
 * value through the ref argument and returns true on every path that does not throw.
 */
using Aras.Server.Core.ObjectModel;
using Aras.VisualBasic.CompilerServices;
using System;
using System.Globalization;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class PermissionIdSystemPropertyInfo : ItemPropertyInfo
    {
        internal PermissionIdSystemPropertyInfo(IInnovatorDataSet rs) : base(rs) { }

        protected internal override bool OnCopy(
          OnPropertyCopyEventData copyEventData, ref string propertyNewValue
        )
        {
            var itemType = copyEventData.ItemType;
            if (!itemType.IsRelationshipAndUseSrcAccess)
            {
                // With no new permission id the literal SQL text "null" is used. Otherwise the
                // command parameter's name is used.
                if (String.IsNullOrEmpty(copyEventData.NewPermissionId))
                {
                    propertyNewValue = "null";
                }
                else
                {
                    propertyNewValue = copyEventData.CommandParameter.Name;
                }
            }
            else
            {
                // The relationship's source_id locates the copy of its source among the items
                // copied so far.
                String sourceId = Conversions.ToString(copyEventData.RecordSet["source_id", null]);
                CopiedItemInfo copiedItemInfo = null;
                CopiedItemsList copiedItems = copyEventData.CopiedItems;
                if (!copiedItems.TryGetValue(sourceId, out copiedItemInfo))
                {
                    // A binary string comparison. The root item is looked up separately because
                    // CopiedItems does not return it for this id.
                    if (Operators.CompareString(copiedItems.RootItemOriginalId, sourceId, false) == 0)
                    {
                        copiedItemInfo = copiedItems.RootItemCopiedAs;
                    }
                    else
                    {
                        // A source that is neither copied nor the root item stops the copy with
                        // this exception.
                        throw new NotImplementedException("Property_permission_id_Info.OnCopy");
                    }
                }
                // Builds a subquery on the copied source's table. For example, with parameter @p
                // it produces "(SELECT permission_id FROM <table> WHERE id=@p)", and @p is then
                // bound to the source's new id.
                propertyNewValue =
                  String.Format(
                    CultureInfo.InvariantCulture,
                    "(SELECT permission_id FROM {0} WHERE id={1})",
                    copyEventData.DbConnection.GetTableName(copiedItemInfo.ItemType.Instance_data),
                    copyEventData.CommandParameter.Name
                  );
                copyEventData.CommandParameter.Value = copiedItemInfo.NewId;
            }
            return true;
        }
    }
}
