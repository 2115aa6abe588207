/*
 * Checks that the server locale from the server variables equals the locale set in the license.
 */
using System;
using Aras.Server.Core;

namespace Aras.Server.Licensing
{
    /// <summary>
    ///     Server locale restriction
    /// </summary>
    class ServerLocaleRestriction : IRestriction {
		private readonly string _serverLocale;
		private readonly IVariables _innovatorVariables;

		internal ServerLocaleRestriction(string serverLocale, IVariables innovatorVariables) {
			_serverLocale = serverLocale;
			_innovatorVariables = innovatorVariables;
		}

		#region Implementation of IRestriction

		public bool Complete() {
			// No locale in the license means the check passes.
			if (string.IsNullOrEmpty(_serverLocale)) {
				return true;
			}
			// GetServerLocale is called with true; the match ignores case.
			return String.Equals(_serverLocale, _innovatorVariables.GetServerLocale(true), StringComparison.OrdinalIgnoreCase);
		}

		#endregion
	}
}
