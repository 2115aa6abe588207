namespace Aras.Webservices.TruCore {
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://lorrero.net/")]
    public partial class TRUCoreTransaction {
        
        private FileEntity transactionField;
        
        private object[] transactionFileParametersField;
        
        private bool isDownloadableField;
        
        private int virtualNetworkIdField;
        
        /// <remarks/>
        public FileEntity Transaction {
            get {
                return this.transactionField;
            }
            set {
                this.transactionField = value;
            }
        }
        
        /// <remarks/>
        public object[] TransactionFileParameters {
            get {
                return this.transactionFileParametersField;
            }
            set {
                this.transactionFileParametersField = value;
            }
        }
        
        /// <remarks/>
        public bool IsDownloadable {
            get {
                return this.isDownloadableField;
            }
            set {
                this.isDownloadableField = value;
            }
        }
        
        /// <remarks/>
        public int VirtualNetworkId {
            get {
                return this.virtualNetworkIdField;
            }
            set {
                this.virtualNetworkIdField = value;
            }
        }
    }
}
