/*
 * Wraps a set of remote SOAP operations in a client proxy: standards and their links, OEM
 * companies with their users, departments and locations, recipient and transaction lookups, and
 * department add, update, assign and deactivate requests. Each operation except GetDepartments
 * comes in three forms that share one operation name string: a blocking method, a Begin/End pair,
 * and two Async overloads that report through an event. The blocking method calls Invoke and casts
 * element 0 of the reply. In the Begin/End pair, End must receive the IAsyncResult that its own
 * Begin returned. The Async forms build one SendOrPostCallback per operation on first use and
 * cache it in a field; that callback unpacks the InvokeCompletedEventArgs and raises the
 * operation's completed event only when a handler is attached. Every operation carries the
 * licenseInfoValue SOAP header, so whatever that member holds is sent with each request in any
 * form.
 */
namespace Aras.Webservices.TruCore {
    using Aras.Utils;
    using System.ComponentModel;
    using System.Xml.Serialization;
    using System;
    using System.Web.Services.Protocols;
    using System.Web.Services;
    
    
    /// <remarks/>
    public partial class Service : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetStandards", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object[] GetStandards(int userId) {
            // Invoke looks up the attributed method with this name and serializes the array into
            // the wrapped request body in array order. It then attaches the header and blocks
            // until the reply is parsed; a SOAP fault or transport failure is thrown from here,
            // not returned.
            object[] results = this.Invoke("GetStandards", new object[] {
                        userId});
            // The deserialized return value sits at index 0 of the results; this proxy types it
            // only as object[], so callers must check each item's type themselves.
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetStandards(int userId, System.AsyncCallback callback, object asyncState) {
            // Starts the same request and returns at once. The callback, if not null, runs when
            // the reply arrives, and asyncState comes back as the AsyncState of the returned
            // IAsyncResult, which is the handle EndGetStandards needs.
            return this.BeginInvoke("GetStandards", new object[] {
                        userId}, callback, asyncState);
        }
        
        /// <remarks/>
        public object[] EndGetStandards(System.IAsyncResult asyncResult) {
            // EndInvoke blocks until the call finishes, then yields the parsed reply or rethrows
            // the error the request met, so failures of the non-blocking path surface here.
            object[] results = this.EndInvoke(asyncResult);
            // Unpacked exactly as in the blocking form, from index 0.
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public void GetStandardsAsync(int userId) {
            // Forwarding a null userState is fine for a single call, but when several calls
            // overlap, their completions can then not be told apart by UserState.
            this.GetStandardsAsync(userId, null);
        }
        
        /// <remarks/>
        public void GetStandardsAsync(int userId, object userState) {
            // Built on the first Async call and kept in this field, so later GetStandards Async
            // calls reuse one delegate instead of allocating a new one each time.
            if ((this.GetStandardsOperationCompleted == null)) {
                this.GetStandardsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetStandardsOperationCompleted);
            }
            // InvokeAsync returns immediately. On completion the cached delegate is posted through
            // the synchronization context that was current when the call began, with userState
            // carried through to the event.
            this.InvokeAsync("GetStandards", new object[] {
                        userId}, this.GetStandardsOperationCompleted, userState);
        }
        
