/*
 * A SOAP client proxy for web methods that assign users to or remove them from subscriptions, move
 * a user between locations, fetch a community's public or private key string, and page through
 * user records. Each web method is reachable four ways: a blocking call through Invoke, a
 * Begin/End pair that must be matched by passing the returned IAsyncResult back to End, an
 * event-based Async call, and a private handler that turns the library's InvokeCompletedEventArgs
 * into the event raised to subscribers. The Async path keeps two pieces of per-instance state for
 * each method: a lazily created SendOrPostCallback field and a public Completed event. Every call
 * style looks up the web method by the string name it passes, so the SOAP action and the
 * licenseInfoValue header declared on the blocking method apply to all four.
 */
namespace Aras.Webservices.TruCore {
    
    /// <remarks/>
    public partial class Service : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        /// <remarks/>
        public void GetAllAssignedUsersForSubscriptionAsync(int subscriptionid, int productId, int companyid, int locationid, object userState) {
            // The callback is built only on the first Async call for this method and then reused,
            // so later calls on the same proxy allocate no new delegate.
            if ((this.GetAllAssignedUsersForSubscriptionOperationCompleted == null)) {
                // InvokeAsync runs this callback through the synchronization context captured when
                // the call began, so a UI caller gets the completion back on its own thread.
                this.GetAllAssignedUsersForSubscriptionOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAllAssignedUsersForSubscriptionOperationCompleted);
            }
            // The argument array is positional and must follow the declared parameter order of the
            // named web method; swapping two ints here would still compile but send wrong values.
            this.InvokeAsync("GetAllAssignedUsersForSubscription", new object[] {
                        subscriptionid,
                        productId,
                        companyid,
                        locationid}, this.GetAllAssignedUsersForSubscriptionOperationCompleted, userState);
        }
        
        /// <summary>
        /// Receives the library's completion object and forwards it, unchanged in content, to the
        /// typed event of this operation.
        /// </summary>
        private void OnGetAllAssignedUsersForSubscriptionOperationCompleted(object arg) {
            // When GetAllAssignedUsersForSubscriptionCompleted is null the results and any error are discarded.
            if ((this.GetAllAssignedUsersForSubscriptionCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // The raw Results array is handed over whole; the typed event args class is what
                // pulls the return value out of it.
                this.GetAllAssignedUsersForSubscriptionCompleted(this, new GetAllAssignedUsersForSubscriptionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// The request is wrapped in an element named after the method, with literal encoding and
        /// the request and response elements qualified by the same namespace as the SOAP action.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/AssignUsersToSubsription", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public void AssignUsersToSubsription(string listOfUserId, int subscriptionId, int locationId, int productId, int loggedInUserId) {
            // The method returns nothing, so the result array from Invoke is ignored; a server
            // fault still surfaces here as an exception thrown from Invoke.
            this.Invoke("AssignUsersToSubsription", new object[] {
                        listOfUserId,
                        subscriptionId,
                        locationId,
                        productId,
                        loggedInUserId});
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginAssignUsersToSubsription(string listOfUserId, int subscriptionId, int locationId, int productId, int loggedInUserId, System.AsyncCallback callback, object asyncState) {
            // The call does not block; the caller must later pass the returned IAsyncResult to
            // EndAssignUsersToSubsription to learn whether the call succeeded.
            return this.BeginInvoke("AssignUsersToSubsription", new object[] {
                        listOfUserId,
                        subscriptionId,
                        locationId,
                        productId,
                        loggedInUserId}, callback, asyncState);
        }
        
        /// <remarks/>
        public void EndAssignUsersToSubsription(System.IAsyncResult asyncResult) {
            // EndInvoke blocks until the call finishes and rethrows any failure; there is no
            // return value to read.
            this.EndInvoke(asyncResult);
        }
        
        /// <remarks/>
        public void AssignUsersToSubsriptionAsync(string listOfUserId, int subscriptionId, int locationId, int productId, int loggedInUserId) {
            // Passing null as userState means completion handlers cannot tell overlapping calls of
            // this method apart by UserState, and CancelAsync cannot target just this one.
            this.AssignUsersToSubsriptionAsync(listOfUserId, subscriptionId, locationId, productId, loggedInUserId, null);
        }
        
        /// <remarks/>
        public void AssignUsersToSubsriptionAsync(string listOfUserId, int subscriptionId, int locationId, int productId, int loggedInUserId, object userState) {
            // Same lazy setup as the other Async methods; the delegate is shared by every
            // AssignUsersToSubsription call made on this proxy.
            if ((this.AssignUsersToSubsriptionOperationCompleted == null)) {
                this.AssignUsersToSubsriptionOperationCompleted = new System.Threading.SendOrPostCallback(this.OnAssignUsersToSubsriptionOperationCompleted);
            }
            // The five values travel in the same order as the blocking overload, ending with the
            // id of the user making the change.
            this.InvokeAsync("AssignUsersToSubsription", new object[] {
                        listOfUserId,
                        subscriptionId,
                        locationId,
                        productId,
                        loggedInUserId}, this.AssignUsersToSubsriptionOperationCompleted, userState);
        }
        
        /// <summary>
        /// Because the web method has no return value, the plain AsyncCompletedEventArgs carries
        /// only Error, Cancelled and UserState.
        /// </summary>
        private void OnAssignUsersToSubsriptionOperationCompleted(object arg) {
            // When AssignUsersToSubsriptionCompleted is null the completion is dropped without notice, and a failed call's Error
            // is lost along with it.
            if ((this.AssignUsersToSubsriptionCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.AssignUsersToSubsriptionCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// Same binding as the assign call, but it names the removal action, and the parameter list
        /// is identical.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/DeAssignUsersFromSubsription", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public void DeAssignUsersFromSubsription(string listOfUserId, int subscriptionId, int locationId, int productId, int loggedInUserId) {
            // Takes the same five values as AssignUsersToSubsription, so a caller can undo an
            // assignment by repeating the arguments it passed there.
            this.Invoke("DeAssignUsersFromSubsription", new object[] {
                        listOfUserId,
                        subscriptionId,
                        locationId,
                        productId,
                        loggedInUserId});
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginDeAssignUsersFromSubsription(string listOfUserId, int subscriptionId, int locationId, int productId, int loggedInUserId, System.AsyncCallback callback, object asyncState) {
            // Must be paired with EndDeAssignUsersFromSubsription on the returned IAsyncResult to
            // observe errors.
            return this.BeginInvoke("DeAssignUsersFromSubsription", new object[] {
                        listOfUserId,
                        subscriptionId,
                        locationId,
                        productId,
                        loggedInUserId}, callback, asyncState);
        }
        
        /// <remarks/>
        public void EndDeAssignUsersFromSubsription(System.IAsyncResult asyncResult) {
            // Rethrows a failed call's exception; a completed void call just returns.
            this.EndInvoke(asyncResult);
        }
        
        /// <remarks/>
        public void DeAssignUsersFromSubsriptionAsync(string listOfUserId, int subscriptionId, int locationId, int productId, int loggedInUserId) {
            // Forwards with a null userState, so concurrent calls cannot be distinguished in the
            // completed event.
            this.DeAssignUsersFromSubsriptionAsync(listOfUserId, subscriptionId, locationId, productId, loggedInUserId, null);
        }
        
        /// <remarks/>
        public void DeAssignUsersFromSubsriptionAsync(string listOfUserId, int subscriptionId, int locationId, int productId, int loggedInUserId, object userState) {
            // Lazily creates the shared completion delegate on first use.
            if ((this.DeAssignUsersFromSubsriptionOperationCompleted == null)) {
                this.DeAssignUsersFromSubsriptionOperationCompleted = new System.Threading.SendOrPostCallback(this.OnDeAssignUsersFromSubsriptionOperationCompleted);
            }
            this.InvokeAsync("DeAssignUsersFromSubsription", new object[] {
                        listOfUserId,
                        subscriptionId,
                        locationId,
                        productId,
                        loggedInUserId}, this.DeAssignUsersFromSubsriptionOperationCompleted, userState);
        }
        
        /// <summary>
        /// With no subscriber on DeAssignUsersFromSubsriptionCompleted the outcome, including any
        /// Error, is discarded.
        /// </summary>
        private void OnDeAssignUsersFromSubsriptionOperationCompleted(object arg) {
            if ((this.DeAssignUsersFromSubsriptionCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Only Error, Cancelled and UserState are passed on, since there is no result to
                // report.
                this.DeAssignUsersFromSubsriptionCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// Moves one user from one location to another; the request names both the old and the new
        /// location.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/ChangeUserLocation", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public void ChangeUserLocation(int userid, int newLocationid, int oldLocationId, int loggedInUserId) {
            // Order is user, new location, old location, acting user; putting the two location ids
            // in the wrong order still matches the signature.
            this.Invoke("ChangeUserLocation", new object[] {
                        userid,
                        newLocationid,
                        oldLocationId,
                        loggedInUserId});
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginChangeUserLocation(int userid, int newLocationid, int oldLocationId, int loggedInUserId, System.AsyncCallback callback, object asyncState) {
            // Start of the Begin/End pair; EndChangeUserLocation must be called with the returned
            // IAsyncResult.
            return this.BeginInvoke("ChangeUserLocation", new object[] {
                        userid,
                        newLocationid,
                        oldLocationId,
                        loggedInUserId}, callback, asyncState);
        }
        
        /// <remarks/>
        public void EndChangeUserLocation(System.IAsyncResult asyncResult) {
            // Blocks until the server replies and rethrows any failure.
            this.EndInvoke(asyncResult);
        }
        
        /// <remarks/>
        public void ChangeUserLocationAsync(int userid, int newLocationid, int oldLocationId, int loggedInUserId) {
            // Uses a null userState, so the completed event cannot match the reply to a particular
            // call.
            this.ChangeUserLocationAsync(userid, newLocationid, oldLocationId, loggedInUserId, null);
        }
        
        /// <remarks/>
        public void ChangeUserLocationAsync(int userid, int newLocationid, int oldLocationId, int loggedInUserId, object userState) {
            // The delegate is created once and reused for later ChangeUserLocation calls on this
            // proxy.
            if ((this.ChangeUserLocationOperationCompleted == null)) {
                this.ChangeUserLocationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnChangeUserLocationOperationCompleted);
            }
            this.InvokeAsync("ChangeUserLocation", new object[] {
                        userid,
                        newLocationid,
                        oldLocationId,
                        loggedInUserId}, this.ChangeUserLocationOperationCompleted, userState);
        }
        
        /// <summary>
        /// With no subscriber the completion and any Error are lost.
        /// </summary>
        private void OnChangeUserLocationOperationCompleted(object arg) {
            if ((this.ChangeUserLocationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.ChangeUserLocationCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// Returns the community's public key exactly as the server sends it, as a string; no
        /// parsing happens here.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetCommunityPublicKey", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public string GetCommunityPublicKey(int CommunityId) {
            // Invoke returns the response's output values as an array; this method's single return
            // value sits at index 0.
            object[] results = this.Invoke("GetCommunityPublicKey", new object[] {
                        CommunityId});
            // A nil result element comes back as null; any other type in the slot would throw
            // InvalidCastException.
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetCommunityPublicKey(int CommunityId, System.AsyncCallback callback, object asyncState) {
            // Pair with EndGetCommunityPublicKey to retrieve the string.
            return this.BeginInvoke("GetCommunityPublicKey", new object[] {
                        CommunityId}, callback, asyncState);
        }
        
        /// <remarks/>
        public string EndGetCommunityPublicKey(System.IAsyncResult asyncResult) {
            // EndInvoke rethrows a failed call's exception before the result is read.
            object[] results = this.EndInvoke(asyncResult);
            // Same index-0 cast as the blocking call.
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public void GetCommunityPublicKeyAsync(int CommunityId) {
            // Convenience overload with a null userState.
            this.GetCommunityPublicKeyAsync(CommunityId, null);
        }
        
        /// <remarks/>
        public void GetCommunityPublicKeyAsync(int CommunityId, object userState) {
            // Lazily creates the completion delegate for this method.
            if ((this.GetCommunityPublicKeyOperationCompleted == null)) {
                this.GetCommunityPublicKeyOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetCommunityPublicKeyOperationCompleted);
            }
            this.InvokeAsync("GetCommunityPublicKey", new object[] {
                        CommunityId}, this.GetCommunityPublicKeyOperationCompleted, userState);
        }
        
        /// <summary>
        /// Forwards the results to GetCommunityPublicKeyCompletedEventArgs, which reads the key
        /// from the Results array.
        /// </summary>
        private void OnGetCommunityPublicKeyOperationCompleted(object arg) {
            if ((this.GetCommunityPublicKeyCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetCommunityPublicKeyCompleted(this, new GetCommunityPublicKeyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// Same shape as the public-key call, but the private key string returned by the server
        /// passes through this proxy's memory and events.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetCommunityPrivateKey", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public string GetCommunityPrivateKey(int CommunityId) {
            // The single community id is the only argument; the returned string is taken from
            // index 0.
            object[] results = this.Invoke("GetCommunityPrivateKey", new object[] {
                        CommunityId});
            // The result is cast to string; a null element returns null.
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetCommunityPrivateKey(int CommunityId, System.AsyncCallback callback, object asyncState) {
            // Pair with EndGetCommunityPrivateKey on the returned IAsyncResult.
            return this.BeginInvoke("GetCommunityPrivateKey", new object[] {
                        CommunityId}, callback, asyncState);
        }
        
        /// <remarks/>
        public string EndGetCommunityPrivateKey(System.IAsyncResult asyncResult) {
            // Rethrows a failure from the asynchronous call before reading the result.
            object[] results = this.EndInvoke(asyncResult);
            // Reads the key from index 0 of the output values.
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public void GetCommunityPrivateKeyAsync(int CommunityId) {
            // Forwards with a null userState.
            this.GetCommunityPrivateKeyAsync(CommunityId, null);
        }
        
        /// <remarks/>
        public void GetCommunityPrivateKeyAsync(int CommunityId, object userState) {
            // Lazily creates and caches the completion delegate.
            if ((this.GetCommunityPrivateKeyOperationCompleted == null)) {
                this.GetCommunityPrivateKeyOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetCommunityPrivateKeyOperationCompleted);
            }
            this.InvokeAsync("GetCommunityPrivateKey", new object[] {
                        CommunityId}, this.GetCommunityPrivateKeyOperationCompleted, userState);
        }
        
        /// <summary>
        /// A handler subscribed to GetCommunityPrivateKeyCompleted receives the private key in its
        /// event args.
        /// </summary>
        private void OnGetCommunityPrivateKeyOperationCompleted(object arg) {
            if ((this.GetCommunityPrivateKeyCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetCommunityPrivateKeyCompleted(this, new GetCommunityPrivateKeyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// Reads the response element named GetAllUsersForCompleteUpdateResult and deserializes it
        /// as an array of UserBE.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetAllUsersForCompleteUpdate", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [return: System.Xml.Serialization.XmlElementAttribute("GetAllUsersForCompleteUpdateResult")]
        public UserBE[] GetAllUsersForCompleteUpdate(int startRecrod, int recordCount) {
            // The two values define a page, a starting record and how many to return; they are
            // sent without any local check, so negative or zero counts reach the server as given.
            object[] results = this.Invoke("GetAllUsersForCompleteUpdate", new object[] {
                        startRecrod,
                        recordCount});
            // The array elements are UserBE, which derives from the abstract BusinessEntity and so
            // carries its record ids, table name and operation fields.
            return ((UserBE[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetAllUsersForCompleteUpdate(int startRecrod, int recordCount, System.AsyncCallback callback, object asyncState) {
            // Pair with EndGetAllUsersForCompleteUpdate to get the page.
            return this.BeginInvoke("GetAllUsersForCompleteUpdate", new object[] {
                        startRecrod,
                        recordCount}, callback, asyncState);
        }
        
        /// <remarks/>
        public UserBE[] EndGetAllUsersForCompleteUpdate(System.IAsyncResult asyncResult) {
            // Rethrows a failed call before the array is read.
            object[] results = this.EndInvoke(asyncResult);
            // Same cast as the blocking call; a null element yields a null array.
            return ((UserBE[])(results[0]));
        }
        
        /// <remarks/>
        public void GetAllUsersForCompleteUpdateAsync(int startRecrod, int recordCount) {
            // Null userState, so overlapping page requests cannot be told apart on completion.
            this.GetAllUsersForCompleteUpdateAsync(startRecrod, recordCount, null);
        }
        
        /// <remarks/>
        public void GetAllUsersForCompleteUpdateAsync(int startRecrod, int recordCount, object userState) {
            // The delegate is created on first use and then shared by every page request made on
            // this proxy.
            if ((this.GetAllUsersForCompleteUpdateOperationCompleted == null)) {
                this.GetAllUsersForCompleteUpdateOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAllUsersForCompleteUpdateOperationCompleted);
            }
            // To read every user, a caller issues repeated calls, moving startRecrod forward by
            // recordCount each time.
            this.InvokeAsync("GetAllUsersForCompleteUpdate", new object[] {
                        startRecrod,
                        recordCount}, this.GetAllUsersForCompleteUpdateOperationCompleted, userState);
        }
        
        /// <summary>
        /// Without a subscriber the fetched page and any Error are dropped.
        /// </summary>
        private void OnGetAllUsersForCompleteUpdateOperationCompleted(object arg) {
            if ((this.GetAllUsersForCompleteUpdateCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // GetAllUsersForCompleteUpdateCompletedEventArgs reads the UserBE array from the
                // Results it receives.
                this.GetAllUsersForCompleteUpdateCompleted(this, new GetAllUsersForCompleteUpdateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        public new void CancelAsync(object userState) {
            // Forwards to the base class, which cancels the pending Async call registered under
            // this userState; its completed event then reports Cancelled as true.
            base.CancelAsync(userState);
        }
    }
}
