/*
 * Extends the base async state with a CheckNewUpdatesHandler delegate kept beside the caller's
 * callback and state object.
 */
#region Using Directives

using System;

#endregion

namespace Aras.Client.Controls
{
	internal class CheckNewUpdatesAsyncState : AsyncStateBase
	{
		public CheckNewUpdatesAsyncState(AsyncCallback callback, object state)
			: base(callback, state)
		{
		}

		public ArasUpdateConnector.CheckNewUpdatesHandler Handler { get; set; }
	}
}
