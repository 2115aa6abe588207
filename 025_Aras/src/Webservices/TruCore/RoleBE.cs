namespace Aras.Webservices.TruCore {
    using System.Diagnostics;
    using System.Xml.Serialization;
    using System;
    using System.Web.Services.Protocols;
    using System.ComponentModel;
    using System.Web.Services;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autoweb.net/")]
    public class RoleBE : BusinessEntity {
        
        private int siteCollectionIDField;
        
        private int siteIDField;
        
        private System.Guid siteCollectionIDGuidField;
        
        private System.Guid siteIDGuidField;
        
        private int userRoleMapIdField;
        
        private string commonNameField;
        
        private int roleIdField;
        
        private int userIdField;
        
        private int projectIdField;
        
        private int productIdField;
        
        private int virtualNetworkIdField;
        
        private int companyIdField;
        
        private int locationIdField;
        
        private int statusIdField;
        
        private string roleNameField;
        
        private string menuNameField;
        
        private string subMenuNameField;
        
        private int menuIdField;
        
        private int subMenuIdField;
        
        private int createdByField;
        
        private string createdDateField;
        
        private int subscriptionIDField;
        
        private int updatedByField;
        
        private System.DateTime updatedDateField;
        
        private System.Guid subscriptionIDGuidField;
        
        private System.Guid productIdGuidField;
        
        private System.Guid companyIdGuidField;
        
        private System.Guid locationIdGuidField;
        
        private System.Guid virtualNetworkIdGuidField;
        
        private System.Guid projectIdGuidField;
        
        private System.Guid userIdGuidField;
        
        public int SiteCollectionID {
            get {
                return this.siteCollectionIDField;
            }
            set {
                this.siteCollectionIDField = value;
            }
        }
        
        public int SiteID {
            get {
                return this.siteIDField;
            }
            set {
                this.siteIDField = value;
            }
        }
        
        public System.Guid SiteCollectionIDGuid {
            get {
                return this.siteCollectionIDGuidField;
            }
            set {
                this.siteCollectionIDGuidField = value;
            }
        }
        
        public System.Guid SiteIDGuid {
            get {
                return this.siteIDGuidField;
            }
            set {
                this.siteIDGuidField = value;
            }
        }
        
        public int UserRoleMapId {
            get {
                return this.userRoleMapIdField;
            }
            set {
                this.userRoleMapIdField = value;
            }
        }
        
        public string CommonName {
            get {
                return this.commonNameField;
            }
            set {
                this.commonNameField = value;
            }
        }
        
        public int RoleId {
            get {
                return this.roleIdField;
            }
            set {
                this.roleIdField = value;
            }
        }
        
        public int UserId {
            get {
                return this.userIdField;
            }
            set {
                this.userIdField = value;
            }
        }
        
        public int ProjectId {
            get {
                return this.projectIdField;
            }
            set {
                this.projectIdField = value;
            }
        }
        
        public int ProductId {
            get {
                return this.productIdField;
            }
            set {
                this.productIdField = value;
            }
        }
        
        public int VirtualNetworkId {
            get {
                return this.virtualNetworkIdField;
            }
            set {
                this.virtualNetworkIdField = value;
            }
        }
        
        public int CompanyId {
            get {
                return this.companyIdField;
            }
            set {
                this.companyIdField = value;
            }
        }
        
        public int LocationId {
            get {
                return this.locationIdField;
            }
            set {
                this.locationIdField = value;
            }
        }
        
        public int StatusId {
            get {
                return this.statusIdField;
            }
            set {
                this.statusIdField = value;
            }
        }
        
        public string RoleName {
            get {
                return this.roleNameField;
            }
            set {
                this.roleNameField = value;
            }
        }
        
        public string MenuName {
            get {
                return this.menuNameField;
            }
            set {
                this.menuNameField = value;
            }
        }
        
        public string SubMenuName {
            get {
                return this.subMenuNameField;
            }
            set {
                this.subMenuNameField = value;
            }
        }
        
        public int MenuId {
            get {
                return this.menuIdField;
            }
            set {
                this.menuIdField = value;
            }
        }
        
        public int SubMenuId {
            get {
                return this.subMenuIdField;
            }
            set {
                this.subMenuIdField = value;
            }
        }
        
        public int CreatedBy {
            get {
                return this.createdByField;
            }
            set {
                this.createdByField = value;
            }
        }
        
        public string CreatedDate {
            get {
                return this.createdDateField;
            }
            set {
                this.createdDateField = value;
            }
        }
        
        public int SubscriptionID {
            get {
                return this.subscriptionIDField;
            }
            set {
                this.subscriptionIDField = value;
            }
        }
        
        public int UpdatedBy {
            get {
                return this.updatedByField;
            }
            set {
                this.updatedByField = value;
            }
        }
        
        public System.DateTime UpdatedDate {
            get {
                return this.updatedDateField;
            }
            set {
                this.updatedDateField = value;
            }
        }
        
        public System.Guid SubscriptionIDGuid {
            get {
                return this.subscriptionIDGuidField;
            }
            set {
                this.subscriptionIDGuidField = value;
            }
        }
        
        public System.Guid ProductIdGuid {
            get {
                return this.productIdGuidField;
            }
            set {
                this.productIdGuidField = value;
            }
        }
        
        public System.Guid CompanyIdGuid {
            get {
                return this.companyIdGuidField;
            }
            set {
                this.companyIdGuidField = value;
            }
        }
        
        public System.Guid LocationIdGuid {
            get {
                return this.locationIdGuidField;
            }
            set {
                this.locationIdGuidField = value;
            }
        }
        
        public System.Guid VirtualNetworkIdGuid {
            get {
                return this.virtualNetworkIdGuidField;
            }
            set {
                this.virtualNetworkIdGuidField = value;
            }
        }
        
        public System.Guid ProjectIdGuid {
            get {
                return this.projectIdGuidField;
            }
            set {
                this.projectIdGuidField = value;
            }
        }
        
        public System.Guid UserIdGuid {
            get {
                return this.userIdGuidField;
            }
            set {
                this.userIdGuidField = value;
            }
        }
    }
}