        /// <summary>
        /// Target of that posted delegate; arg is the completion data InvokeAsync prepared.
        /// </summary>
        private void OnGetStandardsOperationCompleted(object arg) {
            // With no subscriber the outcome, including any Error, is dropped without notice.
            if ((this.GetStandardsCompletedEvent != null)) {
                // The cast holds because InvokeAsync passes InvokeCompletedEventArgs to this
                // callback.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Copies Results, Error, Cancelled and UserState into the operation's own args
                // type, the only place a subscriber can read the returned array.
                this.GetStandardsCompletedEvent(this, new GetStandardsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetStandardLink", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string GetStandardLink(int userId, string standardType) {
            // Arguments go in declared order, userId then standardType: GetStandardLink(7, "A")
            // sends 7 as the first wrapped parameter and "A" as the second. Swapping them here
            // would pair each value with the wrong parameter.
            object[] results = this.Invoke("GetStandardLink", new object[] {
                        userId,
                        standardType});
            // Read as a string from index 0.
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetStandardLink(int userId, string standardType, System.AsyncCallback callback, object asyncState) {
            // Same argument order; only EndGetStandardLink should finish the call this starts.
            return this.BeginInvoke("GetStandardLink", new object[] {
                        userId,
                        standardType}, callback, asyncState);
        }
        
        /// <remarks/>
        public string EndGetStandardLink(System.IAsyncResult asyncResult) {
            // Errors of the non-blocking call are rethrown here before the string is read.
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public void GetStandardLinkAsync(int userId, string standardType) {
            // Delegates with a null userState.
            this.GetStandardLinkAsync(userId, standardType, null);
        }
        
        /// <remarks/>
        public void GetStandardLinkAsync(int userId, string standardType, object userState) {
            // This field is distinct from the GetStandards one, so completions of the two
            // operations go to different handlers even when both are in flight.
            if ((this.GetStandardLinkOperationCompleted == null)) {
                this.GetStandardLinkOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetStandardLinkOperationCompleted);
            }
            this.InvokeAsync("GetStandardLink", new object[] {
                        userId,
                        standardType}, this.GetStandardLinkOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises GetStandardLinkCompletedEvent only when a handler is attached, wrapping the raw
        /// completion data in GetStandardLinkCompletedEventArgs.
        /// </summary>
        private void OnGetStandardLinkOperationCompleted(object arg) {
            if ((this.GetStandardLinkCompletedEvent != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetStandardLinkCompletedEvent(this, new GetStandardLinkCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetEmergencySendLink", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string GetEmergencySendLink(int userId) {
            // Only userId is sent; the reply's single value is read back as a string.
            object[] results = this.Invoke("GetEmergencySendLink", new object[] {
                        userId});
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetEmergencySendLink(int userId, System.AsyncCallback callback, object asyncState) {
            // Non-blocking start with the same one-element argument array.
            return this.BeginInvoke("GetEmergencySendLink", new object[] {
                        userId}, callback, asyncState);
        }
        
        /// <remarks/>
        public string EndGetEmergencySendLink(System.IAsyncResult asyncResult) {
            // Must receive the IAsyncResult from BeginGetEmergencySendLink; the call's error, if
            // any, is thrown here.
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public void GetEmergencySendLinkAsync(int userId) {
            this.GetEmergencySendLinkAsync(userId, null);
        }
        
        /// <remarks/>
        public void GetEmergencySendLinkAsync(int userId, object userState) {
            // Lazily created once and then shared by all GetEmergencySendLinkAsync calls on this
            // instance.
            if ((this.GetEmergencySendLinkOperationCompleted == null)) {
                this.GetEmergencySendLinkOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetEmergencySendLinkOperationCompleted);
            }
            this.InvokeAsync("GetEmergencySendLink", new object[] {
                        userId}, this.GetEmergencySendLinkOperationCompleted, userState);
        }
        
        /// <summary>
        /// Turns the posted completion into GetEmergencySendLinkCompletedEvent when someone
        /// listens, else does nothing.
        /// </summary>
        private void OnGetEmergencySendLinkOperationCompleted(object arg) {
            if ((this.GetEmergencySendLinkCompletedEvent != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetEmergencySendLinkCompletedEvent(this, new GetEmergencySendLinkCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetOEMCompanies", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public object[] GetOEMCompanies() {
            // The operation takes no parameters, so an empty array is passed; its length of zero
            // matches the method's parameter count.
            object[] results = this.Invoke("GetOEMCompanies", new object[0]);
            // The reply is returned as an untyped object[], as with GetStandards.
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetOEMCompanies(System.AsyncCallback callback, object asyncState) {
            // Also starts with an empty argument array.
            return this.BeginInvoke("GetOEMCompanies", new object[0], callback, asyncState);
        }
        
        /// <remarks/>
        public object[] EndGetOEMCompanies(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public void GetOEMCompaniesAsync() {
            // No arguments to forward, only a null userState.
            this.GetOEMCompaniesAsync(null);
        }
        
        /// <remarks/>
        public void GetOEMCompaniesAsync(object userState) {
            // Cached like the other completion delegates.
            if ((this.GetOEMCompaniesOperationCompleted == null)) {
                this.GetOEMCompaniesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetOEMCompaniesOperationCompleted);
            }
            this.InvokeAsync("GetOEMCompanies", new object[0], this.GetOEMCompaniesOperationCompleted, userState);
        }
        
        /// <summary>
        /// Forwards the completion to GetOEMCompaniesCompletedEvent if subscribed.
        /// </summary>
        private void OnGetOEMCompaniesOperationCompleted(object arg) {
            if ((this.GetOEMCompaniesCompletedEvent != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetOEMCompaniesCompletedEvent(this, new GetOEMCompaniesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetOEMCompanyUsers", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("GetOEMCompanyUsersResult")]
        public UserBE[] GetOEMCompanyUsers(int companyId) {
            // Sends companyId as the single wrapped parameter.
            object[] results = this.Invoke("GetOEMCompanyUsers", new object[] {
                        companyId});
            // The return attribute names the reply element GetOEMCompanyUsersResult, and the
            // serializer turns it into UserBE[] at index 0, so this cast matches the declared
            // return type.
            return ((UserBE[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetOEMCompanyUsers(int companyId, System.AsyncCallback callback, object asyncState) {
            // Starts the request; pair with EndGetOEMCompanyUsers to get the UserBE[] back.
            return this.BeginInvoke("GetOEMCompanyUsers", new object[] {
                        companyId}, callback, asyncState);
        }
        
        /// <remarks/>
        public UserBE[] EndGetOEMCompanyUsers(System.IAsyncResult asyncResult) {
            // Reads the UserBE[] from index 0 once the call has ended, or throws the call's error.
            object[] results = this.EndInvoke(asyncResult);
            return ((UserBE[])(results[0]));
        }
        
        /// <remarks/>
        public void GetOEMCompanyUsersAsync(int companyId) {
            this.GetOEMCompanyUsersAsync(companyId, null);
        }
        
        /// <remarks/>
        public void GetOEMCompanyUsersAsync(int companyId, object userState) {
            // First use creates the delegate; subsequent calls reuse it.
            if ((this.GetOEMCompanyUsersOperationCompleted == null)) {
                this.GetOEMCompanyUsersOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetOEMCompanyUsersOperationCompleted);
            }
            this.InvokeAsync("GetOEMCompanyUsers", new object[] {
                        companyId}, this.GetOEMCompanyUsersOperationCompleted, userState);
        }
        
        /// <summary>
        /// Only subscribed handlers of GetOEMCompanyUsersCompletedEvent get the UserBE[] result,
        /// via GetOEMCompanyUsersCompletedEventArgs.
        /// </summary>
        private void OnGetOEMCompanyUsersOperationCompleted(object arg) {
            if ((this.GetOEMCompanyUsersCompletedEvent != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetOEMCompanyUsersCompletedEvent(this, new GetOEMCompanyUsersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetOEMCompDepartments", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("GetOEMCompDepartmentsResult")]
        public DepartmentBE[] GetOEMCompDepartments(int companyId) {
            // Sends companyId; the reply element GetOEMCompDepartmentsResult is deserialized into
            // DepartmentBE[].
            object[] results = this.Invoke("GetOEMCompDepartments", new object[] {
                        companyId});
            // Index 0 holds the typed array, so no per-item casting is needed, unlike the object[]
            // operations.
            return ((DepartmentBE[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetOEMCompDepartments(int companyId, System.AsyncCallback callback, object asyncState) {
            // Begins the same request; pair with EndGetOEMCompDepartments.
            return this.BeginInvoke("GetOEMCompDepartments", new object[] {
                        companyId}, callback, asyncState);
        }
        
        /// <remarks/>
        public DepartmentBE[] EndGetOEMCompDepartments(System.IAsyncResult asyncResult) {
            // The DepartmentBE[] cast happens only after EndInvoke has ended the call.
            object[] results = this.EndInvoke(asyncResult);
            return ((DepartmentBE[])(results[0]));
        }
        
        /// <remarks/>
        public void GetOEMCompDepartmentsAsync(int companyId) {
            this.GetOEMCompDepartmentsAsync(companyId, null);
        }
        
        /// <remarks/>
        public void GetOEMCompDepartmentsAsync(int companyId, object userState) {
            // Per-operation cached delegate, created once.
            if ((this.GetOEMCompDepartmentsOperationCompleted == null)) {
                this.GetOEMCompDepartmentsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetOEMCompDepartmentsOperationCompleted);
            }
            this.InvokeAsync("GetOEMCompDepartments", new object[] {
                        companyId}, this.GetOEMCompDepartmentsOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises GetOEMCompDepartmentsCompletedEvent for listeners; nothing happens otherwise.
        /// </summary>
        private void OnGetOEMCompDepartmentsOperationCompleted(object arg) {
            if ((this.GetOEMCompDepartmentsCompletedEvent != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetOEMCompDepartmentsCompletedEvent(this, new GetOEMCompDepartmentsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetOEMCompDepartUsers", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object[] GetOEMCompDepartUsers(int companyId, int departmentId) {
            // Two ints go in fixed order: GetOEMCompDepartUsers(5, 12) sends companyId 5, then
            // departmentId 12. Since both are int, swapping them would still serialize but would
            // ask the service about the wrong company and department.
            object[] results = this.Invoke("GetOEMCompDepartUsers", new object[] {
                        companyId,
                        departmentId});
            // Untyped array again; callers must inspect the item types.
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetOEMCompDepartUsers(int companyId, int departmentId, System.AsyncCallback callback, object asyncState) {
            // Same companyId, departmentId order as the blocking call.
            return this.BeginInvoke("GetOEMCompDepartUsers", new object[] {
                        companyId,
                        departmentId}, callback, asyncState);
        }
        
        /// <remarks/>
        public object[] EndGetOEMCompDepartUsers(System.IAsyncResult asyncResult) {
            // Finishes the call and returns index 0.
            object[] results = this.EndInvoke(asyncResult);
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public void GetOEMCompDepartUsersAsync(int companyId, int departmentId) {
            // Forwards both ids in order and a null userState.
            this.GetOEMCompDepartUsersAsync(companyId, departmentId, null);
        }
        
        /// <remarks/>
        public void GetOEMCompDepartUsersAsync(int companyId, int departmentId, object userState) {
            // Created once per instance, then reused.
            if ((this.GetOEMCompDepartUsersOperationCompleted == null)) {
                this.GetOEMCompDepartUsersOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetOEMCompDepartUsersOperationCompleted);
            }
            this.InvokeAsync("GetOEMCompDepartUsers", new object[] {
                        companyId,
                        departmentId}, this.GetOEMCompDepartUsersOperationCompleted, userState);
        }
        
        /// <summary>
        /// Delivers Results to GetOEMCompDepartUsersCompletedEvent subscribers.
        /// </summary>
        private void OnGetOEMCompDepartUsersOperationCompleted(object arg) {
            if ((this.GetOEMCompDepartUsersCompletedEvent != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetOEMCompDepartUsersCompletedEvent(this, new GetOEMCompDepartUsersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetOEMCompLocationDetails", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public LocationBE GetOEMCompLocationDetails(int senderId, int OEMCompanyId, int OEMLocationId) {
            // Three ints go in order senderId, OEMCompanyId, OEMLocationId: a call with (1, 20,
            // 300) sends 1, 20 and 300 in that order. As all three share one type, the serializer
            // cannot catch a mix-up.
            object[] results = this.Invoke("GetOEMCompLocationDetails", new object[] {
                        senderId,
                        OEMCompanyId,
                        OEMLocationId});
            // The single reply object is cast to LocationBE rather than to an array.
            return ((LocationBE)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetOEMCompLocationDetails(int senderId, int OEMCompanyId, int OEMLocationId, System.AsyncCallback callback, object asyncState) {
            // Same three-value order for the non-blocking start.
            return this.BeginInvoke("GetOEMCompLocationDetails", new object[] {
                        senderId,
                        OEMCompanyId,
                        OEMLocationId}, callback, asyncState);
        }
        
        /// <remarks/>
        public LocationBE EndGetOEMCompLocationDetails(System.IAsyncResult asyncResult) {
            // Rethrows any failure, then returns the LocationBE at index 0.
            object[] results = this.EndInvoke(asyncResult);
            return ((LocationBE)(results[0]));
        }
        
        /// <remarks/>
        public void GetOEMCompLocationDetailsAsync(int senderId, int OEMCompanyId, int OEMLocationId) {
            // Passes all three ids through unchanged with a null userState.
            this.GetOEMCompLocationDetailsAsync(senderId, OEMCompanyId, OEMLocationId, null);
        }
        
        /// <remarks/>
        public void GetOEMCompLocationDetailsAsync(int senderId, int OEMCompanyId, int OEMLocationId, object userState) {
            // Cached delegate for this operation only.
            if ((this.GetOEMCompLocationDetailsOperationCompleted == null)) {
                this.GetOEMCompLocationDetailsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetOEMCompLocationDetailsOperationCompleted);
            }
            this.InvokeAsync("GetOEMCompLocationDetails", new object[] {
                        senderId,
                        OEMCompanyId,
                        OEMLocationId}, this.GetOEMCompLocationDetailsOperationCompleted, userState);
        }
        
        /// <summary>
        /// Wraps the completion for GetOEMCompLocationDetailsCompletedEvent when it has handlers.
        /// </summary>
        private void OnGetOEMCompLocationDetailsOperationCompleted(object arg) {
            if ((this.GetOEMCompLocationDetailsCompletedEvent != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetOEMCompLocationDetailsCompletedEvent(this, new GetOEMCompLocationDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetCommonVNForLocation", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public object[] GetCommonVNForLocation(int PartnerLocationId) {
            // PartnerLocationId is the only parameter; the reply is an untyped array.
            object[] results = this.Invoke("GetCommonVNForLocation", new object[] {
                        PartnerLocationId});
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetCommonVNForLocation(int PartnerLocationId, System.AsyncCallback callback, object asyncState) {
            // Starts the same one-argument request.
            return this.BeginInvoke("GetCommonVNForLocation", new object[] {
                        PartnerLocationId}, callback, asyncState);
        }
        
        /// <remarks/>
        public object[] EndGetCommonVNForLocation(System.IAsyncResult asyncResult) {
            // Must get the handle from BeginGetCommonVNForLocation.
            object[] results = this.EndInvoke(asyncResult);
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public void GetCommonVNForLocationAsync(int PartnerLocationId) {
            this.GetCommonVNForLocationAsync(PartnerLocationId, null);
        }
        
        /// <remarks/>
        public void GetCommonVNForLocationAsync(int PartnerLocationId, object userState) {
            // Built lazily and reused.
            if ((this.GetCommonVNForLocationOperationCompleted == null)) {
                this.GetCommonVNForLocationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetCommonVNForLocationOperationCompleted);
            }
            this.InvokeAsync("GetCommonVNForLocation", new object[] {
                        PartnerLocationId}, this.GetCommonVNForLocationOperationCompleted, userState);
        }
        
        /// <summary>
        /// Notifies GetCommonVNForLocationCompletedEvent listeners with the raw results.
        /// </summary>
        private void OnGetCommonVNForLocationOperationCompleted(object arg) {
            if ((this.GetCommonVNForLocationCompletedEvent != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetCommonVNForLocationCompletedEvent(this, new GetCommonVNForLocationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetRecipientVNDetails", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object[] GetRecipientVNDetails(int senderId, int recipientId) {
            // senderId comes first and recipientId second; both are int, so a swapped call
            // serializes without complaint but asks about the reverse pair.
            object[] results = this.Invoke("GetRecipientVNDetails", new object[] {
                        senderId,
                        recipientId});
            // Untyped array from index 0.
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetRecipientVNDetails(int senderId, int recipientId, System.AsyncCallback callback, object asyncState) {
            // Keeps the sender-then-recipient order.
            return this.BeginInvoke("GetRecipientVNDetails", new object[] {
                        senderId,
                        recipientId}, callback, asyncState);
        }
        
        /// <remarks/>
        public object[] EndGetRecipientVNDetails(System.IAsyncResult asyncResult) {
            // Ends the call and unpacks index 0.
            object[] results = this.EndInvoke(asyncResult);
            return ((object[])(results[0]));
        }
        
        /// <remarks/>
        public void GetRecipientVNDetailsAsync(int senderId, int recipientId) {
            this.GetRecipientVNDetailsAsync(senderId, recipientId, null);
        }
        
        /// <remarks/>
        public void GetRecipientVNDetailsAsync(int senderId, int recipientId, object userState) {
            // Cached the same way as the other operations' delegates.
            if ((this.GetRecipientVNDetailsOperationCompleted == null)) {
                this.GetRecipientVNDetailsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetRecipientVNDetailsOperationCompleted);
            }
            this.InvokeAsync("GetRecipientVNDetails", new object[] {
                        senderId,
                        recipientId}, this.GetRecipientVNDetailsOperationCompleted, userState);
        }
        
        /// <summary>
        /// Raises GetRecipientVNDetailsCompletedEvent for subscribers.
        /// </summary>
        private void OnGetRecipientVNDetailsOperationCompleted(object arg) {
            if ((this.GetRecipientVNDetailsCompletedEvent != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetRecipientVNDetailsCompletedEvent(this, new GetRecipientVNDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetTransactionReferenceNumber", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string GetTransactionReferenceNumber(string transactionId) {
            // Unlike the id-based lookups, the key here is a string, transactionId, sent as the
            // only parameter; the reply is read back as a string.
            object[] results = this.Invoke("GetTransactionReferenceNumber", new object[] {
                        transactionId});
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginGetTransactionReferenceNumber(string transactionId, System.AsyncCallback callback, object asyncState) {
            // Non-blocking start with the same string argument.
            return this.BeginInvoke("GetTransactionReferenceNumber", new object[] {
                        transactionId}, callback, asyncState);
        }
        
        /// <remarks/>
        public string EndGetTransactionReferenceNumber(System.IAsyncResult asyncResult) {
            // Errors are thrown here; the string result is at index 0.
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public void GetTransactionReferenceNumberAsync(string transactionId) {
            this.GetTransactionReferenceNumberAsync(transactionId, null);
        }
        
        /// <remarks/>
        public void GetTransactionReferenceNumberAsync(string transactionId, object userState) {
            // Created once, then reused for every later call of this operation.
            if ((this.GetTransactionReferenceNumberOperationCompleted == null)) {
                this.GetTransactionReferenceNumberOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetTransactionReferenceNumberOperationCompleted);
            }
            this.InvokeAsync("GetTransactionReferenceNumber", new object[] {
                        transactionId}, this.GetTransactionReferenceNumberOperationCompleted, userState);
        }
        
        /// <summary>
        /// Hands the string result to GetTransactionReferenceNumberCompletedEvent listeners through
        /// its args type.
        /// </summary>
        private void OnGetTransactionReferenceNumberOperationCompleted(object arg) {
            if ((this.GetTransactionReferenceNumberCompletedEvent != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetTransactionReferenceNumberCompletedEvent(this, new GetTransactionReferenceNumberCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/UpdateDepartment", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public void UpdateDepartment(DepartmentBE department, int userId) {
            // Sends the department object, then userId. The operation returns nothing, so the
            // results array is ignored and success means only that no exception was thrown.
            this.Invoke("UpdateDepartment", new object[] {
                        department,
                        userId});
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginUpdateDepartment(DepartmentBE department, int userId, System.AsyncCallback callback, object asyncState) {
            // Starts the update without blocking; only the End call shows whether it failed.
            return this.BeginInvoke("UpdateDepartment", new object[] {
                        department,
                        userId}, callback, asyncState);
        }
        
        /// <remarks/>
        public void EndUpdateDepartment(System.IAsyncResult asyncResult) {
            // Called just to complete the call and rethrow its error; there is no value to return.
            this.EndInvoke(asyncResult);
        }
        
        /// <remarks/>
        public void UpdateDepartmentAsync(DepartmentBE department, int userId) {
            this.UpdateDepartmentAsync(department, userId, null);
        }
        
        /// <remarks/>
        public void UpdateDepartmentAsync(DepartmentBE department, int userId, object userState) {
            // Lazily cached delegate, as for the lookups.
            if ((this.UpdateDepartmentOperationCompleted == null)) {
                this.UpdateDepartmentOperationCompleted = new System.Threading.SendOrPostCallback(this.OnUpdateDepartmentOperationCompleted);
            }
            this.InvokeAsync("UpdateDepartment", new object[] {
                        department,
                        userId}, this.UpdateDepartmentOperationCompleted, userState);
        }
        
        /// <summary>
        /// For a void operation there are no Results to pass on, so the plain
        /// AsyncCompletedEventArgs carries only Error, Cancelled and UserState to
        /// UpdateDepartmentCompletedEvent.
        /// </summary>
        private void OnUpdateDepartmentOperationCompleted(object arg) {
            if ((this.UpdateDepartmentCompletedEvent != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.UpdateDepartmentCompletedEvent(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/AddDepartmentToCompany", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public int AddDepartmentToCompany(string departmentName, string departmentCode, string departmentDescription, int companyId, int userId) {
            // Five values go in fixed order: departmentName, departmentCode,
            // departmentDescription, companyId, userId. The three strings share a type, so
            // swapping name and code here would go unnoticed by the serializer.
            object[] results = this.Invoke("AddDepartmentToCompany", new object[] {
                        departmentName,
                        departmentCode,
                        departmentDescription,
                        companyId,
                        userId});
            // The int reply is unboxed from index 0.
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginAddDepartmentToCompany(string departmentName, string departmentCode, string departmentDescription, int companyId, int userId, System.AsyncCallback callback, object asyncState) {
            // Same five-value order for the non-blocking start.
            return this.BeginInvoke("AddDepartmentToCompany", new object[] {
                        departmentName,
                        departmentCode,
                        departmentDescription,
                        companyId,
                        userId}, callback, asyncState);
        }
        
        /// <remarks/>
        public int EndAddDepartmentToCompany(System.IAsyncResult asyncResult) {
            // Ends the call and unboxes the int result.
            object[] results = this.EndInvoke(asyncResult);
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void AddDepartmentToCompanyAsync(string departmentName, string departmentCode, string departmentDescription, int companyId, int userId) {
            // Forwards all five values with a null userState.
            this.AddDepartmentToCompanyAsync(departmentName, departmentCode, departmentDescription, companyId, userId, null);
        }
        
        /// <remarks/>
        public void AddDepartmentToCompanyAsync(string departmentName, string departmentCode, string departmentDescription, int companyId, int userId, object userState) {
            // Created on first use and kept.
            if ((this.AddDepartmentToCompanyOperationCompleted == null)) {
                this.AddDepartmentToCompanyOperationCompleted = new System.Threading.SendOrPostCallback(this.OnAddDepartmentToCompanyOperationCompleted);
            }
            this.InvokeAsync("AddDepartmentToCompany", new object[] {
                        departmentName,
                        departmentCode,
                        departmentDescription,
                        companyId,
                        userId}, this.AddDepartmentToCompanyOperationCompleted, userState);
        }
        
        /// <summary>
        /// Uses AddDepartmentToCompanyCompletedEventArgs because, unlike the void department calls,
        /// this one has a result to deliver.
        /// </summary>
        private void OnAddDepartmentToCompanyOperationCompleted(object arg) {
            if ((this.AddDepartmentToCompanyCompletedEvent != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.AddDepartmentToCompanyCompletedEvent(this, new AddDepartmentToCompanyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/AssignUnAssignUsersToDepartment", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public void AssignUnAssignUsersToDepartment(int departmentId, int userId, Status status) {
            // Sends departmentId, userId and status in that order; no value comes back, so only an
            // exception signals failure.
            this.Invoke("AssignUnAssignUsersToDepartment", new object[] {
                        departmentId,
                        userId,
                        status});
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginAssignUnAssignUsersToDepartment(int departmentId, int userId, Status status, System.AsyncCallback callback, object asyncState) {
            // Same three-value order; pair with EndAssignUnAssignUsersToDepartment.
            return this.BeginInvoke("AssignUnAssignUsersToDepartment", new object[] {
                        departmentId,
                        userId,
                        status}, callback, asyncState);
        }
        
        /// <remarks/>
        public void EndAssignUnAssignUsersToDepartment(System.IAsyncResult asyncResult) {
            // Completes the call and surfaces its error, if any.
            this.EndInvoke(asyncResult);
        }
        
        /// <remarks/>
        public void AssignUnAssignUsersToDepartmentAsync(int departmentId, int userId, Status status) {
            this.AssignUnAssignUsersToDepartmentAsync(departmentId, userId, status, null);
        }
        
        /// <remarks/>
        public void AssignUnAssignUsersToDepartmentAsync(int departmentId, int userId, Status status, object userState) {
            // Cached delegate for this operation.
            if ((this.AssignUnAssignUsersToDepartmentOperationCompleted == null)) {
                this.AssignUnAssignUsersToDepartmentOperationCompleted = new System.Threading.SendOrPostCallback(this.OnAssignUnAssignUsersToDepartmentOperationCompleted);
            }
            this.InvokeAsync("AssignUnAssignUsersToDepartment", new object[] {
                        departmentId,
                        userId,
                        status}, this.AssignUnAssignUsersToDepartmentOperationCompleted, userState);
        }
        
        /// <summary>
        /// The event here is AssignUnAssignUsersToDepartmentCompleted, without the Event suffix the
        /// other operations use. It receives a plain AsyncCompletedEventArgs since there is no
        /// result.
        /// </summary>
        private void OnAssignUnAssignUsersToDepartmentOperationCompleted(object arg) {
            if ((this.AssignUnAssignUsersToDepartmentCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.AssignUnAssignUsersToDepartmentCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/DeactivateDepartment", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public void DeactivateDepartment(DepartmentBE department, int userId) {
            // Takes the same department and userId as UpdateDepartment. Only the operation name
            // string decides which remote operation runs, so these names must not be mixed up when
            // editing.
            this.Invoke("DeactivateDepartment", new object[] {
                        department,
                        userId});
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginDeactivateDepartment(DepartmentBE department, int userId, System.AsyncCallback callback, object asyncState) {
            // Starts the deactivation without blocking.
            return this.BeginInvoke("DeactivateDepartment", new object[] {
                        department,
                        userId}, callback, asyncState);
        }
        
        /// <remarks/>
        public void EndDeactivateDepartment(System.IAsyncResult asyncResult) {
            // Finishes the call and rethrows its error, if any.
            this.EndInvoke(asyncResult);
        }
        
        /// <remarks/>
        public void DeactivateDepartmentAsync(DepartmentBE department, int userId) {
            this.DeactivateDepartmentAsync(department, userId, null);
        }
        
        /// <remarks/>
        public void DeactivateDepartmentAsync(DepartmentBE department, int userId, object userState) {
            // Its own cached delegate, separate from UpdateDepartment's, so the two completions
            // reach different events.
            if ((this.DeactivateDepartmentOperationCompleted == null)) {
                this.DeactivateDepartmentOperationCompleted = new System.Threading.SendOrPostCallback(this.OnDeactivateDepartmentOperationCompleted);
            }
            this.InvokeAsync("DeactivateDepartment", new object[] {
                        department,
                        userId}, this.DeactivateDepartmentOperationCompleted, userState);
        }
        
        /// <summary>
        /// Reports through DeactivateDepartmentCompleted with a plain AsyncCompletedEventArgs.
        /// </summary>
        private void OnDeactivateDepartmentOperationCompleted(object arg) {
            if ((this.DeactivateDepartmentCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.DeactivateDepartmentCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetDepartments", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        public object[] GetDepartments()
        {
            // Offered only in blocking form; it takes no arguments, so an empty array is sent.
            object[] results = this.Invoke("GetDepartments", new object[0]);
            // Returns the untyped array at index 0.
            return ((object[])(results[0]));
        }
    }
}
