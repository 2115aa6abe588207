/*
 * Options for copying an item: flags for copying related items and config ids, locking flags, a
 * predefined source id, and the root item's original and copy.
 */
using System.Xml;

namespace Aras.Server.Core
{
	internal class CopyItemOptions
	{
		internal bool CopyRelatedItem = true;
		internal bool CopyConfigId = false;
		internal bool LockItem = false;
		internal bool LockRelatedItem = false;
		internal string PredefinedSourceId;

		internal XmlElement RootItemOriginal;
		internal CopiedItemInfo RootItemCopiedAs;
		internal string RootItemOriginalId;
	}
}
