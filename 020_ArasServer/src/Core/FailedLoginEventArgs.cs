/*
 * Carries the login name from a failed login attempt; the name is set once when the object is
 * built and can only be read afterwards.
 */
namespace Aras.Server.Core
{
	public class FailedLoginEventArgs
	{
		private string pLoginName;
		#region Constructor

		internal FailedLoginEventArgs(string loginName)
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
