/*
 * Groups the values handed to a property's OnCopy override; callers set the internal fields
 * directly, since the constructor leaves them all null.
 */
namespace Aras.Server.Core
{
	internal class OnPropertyCopyEventData
	{
		internal IInnovatorDatabase DbConnection;
		internal CopiedItemsList CopiedItems;
		internal ItemTypeInfo ItemType;
		internal string NewPermissionId;
		internal InnovatorDBCommandParameter CommandParameter;
		internal IInnovatorDataSet RecordSet;

		internal OnPropertyCopyEventData()
		{
		}
	}
}
