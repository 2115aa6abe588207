/*
 * Checks that the database server name reported by the database equals the name set in the
 * license.
 */
using System;
using Aras.Server.Core;

namespace Aras.Server.Licensing {
	/// <summary>
	///     Database name restriction
	/// </summary>
	class DatabaseServerNameRestriction : IRestriction {
		private readonly string _databaseServerName;
		private readonly IInnovatorDatabase _innovatorDatabase;

		internal DatabaseServerNameRestriction(IInnovatorDatabase innovatorDatabase, string databaseServerName) {
			_innovatorDatabase = innovatorDatabase;
			_databaseServerName = databaseServerName;
		}

		#region Implementation of IRestriction

		public bool Complete() {
			// Empty or null name disables the check.
			if (string.IsNullOrEmpty(_databaseServerName)) {
				return true;
			}
			// Case-insensitive ordinal match, so differing letter case still passes.
			return String.Equals(_databaseServerName, _innovatorDatabase.DatabaseServerName, StringComparison.OrdinalIgnoreCase);
		}

		#endregion
	}
}
