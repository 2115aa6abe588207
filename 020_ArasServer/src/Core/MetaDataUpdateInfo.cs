using System.Data.SqlClient;
using Aras.IOME;
using Aras.Server.Core.Cache;
using Aras.Server.Core.Cache.Dependencies;
using Aras.Server.Security;
using Aras.Server.MetaUpdates;
using Aras.Server.Core.MetaUpdates;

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
