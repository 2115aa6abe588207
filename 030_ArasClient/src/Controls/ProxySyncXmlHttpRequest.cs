/*
 * Makes a blocking HTTP request without freezing the calling thread. send runs a new MSXML request
 * synchronously on a thread-pool thread while the caller pumps messages in a ModalDialogLoop. open
 * and setRequestHeader only record their arguments, and the worker replays them. On success the
 * worker's request becomes the wrapped object, so the response members read from it afterwards.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace Aras.Client.Controls
{
    //Emulation of async HTTP call as it was sync
    internal class ProxySyncXmlHttpRequest : XmlHttpRequest
    {
        public ProxySyncXmlHttpRequest() : base(null) { }

        private string bstrMethod;
        private string bstrUrl;
        private object varAsync;
        private object bstrUser;
        private object bstrPassword;

        private Dictionary<string, string> headers = new Dictionary<string, string>();

        private ModalDialogLoop syncloop = new ModalDialogLoop();

        private Exception workerException;

        public override void open(string method, string url, object async, object user, object password)
        {
            this.bstrMethod = method;
            this.bstrUrl = url;
            // The async argument is ignored; the inner request always runs synchronously on the
            // worker thread.
            this.varAsync = false;
            this.bstrUser = user;
            this.bstrPassword = password;
        }

        public override void setRequestHeader(string bstrHeader, string bstrValue)
        {
            this.headers[bstrHeader] = bstrValue;
        }

        public override void send(object varBody)
        {
            this.workerException = null;
            // Order matters: Synchronize takes the loop's monitor before the worker exists, so the
            // worker's Break cannot run until StartLoop has joined the main loop.
            this.syncloop.Synchronize();
            ThreadPool.QueueUserWorkItem(new WaitCallback(WorkerMethod), varBody);
            this.syncloop.StartLoop();
            // A failure from the worker is rethrown here, on the calling thread.
            Exception ex = this.workerException;
            this.workerException = null;
            if (ex != null)
            {
                throw ex;
            }
        }

        private void WorkerMethod(Object varBody)
        {
            try
            {
                DefaultXmlHttpRequest actual_object = null;
                try
                {
                    actual_object = new DefaultXmlHttpRequest();
                    actual_object.open(this.bstrMethod, this.bstrUrl, this.varAsync, this.bstrUser, this.bstrPassword);
                    foreach (KeyValuePair<string, string> pair in this.headers)
                    {
                        actual_object.setRequestHeader(pair.Key, pair.Value);
                    }
                    actual_object.send(varBody);
                    this.WrappedObject = actual_object;
                    // Cleared once handed over, so the finally disposes the object only if a step
                    // before the handover threw.
                    actual_object = null;
                }
                finally
                {
                    if (actual_object != null)
                    {
                        actual_object.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                this.workerException = ex;
            }
            finally
            {
                // Must run on every path, or StartLoop on the calling thread would never return.
                this.syncloop.Break();
            }
        }
    }
}
