/*
 * Sends SOAP requests for remote operations such as GetUserDetails, GetPublicKey,
 * CreateNewTransaction and UploadFileFTP, and hands back their typed results. Each operation comes
 * in three forms, and all of them go through the SoapHttpClientProtocol base class: a blocking
 * method that calls Invoke, a Begin/End pair over BeginInvoke and EndInvoke, and event-based Async
 * overloads that call InvokeAsync and finish in a private On...OperationCompleted method. The
 * operation name string passed to the base class must match the name of the C# method carrying the
 * SOAP attributes, because the base class finds its serialization metadata under that name.
 * Arguments travel as an object array in parameter order, and element 0 of the returned array is
 * the operation's return value. For the event-based path, each operation has a lazily created
 * callback delegate field and its own completed event, and the event is raised only when a handler
 * is attached.
 */
namespace Aras.Webservices.TruCore
{
    using System.Web.Services;
    using System.ComponentModel;
    using System.Web.Services.Protocols;
    using System;
    using System.Xml.Serialization;
    
    
    public partial class Service : System.Web.Services.Protocols.SoapHttpClientProtocol {

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetUserDetails", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public UserBE GetUserDetails(int userId) {
           
            // Invoke finds the SOAP attributes on the method named GetUserDetails and wraps userId
            // in a GetUserDetails request element. It adds the licenseInfoValue member of this
            // proxy as a SOAP header and blocks until the response has been read. A SOAP fault
            // reaches the caller as an exception, not as a result.
            object[] results = this.Invoke("GetUserDetails", new object[] {
                        userId});
            // The returned array holds the return value first, followed by any out or ref values.
            // With none here, index 0 is cast to UserBE, and the cast passes a null result through
            // unchanged.
            return ((UserBE)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetUserDetails(int userId, System.AsyncCallback callback, object asyncState) {
            // Returns at once with the request in flight. The callback runs when the exchange
            // ends, and the IAsyncResult must then go to EndGetUserDetails to get the value or the
            // error.
            return this.BeginInvoke("GetUserDetails", new object[] {
                        userId}, callback, asyncState);
        }
        
        /// <remarks/>
        public UserBE EndGetUserDetails(System.IAsyncResult asyncResult) {
            // EndInvoke blocks if the exchange is still running, and it rethrows a transport error
            // or SOAP fault here, so error handling belongs around this call rather than around
            // the Begin call.
            object[] results = this.EndInvoke(asyncResult);
            return ((UserBE)(results[0]));
        }
        
        /// <remarks/>
        public void GetUserDetailsAsync(int userId) {
            // Passes a null userState, so the completed event args carry a null UserState and the
            // handler cannot tell this call apart from others started the same way.
            this.GetUserDetailsAsync(userId, null);
        }
        
        /// <remarks/>
        public void GetUserDetailsAsync(int userId, object userState) {
            // The delegate is built on the first call and kept, so later calls on the same proxy
            // reuse it instead of allocating a new one.
            if ((this.GetUserDetailsOperationCompleted == null)) {
                this.GetUserDetailsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetUserDetailsOperationCompleted);
            }
            // InvokeAsync returns immediately. When the exchange finishes, the base class posts
            // the stored delegate through the synchronization context captured for this call, so
            // in a UI application the handler runs on the thread that started the call. userState
            // is handed back unchanged as UserState.
            this.InvokeAsync("GetUserDetails", new object[] {
                        userId}, this.GetUserDetailsOperationCompleted, userState);
        }
        
