using System.Data.SqlClient;
using Aras.IOME;
using Aras.Server.Security;

namespace Aras.Server.Core
{
	/// <summary>
	/// Holds no state. Reset does nothing.
	/// </summary>
	internal class MetaDataUpdateInfo
	{
		private MetaDataUpdateInfo() {}

		/// <summary>
		/// Resets metadata update info
		/// </summary>
		internal static void Reset()
		{
		}
	}
}
