/*
 * Supplies the current time through a settable Now, so callers can replace it.
 */
using System;

namespace Aras.Server.Core.BrokerService
{
    internal interface IDateTimeProvider
    {
        DateTime Now { get; set; }
    }
}
