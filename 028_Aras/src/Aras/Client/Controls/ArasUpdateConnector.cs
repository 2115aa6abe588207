/*
 * Checks for client updates through a SOAP web service and offers the check both as a blocking
 * call and as a Begin/End pair. BeginCheckNewUpdates runs CheckNewUpdates through a delegate's
 * asynchronous invocation. CompleteCheckInvoke stores that invocation's result in a
 * CheckNewUpdatesAsyncState and hands the state object to the caller's callback.
 * EndCheckNewUpdates takes the same object back to collect the UpdateInfo. IAsyncResultComWrapper
 * separately lets COM clients read an IAsyncResult, and any failure goes to the shared error
 * handler before it reaches the caller. The connector owns one UpdateCheckService proxy for its
 * lifetime and releases it in Dispose.
 */
using System;
using Aras.Diagnostics;
using System.Security;
using System.Runtime.InteropServices;
using Aras.Client.Controls.Experimental;
using System.Web.Services;
using Aras.Client.Service;
using System.Net;

namespace Aras.Client.Controls
{
	/// <summary>
	/// Forwards each IAsyncResult member to the wrapped result. With ClassInterfaceType.None, COM
	/// clients reach it only through the interfaces it implements.
	/// </summary>
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.None)]
	[Guid("841A788E-824A-40ba-94A4-1BD97BE59925")]
    public class IAsyncResultComWrapper: IAsyncResult
    {
        private IAsyncResult wrapped_result;

        public IAsyncResultComWrapper(IAsyncResult ar)
        {
            this.wrapped_result = ar;
        }

        public IAsyncResult WrappedAsyncResult
        {
            get
            {
                return this.wrapped_result;
            }
        }

        #region IAsyncResult Members

        public object AsyncState
        {
            get 
            {
                try
                {
                    return this.wrapped_result.AsyncState;
                }
                catch (Exception e)
                {
                    // The exception is reported first and then rethrown with a bare throw, so the
                    // caller still gets the original exception and stack trace; every member of
                    // this wrapper follows the same pattern.
                    UnhandledErrorHandler.HandleException(e);
                    throw;
                }
            }
        }

        public System.Threading.WaitHandle AsyncWaitHandle
        {
            get 
            {
                try
                {
                    return this.wrapped_result.AsyncWaitHandle;
                }
                catch (Exception e)
                {
                    UnhandledErrorHandler.HandleException(e);
                    throw;
                }
            }
        }

        public bool CompletedSynchronously
        {
            get 
            {
                try
                {
                    return this.wrapped_result.CompletedSynchronously;
                }
                catch (Exception e)
                {
                    UnhandledErrorHandler.HandleException(e);
                    throw;
                }
            }
        }

        public bool IsCompleted
        {
            get 
            {
                try
                {
                    return this.wrapped_result.IsCompleted;
                }
                catch (Exception e)
                {
                    UnhandledErrorHandler.HandleException(e);
                    throw;
                }
            }
        }

        #endregion
    }

    /// <summary>
    /// Class to deal with update connection. 
    /// Implement class with interface, so that different implementation may replace current! 
    /// </summary>
    internal class ArasUpdateConnector : IArasUpdateConnector, IDisposable
    {
        #region fields

        #region --- Constants
        internal const String LanguageSeparator = ",";
        #endregion
        #region --- Instance variable's
        private UpdateCheckService service;        
        public delegate UpdateInfo CheckNewUpdatesHandler(String info, String key, String iv, bool use_encrypted_protocol);
        #endregion

        #region --- Accessors
        #endregion

        #endregion

        #region ability
        #region --- Constructors

        internal ArasUpdateConnector(String userAgent)
        {
            service = new UpdateCheckService(userAgent);
        }
        #endregion

        #region --- Methods

        public void BeginCheckNewUpdates(String info, String key, String iv, bool use_encrypted_protocol, AsyncCallback callback, object state)
        {
            // The delegate's asynchronous invocation runs CheckNewUpdates off the calling thread.
            // The handler is kept in the state object so that EndCheckNewUpdates can end this same
            // invocation.
            CheckNewUpdatesHandler handler = new CheckNewUpdatesHandler(CheckNewUpdates);
            CheckNewUpdatesAsyncState eventState = new CheckNewUpdatesAsyncState(callback, state);
            eventState.Handler = handler;
            handler.BeginInvoke(info, key, iv, use_encrypted_protocol, new AsyncCallback(CompleteCheckInvoke), eventState);
        }

        private void CompleteCheckInvoke(IAsyncResult ar)
        {
            CheckNewUpdatesAsyncState eventState = ar.AsyncState as CheckNewUpdatesAsyncState;
            eventState.Result = ar;
            // The caller's callback receives the state object, not the delegate's own result, so
            // the caller must pass that object to EndCheckNewUpdates, which casts it back to reach
            // the handler and the stored result.
            eventState.Callback(eventState);
        }
        
        public UpdateInfo EndCheckNewUpdates(IAsyncResult ar)
        {
            CheckNewUpdatesAsyncState eventState = ar as CheckNewUpdatesAsyncState;
            // EndInvoke returns the UpdateInfo and rethrows, on the thread calling this method,
            // any exception that CheckNewUpdates did not catch.
            return eventState.Handler.EndInvoke(eventState.Result);
        }

        /// <summary>
        /// This is blocking function which checks update over HTTP and sends request all at once
        /// </summary>
        /// <param name="info">Update request information.</param>
        /// <param name="key">Cipher key.</param>
        /// <param name="iv">Cipher iv.</param>
        /// <param name="use_encrypted_protocol">Ignored; the encrypted protocol is always used.</param>
        /// <returns>The instance of a new version if it exists.</returns>
        public UpdateInfo CheckNewUpdates(String info, String key, String iv, bool use_encrypted_protocol)
        {
                try
                {
                    // SOAP faults and network failures become a null result instead of an
                    // exception. Any other exception goes to the caller, or to EndCheckNewUpdates
                    // when the call was made asynchronously.
                    return service.SecureGetUpdateInfo(info, key, iv);
                }
                catch (System.Web.Services.Protocols.SoapException)
                {
                    return null;
                }
                catch (System.Net.WebException)
                {
                    return null;
                }
        }

        #endregion

        #region --- Event Managing
        #endregion

        #region --- IDisposable Members

        protected virtual void Dispose(bool disposing)
        {
            // Only managed disposal releases the proxy, and clearing the field turns a second
            // Dispose call into a no-op.
            if (disposing && service != null)
            {
                service.Dispose();
                service = null;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion

        #endregion

    }
}
