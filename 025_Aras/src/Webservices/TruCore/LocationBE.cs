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
    public class LocationBE : BusinessEntity {
        
        private string notificationdescriptionField;
        
        private string isnotificationoffField;
        
        private int notificationidField;
        
        private bool isValidTpField;
        
        private string companyUniqueRowIdField;
        
        private string locationUniqueRowIdField;
        
        private bool getCompleteUsersField;
        
        private int virtualNetworkIdField;
        
        private string virtualNetworkNameField;
        
        private int enterpriseIdField;
        
        private string enterpriseNameField;
        
        private string enterpriseDetailField;
        
        private int locationIDField;
        
        private string locationAdminsField;
        
        private string locationTypeNameField;
        
        private string authenticationTypeNameField;
        
        private string locationNameField;
        
        private string locationCodeField;
        
        private string addressLine1Field;
        
        private string addressLine2Field;
        
        private string cityField;
        
        private int stateIdField;
        
        private string zipCodeField;
        
        private int countryIdField;
        
        private string phoneField;
        
        private string faxField;
        
        private int companyIdField;
        
        private System.Guid companyIdGuidField;
        
        private int locationTypeIdField;
        
        private int isPrimaryField;
        
        private int authenticationTypeIDField;
        
        private int statusIdField;
        
        private int createdByField;
        
        private System.DateTime createdDateField;
        
        private int lastUpdatedByField;
        
        private System.DateTime updatedDateField;
        
        private string companyNameField;
        
        private string stateNameField;
        
        private string countryNameField;
        
        private ItemBE[] itemTypesField;
        
        private string provinceField;
        
        private int userCountField;
        
        private int doesLocAdminReceiveOFTPTransField;
        
        private int protocolIDField;
        
        private string protocolNameField;
        
        private int messageFormatTypeIdField;
        
        private int messageFormatIdField;
        
        private string messageFormatNameField;
        
        private int technicalContactUserIDField;
        
        private string documentNamesField;
        
        private string documentPathsField;
        
        private string shortcutField;
        
        private string varIdField;
        
        private int technicalUserIDField;
        
        public string Notificationdescription {
            get {
                return this.notificationdescriptionField;
            }
            set {
                this.notificationdescriptionField = value;
            }
        }
        
        public string Isnotificationoff {
            get {
                return this.isnotificationoffField;
            }
            set {
                this.isnotificationoffField = value;
            }
        }
        
        public int Notificationid {
            get {
                return this.notificationidField;
            }
            set {
                this.notificationidField = value;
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
        
        public string LocationUniqueRowId {
            get {
                return this.locationUniqueRowIdField;
            }
            set {
                this.locationUniqueRowIdField = value;
            }
        }
        
        public bool GetCompleteUsers {
            get {
                return this.getCompleteUsersField;
            }
            set {
                this.getCompleteUsersField = value;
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
        
        public int EnterpriseId {
            get {
                return this.enterpriseIdField;
            }
            set {
                this.enterpriseIdField = value;
            }
        }
        
        public string EnterpriseName {
            get {
                return this.enterpriseNameField;
            }
            set {
                this.enterpriseNameField = value;
            }
        }
        
        public string EnterpriseDetail {
            get {
                return this.enterpriseDetailField;
            }
            set {
                this.enterpriseDetailField = value;
            }
        }

        public int LocationID {
            get {
                return this.locationIDField;
            }
            set {
                this.locationIDField = value;
            }
        }
        
        public string LocationAdmins {
            get {
                return this.locationAdminsField;
            }
            set {
                this.locationAdminsField = value;
            }
        }
        
        public string LocationTypeName {
            get {
                return this.locationTypeNameField;
            }
            set {
                this.locationTypeNameField = value;
            }
        }
        
        public string AuthenticationTypeName {
            get {
                return this.authenticationTypeNameField;
            }
            set {
                this.authenticationTypeNameField = value;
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
        
        public string LocationCode {
            get {
                return this.locationCodeField;
            }
            set {
                this.locationCodeField = value;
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
        
        public int CountryId {
            get {
                return this.countryIdField;
            }
            set {
                this.countryIdField = value;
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
        
        public string Fax {
            get {
                return this.faxField;
            }
            set {
                this.faxField = value;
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
        
        public System.Guid CompanyIdGuid {
            get {
                return this.companyIdGuidField;
            }
            set {
                this.companyIdGuidField = value;
            }
        }

        public int LocationTypeId {
            get {
                return this.locationTypeIdField;
            }
            set {
                this.locationTypeIdField = value;
            }
        }
        
        public int IsPrimary {
            get {
                return this.isPrimaryField;
            }
            set {
                this.isPrimaryField = value;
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
        
        public int StatusId {
            get {
                return this.statusIdField;
            }
            set {
                this.statusIdField = value;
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
        
        public System.DateTime CreatedDate {
            get {
                return this.createdDateField;
            }
            set {
                this.createdDateField = value;
            }
        }
        
        public int LastUpdatedBy {
            get {
                return this.lastUpdatedByField;
            }
            set {
                this.lastUpdatedByField = value;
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
        
        public string CompanyName {
            get {
                return this.companyNameField;
            }
            set {
                this.companyNameField = value;
            }
        }
        
        public string StateName {
            get {
                return this.stateNameField;
            }
            set {
                this.stateNameField = value;
            }
        }
        
        public string CountryName {
            get {
                return this.countryNameField;
            }
            set {
                this.countryNameField = value;
            }
        }
        
        public ItemBE[] ItemTypes {
            get {
                return this.itemTypesField;
            }
            set {
                this.itemTypesField = value;
            }
        }
        
        public string Province {
            get {
                return this.provinceField;
            }
            set {
                this.provinceField = value;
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
        
        public int DoesLocAdminReceiveOFTPTrans {
            get {
                return this.doesLocAdminReceiveOFTPTransField;
            }
            set {
                this.doesLocAdminReceiveOFTPTransField = value;
            }
        }
        
        public int ProtocolID {
            get {
                return this.protocolIDField;
            }
            set {
                this.protocolIDField = value;
            }
        }
        
        public string ProtocolName {
            get {
                return this.protocolNameField;
            }
            set {
                this.protocolNameField = value;
            }
        }
        
        public int MessageFormatTypeId {
            get {
                return this.messageFormatTypeIdField;
            }
            set {
                this.messageFormatTypeIdField = value;
            }
        }
        
        public int MessageFormatId {
            get {
                return this.messageFormatIdField;
            }
            set {
                this.messageFormatIdField = value;
            }
        }
        
        public string MessageFormatName {
            get {
                return this.messageFormatNameField;
            }
            set {
                this.messageFormatNameField = value;
            }
        }
        
        public int TechnicalContactUserID {
            get {
                return this.technicalContactUserIDField;
            }
            set {
                this.technicalContactUserIDField = value;
            }
        }
        
        public string DocumentNames {
            get {
                return this.documentNamesField;
            }
            set {
                this.documentNamesField = value;
            }
        }
        
        public string DocumentPaths {
            get {
                return this.documentPathsField;
            }
            set {
                this.documentPathsField = value;
            }
        }
        
        public string Shortcut {
            get {
                return this.shortcutField;
            }
            set {
                this.shortcutField = value;
            }
        }
        
        public string VarId {
            get {
                return this.varIdField;
            }
            set {
                this.varIdField = value;
            }
        }
        
        public int TechnicalUserID {
            get {
                return this.technicalUserIDField;
            }
            set {
                this.technicalUserIDField = value;
            }
        }
    }
}
