/*
 * Carries the login name from a successful login; the name is set once when the object is built
 * and can only be read afterwards.
 */
namespace Aras.Server.Core
{
	public class SuccessfulLoginEventArgs
	{
		private string pLoginName;
		#region Constructor

		internal SuccessfulLoginEventArgs(string loginName)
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
