namespace Aras.Webservices.TruCore {
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autoweb.net/")]
    public partial class FileEntity : BusinessEntity {
        
        private string adxTransactionIdField;
        
        private System.DateTime startTimeField;
        
        private System.DateTime endTimeField;
        
        private int updatedByField;
        
        private System.DateTime updatedDateField;
        
        private int serviceRequestIdField;
        
        private string transactionIDField;
        
        private int itemIDField;
        
        private int folderIDField;
        
        private int transactionTypeIDField;
        
        private string transactionReferenceNumberField;
        
        private string transactionTypeField;
        
        private string transactionTypeNameField;
        
        private int transactionStatusIDField;
        
        private string transactionStatusField;
        
        private int fileIDField;
        
        private string fileNameField;
        
        private string filePathField;
        
        private string fileNameAndSizeField;
        
        private int fileTypeIDField;
        
        private string fileExtensionField;
        
        private string fileTypeNameField;
        
        private double fileSizeField;
        
        private double totalFileSizeField;
        
        private string senderOrReceiverField;
        
        private string fileDescriptionField;
        
        private int noOfFilesField;
        
        private int createdByField;
        
        private int maxTimeLimitField;
        
        private int recipientIDField;
        
        private string notesField;
        
        private string messageShortCutField;
        
        private string createdDateField;
        
        private string modifiedDateField;
        
        private string recipientTransactionStatusField;
        
        private System.DateTime activityDateTimeField;
        
        private string userNameField;
        
        private string senderNameField;
        
        private string receiverNameField;
        
        private string emailField;
        
        private string fromDateField;
        
        private string toDateField;
        
        private string userIDsField;
        
        private int userIdField;
        
        private int recipientTypeIDField;
        
        private int metadataFieldIDField;
        
        private int virtualNetworkIDField;
        
        private bool virtualNetworkIDIsExternalField;
        
        private string virtualNetworksField;
        
        private string metadataValueField;
        
        private string senderPublicKeyField;
        
        private int senderIdField;
        
        private string statusField;
        
        private string statusNameField;
        
        private int statusIDField;
        
        private int transactionFileIdField;
        
        private int configurationIdField;
        
        private int visualizationTypeIdField;
        
        private string visualizationTypeNameField;
        
        private int locationTypeIDField;
        
        private string locationTypeNameField;
        
        private string visualizationTypeField;
        
        private string visualizationFilePathField;
        
        private string itemNameField;
        
        private string receivedFileField;
        
        private string templateNameField;
        
        private string outputFileNameField;
        
        private string itemTypeField;
        
        private string deliveredDateField;
        
        private string authorizedByField;
        
        private string submittedDateField;
        
        private string arrivedDateField;
        
        private int jobNumberField;
        
        private string departmentNameField;
        
        private string locationNameField;
        
        private string companyNameField;
        
        private string projectNameField;
        
        private string phoneNumberField;
        
        private string sourceFileNameField;
        
        private string sourceItemTypeNameField;
        
        private double sourceFileSizeField;
        
        private string sourceFileDescriptionField;
        
        private string targetFileNameField;
        
        private string targetItemTypeNameField;
        
        private double targetFileSizeField;
        
        private string targetFileDescriptionField;
        
        private string receivedFileDescriptionField;
        
        private string archivedDateField;
        
        private string configurationNameField;
        
        private string mediaCommentField;
        
        private string protocalNameField;
        
        private string lastNameField;
        
        private string firstNameField;
        
        private string titleField;
        
        private string countryNameField;
        
        private string faxField;
        
        private string personRoutingCodeField;
        
        private string departmentRoutingCodeField;
        
        private string address1Field;
        
        private string address2Field;

        private string cityField;

        private string stateField;

        private string zipCodeField;

        private string externalServiceNameField;

        private string authorizerFirstNameField;

        private string authorizerSurnameField;

        private string serviceRequestStatusIdField;

        private string serviceRequestField;

        private string archiveCommentField;
        
        public string AdxTransactionId {
            get {
                return this.adxTransactionIdField;
            }
            set {
                this.adxTransactionIdField = value;
            }
        }
        
        public System.DateTime StartTime {
            get {
                return this.startTimeField;
            }
            set {
                this.startTimeField = value;
            }
        }
        
