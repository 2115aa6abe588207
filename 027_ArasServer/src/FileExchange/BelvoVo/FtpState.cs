/*
 * Holds the state of one FTP operation: target URI, attempt count, request, file record, any
 * caught exception, status text and a byte offset. OperationComplete is a manual-reset event
 * created unsignaled, which one thread can block on until another sets it. Disposing the state
 * disposes that event.
 */
using System;
using System.Net;
using System.Threading;

namespace Aras.Server.FileExchange.BelvoVo {
	internal class FtpState : IDisposable {
		private readonly ManualResetEvent _wait;

		internal FtpState() {
			OperationException = null;
			_wait = new ManualResetEvent(false);
		}

		internal ManualResetEvent OperationComplete {
			get {
				return _wait;
			}
		}

		internal Uri Uri {
			get;
			set;
		}

		internal int AttemptNumber {
			get;
			set;
		}

		internal FtpWebRequest Request {
			get;
			set;
		}

		internal TruFileInfo TruFileInfo {
			get;
			set;
		}

		internal Exception OperationException {
			get;
			set;
		}

		internal string StatusDescription {
			get;
			set;
		}

		internal long ContentOffset {
			get;
			set;
		}

		public void Dispose() {
			if (_wait != null) {
				_wait.Dispose();
			}
		}
	}
}
