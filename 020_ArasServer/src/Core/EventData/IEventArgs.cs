/*
 * Event data exposing a single Id and a sequence of ids, IdList.
 */
using System.Collections.Generic;

namespace Aras.Server.Core.EventData
{
    internal interface IEventArgs
    {
        string Id { get; }
        IEnumerable<string> IdList { get; }
    }
}