        /// <summary>
        /// Target of the SendOrPostCallback. arg carries the Results array, Error, Cancelled and
        /// UserState that the base class gathered for the finished call.
        /// </summary>
        private void OnGetUserDetailsOperationCompleted(object arg) {
            // With no handler attached to GetUserDetailsCompleted, the completed result is dropped without notice, and
            // so is any error or cancellation. Attach the handler before calling
            // GetUserDetailsAsync.
            if ((this.GetUserDetailsCompleted != null)) {
                // arg arrives typed as object and is cast back to the InvokeCompletedEventArgs the
                // base class supplies to this callback.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Error and Cancelled are forwarded, not thrown, so a failed call shows up in the
                // handler's event args and never as an exception from GetUserDetailsAsync.
                this.GetUserDetailsCompleted(this, new GetUserDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetCommunities", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [return: System.Xml.Serialization.XmlElementAttribute("GetCommunitiesResult")]
        public VirtualNetworkBE[] GetCommunities() {
            
            // GetCommunities takes no parameters, so an empty argument array is sent and the
            // request body is only the wrapping element. The return attribute maps the
            // GetCommunitiesResult response element to the value read here.
            object[] results = this.Invoke("GetCommunities", new object[0]);

            // The array is returned as deserialized, and nothing replaces a null result with an
            // empty array, so callers should check for null before iterating.
            return ((VirtualNetworkBE[])(results[0]));
            
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetCommunities(System.AsyncCallback callback, object asyncState) {
            // Same non-blocking start as BeginGetUserDetails with no arguments. Calling
            // EndGetCommunities from inside the callback collects the array without waiting,
            // because the exchange has already finished by then.
            return this.BeginInvoke("GetCommunities", new object[0], callback, asyncState);
        }
        
        /// <remarks/>
        public VirtualNetworkBE[] EndGetCommunities(System.IAsyncResult asyncResult) {
            // A failure during the exchange surfaces from this EndInvoke, not from
            // BeginGetCommunities.
            object[] results = this.EndInvoke(asyncResult);
            // Same null caveat as the blocking GetCommunities: the cast does not turn a missing
            // array into an empty one.
            return ((VirtualNetworkBE[])(results[0]));
        }

        /// <remarks/>
        public void GetCommunitiesAsync() {
            // Forwards a null userState to the full overload.
            this.GetCommunitiesAsync(null);
        }
        
        /// <remarks/>
        public void GetCommunitiesAsync(object userState) {
            // Created once per proxy instance and reused by later GetCommunitiesAsync calls.
            if ((this.GetCommunitiesOperationCompleted == null)) {
                this.GetCommunitiesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetCommunitiesOperationCompleted);
            }
            // When several calls are started, the UserState given here is the only value the
            // handler can use to match each array to its call.
            this.InvokeAsync("GetCommunities", new object[0], this.GetCommunitiesOperationCompleted, userState);
        }
        
        private void OnGetCommunitiesOperationCompleted(object arg) {
            // Every operation has its own event field, so a handler on GetCommunitiesCompletedEvent only ever sees results of
            // GetCommunities.
            if ((this.GetCommunitiesCompletedEvent != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Results is passed whole, so the GetCommunitiesCompletedEventArgs receives the
                // same array that Invoke would have returned, with the VirtualNetworkBE array at
                // index 0.
                this.GetCommunitiesCompletedEvent(this, new GetCommunitiesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetPublicKey", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public string GetPublicKey(int userId) {
            
            // With the wrapped parameter style, the child element is named after the C# parameter
            // userId, so renaming that parameter changes the request the service receives.
            object[] results = this.Invoke("GetPublicKey", new object[] {
                        userId});
            // The string is returned exactly as deserialized. No trimming, format check or null
            // substitution happens here.
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetPublicKey(int userId, System.AsyncCallback callback, object asyncState) {
            // Non-blocking start of GetPublicKey. The IAsyncResult must later be passed to
            // EndGetPublicKey.
            return this.BeginInvoke("GetPublicKey", new object[] {
                        userId}, callback, asyncState);
        }
        
        /// <remarks/>
        public string EndGetPublicKey(System.IAsyncResult asyncResult) {
            // Blocks until the exchange ends if it has not yet, and rethrows any fault from it.
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public void GetPublicKeyAsync(int userId) {
            // Convenience overload that uses a null userState.
            this.GetPublicKeyAsync(userId, null);
        }
        
        /// <remarks/>
        public void GetPublicKeyAsync(int userId, object userState) {
            // Lazy one-time creation of the completion delegate for this operation.
            if ((this.GetPublicKeyOperationCompleted == null)) {
                this.GetPublicKeyOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetPublicKeyOperationCompleted);
            }
            // Starts the request and returns. The result comes only through the completion method
            // below.
            this.InvokeAsync("GetPublicKey", new object[] {
                        userId}, this.GetPublicKeyOperationCompleted, userState);
        }
        
        private void OnGetPublicKeyOperationCompleted(object arg) {
            // The same rule applies here: with no handler on GetPublicKeyCompletedEvent, the public key result and any
            // error are discarded.
            if ((this.GetPublicKeyCompletedEvent != null)) {
                // Recovers the typed completion data from the untyped callback argument.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Forwards Results and the status fields unchanged. The event args, not this
                // method, decide how the string in Results is exposed.
                this.GetPublicKeyCompletedEvent(this, new GetPublicKeyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetServiceUserId", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public int GetServiceUserId() {
            
            // No arguments are sent. The user id comes back as an integer element in the response.
            object[] results = this.Invoke("GetServiceUserId", new object[0]);
            // results[0] holds a boxed int that this cast unboxes. An int cannot be null, so
            // unlike the string and array operations the caller gets either a number or an
            // exception.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetServiceUserId(System.AsyncCallback callback, object asyncState) {
            // Non-blocking start with no arguments. Finish it with EndGetServiceUserId.
            return this.BeginInvoke("GetServiceUserId", new object[0], callback, asyncState);
        }
        
        /// <remarks/>
        public int EndGetServiceUserId(System.IAsyncResult asyncResult) {
            // Rethrows any failure of the exchange started by BeginGetServiceUserId.
            object[] results = this.EndInvoke(asyncResult);
            // Unboxes the integer result in the same way as the blocking GetServiceUserId.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void GetServiceUserIdAsync() {
            // Uses a null userState.
            this.GetServiceUserIdAsync(null);
        }
        
        /// <remarks/>
        public void GetServiceUserIdAsync(object userState) {
            // The delegate is reused after the first GetServiceUserIdAsync call on this proxy.
            if ((this.GetServiceUserIdOperationCompleted == null)) {
                this.GetServiceUserIdOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetServiceUserIdOperationCompleted);
            }
            // Sends an empty argument array. userState is the value echoed back to the handler.
            this.InvokeAsync("GetServiceUserId", new object[0], this.GetServiceUserIdOperationCompleted, userState);
        }
        
        private void OnGetServiceUserIdOperationCompleted(object arg) {
            // A null GetServiceUserIdCompletedEvent means the outcome of GetServiceUserIdAsync is never reported.
            if ((this.GetServiceUserIdCompletedEvent != null)) {
                // Restores the InvokeCompletedEventArgs type of the callback argument.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Error, Cancelled and UserState are copied through, so the handler must check
                // Error before reading the id.
                this.GetServiceUserIdCompletedEvent(this, new GetServiceUserIdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetServiceUserPublicKey", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string GetServiceUserPublicKey() {
            
            // Same shape as GetServiceUserId: no parameters, with the licenseInfoValue header sent
            // along with the request.
            object[] results = this.Invoke("GetServiceUserPublicKey", new object[0]);
            // Returns the key string as the service sent it. A null result passes through the cast
            // unchanged.
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetServiceUserPublicKey(System.AsyncCallback callback, object asyncState) {
            // Starts the request without waiting. EndGetServiceUserPublicKey completes it.
            return this.BeginInvoke("GetServiceUserPublicKey", new object[0], callback, asyncState);
        }
        
        /// <remarks/>
        public string EndGetServiceUserPublicKey(System.IAsyncResult asyncResult) {
            // Errors from the exchange are raised here.
            object[] results = this.EndInvoke(asyncResult);
            // Same cast and null behaviour as the blocking form.
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public void GetServiceUserPublicKeyAsync() {
            // Convenience overload that uses a null userState.
            this.GetServiceUserPublicKeyAsync(null);
        }
        
        /// <remarks/>
        public void GetServiceUserPublicKeyAsync(object userState) {
            // One delegate per proxy, created on first use.
            if ((this.GetServiceUserPublicKeyOperationCompleted == null)) {
                this.GetServiceUserPublicKeyOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetServiceUserPublicKeyOperationCompleted);
            }
            // Returns before any response arrives.
            this.InvokeAsync("GetServiceUserPublicKey", new object[0], this.GetServiceUserPublicKeyOperationCompleted, userState);
        }
        
        private void OnGetServiceUserPublicKeyOperationCompleted(object arg) {
            // Completion for GetServiceUserPublicKey reports only through GetServiceUserPublicKeyCompletedEvent. A null GetServiceUserPublicKeyCompletedEvent loses both
            // the key and any fault.
            if ((this.GetServiceUserPublicKeyCompletedEvent != null)) {
                // Cast of the untyped completion argument.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // The event args receive the raw Results array, so the key sits at index 0.
                this.GetServiceUserPublicKeyCompletedEvent(this, new GetServiceUserPublicKeyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/UpdatePublicKey", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int UpdatePublicKey(int userID, string publicKey) {
            
            // The array order must follow the parameter order of UpdatePublicKey. For example, a
            // call with 5 and a key string sends {5, key}, serialized as a userID element and then
            // a publicKey element inside the UpdatePublicKey wrapper.
            object[] results = this.Invoke("UpdatePublicKey", new object[] {
                        userID,
                        publicKey});
            // The integer is the service's answer. This method does not interpret it and does not
            // throw for any particular value, so checking it is the caller's job.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginUpdatePublicKey(int userID, string publicKey, System.AsyncCallback callback, object asyncState) {
            // Same two arguments in the same order as the blocking call, with the callback and
            // asyncState appended for the base class.
            return this.BeginInvoke("UpdatePublicKey", new object[] {
                        userID,
                        publicKey}, callback, asyncState);
        }
        
        /// <remarks/>
        public int EndUpdatePublicKey(System.IAsyncResult asyncResult) {
            // Blocks if needed and rethrows a fault from the update.
            object[] results = this.EndInvoke(asyncResult);
            // Unboxes the returned code.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void UpdatePublicKeyAsync(int userID, string publicKey) {
            // A null userState means concurrent updates cannot be told apart in the handler.
            this.UpdatePublicKeyAsync(userID, publicKey, null);
        }
        
        /// <remarks/>
        public void UpdatePublicKeyAsync(int userID, string publicKey, object userState) {
            // Lazily creates and stores the completion delegate.
            if ((this.UpdatePublicKeyOperationCompleted == null)) {
                this.UpdatePublicKeyOperationCompleted = new System.Threading.SendOrPostCallback(this.OnUpdatePublicKeyOperationCompleted);
            }
            // Argument order matches the blocking UpdatePublicKey.
            this.InvokeAsync("UpdatePublicKey", new object[] {
                        userID,
                        publicKey}, this.UpdatePublicKeyOperationCompleted, userState);
        }
        
        private void OnUpdatePublicKeyOperationCompleted(object arg) {
            // The result of UpdatePublicKeyAsync, its status code included, reaches the caller
            // only through UpdatePublicKeyCompletedEvent.
            if ((this.UpdatePublicKeyCompletedEvent != null)) {
                // Recovers the completion data from the callback argument.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Passes the results and status on so the handler can read the returned code or
                // the error.
                this.UpdatePublicKeyCompletedEvent(this, new UpdatePublicKeyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetTransactionStatus", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public int GetTransactionStatus(string transactionID) {
            
            // transactionID travels as a string and is sent exactly as given. Nothing here checks
            // its format or emptiness.
            object[] results = this.Invoke("GetTransactionStatus", new object[] {
                        transactionID});
            // The status value is returned as an int with no mapping applied.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetTransactionStatus(string transactionID, System.AsyncCallback callback, object asyncState) {
            // Starts the status query without blocking.
            return this.BeginInvoke("GetTransactionStatus", new object[] {
                        transactionID}, callback, asyncState);
        }
        
        /// <remarks/>
        public int EndGetTransactionStatus(System.IAsyncResult asyncResult) {
            // Any error from the query is raised here.
            object[] results = this.EndInvoke(asyncResult);
            // Unboxes the status.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void GetTransactionStatusAsync(string transactionID) {
            // Convenience overload that uses a null userState.
            this.GetTransactionStatusAsync(transactionID, null);
        }
        
        /// <remarks/>
        public void GetTransactionStatusAsync(string transactionID, object userState) {
            // Per-proxy delegate, created on first use.
            if ((this.GetTransactionStatusOperationCompleted == null)) {
                this.GetTransactionStatusOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetTransactionStatusOperationCompleted);
            }
            // The status arrives later through the completion method.
            this.InvokeAsync("GetTransactionStatus", new object[] {
                        transactionID}, this.GetTransactionStatusOperationCompleted, userState);
        }
        
        private void OnGetTransactionStatusOperationCompleted(object arg) {
            // With no handler on GetTransactionStatusCompletedEvent, a finished GetTransactionStatusAsync call produces nothing
            // visible.
            if ((this.GetTransactionStatusCompletedEvent != null)) {
                // Typed view of the callback argument.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Forwards everything, Error included, to the handler.
                this.GetTransactionStatusCompletedEvent(this, new GetTransactionStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetTransRecipientsStatus", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int GetTransRecipientsStatus(string transactionID, int recipientID) {
            
            // Two arguments in order, transactionID and then recipientID. Swapping them in the
            // array would send values under the wrong element names.
            object[] results = this.Invoke("GetTransRecipientsStatus", new object[] {
                        transactionID,
                        recipientID});
            // Returns the service's integer status for that recipient without interpreting it.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetTransRecipientsStatus(string transactionID, int recipientID, System.AsyncCallback callback, object asyncState) {
            // Non-blocking form with the same two arguments.
            return this.BeginInvoke("GetTransRecipientsStatus", new object[] {
                        transactionID,
                        recipientID}, callback, asyncState);
        }
        
        /// <remarks/>
        public int EndGetTransRecipientsStatus(System.IAsyncResult asyncResult) {
            // Completes the call and rethrows faults.
            object[] results = this.EndInvoke(asyncResult);
            // Unboxes the recipient status.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void GetTransRecipientsStatusAsync(string transactionID, int recipientID) {
            // Forwards with a null userState.
            this.GetTransRecipientsStatusAsync(transactionID, recipientID, null);
        }
        
        /// <remarks/>
        public void GetTransRecipientsStatusAsync(string transactionID, int recipientID, object userState) {
            // Reused delegate after the first call.
            if ((this.GetTransRecipientsStatusOperationCompleted == null)) {
                this.GetTransRecipientsStatusOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetTransRecipientsStatusOperationCompleted);
            }
            // Same argument order as the blocking method.
            this.InvokeAsync("GetTransRecipientsStatus", new object[] {
                        transactionID,
                        recipientID}, this.GetTransRecipientsStatusOperationCompleted, userState);
        }
        
        private void OnGetTransRecipientsStatusOperationCompleted(object arg) {
            // The recipient status from the async call is reported through GetTransRecipientsStatusCompletedEvent alone.
            if ((this.GetTransRecipientsStatusCompletedEvent != null)) {
                // Restores the typed completion data.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // The handler must check Error before using the status.
                this.GetTransRecipientsStatusCompletedEvent(this, new GetTransRecipientsStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetTransRecipients", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("GetTransRecipientsResult")]
        public RecipientUserDetails[] GetTransRecipients(string transactionID) {
            
            // Sends the transaction id. The return attribute maps GetTransRecipientsResult to the
            // array read below.
            object[] results = this.Invoke("GetTransRecipients", new object[] {
                        transactionID});

            // A null array is passed through unchanged, so callers should check for null before
            // enumerating recipients.
            return ((RecipientUserDetails[])(results[0]));
            
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetTransRecipients(string transactionID, System.AsyncCallback callback, object asyncState) {
            // Starts the recipient query without blocking.
            return this.BeginInvoke("GetTransRecipients", new object[] {
                        transactionID}, callback, asyncState);
        }
        
        /// <remarks/>
         public RecipientUserDetails[] EndGetTransRecipients(System.IAsyncResult asyncResult) {
            // Rethrows failures from the query.
            object[] results = this.EndInvoke(asyncResult);
            // Same cast and null caveat as the blocking form.
            return ((RecipientUserDetails[])(results[0]));
        }
        
        /// <remarks/>
         public void GetTransRecipientsAsync(string transactionID) {
            // Null userState overload.
            this.GetTransRecipientsAsync(transactionID, null);
        }
        
        /// <remarks/>
         public void GetTransRecipientsAsync(string transactionID, object userState) {
            // Creates the completion delegate once.
            if ((this.GetTransRecipientsOperationCompleted == null)) {
                this.GetTransRecipientsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetTransRecipientsOperationCompleted);
            }
            // Returns before the recipient list is available.
            this.InvokeAsync("GetTransRecipients", new object[] {
                        transactionID}, this.GetTransRecipientsOperationCompleted, userState);
        }
        
        private void OnGetTransRecipientsOperationCompleted(object arg) {
            // The recipient array from GetTransRecipientsAsync reaches the caller only through GetTransRecipientsCompletedEvent.
            if ((this.GetTransRecipientsCompletedEvent != null)) {
                // Typed view of the completion argument.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // The array sits at index 0 of the forwarded Results.
                this.GetTransRecipientsCompletedEvent(this, new GetTransRecipientsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetSenderTransStatus", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public int GetSenderTransStatus(string transactionID, int senderID, int recipientID) {
            // Three arguments in the order transactionID, senderID, recipientID. For example,
            // ("t", 3, 9) is serialized as those three elements in that order.
            object[] results = this.Invoke("GetSenderTransStatus", new object[] {
                        transactionID,
                        senderID,
                        recipientID});
            // Returns the service's integer status as is.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetSenderTransStatus(string transactionID, int senderID, int recipientID, System.AsyncCallback callback, object asyncState) {
            // Same three arguments, then the callback and asyncState.
            return this.BeginInvoke("GetSenderTransStatus", new object[] {
                        transactionID,
                        senderID,
                        recipientID}, callback, asyncState);
        }
        
        /// <remarks/>
        public int EndGetSenderTransStatus(System.IAsyncResult asyncResult) {
            // Completes the call and rethrows any fault.
            object[] results = this.EndInvoke(asyncResult);
            // Unboxes the result.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void GetSenderTransStatusAsync(string transactionID, int senderID, int recipientID) {
            // Null userState overload.
            this.GetSenderTransStatusAsync(transactionID, senderID, recipientID, null);
        }
        
        /// <remarks/>
        public void GetSenderTransStatusAsync(string transactionID, int senderID, int recipientID, object userState) {
            // Per-proxy delegate, created once.
            if ((this.GetSenderTransStatusOperationCompleted == null)) {
                this.GetSenderTransStatusOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetSenderTransStatusOperationCompleted);
            }
            // Argument order matches the blocking GetSenderTransStatus.
            this.InvokeAsync("GetSenderTransStatus", new object[] {
                        transactionID,
                        senderID,
                        recipientID}, this.GetSenderTransStatusOperationCompleted, userState);
        }
        
        private void OnGetSenderTransStatusOperationCompleted(object arg) {
            // GetSenderTransStatusCompletedEvent must be set before GetSenderTransStatusAsync, or its result is dropped.
            if ((this.GetSenderTransStatusCompletedEvent != null)) {
                // Cast of the callback argument.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Forwards the result and status fields to the handler.
                this.GetSenderTransStatusCompletedEvent(this, new GetSenderTransStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/UpdateTransRecipientStatus", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int UpdateTransRecipientStatus(string transactionID, string transactionStatus, int recipientID, string notes) {
            
            // Four arguments in order: transactionID, transactionStatus, recipientID, notes.
            // transactionStatus is sent as a string here, while the status queries return an int.
            object[] results = this.Invoke("UpdateTransRecipientStatus", new object[] {
                        transactionID,
                        transactionStatus,
                        recipientID,
                        notes});
            // Returns the service's integer reply to the update without checking it.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginUpdateTransRecipientStatus(string transactionID, string transactionStatus, int recipientID, string notes, System.AsyncCallback callback, object asyncState) {
            // Non-blocking update with the same four arguments in the same order.
            return this.BeginInvoke("UpdateTransRecipientStatus", new object[] {
                        transactionID,
                        transactionStatus,
                        recipientID,
                        notes}, callback, asyncState);
        }
        
        /// <remarks/>
        public int EndUpdateTransRecipientStatus(System.IAsyncResult asyncResult) {
            // Rethrows a fault from the update.
            object[] results = this.EndInvoke(asyncResult);
            // Unboxes the reply.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void UpdateTransRecipientStatusAsync(string transactionID, string transactionStatus, int recipientID, string notes) {
            // Forwards with a null userState.
            this.UpdateTransRecipientStatusAsync(transactionID, transactionStatus, recipientID, notes, null);
        }
        
        /// <remarks/>
        public void UpdateTransRecipientStatusAsync(string transactionID, string transactionStatus, int recipientID, string notes, object userState) {
            // Lazily creates the completion delegate.
            if ((this.UpdateTransRecipientStatusOperationCompleted == null)) {
                this.UpdateTransRecipientStatusOperationCompleted = new System.Threading.SendOrPostCallback(this.OnUpdateTransRecipientStatusOperationCompleted);
            }
            // Same argument order as the blocking update.
            this.InvokeAsync("UpdateTransRecipientStatus", new object[] {
                        transactionID,
                        transactionStatus,
                        recipientID,
                        notes}, this.UpdateTransRecipientStatusOperationCompleted, userState);
        }
        
        private void OnUpdateTransRecipientStatusOperationCompleted(object arg) {
            // UpdateTransRecipientStatusCompletedEvent must be set before UpdateTransRecipientStatusAsync to learn the outcome of that
            // update.
            if ((this.UpdateTransRecipientStatusCompletedEvent != null)) {
                // Typed completion data.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // The handler receives the reply code or the error.
                this.UpdateTransRecipientStatusCompletedEvent(this, new UpdateTransRecipientStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/CreateNewTransaction", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public string CreateNewTransaction(int senderId, int[] arrRecipientIds, int[] arrDepartmentIds, VirtualNetworkBE VirtualBE, string ConfirmComments, int maxFileDuration) {
            
            // Six arguments in declaration order. The two int arrays and the VirtualNetworkBE
            // object are serialized with the rest into one CreateNewTransaction request, and
            // maxFileDuration is passed on without range checks.
            object[] results = this.Invoke("CreateNewTransaction", new object[] {
                        senderId,
                        arrRecipientIds,
                        arrDepartmentIds,
                        VirtualBE,
                        ConfirmComments,
                        maxFileDuration});

            // Returns the string id produced by the service. Later calls such as
            // GetTransactionStatus and UploadFileFTP take a transaction id string as their first
            // argument.
            return ((string)(results[0]));
            
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginCreateNewTransaction(int senderId, int[] arrRecipientIds, int[] arrDepartmentIds, VirtualNetworkBE VirtualBE, string ConfirmComments, int maxFileDuration, System.AsyncCallback callback, object asyncState) {
            // Non-blocking create with the same six arguments.
            return this.BeginInvoke("CreateNewTransaction", new object[] {
                        senderId,
                        arrRecipientIds,
                        arrDepartmentIds,
                        VirtualBE,
                        ConfirmComments,
                        maxFileDuration}, callback, asyncState);
        }
        
        /// <remarks/>
        public string EndCreateNewTransaction(System.IAsyncResult asyncResult) {
            // A fault from the create is raised here. If this call is skipped, no id is obtained.
            object[] results = this.EndInvoke(asyncResult);
            // Casts the id string, passing null through unchanged.
            return ((string)(results[0]));
        }
        
        /// <remarks/>
         public void CreateNewTransactionAsync(int senderId, int[] arrRecipientIds, int[] arrDepartmentIds, VirtualNetworkBE VirtualBE, string ConfirmComments, int maxFileDuration) {
            // Null userState overload.
            this.CreateNewTransactionAsync(senderId, arrRecipientIds, arrDepartmentIds, VirtualBE, ConfirmComments, maxFileDuration, null);
        }
        
        /// <remarks/>
         public void CreateNewTransactionAsync(int senderId, int[] arrRecipientIds, int[] arrDepartmentIds, VirtualNetworkBE VirtualBE, string ConfirmComments, int maxFileDuration, object userState) {
            // Creates the completion delegate once.
            if ((this.CreateNewTransactionOperationCompleted == null)) {
                this.CreateNewTransactionOperationCompleted = new System.Threading.SendOrPostCallback(this.OnCreateNewTransactionOperationCompleted);
            }
            // Same argument order as the blocking CreateNewTransaction.
            this.InvokeAsync("CreateNewTransaction", new object[] {
                        senderId,
                        arrRecipientIds,
                        arrDepartmentIds,
                        VirtualBE,
                        ConfirmComments,
                        maxFileDuration}, this.CreateNewTransactionOperationCompleted, userState);
        }
        
        private void OnCreateNewTransactionOperationCompleted(object arg) {
            // If CreateNewTransactionCompletedEvent is null, the new transaction id from the async create is lost. The transaction
            // still exists on the server, but the caller has no id to reach it.
            if ((this.CreateNewTransactionCompletedEvent != null)) {
                // Restores the completion data type.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // The new id sits at index 0 of Results, beside any Error.
                this.CreateNewTransactionCompletedEvent(this, new CreateNewTransactionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetAvailableTransactions", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("GetAvailableTransactionsResult")]
        public TRUCoreTransaction[] GetAvailableTransactions(int userId) {
            
            // Sends the user id. GetAvailableTransactionsResult is mapped to the returned array.
            object[] results = this.Invoke("GetAvailableTransactions", new object[] {
                        userId});

            // A null array is passed through unchanged. Callers should test for it before
            // iterating.
            return ((TRUCoreTransaction[])(results[0]));
            
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetAvailableTransactions(int userId, System.AsyncCallback callback, object asyncState) {
            // Starts the list query without blocking.
            return this.BeginInvoke("GetAvailableTransactions", new object[] {
                        userId}, callback, asyncState);
        }
        
        /// <remarks/>
        public TRUCoreTransaction[] EndGetAvailableTransactions(System.IAsyncResult asyncResult) {
            // Rethrows failures from the query.
            object[] results = this.EndInvoke(asyncResult);
            // Same cast as the blocking form.
            return ((TRUCoreTransaction[])(results[0]));
        }
        
        /// <remarks/>
        public void GetAvailableTransactionsAsync(int userId) {
            // Null userState overload.
            this.GetAvailableTransactionsAsync(userId, null);
        }
        
        /// <remarks/>
        public void GetAvailableTransactionsAsync(int userId, object userState) {
            // Per-proxy delegate, created on first use.
            if ((this.GetAvailableTransactionsOperationCompleted == null)) {
                this.GetAvailableTransactionsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAvailableTransactionsOperationCompleted);
            }
            // The list arrives through the completion method.
            this.InvokeAsync("GetAvailableTransactions", new object[] {
                        userId}, this.GetAvailableTransactionsOperationCompleted, userState);
        }
        
        private void OnGetAvailableTransactionsOperationCompleted(object arg) {
            // The transaction list from the async call is delivered only through GetAvailableTransactionsCompletedEvent.
            if ((this.GetAvailableTransactionsCompletedEvent != null)) {
                // Typed view of the completion argument.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Forwards the array and status fields.
                this.GetAvailableTransactionsCompletedEvent(this, new GetAvailableTransactionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/UploadFileFTP", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public int[] UploadFileFTP(string transactionId, int userId, string[] filesName) {
            
            // Sends the transaction id, the user id and the file name array in that order. Only
            // the names are part of this request, and no file content is sent here.
            object[] results = this.Invoke("UploadFileFTP", new object[] {
                        transactionId,
                        userId,
                        filesName});

            // Returns the int array from the service as is. This code does not match its entries
            // to the names sent, so any such link is defined by the service.
            return ((int[])(results[0]));
            
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginUploadFileFTP(string transactionId, int userId, string[] filesName, System.AsyncCallback callback, object asyncState) {
            // Non-blocking form with the same three arguments.
            return this.BeginInvoke("UploadFileFTP", new object[] {
                        transactionId,
                        userId,
                        filesName}, callback, asyncState);
        }
        
        /// <remarks/>
        public int[] EndUploadFileFTP(System.IAsyncResult asyncResult) {
            // Rethrows faults from the upload request.
            object[] results = this.EndInvoke(asyncResult);
            // Same cast as the blocking form.
            return ((int[])(results[0]));
        }
        
        /// <remarks/>
        public void UploadFileFTPAsync(string transactionId, int userId, string[] filesName) {
            // Null userState overload.
            this.UploadFileFTPAsync(transactionId, userId, filesName, null);
        }
        
        /// <remarks/>
        public void UploadFileFTPAsync(string transactionId, int userId, string[] filesName, object userState) {
            // Delegate created once per proxy.
            if ((this.UploadFileFTPOperationCompleted == null)) {
                this.UploadFileFTPOperationCompleted = new System.Threading.SendOrPostCallback(this.OnUploadFileFTPOperationCompleted);
            }
            // Same argument order as the blocking UploadFileFTP.
            this.InvokeAsync("UploadFileFTP", new object[] {
                        transactionId,
                        userId,
                        filesName}, this.UploadFileFTPOperationCompleted, userState);
        }
        
        private void OnUploadFileFTPOperationCompleted(object arg) {
            // The upload results from UploadFileFTPAsync reach the caller only through UploadFileFTPCompletedEvent.
            if ((this.UploadFileFTPCompletedEvent != null)) {
                // Typed completion data.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // The int array sits at index 0 of the forwarded Results.
                this.UploadFileFTPCompletedEvent(this, new UploadFileFTPCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/AsyncUploadFileFTP", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void AsyncUploadFileFTP(string transactionId, int userId, string[] filesName) {
            // Same arguments as UploadFileFTP, but the operation returns nothing, so the result
            // array is discarded. The call still blocks until the response arrives and throws on a
            // SOAP fault.
            this.Invoke("AsyncUploadFileFTP", new object[] {
                        transactionId,
                        userId,
                        filesName});

        }
        
        /// <remarks/>
        public System.IAsyncResult BeginAsyncUploadFileFTP(string transactionId, int userId, string[] filesName, System.AsyncCallback callback, object asyncState) {
            // Non-blocking start. EndAsyncUploadFileFTP must still be called to observe an error.
            return this.BeginInvoke("AsyncUploadFileFTP", new object[] {
                        transactionId,
                        userId,
                        filesName}, callback, asyncState);
        }
        
        /// <remarks/>
        public void EndAsyncUploadFileFTP(System.IAsyncResult asyncResult) {
            // EndInvoke is called only to wait for completion and to rethrow errors, because there
            // is no value to return.
            this.EndInvoke(asyncResult);
        }
        
        /// <remarks/>
        public void AsyncUploadFileFTPAsync(string transactionId, int userId, string[] filesName) {
            // Null userState overload.
            this.AsyncUploadFileFTPAsync(transactionId, userId, filesName, null);
        }
        
        /// <remarks/>
        public void AsyncUploadFileFTPAsync(string transactionId, int userId, string[] filesName, object userState) {
            // Delegate created on first use.
            if ((this.AsyncUploadFileFTPOperationCompleted == null)) {
                this.AsyncUploadFileFTPOperationCompleted = new System.Threading.SendOrPostCallback(this.OnAsyncUploadFileFTPOperationCompleted);
            }
            // Same three arguments as the blocking form.
            this.InvokeAsync("AsyncUploadFileFTP", new object[] {
                        transactionId,
                        userId,
                        filesName}, this.AsyncUploadFileFTPOperationCompleted, userState);
        }
        
        private void OnAsyncUploadFileFTPOperationCompleted(object arg) {
            // AsyncUploadFileFTPCompletedEvent is the only way to learn that AsyncUploadFileFTPAsync failed, because this
            // operation returns no value.
            if ((this.AsyncUploadFileFTPCompletedEvent != null)) {
                // Cast of the callback argument.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Uses the plain AsyncCompletedEventArgs, since the Results array carries no
                // return value for this operation. Only Error, Cancelled and UserState are passed.
                this.AsyncUploadFileFTPCompletedEvent(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
    }
}
