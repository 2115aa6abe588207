/*
 * Client-side calls to a remote SOAP service, built on SoapHttpClientProtocol, where most
 * operations can be reached in up to three forms: a blocking call through Invoke, a Begin/End pair
 * through BeginInvoke and EndInvoke, and an event-based Async method through InvokeAsync. Every
 * form passes its arguments as an object array in declared parameter order and, where a value
 * comes back, reads it from element 0 of the result array. For the event form, each operation
 * lazily creates one SendOrPostCallback stored in a field of this class; it routes completion into
 * a private On...OperationCompleted handler, which raises the matching public ...Completed event.
 * The Begin and Async forms look up the SOAP settings of the blocking method by its name string,
 * so the attributes on that method govern all three. Each blocking operation here carries a
 * SoapHeader attribute, so the value in the licenseInfoValue member is sent as a header on every
 * such request and must be set before calling.
 */
namespace Aras.Webservices.TruCore
{
    public partial class Service : System.Web.Services.Protocols.SoapHttpClientProtocol
    {
        /// <remarks/>
        public System.IAsyncResult BeginGetDepartments(System.AsyncCallback callback, object asyncState)
        {
            // Returns at once without waiting for the service. The IAsyncResult handed back is the
            // only handle to the answer and must be passed to EndGetDepartments; callback, if
            // given, runs when the response or a failure arrives. The empty array means no
            // parameters are sent.
            return this.BeginInvoke("GetDepartments", new object[0], callback, asyncState);
        }

        /// <remarks/>
        public object[] EndGetDepartments(System.IAsyncResult asyncResult)
        {
            // EndInvoke blocks until the call started by BeginGetDepartments finishes and rethrows
            // any transport or SOAP fault raised during it, so failures surface here, not in the
            // Begin call.
            object[] results = this.EndInvoke(asyncResult);
            // Element 0 holds the deserialized return value; an absent or nil result element
            // leaves it null, and the cast then yields null rather than throwing.
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public void GetDepartmentsAsync()
        {
            // Forwards a null userState, so the completion event sees null in UserState and
            // concurrent GetDepartments calls can't be told apart by their state.
            this.GetDepartmentsAsync(null);
        }

        /// <remarks/>
        public void GetDepartmentsAsync(object userState)
        {
            // The completion delegate is created on first use and kept in a field, so later calls
            // reuse the same SendOrPostCallback instead of allocating one per request; it only
            // forwards to OnGetDepartmentsOperationCompleted.
            if ((this.GetDepartmentsOperationCompleted == null))
            {
                this.GetDepartmentsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetDepartmentsOperationCompleted);
            }
            // InvokeAsync queues the request and returns immediately. When it finishes, the base
            // class posts the stored delegate through the synchronization context captured at this
            // call, so the completion handler runs on the caller's context, such as a UI thread,
            // when one exists.
            this.InvokeAsync("GetDepartments", new object[0], this.GetDepartmentsOperationCompleted, userState);
        }

