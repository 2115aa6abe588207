/*
 * Passes when any server MAC address matches the license's address, or when the license names
 * none.
 */
using System;
using System.Collections;

namespace Aras.Server.Licensing {
	/// <summary>
	///     Server MAC-address restriction
	/// </summary>
	class ServerMacAddressRestriction : IRestriction {
		private readonly IEnumerable _serverMacAddresses;
		private readonly string _restrictionMacAddress;

		internal ServerMacAddressRestriction(IEnumerable serverMacAddresses, string restrictionMacAddress) {
			_serverMacAddresses = serverMacAddresses;
			_restrictionMacAddress = restrictionMacAddress;
		}

		#region Implementation of IRestriction

		public bool Complete() {
			if (string.IsNullOrEmpty(_restrictionMacAddress)) {
				return true;
			}
			// A set restriction with no server addresses to compare fails.
			if (_serverMacAddresses == null) {
				return false;
			}
			var iter = _serverMacAddresses.GetEnumerator();
			while (iter.MoveNext()) {
				var serverMacAddress = iter.Current.ToString();
				// Each address is tried as given and with dashes removed, so a dashed server
				// address matches a license value written without dashes; case must match.
				if (String.Equals(serverMacAddress, _restrictionMacAddress, StringComparison.Ordinal) ||
				    String.Equals(serverMacAddress.Replace("-", ""), _restrictionMacAddress, StringComparison.Ordinal)) {
					return true;
				}
			}
			return false;
		}

		#endregion
	}
}
