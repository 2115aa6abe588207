/*
 * Checks that the license's framework key equals the key returned by the server variables.
 */
using System;
using Aras.Server.Core;

namespace Aras.Server.Licensing {
	/// <summary>
	///     Framework license key restriction
	/// </summary>
	class FrameworkLicenseKeyRestriction : IRestriction {
		private readonly string _frameworkLicenseKey;
		private readonly IVariables _innovatorVariables;

		internal FrameworkLicenseKeyRestriction(string frameworkLicenseKey, IVariables innovatorVariables) {
			_frameworkLicenseKey = frameworkLicenseKey;
			_innovatorVariables = innovatorVariables;
		}

		#region Implementation of IRestriction

		public bool Complete() {
			// No key in the license means the check passes.
			if (string.IsNullOrEmpty(_frameworkLicenseKey)) {
				return true;
			}
			// Compared ignoring case, so upper- and lower-case keys match.
			return String.Equals(_frameworkLicenseKey, _innovatorVariables.GetFrameworkLicenseKey(), StringComparison.OrdinalIgnoreCase);
		}

		#endregion
	}
}
