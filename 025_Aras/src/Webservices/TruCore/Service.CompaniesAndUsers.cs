/*
 * Client-side SOAP proxy that forwards calls for companies, locations, users and trading partners
 * to a remote web service through the SoapHttpClientProtocol base class. Each server operation has
 * a blocking form through Invoke, a Begin/End pair through BeginInvoke and EndInvoke, and an
 * event-based ...Async pair through InvokeAsync. The ...Async form completes in a private
 * On...OperationCompleted callback that raises the matching Completed event. All forms of one
 * operation send the same operation name, pack their arguments into an object array in signature
 * order, and read the return value back as the first element of the result array. Every operation
 * also sends the SOAP header held in the licenseInfoValue member at the moment the request goes
 * out. The per-operation completion delegates are created on first async use and then shared by
 * later calls.
 */
namespace Aras.Webservices.TruCore {
    using System;
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    using System.ComponentModel;
    
    public partial class Service : System.Web.Services.Protocols.SoapHttpClientProtocol {
        /// <summary>
        /// Each Completed event is raised from its operation's completion callback, on the context
        /// captured when the async call began.
        /// </summary>
        public event AssignUnAssignUsersToDepartmentCompletedEventHandler AssignUnAssignUsersToDepartmentCompleted;

        public event DeactivateDepartmentCompletedEventHandler DeactivateDepartmentCompleted;

        public event GetDepartmentsCompletedEventHandler GetDepartmentsCompleted;

        public event GetUsersInDepartmentCompletedEventHandler GetUsersInDepartmentCompleted;

        public event GetVNAvailableForLocationCompletedEventHandler GetVNAvailableForLocationCompleted;

        public event GetUsersForLocationOverVNCompletedEventHandler GetUsersForLocationOverVNCompleted;

        public event DisableUsersOnVNCompletedEventHandler DisableUsersOnVNCompleted;

        public event GetRolesEnumCompletedEventHandler GetRolesEnumCompleted;

        public event GetUserRolesInCompanyCompletedEventHandler GetUserRolesInCompanyCompleted;

        public event GetCompleteUpdateForLocationsCompletedEventHandler GetCompleteUpdateForLocationsCompleted;

        public event GetCompleteUpdateForUsersCompletedEventHandler GetCompleteUpdateForUsersCompleted;

        public event LogClientExcpetionCompletedEventHandler LogClientExcpetionCompleted;

        public event GetIncrementalUpdateCompletedEventHandler GetIncrementalUpdateCompleted;

        public event GetIncrementalUpdateForOEMCompletedEventHandler GetIncrementalUpdateForOEMCompleted;

        public event GetAvailableSubscriptionsForUserCompletedEventHandler GetAvailableSubscriptionsForUserCompleted;

        public event GetAllUnAssignedUsersForSubscriptionCompletedEventHandler GetAllUnAssignedUsersForSubscriptionCompleted;

        public event GetAllAssignedUsersForSubscriptionCompletedEventHandler GetAllAssignedUsersForSubscriptionCompleted;

        public event AssignUsersToSubsriptionCompletedEventHandler AssignUsersToSubsriptionCompleted;

        public event DeAssignUsersFromSubsriptionCompletedEventHandler DeAssignUsersFromSubsriptionCompleted;

        public event ChangeUserLocationCompletedEventHandler ChangeUserLocationCompleted;

        public event GetCommunityPublicKeyCompletedEventHandler GetCommunityPublicKeyCompleted;

        public event GetCommunityPrivateKeyCompletedEventHandler GetCommunityPrivateKeyCompleted;

        public event GetAllUsersForCompleteUpdateCompletedEventHandler GetAllUsersForCompleteUpdateCompleted;
        
        /// <summary>
        /// The SOAP header named by "licenseInfoValue" is sent with this call, so whatever that
        /// member holds when Invoke runs goes out with the request.
        /// </summary>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetFTPConnectionInfo", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public FTPConnectionInfo GetFTPConnectionInfo(bool IsANX) {
            // Parameters are sent in array order and matched to the wrapped request element by
            // position, so the array must follow the method signature.
            object[] results = this.Invoke("GetFTPConnectionInfo", new object[] {
                        IsANX});
            // The wrapped response carries the return value as the first entry; a null result
            // passes through the cast as null.
            return ((FTPConnectionInfo)(results[0]));
        }
        
        /// <summary>
        /// The callback and asyncState go to BeginInvoke unchanged; the result is read only by
        /// passing the returned IAsyncResult to EndGetFTPConnectionInfo.
        /// </summary>
        public System.IAsyncResult BeginGetFTPConnectionInfo(bool IsANX, System.AsyncCallback callback, object asyncState) {
            // BeginInvoke sends the same request as GetFTPConnectionInfo but returns at once; the
            // callback runs on whatever thread completes the request, not on the caller's
            // synchronization context as the ...Async form does.
            return this.BeginInvoke("GetFTPConnectionInfo", new object[] {
                        IsANX}, callback, asyncState);
        }
        
