namespace Aras.Client.Controls.error_list
{
	/// <summary>
	/// The code of a validation error, as its number in the result's code attribute: the
	/// configured type or property no longer exists, its data type, data source, or the
	/// relationship's source or related type differs from the configuration.
	/// </summary>
	internal enum ErrorCode
	{
		NotExists,
		DifferentType,
		DifferentDataSource,
		HasDifferentSource,
		HasDifferentRelated
	}
}
