/*
 * Checks that the server name from the server variables equals the name set in the license.
 */
using System;
using Aras.Server.Core;

namespace Aras.Server.Licensing {
	/// <summary>
	///     Server name restriction
	/// </summary>
	class ServerNameRestriction : IRestriction {
		private readonly string _serverName;
		private readonly IVariables _innovatorVariables;

		internal ServerNameRestriction(string serverName, IVariables innovatorVariables) {
			_serverName = serverName;
			_innovatorVariables = innovatorVariables;
		}

		#region Implementation of IRestriction

		public bool Complete() {
			// Empty or null name disables the check.
			if (string.IsNullOrEmpty(_serverName)) {
				return true;
			}
			// Letter case is ignored in the comparison.
			return String.Equals(_serverName, _innovatorVariables.GetServerName(), StringComparison.OrdinalIgnoreCase);
		}

		#endregion
	}
}
