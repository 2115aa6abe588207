namespace Aras.Webservices.TruCore {
    using System.Diagnostics;
    using System.Web.Services;
    using System.ComponentModel;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(BusinessEntity))]
    [System.Web.Services.WebServiceBindingAttribute(Name="ServiceSoap", Namespace="http://autoweb.net/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class Service : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        private licenseInfo licenseInfoValueField;
        
        private System.Threading.SendOrPostCallback GetFTPConnectionInfoOperationCompleted;
        
        private System.Threading.SendOrPostCallback UpdateLocationDetailsOperationCompleted;
        
        private System.Threading.SendOrPostCallback UpdateCompanyDetailsOperationCompleted;
        
        private System.Threading.SendOrPostCallback searchTradingPartnersOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetTradingPartnersOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetTradingPartnersByCommunityIDOperationCompleted;
        
        private System.Threading.SendOrPostCallback AddTradingPartnersOperationCompleted;
        
        private System.Threading.SendOrPostCallback RemoveTradingPartnersOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCompanyDetailsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetLocationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetLocationUsersOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetLocationDisableUsersOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetLocationDetailsOperationCompleted;
        
        private System.Threading.SendOrPostCallback AddUserOperationCompleted;
        
        private System.Threading.SendOrPostCallback UpdateUserOperationCompleted;
        
        private System.Threading.SendOrPostCallback DeactivateUserOperationCompleted;
        
        private System.Threading.SendOrPostCallback UpdateUserStatusOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetUserDetailsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCommunitiesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetPublicKeyOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetServiceUserIdOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetServiceUserPublicKeyOperationCompleted;
        
        private System.Threading.SendOrPostCallback UpdatePublicKeyOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetTransactionStatusOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetTransRecipientsStatusOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetTransRecipientsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetSenderTransStatusOperationCompleted;
        
        private System.Threading.SendOrPostCallback UpdateTransRecipientStatusOperationCompleted;
        
        private System.Threading.SendOrPostCallback CreateNewTransactionOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAvailableTransactionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback UploadFileFTPOperationCompleted;
        
        private System.Threading.SendOrPostCallback AsyncUploadFileFTPOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetStandardsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetStandardLinkOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetEmergencySendLinkOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetOEMCompaniesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetOEMCompanyUsersOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetOEMCompDepartmentsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetOEMCompDepartUsersOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetOEMCompLocationDetailsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCommonVNForLocationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetRecipientVNDetailsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetTransactionReferenceNumberOperationCompleted;
        
        private System.Threading.SendOrPostCallback UpdateDepartmentOperationCompleted;
        
        private System.Threading.SendOrPostCallback AddDepartmentToCompanyOperationCompleted;
        
        private System.Threading.SendOrPostCallback AssignUnAssignUsersToDepartmentOperationCompleted;
        
        private System.Threading.SendOrPostCallback DeactivateDepartmentOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetDepartmentsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetUsersInDepartmentOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetVNAvailableForLocationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetUsersForLocationOverVNOperationCompleted;
        
        private System.Threading.SendOrPostCallback DisableUsersOnVNOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetRolesEnumOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetUserRolesInCompanyOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCompleteUpdateForLocationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCompleteUpdateForUsersOperationCompleted;
        
        private System.Threading.SendOrPostCallback LogClientExcpetionOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetIncrementalUpdateOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetIncrementalUpdateForOEMOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAvailableSubscriptionsForUserOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAllUnAssignedUsersForSubscriptionOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAllAssignedUsersForSubscriptionOperationCompleted;
        
        private System.Threading.SendOrPostCallback AssignUsersToSubsriptionOperationCompleted;
        
        private System.Threading.SendOrPostCallback DeAssignUsersFromSubsriptionOperationCompleted;
        
        private System.Threading.SendOrPostCallback ChangeUserLocationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCommunityPublicKeyOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCommunityPrivateKeyOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAllUsersForCompleteUpdateOperationCompleted;
        
        public Service() {
            this.Url = "https://exchange.example:83/TRUCoreWebServiceNew/Service.asmx";
        }
        
        public licenseInfo licenseInfoValue {
            get {
                return this.licenseInfoValueField;
            }
            set {
                this.licenseInfoValueField = value;
            }
        }
        
        public event GetFTPConnectionInfoCompletedEventHandler GetFTPConnectionInfoCompleted;
        
        public event UpdateLocationDetailsCompletedEventHandler UpdateLocationDetailsCompleted;
        
        public event UpdateCompanyDetailsCompletedEventHandler UpdateCompanyDetailsCompleted;
        
        public event searchTradingPartnersCompletedEventHandler searchTradingPartnersCompleted;
        
        public event GetTradingPartnersCompletedEventHandler GetTradingPartnersCompleted;
        
        public event GetTradingPartnersByCommunityIDCompletedEventHandler GetTradingPartnersByCommunityIDCompleted;
        
        public event AddTradingPartnersCompletedEventHandler AddTradingPartnersCompleted;
        
        public event RemoveTradingPartnersCompletedEventHandler RemoveTradingPartnersCompleted;
        
        public event GetCompanyDetailsCompletedEventHandler GetCompanyDetailsCompleted;
        
        public event GetLocationsCompletedEventHandler GetLocationsCompleted;
        
        public event GetLocationUsersCompletedEventHandler GetLocationUsersCompleted;
        
        public event GetLocationDisableUsersCompletedEventHandler GetLocationDisableUsersCompleted;
        
        public event GetLocationDetailsCompletedEventHandler GetLocationDetailsCompleted;
        
        public event AddUserCompletedEventHandler AddUserCompleted;
        
        public event UpdateUserCompletedEventHandler UpdateUserCompleted;
        
        public event DeactivateUserCompletedEventHandler DeactivateUserCompleted;
        
        public event UpdateUserStatusCompletedEventHandler UpdateUserStatusCompleted;
        
        public event GetUserDetailsCompletedEventHandler GetUserDetailsCompleted;
    }
}
