using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace Aras.Webservices.TruCore
{
    [DesignerCategory("code")]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DebuggerStepThrough]
    public class GetAvailableSubscriptionsForUserCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetAvailableSubscriptionsForUserCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public SubscriptionBE[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (SubscriptionBE[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetAllUsersForCompleteUpdateCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetAllUsersForCompleteUpdateCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public UserBE[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (UserBE[])results[0];
            }
        }
    }

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetFTPConnectionInfoCompletedEventHandler(object sender, GetFTPConnectionInfoCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void UpdateLocationDetailsCompletedEventHandler(object sender, UpdateLocationDetailsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void UpdateCompanyDetailsCompletedEventHandler(object sender, UpdateCompanyDetailsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void searchTradingPartnersCompletedEventHandler(object sender, searchTradingPartnersCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetTradingPartnersCompletedEventHandler(object sender, GetTradingPartnersCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetTradingPartnersByCommunityIDCompletedEventHandler(object sender, GetTradingPartnersByCommunityIDCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void AddTradingPartnersCompletedEventHandler(object sender, AddTradingPartnersCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void RemoveTradingPartnersCompletedEventHandler(object sender, RemoveTradingPartnersCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetCompanyDetailsCompletedEventHandler(object sender, GetCompanyDetailsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetLocationsCompletedEventHandler(object sender, GetLocationsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetLocationUsersCompletedEventHandler(object sender, GetLocationUsersCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetLocationDisableUsersCompletedEventHandler(object sender, GetLocationDisableUsersCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetLocationDetailsCompletedEventHandler(object sender, GetLocationDetailsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void AddUserCompletedEventHandler(object sender, AddUserCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void UpdateUserCompletedEventHandler(object sender, UpdateUserCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void DeactivateUserCompletedEventHandler(object sender, DeactivateUserCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void UpdateUserStatusCompletedEventHandler(object sender, UpdateUserStatusCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetUserDetailsCompletedEventHandler(object sender, GetUserDetailsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetCommunitiesCompletedEventHandler(object sender, GetCommunitiesCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetPublicKeyCompletedEventHandler(object sender, GetPublicKeyCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetServiceUserIdCompletedEventHandler(object sender, GetServiceUserIdCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetServiceUserPublicKeyCompletedEventHandler(object sender, GetServiceUserPublicKeyCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void UpdatePublicKeyCompletedEventHandler(object sender, UpdatePublicKeyCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetTransactionStatusCompletedEventHandler(object sender, GetTransactionStatusCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetTransRecipientsStatusCompletedEventHandler(object sender, GetTransRecipientsStatusCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetTransRecipientsCompletedEventHandler(object sender, GetTransRecipientsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetSenderTransStatusCompletedEventHandler(object sender, GetSenderTransStatusCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void UpdateTransRecipientStatusCompletedEventHandler(object sender, UpdateTransRecipientStatusCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void CreateNewTransactionCompletedEventHandler(object sender, CreateNewTransactionCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetAvailableTransactionsCompletedEventHandler(object sender, GetAvailableTransactionsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void UploadFileFTPCompletedEventHandler(object sender, UploadFileFTPCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void AsyncUploadFileFTPCompletedEventHandler(object sender, AsyncCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetStandardsCompletedEventHandler(object sender, GetStandardsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetStandardLinkCompletedEventHandler(object sender, GetStandardLinkCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetEmergencySendLinkCompletedEventHandler(object sender, GetEmergencySendLinkCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetOEMCompaniesCompletedEventHandler(object sender, GetOEMCompaniesCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetOEMCompanyUsersCompletedEventHandler(object sender, GetOEMCompanyUsersCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetOEMCompDepartmentsCompletedEventHandler(object sender, GetOEMCompDepartmentsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetOEMCompDepartUsersCompletedEventHandler(object sender, GetOEMCompDepartUsersCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetOEMCompLocationDetailsCompletedEventHandler(object sender, GetOEMCompLocationDetailsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetCommonVNForLocationCompletedEventHandler(object sender, GetCommonVNForLocationCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetRecipientVNDetailsCompletedEventHandler(object sender, GetRecipientVNDetailsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetTransactionReferenceNumberCompletedEventHandler(object sender, GetTransactionReferenceNumberCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void UpdateDepartmentCompletedEventHandler(object sender, AsyncCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void AddDepartmentToCompanyCompletedEventHandler(object sender, AddDepartmentToCompanyCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void AssignUnAssignUsersToDepartmentCompletedEventHandler(object sender, AsyncCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void DeactivateDepartmentCompletedEventHandler(object sender, AsyncCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetDepartmentsCompletedEventHandler(object sender, GetDepartmentsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetUsersInDepartmentCompletedEventHandler(object sender, GetUsersInDepartmentCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetVNAvailableForLocationCompletedEventHandler(object sender, GetVNAvailableForLocationCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetUsersForLocationOverVNCompletedEventHandler(object sender, GetUsersForLocationOverVNCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void DisableUsersOnVNCompletedEventHandler(object sender, AsyncCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetRolesEnumCompletedEventHandler(object sender, GetRolesEnumCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetUserRolesInCompanyCompletedEventHandler(object sender, GetUserRolesInCompanyCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetCompleteUpdateForLocationsCompletedEventHandler(object sender, GetCompleteUpdateForLocationsCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetCompleteUpdateForUsersCompletedEventHandler(object sender, GetCompleteUpdateForUsersCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void LogClientExcpetionCompletedEventHandler(object sender, AsyncCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetIncrementalUpdateCompletedEventHandler(object sender, GetIncrementalUpdateCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetIncrementalUpdateForOEMCompletedEventHandler(object sender, GetIncrementalUpdateForOEMCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetAvailableSubscriptionsForUserCompletedEventHandler(object sender, GetAvailableSubscriptionsForUserCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetAllUnAssignedUsersForSubscriptionCompletedEventHandler(object sender, GetAllUnAssignedUsersForSubscriptionCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetAllAssignedUsersForSubscriptionCompletedEventHandler(object sender, GetAllAssignedUsersForSubscriptionCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void AssignUsersToSubsriptionCompletedEventHandler(object sender, AsyncCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void DeAssignUsersFromSubsriptionCompletedEventHandler(object sender, AsyncCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void ChangeUserLocationCompletedEventHandler(object sender, AsyncCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetCommunityPublicKeyCompletedEventHandler(object sender, GetCommunityPublicKeyCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetCommunityPrivateKeyCompletedEventHandler(object sender, GetCommunityPrivateKeyCompletedEventArgs e);

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    public delegate void GetAllUsersForCompleteUpdateCompletedEventHandler(object sender, GetAllUsersForCompleteUpdateCompletedEventArgs e);

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class UpdateCompanyDetailsCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal UpdateCompanyDetailsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class searchTradingPartnersCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal searchTradingPartnersCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetTradingPartnersCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetTradingPartnersCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetTradingPartnersByCommunityIDCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetTradingPartnersByCommunityIDCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class AddTradingPartnersCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal AddTradingPartnersCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class RemoveTradingPartnersCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal RemoveTradingPartnersCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetCompanyDetailsCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetCompanyDetailsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public CompanyBE Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (CompanyBE)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetLocationsCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetLocationsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public LocationBE[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (LocationBE[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetLocationUsersCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetLocationUsersCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public UserBE[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (UserBE[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetLocationDisableUsersCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetLocationDisableUsersCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public UserBE[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (UserBE[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetLocationDetailsCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetLocationDetailsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public LocationBE Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (LocationBE)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class AddUserCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal AddUserCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class UpdateUserCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal UpdateUserCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class DeactivateUserCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal DeactivateUserCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class UpdateUserStatusCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal UpdateUserStatusCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetUserDetailsCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetUserDetailsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public UserBE Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (UserBE)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetCommunitiesCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetCommunitiesCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public VirtualNetworkBE[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (VirtualNetworkBE[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetPublicKeyCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetPublicKeyCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetServiceUserIdCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetServiceUserIdCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetServiceUserPublicKeyCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetServiceUserPublicKeyCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class UpdatePublicKeyCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal UpdatePublicKeyCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetTransactionStatusCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetTransactionStatusCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetTransRecipientsStatusCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetTransRecipientsStatusCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetTransRecipientsCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetTransRecipientsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public RecipientUserDetails[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (RecipientUserDetails[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetSenderTransStatusCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetSenderTransStatusCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class UpdateTransRecipientStatusCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal UpdateTransRecipientStatusCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class CreateNewTransactionCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal CreateNewTransactionCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetAvailableTransactionsCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetAvailableTransactionsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public TRUCoreTransaction[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (TRUCoreTransaction[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class UploadFileFTPCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal UploadFileFTPCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetStandardsCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetStandardsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetStandardLinkCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetStandardLinkCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetEmergencySendLinkCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetEmergencySendLinkCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetOEMCompaniesCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetOEMCompaniesCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetOEMCompanyUsersCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetOEMCompanyUsersCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public UserBE[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (UserBE[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetOEMCompDepartmentsCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetOEMCompDepartmentsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public DepartmentBE[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (DepartmentBE[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetOEMCompDepartUsersCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetOEMCompDepartUsersCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetOEMCompLocationDetailsCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetOEMCompLocationDetailsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public LocationBE Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (LocationBE)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetCommonVNForLocationCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetCommonVNForLocationCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetRecipientVNDetailsCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetRecipientVNDetailsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetTransactionReferenceNumberCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetTransactionReferenceNumberCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class AddDepartmentToCompanyCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal AddDepartmentToCompanyCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public int Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (int)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetDepartmentsCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetDepartmentsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetUsersInDepartmentCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetUsersInDepartmentCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public UserBE[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (UserBE[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetVNAvailableForLocationCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetVNAvailableForLocationCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetUsersForLocationOverVNCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetUsersForLocationOverVNCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetRolesEnumCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetRolesEnumCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public Roles Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (Roles)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetUserRolesInCompanyCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetUserRolesInCompanyCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public RoleBE[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (RoleBE[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetCompleteUpdateForLocationsCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetCompleteUpdateForLocationsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetCompleteUpdateForUsersCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetCompleteUpdateForUsersCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public UserBE[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (UserBE[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetIncrementalUpdateCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetIncrementalUpdateCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetIncrementalUpdateForOEMCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetIncrementalUpdateForOEMCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetAllUnAssignedUsersForSubscriptionCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetAllUnAssignedUsersForSubscriptionCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetAllAssignedUsersForSubscriptionCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetAllAssignedUsersForSubscriptionCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public object[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (object[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetCommunityPublicKeyCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetCommunityPublicKeyCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetCommunityPrivateKeyCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetCommunityPrivateKeyCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [Serializable]
    [XmlType(Namespace = "http://lorrero.net/")]
    public enum OperationTypes
    {
        None,
        Insert,
        Update,
        Delete
    }

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [Serializable]
    [XmlType(Namespace = "http://autoweb.net/")]
    public enum Status
    {
        Assign,
        UnAssign
    }

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [Serializable]
    [XmlType(Namespace = "http://autoweb.net/")]
    public enum Roles
    {
        User,
        Administrator
    }

    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [Serializable]
    [XmlType(Namespace = "http://autoweb.net/")]
    public enum SOBABioPasswordEnrollType
    {
        None,
        Password,
        Biometric
    }
}
