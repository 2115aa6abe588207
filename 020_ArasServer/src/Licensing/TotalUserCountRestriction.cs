/*
 * Passes while the active user count stays within a tolerance above the licensed total.
 */
using System;
using Aras.Server.Core;

namespace Aras.Server.Licensing {

	/// <summary>
	///     Restriction by total number of users
	/// </summary>
	class TotalUserCountRestriction : IRestriction {
		private readonly IInnovatorDatabase _innovatorDatabase;
		private readonly IVariables _variables;
		private readonly int _totalUserCount;

		internal TotalUserCountRestriction(IInnovatorDatabase innovatorDatabase, IVariables innovatorVariables, string totalUserCount) {
			_innovatorDatabase = innovatorDatabase;
			_variables = innovatorVariables;
			// Empty input becomes -1, meaning no limit; other negatives are rejected.
			if (string.IsNullOrEmpty(totalUserCount)) {
				_totalUserCount = -1;
			}
			else if (!Int32.TryParse(totalUserCount, out _totalUserCount) || _totalUserCount < 0) {
				throw new ArgumentOutOfRangeException("totalUserCount");
			}
		}

		#region Implementation of IRestriction

		public bool Complete() {
			if (_totalUserCount == -1)
				return true;
			var actualActiveUsersCount = _variables.GetActiveUsersCount(_innovatorDatabase);
			// Passes at up to 1.5 times the total or the total plus 10, whichever is larger: a
			// total of 10 allows 20, and a total of 100 allows 150.
			return (actualActiveUsersCount <= _totalUserCount * 1.5) ||
				   (actualActiveUsersCount <= checked(_totalUserCount + 10));
		}

		#endregion
	}
}
