using System;

namespace Aras.Server.Core.BrokerService
{
	/// <summary> The date time provider. </summary>
	internal interface IDateTimeProvider
	{
		/// <summary>Gets the now.</summary>
		DateTime Now { get; set; }
	}
}
