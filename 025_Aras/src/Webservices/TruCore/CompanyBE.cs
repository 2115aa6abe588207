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
    public class CompanyBE : BusinessEntity {
        
        private int companyIDField;
        
        private string companyNameField;
        
        private string registrationNumberField;
        
        private short isActiveField;
        
        private System.DateTime createdDateField;
        
        private int createdByField;
        
        private System.DateTime updatedDateField;
        
        private int lastUpdtedByField;
        
        private int userIDField;
        
        private string locationNameField;
        
        private string addressLine1Field;
        
        private string addressLine2Field;
        
        private string faxField;
        
        private string errMessageField;
        
        private int statusIdField;
        
        private string cityField;
        
        private int stateIdField;
        
        private string zipCodeField;
        
        private string phoneField;
        
        private int authenticationTypeIDField;
        
        private string userNameField;
        
        private string greatPlainsReferenceNumberField;
        
        private string companyAdminsField;
        
        private int userCountField;
        
        private bool canAddUserToTpField;
        
        private bool canAddDeptToTpField;
        
        private bool oemDeptExistField;
        
        private bool isValidTpField;
        
        private string companyUniqueRowIdField;

        private int virtualNetworkIdField;

        private string virtualNetworkNameField;
        
        public int CompanyID {
            get {
                return this.companyIDField;
            }
            set {
                this.companyIDField = value;
            }
        }
        
        public string CompanyName {
            get {
                return this.companyNameField;
            }
            set {
                this.companyNameField = value;
            }
        }
        
        public string RegistrationNumber {
            get {
                return this.registrationNumberField;
            }
            set {
                this.registrationNumberField = value;
            }
        }
        
        public short IsActive {
            get {
                return this.isActiveField;
            }
            set {
                this.isActiveField = value;
            }
        }
        
        public System.DateTime CreatedDate {
            get {
                return this.createdDateField;
            }
            set {
                this.createdDateField = value;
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
        
        public System.DateTime UpdatedDate {
            get {
                return this.updatedDateField;
            }
            set {
                this.updatedDateField = value;
            }
        }
        
        public int LastUpdtedBy {
            get {
                return this.lastUpdtedByField;
            }
            set {
                this.lastUpdtedByField = value;
            }
        }
        
        public int UserID {
            get {
                return this.userIDField;
            }
            set {
                this.userIDField = value;
            }
        }
        
        public string LocationName {
            get {
                return this.locationNameField;
            }
            set {
                this.locationNameField = value;
            }
        }
        
        public string AddressLine1 {
            get {
                return this.addressLine1Field;
            }
            set {
                this.addressLine1Field = value;
            }
        }
        
        public string AddressLine2 {
            get {
                return this.addressLine2Field;
            }
            set {
                this.addressLine2Field = value;
            }
        }
        
        public string Fax {
            get {
                return this.faxField;
            }
            set {
                this.faxField = value;
            }
        }
        
        public string ErrMessage {
            get {
                return this.errMessageField;
            }
            set {
                this.errMessageField = value;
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
        
        public string City {
            get {
                return this.cityField;
            }
            set {
                this.cityField = value;
            }
        }
        
        public int StateId {
            get {
                return this.stateIdField;
            }
            set {
                this.stateIdField = value;
            }
        }
        
        public string ZipCode {
            get {
                return this.zipCodeField;
            }
            set {
                this.zipCodeField = value;
            }
        }
        
        public string Phone {
            get {
                return this.phoneField;
            }
            set {
                this.phoneField = value;
            }
        }
        
        public int AuthenticationTypeID {
            get {
                return this.authenticationTypeIDField;
            }
            set {
                this.authenticationTypeIDField = value;
            }
        }
        
        public string UserName {
            get {
                return this.userNameField;
            }
            set {
                this.userNameField = value;
            }
        }
        
        public string GreatPlainsReferenceNumber {
            get {
                return this.greatPlainsReferenceNumberField;
            }
            set {
                this.greatPlainsReferenceNumberField = value;
            }
        }
        
        public string CompanyAdmins {
            get {
                return this.companyAdminsField;
            }
            set {
                this.companyAdminsField = value;
            }
        }
        
        public int UserCount {
            get {
                return this.userCountField;
            }
            set {
                this.userCountField = value;
            }
        }
        
        public bool CanAddUserToTp {
            get {
                return this.canAddUserToTpField;
            }
            set {
                this.canAddUserToTpField = value;
            }
        }
        
        public bool CanAddDeptToTp {
            get {
                return this.canAddDeptToTpField;
            }
            set {
                this.canAddDeptToTpField = value;
            }
        }
        
        public bool OemDeptExist {
            get {
                return this.oemDeptExistField;
            }
            set {
                this.oemDeptExistField = value;
            }
        }
        
        public bool IsValidTp {
            get {
                return this.isValidTpField;
            }
            set {
                this.isValidTpField = value;
            }
        }
        
        public string CompanyUniqueRowId {
            get {
                return this.companyUniqueRowIdField;
            }
            set {
                this.companyUniqueRowIdField = value;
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

        public string VirtualNetworkName {
            get {
                return this.virtualNetworkNameField;
            }
            set {
                this.virtualNetworkNameField = value;
            }
        }
    }
}
