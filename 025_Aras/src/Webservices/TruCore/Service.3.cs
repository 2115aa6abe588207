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
            return this.BeginInvoke("GetFTPConnectionInfo", new object[] {
                        IsANX}, callback, asyncState);
        }
        
        public FTPConnectionInfo EndGetFTPConnectionInfo(System.IAsyncResult asyncResult) {
            // EndInvoke rethrows any fault or transport error from the call here rather than at
            // Begin.
            object[] results = this.EndInvoke(asyncResult);
            return ((FTPConnectionInfo)(results[0]));
        }
        
        public void GetFTPConnectionInfoAsync(bool IsANX) {
            this.GetFTPConnectionInfoAsync(IsANX, null);
        }
        
        public void GetFTPConnectionInfoAsync(bool IsANX, object userState) {
            // The completion delegate is created once and reused, so every later async call for
            // this operation shares one callback that raises GetFTPConnectionInfoCompleted.
            if ((this.GetFTPConnectionInfoOperationCompleted == null)) {
                this.GetFTPConnectionInfoOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetFTPConnectionInfoOperationCompleted);
            }
            this.InvokeAsync("GetFTPConnectionInfo", new object[] {
                        IsANX}, this.GetFTPConnectionInfoOperationCompleted, userState);
        }
        
        private void OnGetFTPConnectionInfoOperationCompleted(object arg) {
            // With no subscriber the result of an async call, including any error, is dropped
            // without notice.
            if ((this.GetFTPConnectionInfoCompleted != null)) {
                // InvokeAsync hands back an InvokeCompletedEventArgs; Error and Cancelled are
                // passed on so handlers must check them before reading the result.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetFTPConnectionInfoCompleted(this, new GetFTPConnectionInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/UpdateLocationDetails", RequestNamespace="http://autoweb.net/", ResponseNamespace="http://autoweb.net/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int UpdateLocationDetails(LocationBE locationBE) {
            object[] results = this.Invoke("UpdateLocationDetails", new object[] {
                        locationBE});
            // Unboxing to int throws if the first result is null or of another type, unlike the
            // reference cast in GetFTPConnectionInfo.
            return ((int)(results[0]));
        }
        
        public System.IAsyncResult BeginUpdateLocationDetails(LocationBE locationBE, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("UpdateLocationDetails", new object[] {
                        locationBE}, callback, asyncState);
        }
        
        public int EndUpdateLocationDetails(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((int)(results[0]));
        }
        
        public void UpdateLocationDetailsAsync(LocationBE locationBE) {
            // A null userState leaves the call without a token, so it cannot be told apart from
            // other pending calls of the same operation.
            this.UpdateLocationDetailsAsync(locationBE, null);
        }
    }
}
