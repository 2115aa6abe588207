/*
 * Extends the base async state with a LoadVersionFileHandler delegate kept beside the caller's
 * callback and state.
 */
using System;

namespace Aras.Client.Controls
{
	internal class LoadVersionFileAsyncState : AsyncStateBase
	{
		public LoadVersionFileAsyncState(AsyncCallback callback, object state) : base(callback, state)
		{	
		}
		public InnovatorServerConnector.LoadVersionFileHandler Handler
		{
			get;
			set;
		}
	}
}
