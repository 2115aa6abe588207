/*
 * Dictionary of copy records that also holds the root's original id and copy.
 */
using System.Collections.Generic;

namespace Aras.Server.Core
{
	internal class CopiedItemsList: Dictionary<string, CopiedItemInfo>
	{
		internal CopiedItemInfo RootItemCopiedAs;
		internal string RootItemOriginalId;
	}
}
