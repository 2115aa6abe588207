/*
 * Records the new id and item type that an item was copied as. Two records are equal when both the
 * new id and the item type name match.
 */
using System;

namespace Aras.Server.Core
{
	public class CopiedItemInfo : IEquatable<CopiedItemInfo>
	{
		private string _pNewId;
		private ItemTypeInfo _itemType;

		internal CopiedItemInfo(string newId, ItemTypeInfo itemType)
		{
			_pNewId= newId;
			_itemType = itemType;
		}

		public bool Equals(CopiedItemInfo other)
		{
			// Both strings are compared ordinally and case-sensitively.
			if (other == null)
				return false;
			if (this.NewId.Equals(other.NewId))
				return this.ItemTypeName.Equals(other.ItemTypeName);
			return false;
		}

		public string NewId
		{
			get
			{
				return _pNewId;
			}
		}

		internal ItemTypeInfo ItemType
		{
			get
			{
				return _itemType;
			}
		}

		public string ItemTypeName
		{
			get
			{
				return _itemType.Name;
			}
		}
	}
}
