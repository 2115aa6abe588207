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
    public class ItemBE : BusinessEntity {
        
        private int dataFormatIdField;
        
        private int statusIdField;
        
        private int createdByField;
        
        private System.DateTime createdDateField;
        
        private int itemTypeIDField;
        
        private string itemTypeNameField;
        
        private string itemTypeField;
        
        private int virtualNetworkIDField;
        
        private string itemStatusField;
        
        private string transmissionModeField;
        
        private string itemExtensionField;
        
        private bool isConfiguredField;
        
        public int DataFormatId {
            get {
                return this.dataFormatIdField;
            }
            set {
                this.dataFormatIdField = value;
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
        
        public int ItemTypeID {
            get {
                return this.itemTypeIDField;
            }
            set {
                this.itemTypeIDField = value;
            }
        }
        
        public string ItemTypeName {
            get {
                return this.itemTypeNameField;
            }
            set {
                this.itemTypeNameField = value;
            }
        }
        
        public string ItemType {
            get {
                return this.itemTypeField;
            }
            set {
                this.itemTypeField = value;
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
        
        public string ItemStatus {
            get {
                return this.itemStatusField;
            }
            set {
                this.itemStatusField = value;
            }
        }
        
        public string TransmissionMode {
            get {
                return this.transmissionModeField;
            }
            set {
                this.transmissionModeField = value;
            }
        }
        
        public string ItemExtension {
            get {
                return this.itemExtensionField;
            }
            set {
                this.itemExtensionField = value;
            }
        }
        
        public bool IsConfigured {
            get {
                return this.isConfiguredField;
            }
            set {
                this.isConfiguredField = value;
            }
        }
    }
}
