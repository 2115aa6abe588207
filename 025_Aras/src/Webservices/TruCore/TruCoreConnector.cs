namespace Aras.Webservices.TruCore {
	#pragma warning disable 1591
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autoweb.net/")]
	[System.SerializableAttribute()]
	public class UserBE : BusinessEntity {
		
		private bool isOEMCompanyField;
		
		private bool canAddDeptToTPField;
		
		private DepartmentBE[] departmentsField;
		
		private int bidInvitationIdField;
		
		private string varIDField;
		
		private string provinceField;
		
		private int enterpriseIdField;
		
		private string enterpriseNameField;
		
		private string enterpriseDetailField;
		
		private string webTokenIdField;
		
		private string saleForceIDField;
		
		private string languageCodeField;
		
		private int requestIDField;
		
		private string languageNameField;
		
		private int userIDField;
		
		private int answerAttemptField;
		
		private string passwordField;
		
		private string userNameField;
		
		private System.DateTime lastLoginDateField;
		
		private System.DateTime lastLoginDateOldField;
		
		private int scoreField;
		
		private string timeFormatField;
		
		private string timeZoneIdField;
		
		private string timeZoneNameField;
		
		private bool isPolicyAcceptedField;
		
		private string rolesAssignedField;
		
		private string dateFormatField;
		
		private int loginFlagField;
		
		private string userFaxField;
		
		private string emailField;
		
		private string cCEmailsField;
		
		private int titleIdField;
		
		private string titleNameField;
		
		private string authCodeField;
		
		private string firstNameField;
		
		private string lastNameField;
		
		private int locationIDField;
		
		private int locationTypeIDField;
		
		private System.Guid locationIdGuidField;
		
		private string middleNameField;
		
		private string fullNameField;
		
		private int departmentIDField;
		
		private string departmentNameField;
		
		private int projectIDField;
		
		private string projectNameField;
		
		private System.Guid departmentIdGuidField;
		
		private string userSecretQuestionField;
		
		private int userSecretQuestionIDField;
		
		private string userSecretAnswerField;
		
		private string publicKeyField;
		
		private string languageIDField;
		
		private int companyIDField;
		
		private System.Guid companyIdGuidField;
		
		private int statusIdField;
		
		private int loginAttemptsField;
		
		private string remarksField;
		
		private int createdByField;
		
		private System.DateTime createdDateField;
		
		private int lastUpdatedByField;
		
		private System.DateTime updatedDateField;
		
		private string companyNameField;
		
		private string locationNameField;
		
		private string locationCodeField;
		
		private string statusNameField;
		
		private string addressLine1Field;
		
		private string addressLine2Field;
		
		private string cityField;
		
		private bool bioMetricLoginSuccessField;
		
		private int stateIdField;
		
		private string zipCodeField;
		
		private int countryIdField;
		
		private string phoneField;
		
		private string locationPhoneField;
		
		private string locationCityField;
		
		private int locationStateIdField;
		
		private string locationZipCodeField;
		
		private int locationCountryIdField;
		
		private string locationFaxField;
		
		private string faxField;
		
		private string countryNameField;
		
		private string stateNameField;
		
		private string registrationNumberField;
		
		private bool isOutOfOfficeField;
		
		private string outOfOfficeMessageField;
		
		private string userRoutingAddressField;
		
		private object[] rolesField;
		
		private string authenticationCodeField;
		
		private string keyVersionField;
		
		private ContentsInfo contentInfoField;
		
		private object[] menusField;
		
		private SOBABioPasswordUserInfo sOBABioPasswordUserInfoField;
		
		private string virtualNetworkIdListField;
		
		private string virtualNetworkIdListIsExternalField;
		
		private bool isExternalLocationField;
		
		private object[] virtualNetworksField;
		
		private string rawDataField;
		
		private bool sendNotificationFlagField;
		
		private string fTPUploadDirectoryField;
		
		private string fTPDownloadDirectoryField;
		
		private bool isTruFusionUserField;
		
		private System.DateTime passwordChangedDateField;
		
		private bool isSubscriptionUsedField;
		
		private string recipientTransactionStatusField;
		
		private string transactionReferenceNumberField;
		
		private string invitedByCompanyNameField;
		
		private string invitedByFirstNameField;
		
		private string invitedByLastNameField;
		
		private string invitedByEmailField;
		
		private string invitedByPhoneField;
		
		private string invitedToVNNameField;
		
		private System.DateTime invitedOnDateField;
		
		private int invitedToVNIDField;
		
		private int virtualNetworkRequestIDField;
		
		private string subscriptionProductMapIDsField;
		
		private bool isValidTpField;
		
		private string companyUniqueRowIdField;
		
		private string locationUniqueRowIdField;
		
		private string userUniqueRowIdField;
		
		private string departmentUniqueRowIdField;
		
		private string virtualNetworkNameField;
		
		private int virtualNetworkIDField;
		
		public bool IsOEMCompany {
			get {
				return this.isOEMCompanyField;
			}
			set {
				this.isOEMCompanyField = value;
			}
		}
		
		public bool CanAddDeptToTP {
			get {
				return this.canAddDeptToTPField;
			}
			set {
				this.canAddDeptToTPField = value;
			}
		}
		
		public DepartmentBE[] Departments {
			get {
				return this.departmentsField;
			}
			set {
				this.departmentsField = value;
			}
		}
		
		public int BidInvitationId {
			get {
				return this.bidInvitationIdField;
			}
			set {
				this.bidInvitationIdField = value;
			}
		}
		
		public string VarID {
			get {
				return this.varIDField;
			}
			set {
				this.varIDField = value;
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
		
		public string WebTokenId {
			get {
				return this.webTokenIdField;
			}
			set {
				this.webTokenIdField = value;
			}
		}
		
		public string SaleForceID {
			get {
				return this.saleForceIDField;
			}
			set {
				this.saleForceIDField = value;
			}
		}
		
		public string LanguageCode {
			get {
				return this.languageCodeField;
			}
			set {
				this.languageCodeField = value;
			}
		}
		
		public int RequestID {
			get {
				return this.requestIDField;
			}
			set {
				this.requestIDField = value;
			}
		}
		
		public string LanguageName {
			get {
				return this.languageNameField;
			}
			set {
				this.languageNameField = value;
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
		
		public int AnswerAttempt {
			get {
				return this.answerAttemptField;
			}
			set {
				this.answerAttemptField = value;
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
		
		public string UserName {
			get {
				return this.userNameField;
			}
			set {
				this.userNameField = value;
			}
		}
		
		public System.DateTime LastLoginDate {
			get {
				return this.lastLoginDateField;
			}
			set {
				this.lastLoginDateField = value;
			}
		}
		
		public System.DateTime LastLoginDateOld {
			get {
				return this.lastLoginDateOldField;
			}
			set {
				this.lastLoginDateOldField = value;
			}
		}
		
		public int Score {
			get {
				return this.scoreField;
			}
			set {
				this.scoreField = value;
			}
		}
		
		public string TimeFormat {
			get {
				return this.timeFormatField;
			}
			set {
				this.timeFormatField = value;
			}
		}
		
		public string TimeZoneId {
			get {
				return this.timeZoneIdField;
			}
			set {
				this.timeZoneIdField = value;
			}
		}
		
		public string TimeZoneName {
			get {
				return this.timeZoneNameField;
			}
			set {
				this.timeZoneNameField = value;
			}
		}
		
		public bool IsPolicyAccepted {
			get {
				return this.isPolicyAcceptedField;
			}
			set {
				this.isPolicyAcceptedField = value;
			}
		}
		
		public string RolesAssigned {
			get {
				return this.rolesAssignedField;
			}
			set {
				this.rolesAssignedField = value;
			}
		}
		
		public string DateFormat {
			get {
				return this.dateFormatField;
			}
			set {
				this.dateFormatField = value;
			}
		}
		
		public int LoginFlag {
			get {
				return this.loginFlagField;
			}
			set {
				this.loginFlagField = value;
			}
		}
		
		public string UserFax {
			get {
				return this.userFaxField;
			}
			set {
				this.userFaxField = value;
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
		
		public string CCEmails {
			get {
				return this.cCEmailsField;
			}
			set {
				this.cCEmailsField = value;
			}
		}
		
		public int TitleId {
			get {
				return this.titleIdField;
			}
			set {
				this.titleIdField = value;
			}
		}
		
		public string TitleName {
			get {
				return this.titleNameField;
			}
			set {
				this.titleNameField = value;
			}
		}
		
		public string AuthCode {
			get {
				return this.authCodeField;
			}
			set {
				this.authCodeField = value;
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
		
		public string LastName {
			get {
				return this.lastNameField;
			}
			set {
				this.lastNameField = value;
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
		
		public int LocationTypeID {
			get {
				return this.locationTypeIDField;
			}
			set {
				this.locationTypeIDField = value;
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
		
		public string MiddleName {
			get {
				return this.middleNameField;
			}
			set {
				this.middleNameField = value;
			}
		}
		
		public string FullName {
			get {
				return this.fullNameField;
			}
			set {
				this.fullNameField = value;
			}
		}
		
		public int DepartmentID {
			get {
				return this.departmentIDField;
			}
			set {
				this.departmentIDField = value;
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
		
		public int ProjectID {
			get {
				return this.projectIDField;
			}
			set {
				this.projectIDField = value;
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
		
		public System.Guid DepartmentIdGuid {
			get {
				return this.departmentIdGuidField;
			}
			set {
				this.departmentIdGuidField = value;
			}
		}
		
		public string UserSecretQuestion {
			get {
				return this.userSecretQuestionField;
			}
			set {
				this.userSecretQuestionField = value;
			}
		}
		
		public int UserSecretQuestionID {
			get {
				return this.userSecretQuestionIDField;
			}
			set {
				this.userSecretQuestionIDField = value;
			}
		}
		
		public string UserSecretAnswer {
			get {
				return this.userSecretAnswerField;
			}
			set {
				this.userSecretAnswerField = value;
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
		
		public string LanguageID {
			get {
				return this.languageIDField;
			}
			set {
				this.languageIDField = value;
			}
		}
		
		public int CompanyID {
			get {
				return this.companyIDField;
			}
			set {
				this.companyIDField = value;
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
		
		public int LoginAttempts {
			get {
				return this.loginAttemptsField;
			}
			set {
				this.loginAttemptsField = value;
			}
		}
		
		public string Remarks {
			get {
				return this.remarksField;
			}
			set {
				this.remarksField = value;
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
		
		public string StatusName {
			get {
				return this.statusNameField;
			}
			set {
				this.statusNameField = value;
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
		
		public bool BioMetricLoginSuccess {
			get {
				return this.bioMetricLoginSuccessField;
			}
			set {
				this.bioMetricLoginSuccessField = value;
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
		
		public string LocationPhone {
			get {
				return this.locationPhoneField;
			}
			set {
				this.locationPhoneField = value;
			}
		}
		
		public string LocationCity {
			get {
				return this.locationCityField;
			}
			set {
				this.locationCityField = value;
			}
		}
		
		public int LocationStateId {
			get {
				return this.locationStateIdField;
			}
			set {
				this.locationStateIdField = value;
			}
		}
		
		public string LocationZipCode {
			get {
				return this.locationZipCodeField;
			}
			set {
				this.locationZipCodeField = value;
			}
		}
		
		public int LocationCountryId {
			get {
				return this.locationCountryIdField;
			}
			set {
				this.locationCountryIdField = value;
			}
		}
		
		public string LocationFax {
			get {
				return this.locationFaxField;
			}
			set {
				this.locationFaxField = value;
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
		
		public string CountryName {
			get {
				return this.countryNameField;
			}
			set {
				this.countryNameField = value;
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
		
		public string RegistrationNumber {
			get {
				return this.registrationNumberField;
			}
			set {
				this.registrationNumberField = value;
			}
		}
		
		public bool IsOutOfOffice {
			get {
				return this.isOutOfOfficeField;
			}
			set {
				this.isOutOfOfficeField = value;
			}
		}
		
		public string OutOfOfficeMessage {
			get {
				return this.outOfOfficeMessageField;
			}
			set {
				this.outOfOfficeMessageField = value;
			}
		}
		
		public string UserRoutingAddress {
			get {
				return this.userRoutingAddressField;
			}
			set {
				this.userRoutingAddressField = value;
			}
		}
		
		public object[] Roles {
			get {
				return this.rolesField;
			}
			set {
				this.rolesField = value;
			}
		}
		
		public string AuthenticationCode {
			get {
				return this.authenticationCodeField;
			}
			set {
				this.authenticationCodeField = value;
			}
		}
		
		public string KeyVersion {
			get {
				return this.keyVersionField;
			}
			set {
				this.keyVersionField = value;
			}
		}
		
		public ContentsInfo ContentInfo {
			get {
				return this.contentInfoField;
			}
			set {
				this.contentInfoField = value;
			}
		}
		
		public object[] Menus {
			get {
				return this.menusField;
			}
			set {
				this.menusField = value;
			}
		}
		
		public SOBABioPasswordUserInfo SOBABioPasswordUserInfo {
			get {
				return this.sOBABioPasswordUserInfoField;
			}
			set {
				this.sOBABioPasswordUserInfoField = value;
			}
		}
		
		public string VirtualNetworkIdList {
			get {
				return this.virtualNetworkIdListField;
			}
			set {
				this.virtualNetworkIdListField = value;
			}
		}
		
		public string VirtualNetworkIdListIsExternal {
			get {
				return this.virtualNetworkIdListIsExternalField;
			}
			set {
				this.virtualNetworkIdListIsExternalField = value;
			}
		}
		
		public bool IsExternalLocation {
			get {
				return this.isExternalLocationField;
			}
			set {
				this.isExternalLocationField = value;
			}
		}
		
		public object[] VirtualNetworks {
			get {
				return this.virtualNetworksField;
			}
			set {
				this.virtualNetworksField = value;
			}
		}
		
		public string RawData {
			get {
				return this.rawDataField;
			}
			set {
				this.rawDataField = value;
			}
		}
		
		public bool SendNotificationFlag {
			get {
				return this.sendNotificationFlagField;
			}
			set {
				this.sendNotificationFlagField = value;
			}
		}
		
		public string FTPUploadDirectory {
			get {
				return this.fTPUploadDirectoryField;
			}
			set {
				this.fTPUploadDirectoryField = value;
			}
		}
		
		public string FTPDownloadDirectory {
			get {
				return this.fTPDownloadDirectoryField;
			}
			set {
				this.fTPDownloadDirectoryField = value;
			}
		}
		
		public bool IsTruFusionUser {
			get {
				return this.isTruFusionUserField;
			}
			set {
				this.isTruFusionUserField = value;
			}
		}
		
		public System.DateTime PasswordChangedDate {
			get {
				return this.passwordChangedDateField;
			}
			set {
				this.passwordChangedDateField = value;
			}
		}
		
		public bool IsSubscriptionUsed {
			get {
				return this.isSubscriptionUsedField;
			}
			set {
				this.isSubscriptionUsedField = value;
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
		
		public string TransactionReferenceNumber {
			get {
				return this.transactionReferenceNumberField;
			}
			set {
				this.transactionReferenceNumberField = value;
			}
		}
		
		public string InvitedByCompanyName {
			get {
				return this.invitedByCompanyNameField;
			}
			set {
				this.invitedByCompanyNameField = value;
			}
		}
		
		public string InvitedByFirstName {
			get {
				return this.invitedByFirstNameField;
			}
			set {
				this.invitedByFirstNameField = value;
			}
		}
		
		public string InvitedByLastName {
			get {
				return this.invitedByLastNameField;
			}
			set {
				this.invitedByLastNameField = value;
			}
		}
		
		public string InvitedByEmail {
			get {
				return this.invitedByEmailField;
			}
			set {
				this.invitedByEmailField = value;
			}
		}
		
		public string InvitedByPhone {
			get {
				return this.invitedByPhoneField;
			}
			set {
				this.invitedByPhoneField = value;
			}
		}
		
		public string InvitedToVNName {
			get {
				return this.invitedToVNNameField;
			}
			set {
				this.invitedToVNNameField = value;
			}
		}
		
		public System.DateTime InvitedOnDate {
			get {
				return this.invitedOnDateField;
			}
			set {
				this.invitedOnDateField = value;
			}
		}
		
		public int InvitedToVNID {
			get {
				return this.invitedToVNIDField;
			}
			set {
				this.invitedToVNIDField = value;
			}
		}
		
		public int VirtualNetworkRequestID {
			get {
				return this.virtualNetworkRequestIDField;
			}
			set {
				this.virtualNetworkRequestIDField = value;
			}
		}
		
		public string SubscriptionProductMapIDs {
			get {
				return this.subscriptionProductMapIDsField;
			}
			set {
				this.subscriptionProductMapIDsField = value;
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
		
		public string UserUniqueRowId {
			get {
				return this.userUniqueRowIdField;
			}
			set {
				this.userUniqueRowIdField = value;
			}
		}
		
		public string DepartmentUniqueRowId {
			get {
				return this.departmentUniqueRowIdField;
			}
			set {
				this.departmentUniqueRowIdField = value;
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
		
		public int VirtualNetworkID {
			get {
				return this.virtualNetworkIDField;
			}
			set {
				this.virtualNetworkIDField = value;
			}
		}
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autoweb.net/")]
	[System.SerializableAttribute()]
	public class DepartmentBE : BusinessEntity {
		
		private bool canAddToTPField;
		
		private int departIDField;
		
		private string departNameField;
		
		private string departCodeField;
		
		private string departDescField;
		
		private System.Guid companyIdGuidField;
		
		private int compIDField;
		
		private System.DateTime createdDateField;
		
		private int createdByField;
		
		private string companyNameField;
		
		private System.DateTime updatedDateField;
		
		private int lastUpdatedByField;
		
		private int statusIDField;
		
		private System.Guid createdByGuidField;
		
		private System.Guid lastUpdatedByGuidField;
		
		private int userCountField;
		
		private int dummyUserCountField;
		
		private string departmentUniqueRowIdField;
		
		private bool isValidTpField;
		
		public bool CanAddToTP {
			get {
				return this.canAddToTPField;
			}
			set {
				this.canAddToTPField = value;
			}
		}
		
		public int DepartID {
			get {
				return this.departIDField;
			}
			set {
				this.departIDField = value;
			}
		}
		
		public string DepartName {
			get {
				return this.departNameField;
			}
			set {
				this.departNameField = value;
			}
		}
		
		public string DepartCode {
			get {
				return this.departCodeField;
			}
			set {
				this.departCodeField = value;
			}
		}
		
		public string DepartDesc {
			get {
				return this.departDescField;
			}
			set {
				this.departDescField = value;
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
		
		public int CompID {
			get {
				return this.compIDField;
			}
			set {
				this.compIDField = value;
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
		
		public string CompanyName {
			get {
				return this.companyNameField;
			}
			set {
				this.companyNameField = value;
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
		
		public int LastUpdatedBy {
			get {
				return this.lastUpdatedByField;
			}
			set {
				this.lastUpdatedByField = value;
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
		
		public System.Guid CreatedByGuid {
			get {
				return this.createdByGuidField;
			}
			set {
				this.createdByGuidField = value;
			}
		}
		
		public System.Guid LastUpdatedByGuid {
			get {
				return this.lastUpdatedByGuidField;
			}
			set {
				this.lastUpdatedByGuidField = value;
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
		
		public int DummyUserCount {
			get {
				return this.dummyUserCountField;
			}
			set {
				this.dummyUserCountField = value;
			}
		}
		
		public string DepartmentUniqueRowId {
			get {
				return this.departmentUniqueRowIdField;
			}
			set {
				this.departmentUniqueRowIdField = value;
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
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autoweb.net/")]
	[System.SerializableAttribute()]
	public class ContentsInfo {
		
		private string weatherUnitField;
		
		private string dateFormatField;
		
		private int userIDField;
		
		private string timeZoneField;
		
		private object[] add_postField;
		
		private object[] clockField;
		
		private object[] clockDefaultLocationListField;
		
		private object[] urlDefaultListField;
		
		private string open_post_inField;
		
		private string no_of_postsField;
		
		private string show_descriptionField;
		
		private string reminderField;
		
		private string formatField;
		
		private string time_formatField;
		
		private string show_dateField;
		
		private string add_locationField;
		
		private string location_NoField;
		
		private string clockDefaultLocationField;
		
		private string urlDefaultField;
		
		private string newsTitleField;
		
		private string newsPostsField;
		
		private string newsShowDescriptionField;
		
		private string calendarRemanderField;
		
		private string calculatorFormatField;
		
		private string clockTimeFormatField;
		
		private string clockShowDateField;
		
		private string clockLocationField;
		
		private object[] calenderDataField;
		
		private ListBoxSettings listBoxSettingsField;
		
		public string WeatherUnit {
			get {
				return this.weatherUnitField;
			}
			set {
				this.weatherUnitField = value;
			}
		}
		
		public string DateFormat {
			get {
				return this.dateFormatField;
			}
			set {
				this.dateFormatField = value;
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
		
		public string TimeZone {
			get {
				return this.timeZoneField;
			}
			set {
				this.timeZoneField = value;
			}
		}
		
		public object[] Add_post {
			get {
				return this.add_postField;
			}
			set {
				this.add_postField = value;
			}
		}
		
		public object[] Clock {
			get {
				return this.clockField;
			}
			set {
				this.clockField = value;
			}
		}
		
		public object[] ClockDefaultLocationList {
			get {
				return this.clockDefaultLocationListField;
			}
			set {
				this.clockDefaultLocationListField = value;
			}
		}
		
		public object[] UrlDefaultList {
			get {
				return this.urlDefaultListField;
			}
			set {
				this.urlDefaultListField = value;
			}
		}
		
		public string Open_post_in {
			get {
				return this.open_post_inField;
			}
			set {
				this.open_post_inField = value;
			}
		}
		
		public string No_of_posts {
			get {
				return this.no_of_postsField;
			}
			set {
				this.no_of_postsField = value;
			}
		}
		
		public string Show_description {
			get {
				return this.show_descriptionField;
			}
			set {
				this.show_descriptionField = value;
			}
		}
		
		public string Reminder {
			get {
				return this.reminderField;
			}
			set {
				this.reminderField = value;
			}
		}
		
		public string Format {
			get {
				return this.formatField;
			}
			set {
				this.formatField = value;
			}
		}
		
		public string Time_format {
			get {
				return this.time_formatField;
			}
			set {
				this.time_formatField = value;
			}
		}
		
		public string Show_date {
			get {
				return this.show_dateField;
			}
			set {
				this.show_dateField = value;
			}
		}
		
		public string Add_location {
			get {
				return this.add_locationField;
			}
			set {
				this.add_locationField = value;
			}
		}
		
		public string Location_No {
			get {
				return this.location_NoField;
			}
			set {
				this.location_NoField = value;
			}
		}
		
		public string ClockDefaultLocation {
			get {
				return this.clockDefaultLocationField;
			}
			set {
				this.clockDefaultLocationField = value;
			}
		}
		
		public string UrlDefault {
			get {
				return this.urlDefaultField;
			}
			set {
				this.urlDefaultField = value;
			}
		}
		
		public string NewsTitle {
			get {
				return this.newsTitleField;
			}
			set {
				this.newsTitleField = value;
			}
		}
		
		public string NewsPosts {
			get {
				return this.newsPostsField;
			}
			set {
				this.newsPostsField = value;
			}
		}
		
		public string NewsShowDescription {
			get {
				return this.newsShowDescriptionField;
			}
			set {
				this.newsShowDescriptionField = value;
			}
		}
		
		public string CalendarRemander {
			get {
				return this.calendarRemanderField;
			}
			set {
				this.calendarRemanderField = value;
			}
		}
		
		public string CalculatorFormat {
			get {
				return this.calculatorFormatField;
			}
			set {
				this.calculatorFormatField = value;
			}
		}
		
		public string ClockTimeFormat {
			get {
				return this.clockTimeFormatField;
			}
			set {
				this.clockTimeFormatField = value;
			}
		}
		
		public string ClockShowDate {
			get {
				return this.clockShowDateField;
			}
			set {
				this.clockShowDateField = value;
			}
		}
		
		public string ClockLocation {
			get {
				return this.clockLocationField;
			}
			set {
				this.clockLocationField = value;
			}
		}
		
		public object[] CalenderData {
			get {
				return this.calenderDataField;
			}
			set {
				this.calenderDataField = value;
			}
		}
		
		public ListBoxSettings ListBoxSettings {
			get {
				return this.listBoxSettingsField;
			}
			set {
				this.listBoxSettingsField = value;
			}
		}
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autoweb.net/")]
	[System.SerializableAttribute()]
	public class ListBoxSettings {
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autoweb.net/")]
	[System.SerializableAttribute()]
	public class SOBABioPasswordUserInfo {
		
		private int userAcceptableScoreField;
		
		private int bioPasswordScoreField;
		
		private bool isBioPasswordEnabledField;
		
		private byte[] bioTemplateField;
		
		private System.DateTime templateCreatedTimeField;
		
		private bool isTemplateCreatedField;
		
		private SOBABioPasswordEnrollType companyEnrollTypeField;
		
		private SOBABioPasswordEnrollType userEnrollTypeField;
		
		private string rawDataField;
		
		private string keydataField;
		
		public int UserAcceptableScore {
			get {
				return this.userAcceptableScoreField;
			}
			set {
				this.userAcceptableScoreField = value;
			}
		}
		
		public int BioPasswordScore {
			get {
				return this.bioPasswordScoreField;
			}
			set {
				this.bioPasswordScoreField = value;
			}
		}
		
		public bool IsBioPasswordEnabled {
			get {
				return this.isBioPasswordEnabledField;
			}
			set {
				this.isBioPasswordEnabledField = value;
			}
		}
		
		[System.Xml.Serialization.XmlElementAttribute(DataType="base64Binary")]
		public byte[] BioTemplate {
			get {
				return this.bioTemplateField;
			}
			set {
				this.bioTemplateField = value;
			}
		}
		
		public System.DateTime TemplateCreatedTime {
			get {
				return this.templateCreatedTimeField;
			}
			set {
				this.templateCreatedTimeField = value;
			}
		}
		
		public bool IsTemplateCreated {
			get {
				return this.isTemplateCreatedField;
			}
			set {
				this.isTemplateCreatedField = value;
			}
		}
		
		public SOBABioPasswordEnrollType CompanyEnrollType {
			get {
				return this.companyEnrollTypeField;
			}
			set {
				this.companyEnrollTypeField = value;
			}
		}
		
		public SOBABioPasswordEnrollType UserEnrollType {
			get {
				return this.userEnrollTypeField;
			}
			set {
				this.userEnrollTypeField = value;
			}
		}
		
		public string RawData {
			get {
				return this.rawDataField;
			}
			set {
				this.rawDataField = value;
			}
		}
		
		public string Keydata {
			get {
				return this.keydataField;
			}
			set {
				this.keydataField = value;
			}
		}
	}

	#pragma warning restore 1591
}
