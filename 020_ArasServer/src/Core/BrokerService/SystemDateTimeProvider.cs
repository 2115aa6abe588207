/*
 * Supplies the current local time through IDateTimeProvider; assigning Now throws
 * NotSupportedException, so this clock cannot be set.
 */
using System;

namespace Aras.Server.Core.BrokerService
{
    class SystemDateTimeProvider : IDateTimeProvider
    {
        public DateTime Now
        {
            get
            {
                return DateTime.Now;
            }
            set
            {
                throw new NotSupportedException();
            }
        }
    }
}