        /// <summary>
        /// If the request has not finished yet, this call blocks the caller until the response
        /// arrives or the request fails.
        /// </summary>
        public FTPConnectionInfo EndGetFTPConnectionInfo(System.IAsyncResult asyncResult) {
            // EndInvoke rethrows any fault or transport error from the call here rather than at
            // Begin.
            object[] results = this.EndInvoke(asyncResult);
            // Reads the result the same way as the blocking form, so callers get the same
            // FTPConnectionInfo value whichever path they take.
            return ((FTPConnectionInfo)(results[0]));
        }
        
        /// <summary>
        /// Convenience overload that forwards with a null userState, so the Completed handler later
        /// reads null from UserState.
        /// </summary>
        public void GetFTPConnectionInfoAsync(bool IsANX) {
            this.GetFTPConnectionInfoAsync(IsANX, null);
        }
        
        /// <summary>
        /// Any userState given here is carried unchanged into the Completed event's UserState,
        /// which lets a handler match a result to the call that started it when several calls are
        /// pending.
        /// </summary>
        public void GetFTPConnectionInfoAsync(bool IsANX, object userState) {
            // The completion delegate is created once and reused, so every later async call for
            // this operation shares one callback that raises GetFTPConnectionInfoCompleted.
            if ((this.GetFTPConnectionInfoOperationCompleted == null)) {
                // The delegate is bound to this instance, so completions always run
                // OnGetFTPConnectionInfoOperationCompleted on the proxy that issued the call.
                this.GetFTPConnectionInfoOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetFTPConnectionInfoOperationCompleted);
            }
            // InvokeAsync captures the synchronization context that is current here, so a call
            // made from a UI thread gets its completion posted back to that thread.
            this.InvokeAsync("GetFTPConnectionInfo", new object[] {
                        IsANX}, this.GetFTPConnectionInfoOperationCompleted, userState);
        }
        
        /// <summary>
        /// Runs once for each finished InvokeAsync call of this operation, whether it succeeded,
        /// failed or was cancelled; arg is the completion object that InvokeAsync built.
        /// </summary>
        private void OnGetFTPConnectionInfoOperationCompleted(object arg) {
            // With no subscriber the result of an async call, including any error, is dropped
            // without notice.
            if ((this.GetFTPConnectionInfoCompleted != null)) {
                // InvokeAsync hands back an InvokeCompletedEventArgs; Error and Cancelled are
                // passed on so handlers must check them before reading the result.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // The raw Results array, the Error, the Cancelled flag and the UserState are
                // handed to the typed event arguments in that order; the result is not unpacked
                // here.
                this.GetFTPConnectionInfoCompleted(this, new GetFTPConnectionInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <summary>
        /// The SOAPAction is taken from the attribute's URI, and the single argument is wrapped in
        /// an UpdateLocationDetails element in the given namespace, as literal XML that
        /// XmlSerializer produces from LocationBE.
        /// </summary>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/UpdateLocationDetails", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int UpdateLocationDetails(LocationBE locationBE) {
            // locationBE is not checked before sending, so whatever XmlSerializer writes for it,
            // including for a null reference, is what reaches the server.
            object[] results = this.Invoke("UpdateLocationDetails", new object[] {
                        locationBE});
            // Unboxing to int throws if the first result is null or of another type, unlike the
            // reference cast in GetFTPConnectionInfo.
            return ((int)(results[0]));
        }
        
        /// <summary>
        /// Sends the same request as UpdateLocationDetails; the int result can be read only through
        /// EndUpdateLocationDetails.
        /// </summary>
        public System.IAsyncResult BeginUpdateLocationDetails(LocationBE locationBE, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("UpdateLocationDetails", new object[] {
                        locationBE}, callback, asyncState);
        }
        
        public int EndUpdateLocationDetails(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Unboxes the same way as the blocking form, so a missing or non-int result throws
            // here at End and not when the call began.
            return ((int)(results[0]));
        }
        
        public void UpdateLocationDetailsAsync(LocationBE locationBE) {
            // A null userState leaves the call without a token, so it cannot be told apart from
            // other pending calls of the same operation.
            this.UpdateLocationDetailsAsync(locationBE, null);
        }
        
        /// <remarks/>
        public void UpdateLocationDetailsAsync(LocationBE locationBE, object userState) {
            // Lazy creation works the same way as in GetFTPConnectionInfoAsync; the first async
            // call of this operation allocates the callback and later calls reuse it.
            if ((this.UpdateLocationDetailsOperationCompleted == null)) {
                this.UpdateLocationDetailsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnUpdateLocationDetailsOperationCompleted);
            }
            // Argument packing matches the blocking form exactly, so any change to the parameter
            // list must be made in all four forms together.
            this.InvokeAsync("UpdateLocationDetails", new object[] {
                        locationBE}, this.UpdateLocationDetailsOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises UpdateLocationDetailsCompleted while the int result is still boxed inside
        /// Results; reading it is left to UpdateLocationDetailsCompletedEventArgs.
        /// </summary>
        private void OnUpdateLocationDetailsOperationCompleted(object arg) {
            if ((this.UpdateLocationDetailsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // If Error is set, Results is passed on as it arrived, so a handler that ignores
                // Error cannot rely on a meaningful value.
                this.UpdateLocationDetailsCompleted(this, new UpdateLocationDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/UpdateCompanyDetails", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int UpdateCompanyDetails(CompanyBE companyBE) {
            // companyBE is the only child of the wrapped UpdateCompanyDetails request; its XML
            // shape comes entirely from how XmlSerializer maps CompanyBE.
            object[] results = this.Invoke("UpdateCompanyDetails", new object[] {
                        companyBE});
            // Unboxes directly to int, so a null or non-int first result throws
            // InvalidCastException or NullReferenceException here instead of returning a default
            // value.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginUpdateCompanyDetails(CompanyBE companyBE, System.AsyncCallback callback, object asyncState) {
            // Starts the same UpdateCompanyDetails request without waiting; the callback and
            // asyncState are passed straight through to BeginInvoke.
            return this.BeginInvoke("UpdateCompanyDetails", new object[] {
                        companyBE}, callback, asyncState);
        }
        
        /// <remarks/>
        public int EndUpdateCompanyDetails(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Because EndInvoke rethrows the call's failure before this cast, a server fault and a
            // bad result type surface as different exceptions from this line.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void UpdateCompanyDetailsAsync(CompanyBE companyBE) {
            // Forwards with a null userState; only the two-argument overload below sends the
            // request.
            this.UpdateCompanyDetailsAsync(companyBE, null);
        }
        
        /// <remarks/>
        public void UpdateCompanyDetailsAsync(CompanyBE companyBE, object userState) {
            // The completion delegate is stored per operation, so UpdateCompanyDetails and
            // UpdateLocationDetails never share a callback even though both return int.
            if ((this.UpdateCompanyDetailsOperationCompleted == null)) {
                this.UpdateCompanyDetailsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnUpdateCompanyDetailsOperationCompleted);
            }
            // The request is queued and this method returns before any network traffic completes;
            // its outcome is visible only through UpdateCompanyDetailsCompleted.
            this.InvokeAsync("UpdateCompanyDetails", new object[] {
                        companyBE}, this.UpdateCompanyDetailsOperationCompleted, userState);
        }
        
        /// <summary>
        /// With no handler attached when the call completes, the outcome, including any Error, is
        /// discarded.
        /// </summary>
        private void OnUpdateCompanyDetailsOperationCompleted(object arg) {
            if ((this.UpdateCompanyDetailsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // UpdateCompanyDetailsCompletedEventArgs receives the same four values in the same
                // order as every other completion in this class.
                this.UpdateCompanyDetailsCompleted(this, new UpdateCompanyDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/searchTradingPartners", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object[] searchTradingPartners(int userId, string project, string company, string location, string department, string firstName, string lastName, string email, string phone) {
            // The nine arguments are positional: userId first, then the eight filter strings in
            // signature order. Because all eight are strings, swapping two of them still compiles
            // but sends each value under the wrong element name.
            object[] results = this.Invoke("searchTradingPartners", new object[] {
                        userId,
                        project,
                        company,
                        location,
                        department,
                        firstName,
                        lastName,
                        email,
                        phone});
            // The response is untyped: each element's runtime type is whatever XmlSerializer made
            // of it, so callers must test or cast every entry rather than assume a single type.
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginsearchTradingPartners(int userId, string project, string company, string location, string department, string firstName, string lastName, string email, string phone, System.AsyncCallback callback, object asyncState) {
            // Same nine values in the same order as the blocking call, followed by the callback
            // and asyncState that BeginInvoke takes separately from the parameter array.
            return this.BeginInvoke("searchTradingPartners", new object[] {
                        userId,
                        project,
                        company,
                        location,
                        department,
                        firstName,
                        lastName,
                        email,
                        phone}, callback, asyncState);
        }
        
        /// <remarks/>
        public object[] EndsearchTradingPartners(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Returns the same untyped array as searchTradingPartners; its element types are not
            // checked here.
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public void searchTradingPartnersAsync(int userId, string project, string company, string location, string department, string firstName, string lastName, string email, string phone) {
            // The shorter overload only adds a null userState; both overloads must keep the nine
            // search arguments in the same order.
            this.searchTradingPartnersAsync(userId, project, company, location, department, firstName, lastName, email, phone, null);
        }
        
        /// <remarks/>
        public void searchTradingPartnersAsync(int userId, string project, string company, string location, string department, string firstName, string lastName, string email, string phone, object userState) {
            // The lower-case operation name carries through to the delegate and callback names,
            // and it must match the server method exactly because it is the name passed to
            // InvokeAsync.
            if ((this.searchTradingPartnersOperationCompleted == null)) {
                this.searchTradingPartnersOperationCompleted = new System.Threading.SendOrPostCallback(this.OnsearchTradingPartnersOperationCompleted);
            }
            // The argument array is built fresh for each call, so later changes to the caller's
            // variables do not affect a request that is already pending.
            this.InvokeAsync("searchTradingPartners", new object[] {
                        userId,
                        project,
                        company,
                        location,
                        department,
                        firstName,
                        lastName,
                        email,
                        phone}, this.searchTradingPartnersOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raised on the captured context once the search finishes; the object array result stays
        /// inside Results until the typed event arguments read it.
        /// </summary>
        private void OnsearchTradingPartnersOperationCompleted(object arg) {
            if ((this.searchTradingPartnersCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.searchTradingPartnersCompleted(this, new searchTradingPartnersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetTradingPartners", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object[] GetTradingPartners(SenderFavouriteList senderFavouriteList) {
            // The whole SenderFavouriteList is serialized as the single request child; any
            // filtering it implies is done by the server, not here.
            object[] results = this.Invoke("GetTradingPartners", new object[] {
                        senderFavouriteList});
            // Like searchTradingPartners, the result is an untyped object array, so each entry
            // needs a type check before use.
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetTradingPartners(SenderFavouriteList senderFavouriteList, System.AsyncCallback callback, object asyncState) {
            // BeginGetTradingPartners sends exactly what GetTradingPartners sends; only the way
            // the result is collected differs.
            return this.BeginInvoke("GetTradingPartners", new object[] {
                        senderFavouriteList}, callback, asyncState);
        }
        
        /// <remarks/>
        public object[] EndGetTradingPartners(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // EndInvoke returns the whole result array, and only its first element, the list of
            // partners, is kept.
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public void GetTradingPartnersAsync(SenderFavouriteList senderFavouriteList) {
            // Forwards with a null userState to the overload that does the work.
            this.GetTradingPartnersAsync(senderFavouriteList, null);
        }
        
        /// <remarks/>
        public void GetTradingPartnersAsync(SenderFavouriteList senderFavouriteList, object userState) {
            // Created on first use and kept for the lifetime of the proxy, so every later
            // GetTradingPartnersAsync call completes through the same callback.
            if ((this.GetTradingPartnersOperationCompleted == null)) {
                this.GetTradingPartnersOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetTradingPartnersOperationCompleted);
            }
            // The single argument is wrapped in an object array even though there is only one
            // parameter, because InvokeAsync always takes its arguments as an array.
            this.InvokeAsync("GetTradingPartners", new object[] {
                        senderFavouriteList}, this.GetTradingPartnersOperationCompleted, userState);
        }
        
        /// <summary>
        /// GetTradingPartnersCompleted fires once per call; the handler must compare UserState to
        /// tell overlapping calls apart.
        /// </summary>
        private void OnGetTradingPartnersOperationCompleted(object arg) {
            if ((this.GetTradingPartnersCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetTradingPartnersCompleted(this, new GetTradingPartnersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetTradingPartnersByCommunityID", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object[] GetTradingPartnersByCommunityID(SenderFavouriteList senderFavouriteList, int communityId) {
            // The order is senderFavouriteList then communityId, matching the signature;
            // communityId is boxed into the array as an int.
            object[] results = this.Invoke("GetTradingPartnersByCommunityID", new object[] {
                        senderFavouriteList,
                        communityId});
            // Returns the untyped object array taken from the first result slot, exactly as
            // GetTradingPartners does.
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetTradingPartnersByCommunityID(SenderFavouriteList senderFavouriteList, int communityId, System.AsyncCallback callback, object asyncState) {
            // Starts the same two-argument request without blocking;
            // EndGetTradingPartnersByCommunityID must be called with the IAsyncResult returned
            // here.
            return this.BeginInvoke("GetTradingPartnersByCommunityID", new object[] {
                        senderFavouriteList,
                        communityId}, callback, asyncState);
        }
        
        /// <remarks/>
        public object[] EndGetTradingPartnersByCommunityID(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Same first-slot cast as the blocking form; an error from the server is raised by
            // EndInvoke before this line runs.
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public void GetTradingPartnersByCommunityIDAsync(SenderFavouriteList senderFavouriteList, int communityId) {
            // Forwards both arguments plus a null userState.
            this.GetTradingPartnersByCommunityIDAsync(senderFavouriteList, communityId, null);
        }
        
        /// <remarks/>
        public void GetTradingPartnersByCommunityIDAsync(SenderFavouriteList senderFavouriteList, int communityId, object userState) {
            // This callback is kept separate from GetTradingPartnersAsync's, so the two operations
            // raise their own Completed events even though both return object arrays.
            if ((this.GetTradingPartnersByCommunityIDOperationCompleted == null)) {
                this.GetTradingPartnersByCommunityIDOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetTradingPartnersByCommunityIDOperationCompleted);
            }
            // Packs both arguments in signature order; adding a parameter means updating this
            // array, the blocking form and the Begin form together.
            this.InvokeAsync("GetTradingPartnersByCommunityID", new object[] {
                        senderFavouriteList,
                        communityId}, this.GetTradingPartnersByCommunityIDOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises GetTradingPartnersByCommunityIDCompleted with the untouched InvokeAsync outcome.
        /// </summary>
        private void OnGetTradingPartnersByCommunityIDOperationCompleted(object arg) {
            if ((this.GetTradingPartnersByCommunityIDCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetTradingPartnersByCommunityIDCompleted(this, new GetTradingPartnersByCommunityIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/AddTradingPartners", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int AddTradingPartners(SenderFavouriteList senderFavouriteList) {
            // The list is sent as one serialized object, and the int from the first result slot is
            // returned without interpretation.
            object[] results = this.Invoke("AddTradingPartners", new object[] {
                        senderFavouriteList});
            // Unboxing throws if the server sends back no value, so this line never silently
            // returns zero for a missing result.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginAddTradingPartners(SenderFavouriteList senderFavouriteList, System.AsyncCallback callback, object asyncState) {
            // Non-blocking counterpart of AddTradingPartners; the boxed int is recovered only in
            // EndAddTradingPartners.
            return this.BeginInvoke("AddTradingPartners", new object[] {
                        senderFavouriteList}, callback, asyncState);
        }
        
        /// <remarks/>
        public int EndAddTradingPartners(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Same unboxing as the blocking form; both forms must stay in step if the return type
            // ever changes.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void AddTradingPartnersAsync(SenderFavouriteList senderFavouriteList) {
            // Forwards with a null userState to the full overload.
            this.AddTradingPartnersAsync(senderFavouriteList, null);
        }
        
        /// <remarks/>
        public void AddTradingPartnersAsync(SenderFavouriteList senderFavouriteList, object userState) {
            // The delegate is created once; a proxy that never calls AddTradingPartnersAsync never
            // allocates it.
            if ((this.AddTradingPartnersOperationCompleted == null)) {
                this.AddTradingPartnersOperationCompleted = new System.Threading.SendOrPostCallback(this.OnAddTradingPartnersOperationCompleted);
            }
            // The list reference, not a copy made here, is what gets serialized when the request
            // is written.
            this.InvokeAsync("AddTradingPartners", new object[] {
                        senderFavouriteList}, this.AddTradingPartnersOperationCompleted, userState);
        }
        
        /// <summary>
        /// Hands the outcome of AddTradingPartners to any attached handlers on the context captured
        /// when the call began.
        /// </summary>
        private void OnAddTradingPartnersOperationCompleted(object arg) {
            if ((this.AddTradingPartnersCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.AddTradingPartnersCompleted(this, new AddTradingPartnersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/RemoveTradingPartners", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int RemoveTradingPartners(RecipientUserDetails[] recipientUserDetails) {
            // The array is wrapped as the only element of a new object array. Passing
            // recipientUserDetails to Invoke directly would compile, through array covariance, yet
            // treat each RecipientUserDetails as a separate parameter; three recipients would
            // become three arguments instead of one.
            object[] results = this.Invoke("RemoveTradingPartners", new object[] {
                        recipientUserDetails});
            // Returns the int from the first result slot without interpreting it.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginRemoveTradingPartners(RecipientUserDetails[] recipientUserDetails, System.AsyncCallback callback, object asyncState) {
            // The same one-element wrapping of the array is needed here, for the same reason as in
            // RemoveTradingPartners.
            return this.BeginInvoke("RemoveTradingPartners", new object[] {
                        recipientUserDetails}, callback, asyncState);
        }
        
        /// <remarks/>
        public int EndRemoveTradingPartners(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // EndInvoke rethrows any failure of the removal; only a successful call reaches this
            // unboxing.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void RemoveTradingPartnersAsync(RecipientUserDetails[] recipientUserDetails) {
            // Forwards the array with a null userState.
            this.RemoveTradingPartnersAsync(recipientUserDetails, null);
        }
        
        /// <remarks/>
        public void RemoveTradingPartnersAsync(RecipientUserDetails[] recipientUserDetails, object userState) {
            // The callback is created on the first RemoveTradingPartnersAsync call and reused for
            // every later one.
            if ((this.RemoveTradingPartnersOperationCompleted == null)) {
                this.RemoveTradingPartnersOperationCompleted = new System.Threading.SendOrPostCallback(this.OnRemoveTradingPartnersOperationCompleted);
            }
            // The array keeps its one-element wrapping here too; without it the recipients would
            // be spread out as separate arguments.
            this.InvokeAsync("RemoveTradingPartners", new object[] {
                        recipientUserDetails}, this.RemoveTradingPartnersOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises RemoveTradingPartnersCompleted; the int result remains boxed in Results.
        /// </summary>
        private void OnRemoveTradingPartnersOperationCompleted(object arg) {
            if ((this.RemoveTradingPartnersCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.RemoveTradingPartnersCompleted(this, new RemoveTradingPartnersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetCompanyDetails", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public CompanyBE GetCompanyDetails() {
            // The operation takes no parameters, so an empty array is sent and the request body is
            // an empty wrapper element; the request still carries the licenseInfoValue header.
            object[] results = this.Invoke("GetCompanyDetails", new object[0]);
            // A reference cast, so an empty response yields null rather than throwing; callers
            // must check before using the CompanyBE.
            return ((CompanyBE)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetCompanyDetails(System.AsyncCallback callback, object asyncState) {
            // Passes an empty parameter array as the blocking form does; only the callback and
            // asyncState vary between calls.
            return this.BeginInvoke("GetCompanyDetails", new object[0], callback, asyncState);
        }
        
        /// <remarks/>
        public CompanyBE EndGetCompanyDetails(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Returns null in the same cases the blocking form does.
            return ((CompanyBE)(results[0]));
        }
        
        /// <remarks/>
        public void GetCompanyDetailsAsync() {
            // Forwards to the overload that takes a userState, passing null.
            this.GetCompanyDetailsAsync(null);
        }
        
        /// <remarks/>
        public void GetCompanyDetailsAsync(object userState) {
            // Lazy creation follows the same pattern as the other operations; the field stays set
            // for later calls.
            if ((this.GetCompanyDetailsOperationCompleted == null)) {
                this.GetCompanyDetailsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetCompanyDetailsOperationCompleted);
            }
            // No arguments are packed; an empty array is sent, as in the blocking form.
            this.InvokeAsync("GetCompanyDetails", new object[0], this.GetCompanyDetailsOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises GetCompanyDetailsCompleted once the call finishes, provided a handler is attached
        /// at that moment.
        /// </summary>
        private void OnGetCompanyDetailsOperationCompleted(object arg) {
            if ((this.GetCompanyDetailsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetCompanyDetailsCompleted(this, new GetCompanyDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetLocations", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("GetLocationsResult")]
        public LocationBE[] GetLocations() {
            // The return attribute makes XmlSerializer read each location as a repeated
            // GetLocationsResult element directly under the response, with no wrapping array
            // element; the server's response must use that flat shape.
            object[] results = this.Invoke("GetLocations", new object[0]);
            // The flat sequence of elements is turned into a LocationBE array before this cast; a
            // null result passes through as null.
            return ((LocationBE[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetLocations(System.AsyncCallback callback, object asyncState) {
            // Sends the same empty-argument request; the flat element mapping set by the return
            // attribute on GetLocations applies to this form too.
            return this.BeginInvoke("GetLocations", new object[0], callback, asyncState);
        }
        
        /// <remarks/>
        public LocationBE[] EndGetLocations(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Same LocationBE array cast as the blocking form.
            return ((LocationBE[])(results[0]));
        }
        
        /// <remarks/>
        public void GetLocationsAsync() {
            // Forwards with a null userState.
            this.GetLocationsAsync(null);
        }
        
        /// <remarks/>
        public void GetLocationsAsync(object userState) {
            // Each operation keeps its own callback field, so the callback set here is used only
            // for GetLocations.
            if ((this.GetLocationsOperationCompleted == null)) {
                this.GetLocationsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetLocationsOperationCompleted);
            }
            // An empty parameter array, as in the blocking form; the locations arrive later
            // through GetLocationsCompleted.
            this.InvokeAsync("GetLocations", new object[0], this.GetLocationsOperationCompleted, userState);
        }
        
        /// <summary>
        /// Hands the completed result to any attached handlers, with the LocationBE array still
        /// inside Results.
        /// </summary>
        private void OnGetLocationsOperationCompleted(object arg) {
            if ((this.GetLocationsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetLocationsCompleted(this, new GetLocationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetLocationUsers", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("GetLocationUsersResult")]
        public UserBE[] GetLocationUsers() {
            // As with GetLocations, the return attribute makes each user a repeated
            // GetLocationUsersResult element, which XmlSerializer collects into a UserBE array.
            object[] results = this.Invoke("GetLocationUsers", new object[0]);
            // A null first result gives a null array rather than an exception.
            return ((UserBE[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetLocationUsers(System.AsyncCallback callback, object asyncState) {
            // Non-blocking form of GetLocationUsers with the same empty argument list.
            return this.BeginInvoke("GetLocationUsers", new object[0], callback, asyncState);
        }
        
        /// <remarks/>
        public UserBE[] EndGetLocationUsers(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Same UserBE array cast as the blocking form.
            return ((UserBE[])(results[0]));
        }
        
        /// <remarks/>
        public void GetLocationUsersAsync() {
            // Forwards with a null userState.
            this.GetLocationUsersAsync(null);
        }
        
        /// <remarks/>
        public void GetLocationUsersAsync(object userState) {
            // The callback is created once and reused for all later GetLocationUsersAsync calls on
            // this proxy.
            if ((this.GetLocationUsersOperationCompleted == null)) {
                this.GetLocationUsersOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetLocationUsersOperationCompleted);
            }
            // Queues the parameterless request; only the completion callback and userState differ
            // from the blocking form.
            this.InvokeAsync("GetLocationUsers", new object[0], this.GetLocationUsersOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises GetLocationUsersCompleted with the outcome passed through unchanged.
        /// </summary>
        private void OnGetLocationUsersOperationCompleted(object arg) {
            if ((this.GetLocationUsersCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetLocationUsersCompleted(this, new GetLocationUsersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetLocationDisableUsers", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("GetLocationDisableUsersResult")]
        public UserBE[] GetLocationDisableUsers() {
            // Same request and response shape as GetLocationUsers but under a different operation
            // name and result element name, GetLocationDisableUsersResult; mixing the two names
            // would bind to the other server method.
            object[] results = this.Invoke("GetLocationDisableUsers", new object[0]);
            // Returns the deserialized UserBE array, or null when the first result is null.
            return ((UserBE[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetLocationDisableUsers(System.AsyncCallback callback, object asyncState) {
            // Starts the parameterless request without blocking.
            return this.BeginInvoke("GetLocationDisableUsers", new object[0], callback, asyncState);
        }
        
        /// <remarks/>
        public UserBE[] EndGetLocationDisableUsers(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Cast matches the blocking form so both forms return the same array type.
            return ((UserBE[])(results[0]));
        }
        
        /// <remarks/>
        public void GetLocationDisableUsersAsync() {
            // Forwards with a null userState.
            this.GetLocationDisableUsersAsync(null);
        }
        
        /// <remarks/>
        public void GetLocationDisableUsersAsync(object userState) {
            // Separate callback field from GetLocationUsersAsync, so the two user lists never
            // complete through each other's events.
            if ((this.GetLocationDisableUsersOperationCompleted == null)) {
                this.GetLocationDisableUsersOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetLocationDisableUsersOperationCompleted);
            }
            // Sends an empty parameter array, as the blocking form does.
            this.InvokeAsync("GetLocationDisableUsers", new object[0], this.GetLocationDisableUsersOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises GetLocationDisableUsersCompleted on the captured context.
        /// </summary>
        private void OnGetLocationDisableUsersOperationCompleted(object arg) {
            if ((this.GetLocationDisableUsersCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetLocationDisableUsersCompleted(this, new GetLocationDisableUsersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetLocationDetails", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public LocationBE GetLocationDetails() {
            // No parameters are sent; the single LocationBE comes back in the first result slot,
            // with no return attribute here unlike GetLocations.
            object[] results = this.Invoke("GetLocationDetails", new object[0]);
            // Reference cast, so an empty response gives null rather than an exception.
            return ((LocationBE)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetLocationDetails(System.AsyncCallback callback, object asyncState) {
            // Begin form of GetLocationDetails with an empty argument array.
            return this.BeginInvoke("GetLocationDetails", new object[0], callback, asyncState);
        }
        
        /// <remarks/>
        public LocationBE EndGetLocationDetails(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Same LocationBE cast as the blocking form.
            return ((LocationBE)(results[0]));
        }
        
        /// <remarks/>
        public void GetLocationDetailsAsync() {
            // Forwards with a null userState.
            this.GetLocationDetailsAsync(null);
        }
        
        /// <remarks/>
        public void GetLocationDetailsAsync(object userState) {
            // The callback is created on first use and kept for later calls.
            if ((this.GetLocationDetailsOperationCompleted == null)) {
                this.GetLocationDetailsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetLocationDetailsOperationCompleted);
            }
            // Queues the parameterless request; the LocationBE arrives later through
            // GetLocationDetailsCompleted.
            this.InvokeAsync("GetLocationDetails", new object[0], this.GetLocationDetailsOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises the Completed event only if a handler is attached when the call finishes.
        /// </summary>
        private void OnGetLocationDetailsOperationCompleted(object arg) {
            if ((this.GetLocationDetailsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetLocationDetailsCompleted(this, new GetLocationDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/AddUser", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int AddUser(string userName, string title, string firstName, string lastName, string middleName, string email, string phone, string fax) {
            // The eight strings are positional: userName, title, firstName, lastName, middleName,
            // email, phone, fax. All of them are strings, so middleName placed before lastName
            // would compile and still send each value under the wrong element name.
            object[] results = this.Invoke("AddUser", new object[] {
                        userName,
                        title,
                        firstName,
                        lastName,
                        middleName,
                        email,
                        phone,
                        fax});
            // Returns the server's int from the first result slot; the value is passed back
            // without being interpreted here.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginAddUser(string userName, string title, string firstName, string lastName, string middleName, string email, string phone, string fax, System.AsyncCallback callback, object asyncState) {
            // The same eight strings in the same order as AddUser; the callback and asyncState
            // follow outside the array.
            return this.BeginInvoke("AddUser", new object[] {
                        userName,
                        title,
                        firstName,
                        lastName,
                        middleName,
                        email,
                        phone,
                        fax}, callback, asyncState);
        }
        
        /// <remarks/>
        public int EndAddUser(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Unboxes the int after EndInvoke has rethrown any failure of the call.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void AddUserAsync(string userName, string title, string firstName, string lastName, string middleName, string email, string phone, string fax) {
            // Forwards the eight strings with a null userState.
            this.AddUserAsync(userName, title, firstName, lastName, middleName, email, phone, fax, null);
        }
        
        /// <remarks/>
        public void AddUserAsync(string userName, string title, string firstName, string lastName, string middleName, string email, string phone, string fax, object userState) {
            // The callback is created once and shared by every later AddUserAsync call.
            if ((this.AddUserOperationCompleted == null)) {
                this.AddUserOperationCompleted = new System.Threading.SendOrPostCallback(this.OnAddUserOperationCompleted);
            }
            // Argument order must match the blocking and Begin forms, because the server binds
            // arguments by their position in the wrapper.
            this.InvokeAsync("AddUser", new object[] {
                        userName,
                        title,
                        firstName,
                        lastName,
                        middleName,
                        email,
                        phone,
                        fax}, this.AddUserOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises AddUserCompleted; the int result stays boxed in Results until the typed event
        /// arguments read it.
        /// </summary>
        private void OnAddUserOperationCompleted(object arg) {
            if ((this.AddUserCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.AddUserCompleted(this, new AddUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/UpdateUser", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int UpdateUser(UserBE userBE) {
            // The whole UserBE is serialized as the single request child, so the fields sent are
            // exactly those that XmlSerializer writes for UserBE.
            object[] results = this.Invoke("UpdateUser", new object[] {
                        userBE});
            // Unboxes the int result; a missing value throws here rather than returning zero.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginUpdateUser(UserBE userBE, System.AsyncCallback callback, object asyncState) {
            // Begin form of UpdateUser; the UserBE reference is serialized when the request is
            // written.
            return this.BeginInvoke("UpdateUser", new object[] {
                        userBE}, callback, asyncState);
        }
        
        /// <remarks/>
        public int EndUpdateUser(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Same unboxing as the blocking form.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void UpdateUserAsync(UserBE userBE) {
            // Forwards with a null userState.
            this.UpdateUserAsync(userBE, null);
        }
        
        /// <remarks/>
        public void UpdateUserAsync(UserBE userBE, object userState) {
            // The callback is created once, on the first UpdateUserAsync call.
            if ((this.UpdateUserOperationCompleted == null)) {
                this.UpdateUserOperationCompleted = new System.Threading.SendOrPostCallback(this.OnUpdateUserOperationCompleted);
            }
            // Packs the single UserBE argument, as the blocking form does.
            this.InvokeAsync("UpdateUser", new object[] {
                        userBE}, this.UpdateUserOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises UpdateUserCompleted with the outcome of the update.
        /// </summary>
        private void OnUpdateUserOperationCompleted(object arg) {
            if ((this.UpdateUserCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.UpdateUserCompleted(this, new UpdateUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/DeactivateUser", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int DeactivateUser(int userId) {
            // userId is boxed as the only argument; no range check is made here, so zero or a
            // negative id goes to the server unchanged.
            object[] results = this.Invoke("DeactivateUser", new object[] {
                        userId});
            // Returns the server's int reply from the first result slot.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginDeactivateUser(int userId, System.AsyncCallback callback, object asyncState) {
            // Begin form with the same single int argument.
            return this.BeginInvoke("DeactivateUser", new object[] {
                        userId}, callback, asyncState);
        }
        
        /// <remarks/>
        public int EndDeactivateUser(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Unboxes after EndInvoke, which surfaces any fault first.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void DeactivateUserAsync(int userId) {
            // Forwards with a null userState.
            this.DeactivateUserAsync(userId, null);
        }
        
        /// <remarks/>
        public void DeactivateUserAsync(int userId, object userState) {
            // The callback is created once and reused for every later DeactivateUserAsync call.
            if ((this.DeactivateUserOperationCompleted == null)) {
                this.DeactivateUserOperationCompleted = new System.Threading.SendOrPostCallback(this.OnDeactivateUserOperationCompleted);
            }
            // Boxes userId into the argument array, as the blocking form does.
            this.InvokeAsync("DeactivateUser", new object[] {
                        userId}, this.DeactivateUserOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises DeactivateUserCompleted when the call finishes.
        /// </summary>
        private void OnDeactivateUserOperationCompleted(object arg) {
            if ((this.DeactivateUserCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.DeactivateUserCompleted(this, new DeactivateUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/UpdateUserStatus", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int UpdateUserStatus(int userId, string status, int adminId) {
            // The order is userId, status, adminId. Because userId and adminId are both int,
            // swapping them compiles but acts on the wrong user; status is sent as free text with
            // no check here.
            object[] results = this.Invoke("UpdateUserStatus", new object[] {
                        userId,
                        status,
                        adminId});
            // Returns the int from the first result slot.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginUpdateUserStatus(int userId, string status, int adminId, System.AsyncCallback callback, object asyncState) {
            // Same three arguments in the same order as the blocking form.
            return this.BeginInvoke("UpdateUserStatus", new object[] {
                        userId,
                        status,
                        adminId}, callback, asyncState);
        }
        
        /// <remarks/>
        public int EndUpdateUserStatus(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            // Unboxes the result after EndInvoke has raised any error.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void UpdateUserStatusAsync(int userId, string status, int adminId) {
            // Forwards the three arguments with a null userState.
            this.UpdateUserStatusAsync(userId, status, adminId, null);
        }
        
        /// <remarks/>
        public void UpdateUserStatusAsync(int userId, string status, int adminId, object userState) {
            // The callback is created on first use and kept for later UpdateUserStatusAsync calls.
            if ((this.UpdateUserStatusOperationCompleted == null)) {
                this.UpdateUserStatusOperationCompleted = new System.Threading.SendOrPostCallback(this.OnUpdateUserStatusOperationCompleted);
            }
            // The argument order here must stay the same as in the blocking and Begin forms.
            this.InvokeAsync("UpdateUserStatus", new object[] {
                        userId,
                        status,
                        adminId}, this.UpdateUserStatusOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises UpdateUserStatusCompleted with the InvokeAsync outcome passed through unchanged.
        /// </summary>
        private void OnUpdateUserStatusOperationCompleted(object arg) {
            if ((this.UpdateUserStatusCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // The typed event arguments receive Results, Error, Cancelled and UserState in the
                // same order used by every other completion in this class.
                this.UpdateUserStatusCompleted(this, new UpdateUserStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
    }
}
