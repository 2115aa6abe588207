/*
 * Describes an item type whose HasTable reports false, meaning it has no database table.
 * Everything else is inherited from the base item type info.
 */
#region Using directives

using System;

#endregion Using directives

namespace Aras.Server.Core
{
    [Serializable]
    public class ItemTypeSecureMessageInfo : ItemTypeInfo
    {
		internal ItemTypeSecureMessageInfo(
            IInnovatorDataSet itemTypeDs,
            IInnovatorDataSet lifecycleAndCanAddDs,
            IInnovatorDataSet morphaeDs)
			: base(itemTypeDs, lifecycleAndCanAddDs, morphaeDs)
		{
        }

		internal override bool HasTable
		{
			get
			{
				return false;
			}
		}
    }
}	// namespace
