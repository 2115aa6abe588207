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
    public class FTPConnectionInfo : BusinessEntity {
        
        private string hostNameField;
        
        private int licenseInfoIdField;
        
        private string licenseIdField;
        
        private int locationIdField;
        
        private int statusIdField;
        
        private string uploadDirectoryField;
        
        private string downloadDirectoryField;
        
        private string usernameField;
        
        private string passwordField;
        
        public string HostName {
            get {
                return this.hostNameField;
            }
            set {
                this.hostNameField = value;
            }
        }
        
        public int LicenseInfoId {
            get {
                return this.licenseInfoIdField;
            }
            set {
                this.licenseInfoIdField = value;
            }
        }
        
        public string LicenseId {
            get {
                return this.licenseIdField;
            }
            set {
                this.licenseIdField = value;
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
        
        public string UploadDirectory {
            get {
                return this.uploadDirectoryField;
            }
            set {
                this.uploadDirectoryField = value;
            }
        }
        
        public string DownloadDirectory {
            get {
                return this.downloadDirectoryField;
            }
            set {
                this.downloadDirectoryField = value;
            }
        }
        
        public string Username {
            get {
                return this.usernameField;
            }
            set {
                this.usernameField = value;
            }
        }
        
        public string Password {
            get {
                return this.passwordField;
            }
            set {
                this.passwordField = value;
            }
        }
    }
}
