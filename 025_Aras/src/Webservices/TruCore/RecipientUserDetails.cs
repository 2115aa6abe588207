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
    public class RecipientUserDetails {
        
        private int userIdField;
        
        private string userNameField;
        
        private int companyIdField;
        
        private string companyNameField;
        
        private int locationIdField;
        
        private string locationNameField;
        
        private int departmentIdField;
        
        private string departmentNameField;
        
        private int virtualNetworkIDField;
        
        private int locationTypeIDField;
        
        private int recipientTypeIDField;
        
        private string publicKeyField;
        
        private int recipientIdField;
        
        private string userFirstNameField;
        
        private string userLastNameField;
        
        private string userEmailField;
        
        public int UserId {
            get {
                return this.userIdField;
            }
            set {
                this.userIdField = value;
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
        
        public int CompanyId {
            get {
                return this.companyIdField;
            }
            set {
                this.companyIdField = value;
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
        
        public int LocationId {
            get {
                return this.locationIdField;
            }
            set {
                this.locationIdField = value;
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
        
        public int DepartmentId {
            get {
                return this.departmentIdField;
            }
            set {
                this.departmentIdField = value;
            }
        }
        
        public string DepartmentName {
            get {
                return this.departmentNameField;
            }
            set {
                this.departmentNameField = value;
            }
        }
        
        public int VirtualNetworkID {
            get {
                return this.virtualNetworkIDField;
            }
            set {
                this.virtualNetworkIDField = value;
            }
        }
        
        public int LocationTypeID {
            get {
                return this.locationTypeIDField;
            }
            set {
                this.locationTypeIDField = value;
            }
        }
        
        public int RecipientTypeID {
            get {
                return this.recipientTypeIDField;
            }
            set {
                this.recipientTypeIDField = value;
            }
        }
        
        public string PublicKey {
            get {
                return this.publicKeyField;
            }
            set {
                this.publicKeyField = value;
            }
        }
        
        public int RecipientId {
            get {
                return this.recipientIdField;
            }
            set {
                this.recipientIdField = value;
            }
        }
        
        public string UserFirstName {
            get {
                return this.userFirstNameField;
            }
            set {
                this.userFirstNameField = value;
            }
        }
        
        public string UserLastName {
            get {
                return this.userLastNameField;
            }
            set {
                this.userLastNameField = value;
            }
        }
        
        public string UserEmail {
            get {
                return this.userEmailField;
            }
            set {
                this.userEmailField = value;
            }
        }
    }
}
