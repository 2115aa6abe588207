namespace Aras.Client.Controls
{
	/// <summary>
	/// Which properties ItemTypeInfo.GetItemTypeProperties returns: all, only the system ones
	/// (id, created_on, state, ...) or only the others.
	/// </summary>
	internal enum PropTypeFilter
	{
		All,
		System,
		NonSystem
	}
}
