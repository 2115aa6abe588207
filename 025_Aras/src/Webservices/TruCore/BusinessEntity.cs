namespace Aras.Webservices.TruCore {
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(RoleBE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(LocationBE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(FTPConnectionInfo))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(FileEntity))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(ItemBE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(UserBE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DepartmentBE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CompanyBE))]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://lorrero.net/")]
    public abstract partial class BusinessEntity {
        
        private System.Guid recordUniqueIdField;
        
        private System.Guid uniqueRowIdField;
        
        private System.Guid packetIdField;
        
        private string tableNameField;
        
        private OperationTypes operationField;
        
        private long operationIdField;
        
        private byte[] operationVersionField;
        
        private int errorField;
        
        /// <remarks/>
        public System.Guid RecordUniqueId {
            get {
                return this.recordUniqueIdField;
            }
            set {
                this.recordUniqueIdField = value;
            }
        }
        
        /// <remarks/>
        public System.Guid UniqueRowId {
            get {
                return this.uniqueRowIdField;
            }
            set {
                this.uniqueRowIdField = value;
            }
        }
        
        /// <remarks/>
        public System.Guid PacketId {
            get {
                return this.packetIdField;
            }
            set {
                this.packetIdField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true)]
        public string TableName {
            get {
                return this.tableNameField;
            }
            set {
                this.tableNameField = value;
            }
        }
        
        /// <remarks/>
        public OperationTypes Operation {
            get {
                return this.operationField;
            }
            set {
                this.operationField = value;
            }
        }
        
        /// <remarks/>
        public long OperationId {
            get {
                return this.operationIdField;
            }
            set {
                this.operationIdField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(DataType="base64Binary")]
        public byte[] OperationVersion {
            get {
                return this.operationVersionField;
            }
            set {
                this.operationVersionField = value;
            }
        }
        
        /// <remarks/>
        public int Error {
            get {
                return this.errorField;
            }
            set {
                this.errorField = value;
            }
        }
    }
}
