/*
 * Limits how many consumed licenses may share one license id. Complete counts entries with that id
 * across every list in LicenseManager.ConsumedLicensesCollection and passes only while the count
 * is below the cap.
 */
using System;
using System.Linq;

namespace Aras.Server.Licensing {
	/// <summary>
	///     Restriction by number of concurrent users
	/// </summary>
	class ConcurrentUserCountRestriction : IRestriction {
		private readonly string _licenseId;
		private readonly int _concurrentUserCount;

		internal ConcurrentUserCountRestriction(string licenseId, string concurrentUserCount) {
			_licenseId = licenseId;

			// Empty or null text means no cap; non-numeric or negative text throws.
			if (string.IsNullOrEmpty(concurrentUserCount)) {
				_concurrentUserCount = int.MaxValue;
			}
			else if (!Int32.TryParse(concurrentUserCount, out _concurrentUserCount) || _concurrentUserCount < 0) {
				throw new ArgumentOutOfRangeException("concurrentUserCount");
			}
		}

		private int ConcurrentUserCount {
			get { return _concurrentUserCount; }
		}

		#region Implementation of IRestriction

		public bool Complete() {
			// A cap of zero always fails.
			if (ConcurrentUserCount <= 0)
				return false;
			var actualConcurrentUsersCount = 0;
			foreach (var consumedList in LicenseManager.ConsumedLicensesCollection.Select(kv => kv.Value)) {
				for (var i = 0; i <= consumedList.Count - 1; i++) {
					if (String.Equals(consumedList[i].Id, _licenseId, StringComparison.Ordinal)) {
						actualConcurrentUsersCount++;
					}
				}
			}
			// Strictly below: a cap of 5 with 5 matching entries fails.
			return actualConcurrentUsersCount < ConcurrentUserCount;
		}

		#endregion
	}
}
