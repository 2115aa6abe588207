/*
 * Abstract base that implements the MSXML IXMLHTTPRequest interface by forwarding each member to a
 * wrapped request. The wrapped request may be a raw MSXML object or another XmlHttpRequest, so
 * wrappers can be stacked. Each forwarded call reports any exception to UnhandledErrorHandler and
 * rethrows it unchanged. Subclasses override single members to change behavior, and they may start
 * with no wrapped object and supply one later through WrappedObject. Dispose walks down the chain
 * of wrappers.
 */
using System;
using MSXML2;
using Aras.Diagnostics;

namespace Aras.Client.Controls
{
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    public abstract class XmlHttpRequest : IXMLHTTPRequest, IDisposable
    {
        /// <summary>
        /// Null until a subclass supplies it. Any forwarded member called while it is null throws
        /// NullReferenceException, which is reported and rethrown like any other error.
        /// </summary>
        private IXMLHTTPRequest wrapped_object;

        internal XmlHttpRequest(IXMLHTTPRequest obj)
        {
            this.wrapped_object = obj;
        }

        /// <summary>
        /// Write-only, for subclasses that choose the real request at open or send time. The
        /// previous object is not disposed when it is replaced.
        /// </summary>
        internal IXMLHTTPRequest WrappedObject
        {
            set
            {
                this.wrapped_object = value;
            }
        }

        #region IXMLHTTPRequest Members

        public virtual void abort()
        {
            try
            {
                this.wrapped_object.abort();
            }
            catch (Exception exc)
            {
                UnhandledErrorHandler.HandleException(exc);
                // The bare throw keeps the original stack trace after the handler has seen the
                // exception. Every member below repeats this pattern.
                throw;
            }
        }

        public virtual string getAllResponseHeaders()
        {
            try
            {
                return this.wrapped_object.getAllResponseHeaders();
            }
            catch (Exception exc)
            {
                UnhandledErrorHandler.HandleException(exc);
                throw;
            }
        }

        public virtual string getResponseHeader(string bstrHeader)
        {
            try
            {
                return this.wrapped_object.getResponseHeader(bstrHeader);
            }
            catch (Exception exc)
            {
                UnhandledErrorHandler.HandleException(exc);
                throw;
            }
        }

        /// <summary>
        /// Set-only: there is no getter, so a handler set here cannot be read back through this
        /// wrapper.
        /// </summary>
        public virtual object onreadystatechange
        {
            set {
                try
                {
                    this.wrapped_object.onreadystatechange = value;
                }
                catch (Exception exc)
                {
                    UnhandledErrorHandler.HandleException(exc);
                    throw;
                }
            }
        }

        /// <summary>
        /// Virtual so that subclasses can translate the arguments or choose the wrapped object
        /// first, as the COM wrapper and the dispatcher do.
        /// </summary>
        public virtual void open(string bstrMethod, string bstrUrl, object varAsync, object bstrUser, object bstrPassword)
        {
            try
            {
                this.wrapped_object.open(bstrMethod, bstrUrl, varAsync, bstrUser, bstrPassword);
            }
            catch (Exception exc)
            {
                UnhandledErrorHandler.HandleException(exc);
                throw;
            }
        }

        /// <summary>
        /// The getters read live from the wrapped object on each access; this wrapper caches
        /// nothing.
        /// </summary>
        public virtual int readyState
        {
            get
            {
                try
                {
                    return this.wrapped_object.readyState;
                }
                catch (Exception exc)
                {
                    UnhandledErrorHandler.HandleException(exc);
                    throw;
                }
            }
        }

        public virtual object responseBody
        {
            get
            {
                try
                {
                    return this.wrapped_object.responseBody;
                }
                catch (Exception exc)
                {
                    UnhandledErrorHandler.HandleException(exc);
                    throw;
                }
            }
        }

        public virtual object responseStream
        {
            get
            {
                try
                {
                    return this.wrapped_object.responseStream;
                }
                catch (Exception exc)
                {
                    UnhandledErrorHandler.HandleException(exc);
                    throw;
                }
            }
        }

        public virtual string responseText
        {
            get
            {
                try
                {
                    return this.wrapped_object.responseText;
                }
                catch (Exception exc)
                {
                    UnhandledErrorHandler.HandleException(exc);
                    throw;
                }
            }
        }

        public virtual object responseXML
        {
            get
            {
                try
                {
                    return this.wrapped_object.responseXML;
                }
                catch (Exception exc)
                {
                    UnhandledErrorHandler.HandleException(exc);
                    throw;
                }
            }
        }

        /// <summary>
        /// When the wrapped MSXML request was opened as synchronous, this blocks the calling thread
        /// until the response arrives.
        /// </summary>
        public virtual void send(object varBody)
        {
            try
            {
                this.wrapped_object.send(varBody);
            }
            catch (Exception exc)
            {
                UnhandledErrorHandler.HandleException(exc);
                throw;
            }
        }

        public virtual void setRequestHeader(string bstrHeader, string bstrValue)
        {
            try
            {
                this.wrapped_object.setRequestHeader(bstrHeader, bstrValue);
            }
            catch (Exception exc)
            {
                UnhandledErrorHandler.HandleException(exc);
                throw;
            }
        }

        public virtual int status
        {
            get
            {
                try
                {
                    return this.wrapped_object.status;
                }
                catch (Exception exc)
                {
                    UnhandledErrorHandler.HandleException(exc);
                    throw;
                }
            }
        }
       
        
        public virtual string statusText
        {
            get
            {
                try
                {
                    return this.wrapped_object.statusText;
                }
                catch (Exception exc)
                {
                    UnhandledErrorHandler.HandleException(exc);
                    throw;
                }
            }
        }
        #endregion IXMLHTTPRequest Members

        #region IDisposable Members

        /// <summary>
        /// Only an XmlHttpRequest in the wrapped slot is disposed, which recurses down a chain such
        /// as dispatcher, then proxy, then default request. A raw MSXML object is only
        /// dereferenced.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (this.wrapped_object != null)
                {
                    XmlHttpRequest xhr_ref = this.wrapped_object as XmlHttpRequest;
                    if (xhr_ref != null)
                    {
                        xhr_ref.Dispose();
                        xhr_ref = null;
                    }
                    if (this.wrapped_object != null)
                    {
                        this.wrapped_object = null;
                    }
                }
            }
        }

        /// <summary>
        /// A second call does nothing more, because the wrapped slot is already null.
        /// </summary>
        public void Dispose()
        {
            try
            {
                this.Dispose(true);
                GC.SuppressFinalize(this);
            }
            catch (Exception exc)
            {
                UnhandledErrorHandler.HandleException(exc);
                throw;
            }
        }

        #endregion IDisposable Members
    }
}