        public System.DateTime EndTime {
            get {
                return this.endTimeField;
            }
            set {
                this.endTimeField = value;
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
        
        public int ServiceRequestId {
            get {
                return this.serviceRequestIdField;
            }
            set {
                this.serviceRequestIdField = value;
            }
        }
        
        public string TransactionID {
            get {
                return this.transactionIDField;
            }
            set {
                this.transactionIDField = value;
            }
        }
        
        public int ItemID {
            get {
                return this.itemIDField;
            }
            set {
                this.itemIDField = value;
            }
        }
        
        public int FolderID {
            get {
                return this.folderIDField;
            }
            set {
                this.folderIDField = value;
            }
        }
        
        public int TransactionTypeID {
            get {
                return this.transactionTypeIDField;
            }
            set {
                this.transactionTypeIDField = value;
            }
        }
        
        public string TransactionReferenceNumber {
            get {
                return this.transactionReferenceNumberField;
            }
            set {
                this.transactionReferenceNumberField = value;
            }
        }
        
        public string TransactionType {
            get {
                return this.transactionTypeField;
            }
            set {
                this.transactionTypeField = value;
            }
        }
        
        public string TransactionTypeName {
            get {
                return this.transactionTypeNameField;
            }
            set {
                this.transactionTypeNameField = value;
            }
        }
        
        public int TransactionStatusID {
            get {
                return this.transactionStatusIDField;
            }
            set {
                this.transactionStatusIDField = value;
            }
        }
        
        public string TransactionStatus {
            get {
                return this.transactionStatusField;
            }
            set {
                this.transactionStatusField = value;
            }
        }
        
        public int FileID {
            get {
                return this.fileIDField;
            }
            set {
                this.fileIDField = value;
            }
        }
        
        public string FileName {
            get {
                return this.fileNameField;
            }
            set {
                this.fileNameField = value;
            }
        }
        
        public string FilePath {
            get {
                return this.filePathField;
            }
            set {
                this.filePathField = value;
            }
        }
        
        public string FileNameAndSize {
            get {
                return this.fileNameAndSizeField;
            }
            set {
                this.fileNameAndSizeField = value;
            }
        }
        
        public int FileTypeID {
            get {
                return this.fileTypeIDField;
            }
            set {
                this.fileTypeIDField = value;
            }
        }
        
        public string FileExtension {
            get {
                return this.fileExtensionField;
            }
            set {
                this.fileExtensionField = value;
            }
        }
        
        public string FileTypeName {
            get {
                return this.fileTypeNameField;
            }
            set {
                this.fileTypeNameField = value;
            }
        }
        
        public double FileSize {
            get {
                return this.fileSizeField;
            }
            set {
                this.fileSizeField = value;
            }
        }
        
        public double TotalFileSize {
            get {
                return this.totalFileSizeField;
            }
            set {
                this.totalFileSizeField = value;
            }
        }
        
        public string SenderOrReceiver {
            get {
                return this.senderOrReceiverField;
            }
            set {
                this.senderOrReceiverField = value;
            }
        }
        
        public string FileDescription {
            get {
                return this.fileDescriptionField;
            }
            set {
                this.fileDescriptionField = value;
            }
        }
        
        public int NoOfFiles {
            get {
                return this.noOfFilesField;
            }
            set {
                this.noOfFilesField = value;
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
        
        public int MaxTimeLimit {
            get {
                return this.maxTimeLimitField;
            }
            set {
                this.maxTimeLimitField = value;
            }
        }
        
        public int RecipientID {
            get {
                return this.recipientIDField;
            }
            set {
                this.recipientIDField = value;
            }
        }
        
        public string Notes {
            get {
                return this.notesField;
            }
            set {
                this.notesField = value;
            }
        }
        
        public string MessageShortCut {
            get {
                return this.messageShortCutField;
            }
            set {
                this.messageShortCutField = value;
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
        
        public string ModifiedDate {
            get {
                return this.modifiedDateField;
            }
            set {
                this.modifiedDateField = value;
            }
        }
        
        public string RecipientTransactionStatus {
            get {
                return this.recipientTransactionStatusField;
            }
            set {
                this.recipientTransactionStatusField = value;
            }
        }
        
        public System.DateTime ActivityDateTime {
            get {
                return this.activityDateTimeField;
            }
            set {
                this.activityDateTimeField = value;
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
        
        public string SenderName {
            get {
                return this.senderNameField;
            }
            set {
                this.senderNameField = value;
            }
        }
        
        public string ReceiverName {
            get {
                return this.receiverNameField;
            }
            set {
                this.receiverNameField = value;
            }
        }
        
        public string Email {
            get {
                return this.emailField;
            }
            set {
                this.emailField = value;
            }
        }
        
        public string FromDate {
            get {
                return this.fromDateField;
            }
            set {
                this.fromDateField = value;
            }
        }
        
        public string ToDate {
            get {
                return this.toDateField;
            }
            set {
                this.toDateField = value;
            }
        }
        
        public string UserIDs {
            get {
                return this.userIDsField;
            }
            set {
                this.userIDsField = value;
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
        
        public int RecipientTypeID {
            get {
                return this.recipientTypeIDField;
            }
            set {
                this.recipientTypeIDField = value;
            }
        }
        
        public int MetadataFieldID {
            get {
                return this.metadataFieldIDField;
            }
            set {
                this.metadataFieldIDField = value;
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
        
        public bool VirtualNetworkIDIsExternal {
            get {
                return this.virtualNetworkIDIsExternalField;
            }
            set {
                this.virtualNetworkIDIsExternalField = value;
            }
        }
        
        public string VirtualNetworks {
            get {
                return this.virtualNetworksField;
            }
            set {
                this.virtualNetworksField = value;
            }
        }
        
        public string MetadataValue {
            get {
                return this.metadataValueField;
            }
            set {
                this.metadataValueField = value;
            }
        }
        
        public string SenderPublicKey {
            get {
                return this.senderPublicKeyField;
            }
            set {
                this.senderPublicKeyField = value;
            }
        }
        
        public int SenderId {
            get {
                return this.senderIdField;
            }
            set {
                this.senderIdField = value;
            }
        }
        
        public string Status {
            get {
                return this.statusField;
            }
            set {
                this.statusField = value;
            }
        }
        
        public string StatusName {
            get {
                return this.statusNameField;
            }
            set {
                this.statusNameField = value;
            }
        }
        
        public int StatusID {
            get {
                return this.statusIDField;
            }
            set {
                this.statusIDField = value;
            }
        }
        
        public int TransactionFileId {
            get {
                return this.transactionFileIdField;
            }
            set {
                this.transactionFileIdField = value;
            }
        }
        
        public int ConfigurationId {
            get {
                return this.configurationIdField;
            }
            set {
                this.configurationIdField = value;
            }
        }
        
        public int VisualizationTypeId {
            get {
                return this.visualizationTypeIdField;
            }
            set {
                this.visualizationTypeIdField = value;
            }
        }
        
        public string VisualizationTypeName {
            get {
                return this.visualizationTypeNameField;
            }
            set {
                this.visualizationTypeNameField = value;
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
        
        public string LocationTypeName {
            get {
                return this.locationTypeNameField;
            }
            set {
                this.locationTypeNameField = value;
            }
        }
        
        public string VisualizationType {
            get {
                return this.visualizationTypeField;
            }
            set {
                this.visualizationTypeField = value;
            }
        }
        
        public string VisualizationFilePath {
            get {
                return this.visualizationFilePathField;
            }
            set {
                this.visualizationFilePathField = value;
            }
        }
        
        public string ItemName {
            get {
                return this.itemNameField;
            }
            set {
                this.itemNameField = value;
            }
        }
        
        public string ReceivedFile {
            get {
                return this.receivedFileField;
            }
            set {
                this.receivedFileField = value;
            }
        }
        
        public string TemplateName {
            get {
                return this.templateNameField;
            }
            set {
                this.templateNameField = value;
            }
        }
        
        public string OutputFileName {
            get {
                return this.outputFileNameField;
            }
            set {
                this.outputFileNameField = value;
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
        
        public string DeliveredDate {
            get {
                return this.deliveredDateField;
            }
            set {
                this.deliveredDateField = value;
            }
        }
        
        public string AuthorizedBy {
            get {
                return this.authorizedByField;
            }
            set {
                this.authorizedByField = value;
            }
        }
        
        public string SubmittedDate {
            get {
                return this.submittedDateField;
            }
            set {
                this.submittedDateField = value;
            }
        }
        
        public string ArrivedDate {
            get {
                return this.arrivedDateField;
            }
            set {
                this.arrivedDateField = value;
            }
        }
        
        public int JobNumber {
            get {
                return this.jobNumberField;
            }
            set {
                this.jobNumberField = value;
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
        
        public string LocationName {
            get {
                return this.locationNameField;
            }
            set {
                this.locationNameField = value;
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
        
        public string ProjectName {
            get {
                return this.projectNameField;
            }
            set {
                this.projectNameField = value;
            }
        }
        
        public string PhoneNumber {
            get {
                return this.phoneNumberField;
            }
            set {
                this.phoneNumberField = value;
            }
        }
        
        public string SourceFileName {
            get {
                return this.sourceFileNameField;
            }
            set {
                this.sourceFileNameField = value;
            }
        }
        
        public string SourceItemTypeName {
            get {
                return this.sourceItemTypeNameField;
            }
            set {
                this.sourceItemTypeNameField = value;
            }
        }
        
        public double SourceFileSize {
            get {
                return this.sourceFileSizeField;
            }
            set {
                this.sourceFileSizeField = value;
            }
        }
        
        public string SourceFileDescription {
            get {
                return this.sourceFileDescriptionField;
            }
            set {
                this.sourceFileDescriptionField = value;
            }
        }
        
        public string TargetFileName {
            get {
                return this.targetFileNameField;
            }
            set {
                this.targetFileNameField = value;
            }
        }
        
        public string TargetItemTypeName {
            get {
                return this.targetItemTypeNameField;
            }
            set {
                this.targetItemTypeNameField = value;
            }
        }
        
        public double TargetFileSize {
            get {
                return this.targetFileSizeField;
            }
            set {
                this.targetFileSizeField = value;
            }
        }
        
        public string TargetFileDescription {
            get {
                return this.targetFileDescriptionField;
            }
            set {
                this.targetFileDescriptionField = value;
            }
        }
        
        public string ReceivedFileDescription {
            get {
                return this.receivedFileDescriptionField;
            }
            set {
                this.receivedFileDescriptionField = value;
            }
        }
        
        public string ArchivedDate {
            get {
                return this.archivedDateField;
            }
            set {
                this.archivedDateField = value;
            }
        }
        
        public string ConfigurationName {
            get {
                return this.configurationNameField;
            }
            set {
                this.configurationNameField = value;
            }
        }
        
        public string MediaComment {
            get {
                return this.mediaCommentField;
            }
            set {
                this.mediaCommentField = value;
            }
        }
        
        public string ProtocalName {
            get {
                return this.protocalNameField;
            }
            set {
                this.protocalNameField = value;
            }
        }
        
        public string LastName {
            get {
                return this.lastNameField;
            }
            set {
                this.lastNameField = value;
            }
        }
        
        public string FirstName {
            get {
                return this.firstNameField;
            }
            set {
                this.firstNameField = value;
            }
        }
        
        public string Title {
            get {
                return this.titleField;
            }
            set {
                this.titleField = value;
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
        
        public string Fax {
            get {
                return this.faxField;
            }
            set {
                this.faxField = value;
            }
        }
        
        public string PersonRoutingCode {
            get {
                return this.personRoutingCodeField;
            }
            set {
                this.personRoutingCodeField = value;
            }
        }
        
        public string DepartmentRoutingCode {
            get {
                return this.departmentRoutingCodeField;
            }
            set {
                this.departmentRoutingCodeField = value;
            }
        }
        
        public string Address1 {
            get {
                return this.address1Field;
            }
            set {
                this.address1Field = value;
            }
        }
        
        public string Address2 {
            get {
                return this.address2Field;
            }
            set {
                this.address2Field = value;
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
        
        public string State {
            get {
                return this.stateField;
            }
            set {
                this.stateField = value;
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
        
        public string ExternalServiceName {
            get {
                return this.externalServiceNameField;
            }
            set {
                this.externalServiceNameField = value;
            }
        }
        
        public string AuthorizerFirstName {
            get {
                return this.authorizerFirstNameField;
            }
            set {
                this.authorizerFirstNameField = value;
            }
        }
        
        public string AuthorizerSurname {
            get {
                return this.authorizerSurnameField;
            }
            set {
                this.authorizerSurnameField = value;
            }
        }
        
        public string ServiceRequestStatusId {
            get {
                return this.serviceRequestStatusIdField;
            }
            set {
                this.serviceRequestStatusIdField = value;
            }
        }
        
        public string ServiceRequest {
            get {
                return this.serviceRequestField;
            }
            set {
                this.serviceRequestField = value;
            }
        }
        
        public string ArchiveComment {
            get {
                return this.archiveCommentField;
            }
            set {
                this.archiveCommentField = value;
            }
        }
    }
}
