/*
 * Checks that the connected database engine edition equals the edition required by the license.
 */
using System;
using Aras.Server.Core;

namespace Aras.Server.Licensing {
	/// <summary>
	///     Database type restriction
	/// </summary>
	class DatabaseServerEngineEditionRestriction : IRestriction {
		private readonly string _databaseServerEdition;
		private readonly IInnovatorDatabase _innovatorDatabase;

		internal DatabaseServerEngineEditionRestriction(IInnovatorDatabase innovatorDatabase, string databaseServerEdition) {
			_innovatorDatabase = innovatorDatabase;
			_databaseServerEdition = databaseServerEdition;
		}

		#region Implementation of IRestriction

		public bool Complete() {
			// No required edition means the check passes.
			if (string.IsNullOrEmpty(_databaseServerEdition)) {
				return true;
			}
			// Ordinal comparison, so case must match exactly, unlike the server-name check.
			return String.Equals(_databaseServerEdition, _innovatorDatabase.EngineEdition, StringComparison.Ordinal);
		}

		#endregion
	}
}
