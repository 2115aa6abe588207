/*
 * Passes when the login name appears in a semicolon-separated user list, or when no list is set.
 */
using System;
using System.Linq;

namespace Aras.Server.Licensing
{
	/// <summary>
	///     Restriction by named user list. For example: "user1;user2;user3"
	/// </summary>
	class NamedUserListRestriction : IRestriction
    {
		private readonly string _usersList;
		private readonly string _loginName;

		internal NamedUserListRestriction(string loginName, string usersList)
        {
			_usersList = usersList;
            _loginName = loginName;
		}

		#region Implementation of IRestriction

		public bool Complete() {
			if (string.IsNullOrEmpty(_usersList)) {
				return true;
			}
			// Entries must match exactly, case and spaces included: "user1; user2" does not admit
			// "user2".
			return (_usersList.Split(';')).Contains(_loginName);
		}

		#endregion
	}
}
