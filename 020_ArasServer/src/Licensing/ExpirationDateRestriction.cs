/*
 * Passes until the day after the license expiration date.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Server.Licensing {
	/// <summary>
	///     Expiration date restriction
	/// </summary>
	class ExpirationDateRestriction : IRestriction {
		private readonly DateTime? _expirationDate;

		[SuppressMessage("Microsoft.Globalization", "CA1305:SpecifyIFormatProvider", MessageId = "System.DateTime.Parse(System.String)")]
		internal ExpirationDateRestriction(string expirationDate) {
  			// Empty input means no expiry; DateTime.Parse uses the current culture.
  			if (!string.IsNullOrEmpty(expirationDate)) {
				_expirationDate = DateTime.Parse(expirationDate);
  			}
		}

		private DateTime? ExpirationDate {
			get { return _expirationDate; }
		}

		#region Implementation of IRestriction

		public bool Complete() {
   			if (!ExpirationDate.HasValue) {
				return true;
  			}

			// Yesterday is compared, so an expiry of the 10th still passes on the 11th and fails
			// on the 12th.
			var currentDay = DateTime.Today.AddDays(-1);
			return currentDay <= ExpirationDate;
		}

		#endregion
	}
}
