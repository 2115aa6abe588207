/*
 * Carries the login name from a logout; the name is set once by the internal constructor and is
 * exposed only through a read-only property.
 */
namespace Aras.Server.Core
{
	public class LogoutEventArgs
	{
		#region Stores values
		private string pLoginName;
		#endregion


		#region Constructor

		internal LogoutEventArgs(string loginName)
		{
			pLoginName = loginName;
		}

		#endregion

		#region Properties
		public string LoginName {
			get { return pLoginName; }
		}

		#endregion
	}
}
