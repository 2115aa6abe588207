/*
 * Passes from the day before the license start date onward, or always when no date is set.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Server.Licensing {
	/// <summary>
	///     Start date restriction
	/// </summary>
	class StartDateRestriction : IRestriction {
		private readonly DateTime? _startDate;

		[SuppressMessage("Microsoft.Globalization", "CA1305:SpecifyIFormatProvider", MessageId = "System.DateTime.Parse(System.String)")]
		internal StartDateRestriction(string startDate) {
  			if (!string.IsNullOrEmpty(startDate)) {
				_startDate = DateTime.Parse(startDate);
  			}
		}

		internal DateTime? StartDate {
			get { return _startDate; }
		}

		#region Implementation of IRestriction

		public bool Complete() {
   			if (!StartDate.HasValue) {
				return true;
  			}

			// Tomorrow is compared, so a start of the 10th already passes on the 9th but not on
			// the 8th.
			var currentDay = DateTime.Today.AddDays(1);
			return currentDay >= StartDate;
		}

		#endregion
	}
}