        /// <summary>
        /// Receives the state posted by InvokeAsync and turns it into the public
        /// GetDepartmentsCompleted event; it is the only route by which the outcome of
        /// GetDepartmentsAsync reaches callers.
        /// </summary>
        private void OnGetDepartmentsOperationCompleted(object arg)
        {
            // With no subscriber the completion is dropped silently, errors included, so a handler
            // must be attached before the call completes for its outcome to be seen.
            if ((this.GetDepartmentsCompleted != null))
            {
                // The posted argument is the InvokeCompletedEventArgs built by the base class,
                // carrying the raw result array, any exception, the cancellation flag and the
                // caller's userState.
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // The whole Results array, not just element 0, is passed on together with Error,
                // Cancelled and UserState, and the event is raised with this client as sender.
                this.GetDepartmentsCompleted(this, new GetDepartmentsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetUsersInDepartment", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("GetUsersInDepartmentResult")]
        public UserBE[] GetUsersInDepartment(int departmentId)
        {
            // Invoke blocks the calling thread until the response arrives. It finds this method's
            // SOAP settings by the name string, so that string must equal the method name. Values
            // map to parameters by array position; for example, departmentId 7 becomes the only
            // child of the wrapped request element.
            object[] results = this.Invoke("GetUsersInDepartment", new object[] {
                        departmentId});
            // The XmlElement attribute on the return value names the response element
            // GetUsersInDepartmentResult; its deserialized UserBE array sits in element 0.
            return ((UserBE[])(results[0]));
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetUsersInDepartment(int departmentId, System.AsyncCallback callback, object asyncState)
        {
            // Sends the same request as the blocking call but releases the thread; departmentId is
            // boxed into the array here, so later changes to the caller's variable don't reach the
            // request.
            return this.BeginInvoke("GetUsersInDepartment", new object[] {
                        departmentId}, callback, asyncState);
        }

        /// <remarks/>
        public UserBE[] EndGetUsersInDepartment(System.IAsyncResult asyncResult)
        {
            // A fault from the remote call is rethrown by EndInvoke before this cast. The element
            // type comes from the attributes on GetUsersInDepartment, because Begin and End reuse
            // that method's metadata by name.
            object[] results = this.EndInvoke(asyncResult);
            return ((UserBE[])(results[0]));
        }

        /// <remarks/>
        public void GetUsersInDepartmentAsync(int departmentId)
        {
            // Passes null as userState; use the other overload with a distinct state object to
            // match several pending GetUsersInDepartment completions to their requests.
            this.GetUsersInDepartmentAsync(departmentId, null);
        }

        /// <remarks/>
        public void GetUsersInDepartmentAsync(int departmentId, object userState)
        {
            // Each operation owns its own callback field, so completions of different operations
            // never share a handler even though they follow the same lazy setup.
            if ((this.GetUsersInDepartmentOperationCompleted == null))
            {
                this.GetUsersInDepartmentOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetUsersInDepartmentOperationCompleted);
            }
            // departmentId is sent exactly as the blocking call sends it; userState travels
            // unchanged to UserState in the completion event.
            this.InvokeAsync("GetUsersInDepartment", new object[] {
                        departmentId}, this.GetUsersInDepartmentOperationCompleted, userState);
        }

        private void OnGetUsersInDepartmentOperationCompleted(object arg)
        {
            // The null check runs at completion time, not at call time, so a handler attached
            // after the request started still fires if it is attached before this point.
            if ((this.GetUsersInDepartmentCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Wraps the raw results in this operation's own event args type, so handlers of
                // this event receive a different args class from those of the other operations.
                this.GetUsersInDepartmentCompleted(this, new GetUsersInDepartmentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetVNAvailableForLocation", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object[] GetVNAvailableForLocation(int locationid)
        {
            // The result is declared as object[]. With no XmlElement attribute on the return, the
            // serializer uses its default result element name for the wrapped response; locationid
            // is the only parameter.
            object[] results = this.Invoke("GetVNAvailableForLocation", new object[] {
                        locationid});
            // Callers get an untyped array and must test each element's runtime type before
            // casting it.
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetVNAvailableForLocation(int locationid, System.AsyncCallback callback, object asyncState)
        {
            // BeginInvoke finds the metadata of GetVNAvailableForLocation by this string, so
            // renaming that method without changing the string breaks both the Begin and Async
            // forms.
            return this.BeginInvoke("GetVNAvailableForLocation", new object[] {
                        locationid}, callback, asyncState);
        }

        /// <remarks/>
        public object[] EndGetVNAvailableForLocation(System.IAsyncResult asyncResult)
        {
            object[] results = this.EndInvoke(asyncResult);
            // Returns the same untyped array as the blocking call. A service fault has already
            // been thrown by EndInvoke above.
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public void GetVNAvailableForLocationAsync(int locationid)
        {
            // Null userState; UserState in GetVNAvailableForLocationCompleted will be null.
            this.GetVNAvailableForLocationAsync(locationid, null);
        }

        /// <remarks/>
        public void GetVNAvailableForLocationAsync(int locationid, object userState)
        {
            if ((this.GetVNAvailableForLocationOperationCompleted == null))
            {
                this.GetVNAvailableForLocationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetVNAvailableForLocationOperationCompleted);
            }
            // The base class holds this argument array and the stored callback until the response
            // arrives.
            this.InvokeAsync("GetVNAvailableForLocation", new object[] {
                        locationid}, this.GetVNAvailableForLocationOperationCompleted, userState);
        }

        private void OnGetVNAvailableForLocationOperationCompleted(object arg)
        {
            if ((this.GetVNAvailableForLocationCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Raised with this client as sender; Results stays the raw array from InvokeAsync.
                this.GetVNAvailableForLocationCompleted(this, new GetVNAvailableForLocationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetUsersForLocationOverVN", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object[] GetUsersForLocationOverVN(int locationid, int VirtualNetworkId)
        {
            // Both ints are sent in order, locationid first and VirtualNetworkId second. Swapping
            // them compiles but sends each value under the other's element name; for example, (3,
            // 12) sends locationid=3 and VirtualNetworkId=12.
            object[] results = this.Invoke("GetUsersForLocationOverVN", new object[] {
                        locationid,
                        VirtualNetworkId});
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetUsersForLocationOverVN(int locationid, int VirtualNetworkId, System.AsyncCallback callback, object asyncState)
        {
            // The Begin form must list the arguments in the same order as the blocking call, since
            // position alone decides which element each value fills.
            return this.BeginInvoke("GetUsersForLocationOverVN", new object[] {
                        locationid,
                        VirtualNetworkId}, callback, asyncState);
        }

        /// <remarks/>
        public object[] EndGetUsersForLocationOverVN(System.IAsyncResult asyncResult)
        {
            object[] results = this.EndInvoke(asyncResult);
            // Untyped result array, as with the blocking form.
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public void GetUsersForLocationOverVNAsync(int locationid, int VirtualNetworkId)
        {
            // Null userState; only the event's sender and args identify the finished call.
            this.GetUsersForLocationOverVNAsync(locationid, VirtualNetworkId, null);
        }

        /// <remarks/>
        public void GetUsersForLocationOverVNAsync(int locationid, int VirtualNetworkId, object userState)
        {
            if ((this.GetUsersForLocationOverVNOperationCompleted == null))
            {
                this.GetUsersForLocationOverVNOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetUsersForLocationOverVNOperationCompleted);
            }
            // Same two-value array in the same order; userState rides along for the completion
            // event.
            this.InvokeAsync("GetUsersForLocationOverVN", new object[] {
                        locationid,
                        VirtualNetworkId}, this.GetUsersForLocationOverVNOperationCompleted, userState);
        }

        private void OnGetUsersForLocationOverVNOperationCompleted(object arg)
        {
            if ((this.GetUsersForLocationOverVNCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Raised only when a handler is attached; otherwise the outcome, including any
                // error, is discarded.
                this.GetUsersForLocationOverVNCompleted(this, new GetUsersForLocationOverVNCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/DisableUsersOnVN", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void DisableUsersOnVN(string listOfUserIds, int locationId, int virtualNetworkId, int userId)
        {
            // Void operation: Invoke's result array is ignored, so the only feedback is an
            // exception on failure. listOfUserIds goes as one string in whatever format the caller
            // builds, and this client neither splits nor checks it.
            this.Invoke("DisableUsersOnVN", new object[] {
                        listOfUserIds,
                        locationId,
                        virtualNetworkId,
                        userId});
        }

        /// <remarks/>
        public System.IAsyncResult BeginDisableUsersOnVN(string listOfUserIds, int locationId, int virtualNetworkId, int userId, System.AsyncCallback callback, object asyncState)
        {
            // Four values in declared order. locationId, virtualNetworkId and userId are all int,
            // so array position is the only thing keeping them apart.
            return this.BeginInvoke("DisableUsersOnVN", new object[] {
                        listOfUserIds,
                        locationId,
                        virtualNetworkId,
                        userId}, callback, asyncState);
        }

        /// <remarks/>
        public void EndDisableUsersOnVN(System.IAsyncResult asyncResult)
        {
            // Must be called to finish a Begin call; it is also where a failure of
            // DisableUsersOnVN is rethrown, so skipping it leaves errors unobserved.
            this.EndInvoke(asyncResult);
        }

        /// <remarks/>
        public void DisableUsersOnVNAsync(string listOfUserIds, int locationId, int virtualNetworkId, int userId)
        {
            // Null userState; the completion event carries no caller state.
            this.DisableUsersOnVNAsync(listOfUserIds, locationId, virtualNetworkId, userId, null);
        }

        /// <remarks/>
        public void DisableUsersOnVNAsync(string listOfUserIds, int locationId, int virtualNetworkId, int userId, object userState)
        {
            if ((this.DisableUsersOnVNOperationCompleted == null))
            {
                this.DisableUsersOnVNOperationCompleted = new System.Threading.SendOrPostCallback(this.OnDisableUsersOnVNOperationCompleted);
            }
            // The four values are sent as in the blocking call; success or failure is reported
            // only through DisableUsersOnVNCompleted.
            this.InvokeAsync("DisableUsersOnVN", new object[] {
                        listOfUserIds,
                        locationId,
                        virtualNetworkId,
                        userId}, this.DisableUsersOnVNOperationCompleted, userState);
        }

        private void OnDisableUsersOnVNOperationCompleted(object arg)
        {
            if ((this.DisableUsersOnVNCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // With no return value, plain AsyncCompletedEventArgs is used and
                // invokeArgs.Results is discarded, so handlers learn only of success, an error in
                // Error, or cancellation.
                this.DisableUsersOnVNCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetRolesEnum", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public Roles GetRolesEnum()
        {
            // The empty array still has to be passed, since Invoke matches it against the method's
            // parameter list, here of length zero.
            object[] results = this.Invoke("GetRolesEnum", new object[0]);
            // Element 0 is cast to Roles; if the serializer produced another type, the cast throws
            // InvalidCastException.
            return ((Roles)(results[0]));
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetRolesEnum(System.AsyncCallback callback, object asyncState)
        {
            // No parameters; callback and asyncState go straight to the base class.
            return this.BeginInvoke("GetRolesEnum", new object[0], callback, asyncState);
        }

        /// <remarks/>
        public Roles EndGetRolesEnum(System.IAsyncResult asyncResult)
        {
            object[] results = this.EndInvoke(asyncResult);
            // The same cast as in the blocking call, applied after EndInvoke has rethrown any
            // fault.
            return ((Roles)(results[0]));
        }

        /// <remarks/>
        public void GetRolesEnumAsync()
        {
            this.GetRolesEnumAsync(null);
        }

        /// <remarks/>
        public void GetRolesEnumAsync(object userState)
        {
            if ((this.GetRolesEnumOperationCompleted == null))
            {
                this.GetRolesEnumOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetRolesEnumOperationCompleted);
            }
            // Queued with an empty argument array; the stored callback routes completion to
            // OnGetRolesEnumOperationCompleted.
            this.InvokeAsync("GetRolesEnum", new object[0], this.GetRolesEnumOperationCompleted, userState);
        }

        private void OnGetRolesEnumOperationCompleted(object arg)
        {
            if ((this.GetRolesEnumCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Passes the raw Results to GetRolesEnumCompletedEventArgs along with Error,
                // Cancelled and UserState.
                this.GetRolesEnumCompleted(this, new GetRolesEnumCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetUserRolesInCompany", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("GetUserRolesInCompanyResult")]
        public RoleBE[] GetUserRolesInCompany(int UserId)
        {
            // With wrapped literal style, the parameter name becomes the request element name, so
            // the capital U in UserId is part of the wire format and renaming the parameter
            // changes the request.
            object[] results = this.Invoke("GetUserRolesInCompany", new object[] {
                        UserId});
            // Read from the element named GetUserRolesInCompanyResult, as set by the attribute on
            // the return value.
            return ((RoleBE[])(results[0]));
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetUserRolesInCompany(int UserId, System.AsyncCallback callback, object asyncState)
        {
            return this.BeginInvoke("GetUserRolesInCompany", new object[] {
                        UserId}, callback, asyncState);
        }

        /// <remarks/>
        public RoleBE[] EndGetUserRolesInCompany(System.IAsyncResult asyncResult)
        {
            object[] results = this.EndInvoke(asyncResult);
            // Typed RoleBE array from element 0; faults were already thrown by EndInvoke.
            return ((RoleBE[])(results[0]));
        }

        /// <remarks/>
        public void GetUserRolesInCompanyAsync(int UserId)
        {
            this.GetUserRolesInCompanyAsync(UserId, null);
        }

        /// <remarks/>
        public void GetUserRolesInCompanyAsync(int UserId, object userState)
        {
            if ((this.GetUserRolesInCompanyOperationCompleted == null))
            {
                this.GetUserRolesInCompanyOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetUserRolesInCompanyOperationCompleted);
            }
            // UserId is sent in a one-element array, in the same position as in the blocking call.
            this.InvokeAsync("GetUserRolesInCompany", new object[] {
                        UserId}, this.GetUserRolesInCompanyOperationCompleted, userState);
        }

        private void OnGetUserRolesInCompanyOperationCompleted(object arg)
        {
            if ((this.GetUserRolesInCompanyCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Raised with this client as sender only when a handler exists.
                this.GetUserRolesInCompanyCompleted(this, new GetUserRolesInCompanyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetCompleteUpdateForLocations", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object[] GetCompleteUpdateForLocations()
        {
            // No arguments identify an earlier call, so apart from the licenseInfoValue header the
            // client sends an identical request each time; any change in the answer comes from the
            // service.
            object[] results = this.Invoke("GetCompleteUpdateForLocations", new object[0]);
            // Untyped array; each element's runtime type must be checked by the caller.
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetCompleteUpdateForLocations(System.AsyncCallback callback, object asyncState)
        {
            // Asynchronous form of the parameterless call; the result comes back through
            // EndGetCompleteUpdateForLocations.
            return this.BeginInvoke("GetCompleteUpdateForLocations", new object[0], callback, asyncState);
        }

        /// <remarks/>
        public object[] EndGetCompleteUpdateForLocations(System.IAsyncResult asyncResult)
        {
            object[] results = this.EndInvoke(asyncResult);
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public void GetCompleteUpdateForLocationsAsync()
        {
            this.GetCompleteUpdateForLocationsAsync(null);
        }

        /// <remarks/>
        public void GetCompleteUpdateForLocationsAsync(object userState)
        {
            if ((this.GetCompleteUpdateForLocationsOperationCompleted == null))
            {
                this.GetCompleteUpdateForLocationsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetCompleteUpdateForLocationsOperationCompleted);
            }
            // Queued with no parameters; completion is posted to the caller's captured context.
            this.InvokeAsync("GetCompleteUpdateForLocations", new object[0], this.GetCompleteUpdateForLocationsOperationCompleted, userState);
        }

        private void OnGetCompleteUpdateForLocationsOperationCompleted(object arg)
        {
            if ((this.GetCompleteUpdateForLocationsCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // The full raw result array goes to
                // GetCompleteUpdateForLocationsCompletedEventArgs.
                this.GetCompleteUpdateForLocationsCompleted(this, new GetCompleteUpdateForLocationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetCompleteUpdateForUsers", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("GetCompleteUpdateForUsersResult")]
        public UserBE[] GetCompleteUpdateForUsers(string companyName, string locationName)
        {
            // companyName and locationName are both strings, so array order alone decides which is
            // which; for example, ("A", "B") sends companyName=A and locationName=B. A null string
            // is handed to the serializer, not rejected here.
            object[] results = this.Invoke("GetCompleteUpdateForUsers", new object[] {
                        companyName,
                        locationName});
            // Typed UserBE array from the element named GetCompleteUpdateForUsersResult.
            return ((UserBE[])(results[0]));
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetCompleteUpdateForUsers(string companyName, string locationName, System.AsyncCallback callback, object asyncState)
        {
            // Same two strings in the same order as the blocking call.
            return this.BeginInvoke("GetCompleteUpdateForUsers", new object[] {
                        companyName,
                        locationName}, callback, asyncState);
        }

        /// <remarks/>
        public UserBE[] EndGetCompleteUpdateForUsers(System.IAsyncResult asyncResult)
        {
            object[] results = this.EndInvoke(asyncResult);
            return ((UserBE[])(results[0]));
        }

        /// <remarks/>
        public void GetCompleteUpdateForUsersAsync(string companyName, string locationName)
        {
            this.GetCompleteUpdateForUsersAsync(companyName, locationName, null);
        }

        /// <remarks/>
        public void GetCompleteUpdateForUsersAsync(string companyName, string locationName, object userState)
        {
            if ((this.GetCompleteUpdateForUsersOperationCompleted == null))
            {
                this.GetCompleteUpdateForUsersOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetCompleteUpdateForUsersOperationCompleted);
            }
            // userState is kept by the base class and returned as UserState with the result.
            this.InvokeAsync("GetCompleteUpdateForUsers", new object[] {
                        companyName,
                        locationName}, this.GetCompleteUpdateForUsersOperationCompleted, userState);
        }

        private void OnGetCompleteUpdateForUsersOperationCompleted(object arg)
        {
            if ((this.GetCompleteUpdateForUsersCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetCompleteUpdateForUsersCompleted(this, new GetCompleteUpdateForUsersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/LogClientExcpetion", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void LogClientExcpetion(string errorMessage, string stackTrace, string innerException, string referenceData)
        {
            // Void call sending four strings. The operation name string must match the method name
            // exactly, including its spelling, because Invoke finds the method by it. A failure
            // here throws, so a caller reporting an error from inside a catch block can get a
            // second exception.
            this.Invoke("LogClientExcpetion", new object[] {
                        errorMessage,
                        stackTrace,
                        innerException,
                        referenceData});
        }

        /// <remarks/>
        public System.IAsyncResult BeginLogClientExcpetion(string errorMessage, string stackTrace, string innerException, string referenceData, System.AsyncCallback callback, object asyncState)
        {
            // The Begin form lets an error report be sent without blocking the thread that hit the
            // error; EndLogClientExcpetion must still be called to observe whether it failed.
            return this.BeginInvoke("LogClientExcpetion", new object[] {
                        errorMessage,
                        stackTrace,
                        innerException,
                        referenceData}, callback, asyncState);
        }

        /// <remarks/>
        public void EndLogClientExcpetion(System.IAsyncResult asyncResult)
        {
            // Only completes the call and rethrows a failure; there is no value to return.
            this.EndInvoke(asyncResult);
        }

        /// <remarks/>
        public void LogClientExcpetionAsync(string errorMessage, string stackTrace, string innerException, string referenceData)
        {
            this.LogClientExcpetionAsync(errorMessage, stackTrace, innerException, referenceData, null);
        }

        /// <remarks/>
        public void LogClientExcpetionAsync(string errorMessage, string stackTrace, string innerException, string referenceData, object userState)
        {
            if ((this.LogClientExcpetionOperationCompleted == null))
            {
                this.LogClientExcpetionOperationCompleted = new System.Threading.SendOrPostCallback(this.OnLogClientExcpetionOperationCompleted);
            }
            // Fire-and-report form; the outcome arrives only through LogClientExcpetionCompleted.
            this.InvokeAsync("LogClientExcpetion", new object[] {
                        errorMessage,
                        stackTrace,
                        innerException,
                        referenceData}, this.LogClientExcpetionOperationCompleted, userState);
        }

        private void OnLogClientExcpetionOperationCompleted(object arg)
        {
            if ((this.LogClientExcpetionCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // No result, so plain AsyncCompletedEventArgs is used and invokeArgs.Results is
                // dropped.
                this.LogClientExcpetionCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetIncrementalUpdate", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object[] GetIncrementalUpdate(string LastSuccessfulDTinGMT)
        {
            // LastSuccessfulDTinGMT is a string, not a DateTime, so this client does no formatting
            // or time zone conversion; the caller's text is sent as is and must already be in the
            // form the service expects.
            object[] results = this.Invoke("GetIncrementalUpdate", new object[] {
                        LastSuccessfulDTinGMT});
            // Untyped update array from element 0.
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetIncrementalUpdate(string LastSuccessfulDTinGMT, System.AsyncCallback callback, object asyncState)
        {
            // The same timestamp string, unchanged, for the asynchronous form.
            return this.BeginInvoke("GetIncrementalUpdate", new object[] {
                        LastSuccessfulDTinGMT}, callback, asyncState);
        }

        /// <remarks/>
        public object[] EndGetIncrementalUpdate(System.IAsyncResult asyncResult)
        {
            object[] results = this.EndInvoke(asyncResult);
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public void GetIncrementalUpdateAsync(string LastSuccessfulDTinGMT)
        {
            this.GetIncrementalUpdateAsync(LastSuccessfulDTinGMT, null);
        }

        /// <remarks/>
        public void GetIncrementalUpdateAsync(string LastSuccessfulDTinGMT, object userState)
        {
            if ((this.GetIncrementalUpdateOperationCompleted == null))
            {
                this.GetIncrementalUpdateOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetIncrementalUpdateOperationCompleted);
            }
            // The string is sent exactly as given; userState comes back in the completion event.
            this.InvokeAsync("GetIncrementalUpdate", new object[] {
                        LastSuccessfulDTinGMT}, this.GetIncrementalUpdateOperationCompleted, userState);
        }

        private void OnGetIncrementalUpdateOperationCompleted(object arg)
        {
            if ((this.GetIncrementalUpdateCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Raw results go to GetIncrementalUpdateCompletedEventArgs with Error, Cancelled
                // and UserState.
                this.GetIncrementalUpdateCompleted(this, new GetIncrementalUpdateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetIncrementalUpdateForOEM", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object[] GetIncrementalUpdateForOEM(string LastSuccessfulDTinGMT, int OEMCompanyId)
        {
            // Sends the same timestamp string as GetIncrementalUpdate plus OEMCompanyId, string
            // first and int second; because the types differ, a swapped order would not compile in
            // the method call, but the array order must still match.
            object[] results = this.Invoke("GetIncrementalUpdateForOEM", new object[] {
                        LastSuccessfulDTinGMT,
                        OEMCompanyId});
            // Untyped array, as with GetIncrementalUpdate.
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetIncrementalUpdateForOEM(string LastSuccessfulDTinGMT, int OEMCompanyId, System.AsyncCallback callback, object asyncState)
        {
            return this.BeginInvoke("GetIncrementalUpdateForOEM", new object[] {
                        LastSuccessfulDTinGMT,
                        OEMCompanyId}, callback, asyncState);
        }

        /// <remarks/>
        public object[] EndGetIncrementalUpdateForOEM(System.IAsyncResult asyncResult)
        {
            object[] results = this.EndInvoke(asyncResult);
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public void GetIncrementalUpdateForOEMAsync(string LastSuccessfulDTinGMT, int OEMCompanyId)
        {
            this.GetIncrementalUpdateForOEMAsync(LastSuccessfulDTinGMT, OEMCompanyId, null);
        }

        /// <remarks/>
        public void GetIncrementalUpdateForOEMAsync(string LastSuccessfulDTinGMT, int OEMCompanyId, object userState)
        {
            if ((this.GetIncrementalUpdateForOEMOperationCompleted == null))
            {
                this.GetIncrementalUpdateForOEMOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetIncrementalUpdateForOEMOperationCompleted);
            }
            // Both values go in the same order as the blocking call.
            this.InvokeAsync("GetIncrementalUpdateForOEM", new object[] {
                        LastSuccessfulDTinGMT,
                        OEMCompanyId}, this.GetIncrementalUpdateForOEMOperationCompleted, userState);
        }

        private void OnGetIncrementalUpdateForOEMOperationCompleted(object arg)
        {
            if ((this.GetIncrementalUpdateForOEMCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetIncrementalUpdateForOEMCompleted(this, new GetIncrementalUpdateForOEMCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetAvailableSubscriptionsForUser", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("GetAvailableSubscriptionsForUserResult")]
        public SubscriptionBE[] GetAvailableSubscriptionsForUser(int CompanyId)
        {
            // Despite the method name, the only argument sent is CompanyId; no user id is passed
            // in the request body.
            object[] results = this.Invoke("GetAvailableSubscriptionsForUser", new object[] {
                        CompanyId});
            // Typed SubscriptionBE array from the element named
            // GetAvailableSubscriptionsForUserResult.
            return ((SubscriptionBE[])(results[0]));
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetAvailableSubscriptionsForUser(int CompanyId, System.AsyncCallback callback, object asyncState)
        {
            return this.BeginInvoke("GetAvailableSubscriptionsForUser", new object[] {
                        CompanyId}, callback, asyncState);
        }

        /// <remarks/>
        public SubscriptionBE[] EndGetAvailableSubscriptionsForUser(System.IAsyncResult asyncResult)
        {
            object[] results = this.EndInvoke(asyncResult);
            // Faults were rethrown by EndInvoke; a missing result element yields null here.
            return ((SubscriptionBE[])(results[0]));
        }

        /// <remarks/>
        public void GetAvailableSubscriptionsForUserAsync(int CompanyId)
        {
            this.GetAvailableSubscriptionsForUserAsync(CompanyId, null);
        }

        /// <remarks/>
        public void GetAvailableSubscriptionsForUserAsync(int CompanyId, object userState)
        {
            if ((this.GetAvailableSubscriptionsForUserOperationCompleted == null))
            {
                this.GetAvailableSubscriptionsForUserOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAvailableSubscriptionsForUserOperationCompleted);
            }
            // CompanyId in a one-element array; the outcome arrives through
            // GetAvailableSubscriptionsForUserCompleted.
            this.InvokeAsync("GetAvailableSubscriptionsForUser", new object[] {
                        CompanyId}, this.GetAvailableSubscriptionsForUserOperationCompleted, userState);
        }

        private void OnGetAvailableSubscriptionsForUserOperationCompleted(object arg)
        {
            if ((this.GetAvailableSubscriptionsForUserCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetAvailableSubscriptionsForUserCompleted(this, new GetAvailableSubscriptionsForUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetAllUnAssignedUsersForSubscription", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object[] GetAllUnAssignedUsersForSubscription(int subscriptionid, int productId, int companyid, int locationid)
        {
            // Four ints in the fixed order subscriptionid, productId, companyid, locationid. Since
            // all are int, a misordered array compiles and silently queries with swapped ids; for
            // example, (5, 2, 9, 14) sends subscriptionid=5, productId=2, companyid=9,
            // locationid=14.
            object[] results = this.Invoke("GetAllUnAssignedUsersForSubscription", new object[] {
                        subscriptionid,
                        productId,
                        companyid,
                        locationid});
            // Untyped array; callers must check element types.
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetAllUnAssignedUsersForSubscription(int subscriptionid, int productId, int companyid, int locationid, System.AsyncCallback callback, object asyncState)
        {
            // Same four-value order as the blocking call.
            return this.BeginInvoke("GetAllUnAssignedUsersForSubscription", new object[] {
                        subscriptionid,
                        productId,
                        companyid,
                        locationid}, callback, asyncState);
        }

        /// <remarks/>
        public object[] EndGetAllUnAssignedUsersForSubscription(System.IAsyncResult asyncResult)
        {
            object[] results = this.EndInvoke(asyncResult);
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public void GetAllUnAssignedUsersForSubscriptionAsync(int subscriptionid, int productId, int companyid, int locationid)
        {
            this.GetAllUnAssignedUsersForSubscriptionAsync(subscriptionid, productId, companyid, locationid, null);
        }

        /// <remarks/>
        public void GetAllUnAssignedUsersForSubscriptionAsync(int subscriptionid, int productId, int companyid, int locationid, object userState)
        {
            if ((this.GetAllUnAssignedUsersForSubscriptionOperationCompleted == null))
            {
                this.GetAllUnAssignedUsersForSubscriptionOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetAllUnAssignedUsersForSubscriptionOperationCompleted);
            }
            // Values and order match the blocking call; userState is returned with the result.
            this.InvokeAsync("GetAllUnAssignedUsersForSubscription", new object[] {
                        subscriptionid,
                        productId,
                        companyid,
                        locationid}, this.GetAllUnAssignedUsersForSubscriptionOperationCompleted, userState);
        }

        private void OnGetAllUnAssignedUsersForSubscriptionOperationCompleted(object arg)
        {
            if ((this.GetAllUnAssignedUsersForSubscriptionCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // Raw results go to GetAllUnAssignedUsersForSubscriptionCompletedEventArgs.
                this.GetAllUnAssignedUsersForSubscriptionCompleted(this, new GetAllUnAssignedUsersForSubscriptionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapHeaderAttribute("licenseInfoValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://autoweb.net/GetAllAssignedUsersForSubscription", RequestNamespace = "http://autoweb.net/", ResponseNamespace = "http://autoweb.net/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public object[] GetAllAssignedUsersForSubscription(int subscriptionid, int productId, int companyid, int locationid)
        {
            // Same four parameters and order as the unassigned variant; only the operation name
            // string differs, so that string alone decides which operation the service runs.
            object[] results = this.Invoke("GetAllAssignedUsersForSubscription", new object[] {
                        subscriptionid,
                        productId,
                        companyid,
                        locationid});
            // Untyped array from element 0.
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetAllAssignedUsersForSubscription(int subscriptionid, int productId, int companyid, int locationid, System.AsyncCallback callback, object asyncState)
        {
            // Keep this string in step with the blocking method's name, since BeginInvoke looks up
            // its metadata by it.
            return this.BeginInvoke("GetAllAssignedUsersForSubscription", new object[] {
                        subscriptionid,
                        productId,
                        companyid,
                        locationid}, callback, asyncState);
        }

        /// <remarks/>
        public object[] EndGetAllAssignedUsersForSubscription(System.IAsyncResult asyncResult)
        {
            object[] results = this.EndInvoke(asyncResult);
            // Returns the array after EndInvoke has rethrown any fault.
            return ((object[])(results[0]));
        }

        /// <remarks/>
        public void GetAllAssignedUsersForSubscriptionAsync(int subscriptionid, int productId, int companyid, int locationid)
        {
            // Forwards with a null userState to the overload that takes a state object.
            this.GetAllAssignedUsersForSubscriptionAsync(subscriptionid, productId, companyid, locationid, null);
        }
    }
}
