/*
 * Extends the base async state with an IInnovatorServerConnector kept beside the caller's callback
 * and state object.
 */
#region Using Directives

using System;
using System.Runtime.InteropServices;
#endregion

namespace Aras.Client.Controls
{
	[ComVisible(true)]
	internal class IsNeedCheckAsyncState : AsyncStateBase
	{
		public IsNeedCheckAsyncState(AsyncCallback callback, object state)
			: base(callback, state)
		{
		}

		public IInnovatorServerConnector InnovatorConnector { get; set; }
	}
}
