/*
 * Holds the callback and caller state for one asynchronous Begin/End pair, and Result can keep an
 * inner operation's IAsyncResult; the wait handle and completion flags throw
 * NotSupportedException.
 */
#region Using Directives

using System;
using System.Threading;
#endregion

namespace Aras.Client.Controls
{
	internal class AsyncStateBase : IAsyncResult
	{
		public AsyncStateBase(AsyncCallback callback, object state)
		{
			Callback = callback;
			AsyncState = state;
		}

		public AsyncCallback Callback { get; set; }

		#region IAsyncResult
		public object AsyncState { get; set; }

		public IAsyncResult Result { get; set; }

		/// <summary>
		/// Completion can only be observed through Callback.
		/// </summary>
		public WaitHandle AsyncWaitHandle
		{
			get { throw new NotSupportedException(); }
		}

		public bool CompletedSynchronously
		{
			get { throw new NotSupportedException(); }
		}

		public bool IsCompleted
		{
			get { throw new NotSupportedException(); }
		}
		#endregion
	}
}
