namespace Aras.Webservices.TruCore {
	using System.Diagnostics;
	using System.Web.Services;
	using System.ComponentModel;
	using System.Web.Services.Protocols;
	using System;
	using System.Xml.Serialization;

	[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autoweb.net/")]
	[Serializable]
	public class VirtualNetworkBE {
		
		private int communityEncryptionTypeIdField;
		
		private string communityEncryptionTypeNameField;
		
		private int sendMetaDataDirectionIDField;
		
		private int userRoleMapIdField;
		
		private string sendMetaDataDirectionNameField;
		
		private string cityNameField;
		
		private string countryNameField;
		
		private int virtualNetworkIDField;
		
		private int vNAdminIdField;
		
		private string locationNameField;
		
		private int locationTypeIdField;
		
		private string locationTypeNameField;
		
		private string virtualNetworkNameField;
		
		private string virtualNetworkTypeField;
		
		private string originatorLocationIDsField;
		
		private System.DateTime createdDateField;
		
		private string virtualNetworkDescriptionField;
		
		private System.Guid originatorCompanyIdGuidField;
		
		private int originatorCompanyIDField;
		
		private int virtualNetworkTypeIDField;
		
		private short originatorToOriginatorField;
		
		private short originatorToResponderField;
		
		private short responderToResponderField;
		
		private short responderToOriginatorField;
		
		private int statusIDField;
		
		private int updatedByField;
		
		private System.DateTime updatedDateField;
		
		private int metadataEntryIdField;
		
		private string metaDataValueField;
		
		private int metaDataFieldIdField;
		
		private int metaDataHeaderIdField;
		
		private string metaDataFieldNameField;
		
		private int metaDataFieldTypeIdField;
		
		private string metadataFieldTypeNameField;
		
		private string defaultValueField;
		
		private int metaDataDataTypeIdField;
		
		private string metaDataDataTypeNameField;
		
		private int metaDataMaxLengthField;
		
		private string commentsField;
		
		private int metadataFieldValueIdField;
		
		private string metadataFieldValueField;
		
		private int metaDataTypeIDField;
		
		private string metaDataTypeNameField;
		
		private int locationIdField;
		
		private int isDefaultField;
		
		private string companyNameField;
		
		private string statusField;
		
		private int userIdField;
		
		private string userNameField;
		
		private System.DateTime subscriptionStartDateField;
		
		private System.DateTime subscriptionEndDateField;
		
		private int subscriptionIDField;
		
		private int billingContactIDField;
		
		private double subscriptionCostField;
		
		private int createdByField;
		
		private string emailField;
		
		private string statusNameField;
		
		private int virtualNetworkRequestIDField;
		
		private string virtualNetworkTypeNameField;
		
		private int mDDataTypeIdField;
		
		private string metadataDefaultValueField;
		
		private string recipientTypeField;
		
		private int bidIdField;
		
		private bool isApprovalRequiredField;
		
		private bool isExternalField;
		
		private bool canSupportUserApproveField;
		
		private string virtualNetworkCodeField;
		
		private bool isMendatoryField;
		
		private bool isInternalField;

		private int notificationIDField;
		
		private object[] metaDataDetailsField;
		
		private object[] fieldValuesField;
		
		private int registrationRequestIDField;
		
		private string subscriptionProductMapIDsField;
		
		private string vNAdminFirstNameField;
		
		private string vNAdminLastNameField;
		
		private string vNAdminEmailField;
		
		private string vNAdminPhoneField;
		
		public int CommunityEncryptionTypeId {
			get {
				return this.communityEncryptionTypeIdField;
			}
			set {
				this.communityEncryptionTypeIdField = value;
			}
		}
		
		public string CommunityEncryptionTypeName {
			get {
				return this.communityEncryptionTypeNameField;
			}
			set {
				this.communityEncryptionTypeNameField = value;
			}
		}
		
		public int SendMetaDataDirectionID {
			get {
				return this.sendMetaDataDirectionIDField;
			}
			set {
				this.sendMetaDataDirectionIDField = value;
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
		
		public string SendMetaDataDirectionName {
			get {
				return this.sendMetaDataDirectionNameField;
			}
			set {
				this.sendMetaDataDirectionNameField = value;
			}
		}
		
		public string CityName {
			get {
				return this.cityNameField;
			}
			set {
				this.cityNameField = value;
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
		
		public int VirtualNetworkID {
			get {
				return this.virtualNetworkIDField;
			}
			set {
				this.virtualNetworkIDField = value;
			}
		}
		
		public int VNAdminId {
			get {
				return this.vNAdminIdField;
			}
			set {
				this.vNAdminIdField = value;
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
		
		public int LocationTypeId {
			get {
				return this.locationTypeIdField;
			}
			set {
				this.locationTypeIdField = value;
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
		
		public string VirtualNetworkName {
			get {
				return this.virtualNetworkNameField;
			}
			set {
				this.virtualNetworkNameField = value;
			}
		}
		
		public string VirtualNetworkType {
			get {
				return this.virtualNetworkTypeField;
			}
			set {
				this.virtualNetworkTypeField = value;
			}
		}
		
		public string OriginatorLocationIDs {
			get {
				return this.originatorLocationIDsField;
			}
			set {
				this.originatorLocationIDsField = value;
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
		
		public string VirtualNetworkDescription {
			get {
				return this.virtualNetworkDescriptionField;
			}
			set {
				this.virtualNetworkDescriptionField = value;
			}
		}
		
		public System.Guid OriginatorCompanyIdGuid {
			get {
				return this.originatorCompanyIdGuidField;
			}
			set {
				this.originatorCompanyIdGuidField = value;
			}
		}
		
		public int OriginatorCompanyID {
			get {
				return this.originatorCompanyIDField;
			}
			set {
				this.originatorCompanyIDField = value;
			}
		}
		
		public int VirtualNetworkTypeID {
			get {
				return this.virtualNetworkTypeIDField;
			}
			set {
				this.virtualNetworkTypeIDField = value;
			}
		}
		
		public short OriginatorToOriginator {
			get {
				return this.originatorToOriginatorField;
			}
			set {
				this.originatorToOriginatorField = value;
			}
		}
		
		public short OriginatorToResponder {
			get {
				return this.originatorToResponderField;
			}
			set {
				this.originatorToResponderField = value;
			}
		}
		
		public short ResponderToResponder {
			get {
				return this.responderToResponderField;
			}
			set {
				this.responderToResponderField = value;
			}
		}
		
		public short ResponderToOriginator {
			get {
				return this.responderToOriginatorField;
			}
			set {
				this.responderToOriginatorField = value;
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
		
		public int MetadataEntryId {
			get {
				return this.metadataEntryIdField;
			}
			set {
				this.metadataEntryIdField = value;
			}
		}
		
		public string MetaDataValue {
			get {
				return this.metaDataValueField;
			}
			set {
				this.metaDataValueField = value;
			}
		}
		
		public int MetaDataFieldId {
			get {
				return this.metaDataFieldIdField;
			}
			set {
				this.metaDataFieldIdField = value;
			}
		}
		
		public int MetaDataHeaderId {
			get {
				return this.metaDataHeaderIdField;
			}
			set {
				this.metaDataHeaderIdField = value;
			}
		}
		
		public string MetaDataFieldName {
			get {
				return this.metaDataFieldNameField;
			}
			set {
				this.metaDataFieldNameField = value;
			}
		}
		
		public int MetaDataFieldTypeId {
			get {
				return this.metaDataFieldTypeIdField;
			}
			set {
				this.metaDataFieldTypeIdField = value;
			}
		}
		
		public string MetadataFieldTypeName {
			get {
				return this.metadataFieldTypeNameField;
			}
			set {
				this.metadataFieldTypeNameField = value;
			}
		}
		
		public string DefaultValue {
			get {
				return this.defaultValueField;
			}
			set {
				this.defaultValueField = value;
			}
		}
		
		public int MetaDataDataTypeId {
			get {
				return this.metaDataDataTypeIdField;
			}
			set {
				this.metaDataDataTypeIdField = value;
			}
		}
		
		public string MetaDataDataTypeName {
			get {
				return this.metaDataDataTypeNameField;
			}
			set {
				this.metaDataDataTypeNameField = value;
			}
		}
		
		public int MetaDataMaxLength {
			get {
				return this.metaDataMaxLengthField;
			}
			set {
				this.metaDataMaxLengthField = value;
			}
		}
		
		public string Comments {
			get {
				return this.commentsField;
			}
			set {
				this.commentsField = value;
			}
		}
		
		public int MetadataFieldValueId {
			get {
				return this.metadataFieldValueIdField;
			}
			set {
				this.metadataFieldValueIdField = value;
			}
		}
		
		public string MetadataFieldValue {
			get {
				return this.metadataFieldValueField;
			}
			set {
				this.metadataFieldValueField = value;
			}
		}
		
		public int MetaDataTypeID {
			get {
				return this.metaDataTypeIDField;
			}
			set {
				this.metaDataTypeIDField = value;
			}
		}
		
		public string MetaDataTypeName {
			get {
				return this.metaDataTypeNameField;
			}
			set {
				this.metaDataTypeNameField = value;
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
		
		public int IsDefault {
			get {
				return this.isDefaultField;
			}
			set {
				this.isDefaultField = value;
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
		
		public string Status {
			get {
				return this.statusField;
			}
			set {
				this.statusField = value;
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
		
		public string UserName {
			get {
				return this.userNameField;
			}
			set {
				this.userNameField = value;
			}
		}
		
		public System.DateTime SubscriptionStartDate {
			get {
				return this.subscriptionStartDateField;
			}
			set {
				this.subscriptionStartDateField = value;
			}
		}
		
		public System.DateTime SubscriptionEndDate {
			get {
				return this.subscriptionEndDateField;
			}
			set {
				this.subscriptionEndDateField = value;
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
		
		public int BillingContactID {
			get {
				return this.billingContactIDField;
			}
			set {
				this.billingContactIDField = value;
			}
		}
		
		public double SubscriptionCost {
			get {
				return this.subscriptionCostField;
			}
			set {
				this.subscriptionCostField = value;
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
		
		public string Email {
			get {
				return this.emailField;
			}
			set {
				this.emailField = value;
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
		
		public int VirtualNetworkRequestID {
			get {
				return this.virtualNetworkRequestIDField;
			}
			set {
				this.virtualNetworkRequestIDField = value;
			}
		}
		
		public string VirtualNetworkTypeName {
			get {
				return this.virtualNetworkTypeNameField;
			}
			set {
				this.virtualNetworkTypeNameField = value;
			}
		}
		
		public int MDDataTypeId {
			get {
				return this.mDDataTypeIdField;
			}
			set {
				this.mDDataTypeIdField = value;
			}
		}
		
		public string MetadataDefaultValue {
			get {
				return this.metadataDefaultValueField;
			}
			set {
				this.metadataDefaultValueField = value;
			}
		}
		
		public string RecipientType {
			get {
				return this.recipientTypeField;
			}
			set {
				this.recipientTypeField = value;
			}
		}
		
		public int BidId {
			get {
				return this.bidIdField;
			}
			set {
				this.bidIdField = value;
			}
		}
		
		public bool IsApprovalRequired {
			get {
				return this.isApprovalRequiredField;
			}
			set {
				this.isApprovalRequiredField = value;
			}
		}
		
		public bool IsExternal {
			get {
				return this.isExternalField;
			}
			set {
				this.isExternalField = value;
			}
		}
		
		public bool CanSupportUserApprove {
			get {
				return this.canSupportUserApproveField;
			}
			set {
				this.canSupportUserApproveField = value;
			}
		}
		
		public string VirtualNetworkCode {
			get {
				return this.virtualNetworkCodeField;
			}
			set {
				this.virtualNetworkCodeField = value;
			}
		}
		
		public bool IsMendatory {
			get {
				return this.isMendatoryField;
			}
			set {
				this.isMendatoryField = value;
			}
		}
		
		public bool IsInternal {
			get {
				return this.isInternalField;
			}
			set {
				this.isInternalField = value;
			}
		}

		public int NotificationID {
			get {
				return this.notificationIDField;
			}
			set {
				this.notificationIDField = value;
			}
		}
		
		public object[] MetaDataDetails {
			get {
				return this.metaDataDetailsField;
			}
			set {
				this.metaDataDetailsField = value;
			}
		}
		
		public object[] FieldValues {
			get {
				return this.fieldValuesField;
			}
			set {
				this.fieldValuesField = value;
			}
		}
		
		public int RegistrationRequestID {
			get {
				return this.registrationRequestIDField;
			}
			set {
				this.registrationRequestIDField = value;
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
		
		public string VNAdminFirstName {
			get {
				return this.vNAdminFirstNameField;
			}
			set {
				this.vNAdminFirstNameField = value;
			}
		}
		
		public string VNAdminLastName {
			get {
				return this.vNAdminLastNameField;
			}
			set {
				this.vNAdminLastNameField = value;
			}
		}
		
		public string VNAdminEmail {
			get {
				return this.vNAdminEmailField;
			}
			set {
				this.vNAdminEmailField = value;
			}
		}
		
		public string VNAdminPhone {
			get {
				return this.vNAdminPhoneField;
			}
			set {
				this.vNAdminPhoneField = value;
			}
		}
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autoweb.net/")]
	[Serializable]
	public class SubscriptionBE {
		
		private bool isUsedField;
		
		private bool isdirectbuyField;
		
		private int daysExtendedField;
		
		private System.DateTime subscriptionRenewStartDateField;
		
		private System.DateTime subscriptionRenewEndDateField;
		
		private int parentSubscriptionIDField;
		
		private System.DateTime subscriptionFullStartDateField;
		
		private System.DateTime subscriptionFullEndDateField;
		
		private string purchaseOrderNumberValueField;
		
		private int quantityValueField;
		
		private string featureAttributeNameValueField;
		
		private string productFeatureAttributeMapValueValueField;
		
		private int featureAttributeMapIDValueField;
		
		private string subscriptionSortValueField;
		
		private string subCostSortValueField;
		
		private int featureIDValueField;
		
		private string featureNameValueField;
		
		private int platformIDValueField;
		
		private string platformNameValueField;
		
		private string platformAttributeNameValueField;
		
		private string productPlatformAttributeMapValueValueField;
		
		private int subscriptionLengthValueField;
		
		private string priceSortValueField;
		
		private string lengthSortValueField;
		
		private string statusNameValueField;
		
		private string productUsageNameValueField;
		
		private int productUsageIDValueField;
		
		private double subscriptionCostValueField;
		
		private string userNameValueField;
		
		private int checkValueField;
		
		private int errorStatusValueField;
		
		private int productTypeIDValueField;
		
		private string productTypeNameValueField;
		
		private int originatorCompanyIDValueField;
		
		private string originatorCompanyValueField;
		
		private int subscriptionIDValueField;
		
		private int productIDField;
		
		private int parentProductIDField;
		
		private int productIDValueField;
		
		private string productNameValueField;
		
		private string productDescriptionValueField;
		
		private double productPriceValueField;
		
		private string subscriptionNameValueField;
		
		private string virtualNetworkDescriptionvalueField;
		
		private int virtualNetworkIDValueField;
		
		private string virtualNetworkNameValueField;
		
		private string virtualNetworkTypeNameValueField;
		
		private int billingContactIDValueField;
		
		private string billingContactNameValueField;
		
		private string billingContactEmailField;
		
		private string billingContactFaxField;
		
		private string billingContactPhoneField;
		
		private int subscriptionDaysLeftField;
		
		private string subscriptionAmountValueField;
		
		private string subscriptionTypeIDValueField;
		
		private string subscriptionTypeNameValueField;
		
		private string subscriptionStartDateValueField;
		
		private string subscriptionEndDateValueField;
		
		private int statusIDValueField;
		
		private int subscriptionCompanyMapIDValueField;
		
		private string subscriptionCompanyMapNameValueField;
		
		private int companyIDValueField;
		
		private string companyNameValueField;
		
		private int paymentTypeIDValueField;
		
		private int paymentStatusIDField;
		
		private string paymentStatusNameField;
		
		private string authorizationCodeValueField;
		
		private string pONumberValueField;
		
		private System.DateTime paymentDateValueField;
		
		private float paymentValueValueField;
		
		private int subscriptionLocationMapIDValueField;
		
		private int locationIDValueField;
		
		private int productParameterMapIDValueField;
		
		private string productParameterValueValueField;
		
		private int subscriptionPackageIDValueField;
		
		private int subscriptionPackageNameValueField;
		
		private int userIDValueField;
		
		private string locationNameValueField;
		
		private int subscriptionProductMapIdField;
		
		private bool productUnLimitedLocAndUsersFlagField;
		
		private bool productUnLimitedUsersForLocFlagField;
		
		private object[] childSubscriptionsField;
		
		private object[] productsArrField;
		
		private string assignedLocationsField;
		
		private string assignedUsersField;
		
		private int availableUsersField;
		
		private int maxUsersAllowedField;
		
		private int consumedUserCountField;
		
		public bool IsUsed {
			get {
				return this.isUsedField;
			}
			set {
				this.isUsedField = value;
			}
		}
		
		public bool Isdirectbuy {
			get {
				return this.isdirectbuyField;
			}
			set {
				this.isdirectbuyField = value;
			}
		}
		
		public int DaysExtended {
			get {
				return this.daysExtendedField;
			}
			set {
				this.daysExtendedField = value;
			}
		}
		
		public System.DateTime SubscriptionRenewStartDate {
			get {
				return this.subscriptionRenewStartDateField;
			}
			set {
				this.subscriptionRenewStartDateField = value;
			}
		}
		
		public System.DateTime SubscriptionRenewEndDate {
			get {
				return this.subscriptionRenewEndDateField;
			}
			set {
				this.subscriptionRenewEndDateField = value;
			}
		}
		
		public int ParentSubscriptionID {
			get {
				return this.parentSubscriptionIDField;
			}
			set {
				this.parentSubscriptionIDField = value;
			}
		}
		
		public System.DateTime SubscriptionFullStartDate {
			get {
				return this.subscriptionFullStartDateField;
			}
			set {
				this.subscriptionFullStartDateField = value;
			}
		}
		
		public System.DateTime SubscriptionFullEndDate {
			get {
				return this.subscriptionFullEndDateField;
			}
			set {
				this.subscriptionFullEndDateField = value;
			}
		}
		
		public string PurchaseOrderNumberValue {
			get {
				return this.purchaseOrderNumberValueField;
			}
			set {
				this.purchaseOrderNumberValueField = value;
			}
		}
		
		public int QuantityValue {
			get {
				return this.quantityValueField;
			}
			set {
				this.quantityValueField = value;
			}
		}
		
		public string FeatureAttributeNameValue {
			get {
				return this.featureAttributeNameValueField;
			}
			set {
				this.featureAttributeNameValueField = value;
			}
		}
		
		public string ProductFeatureAttributeMapValueValue {
			get {
				return this.productFeatureAttributeMapValueValueField;
			}
			set {
				this.productFeatureAttributeMapValueValueField = value;
			}
		}
		
		public int FeatureAttributeMapIDValue {
			get {
				return this.featureAttributeMapIDValueField;
			}
			set {
				this.featureAttributeMapIDValueField = value;
			}
		}
		
		public string SubscriptionSortValue {
			get {
				return this.subscriptionSortValueField;
			}
			set {
				this.subscriptionSortValueField = value;
			}
		}
		
		public string SubCostSortValue {
			get {
				return this.subCostSortValueField;
			}
			set {
				this.subCostSortValueField = value;
			}
		}
		
		public int FeatureIDValue {
			get {
				return this.featureIDValueField;
			}
			set {
				this.featureIDValueField = value;
			}
		}
		
		public string FeatureNameValue {
			get {
				return this.featureNameValueField;
			}
			set {
				this.featureNameValueField = value;
			}
		}
		
		public int PlatformIDValue {
			get {
				return this.platformIDValueField;
			}
			set {
				this.platformIDValueField = value;
			}
		}
		
		public string PlatformNameValue {
			get {
				return this.platformNameValueField;
			}
			set {
				this.platformNameValueField = value;
			}
		}
		
		public string PlatformAttributeNameValue {
			get {
				return this.platformAttributeNameValueField;
			}
			set {
				this.platformAttributeNameValueField = value;
			}
		}
		
		public string ProductPlatformAttributeMapValueValue {
			get {
				return this.productPlatformAttributeMapValueValueField;
			}
			set {
				this.productPlatformAttributeMapValueValueField = value;
			}
		}
		
		public int SubscriptionLengthValue {
			get {
				return this.subscriptionLengthValueField;
			}
			set {
				this.subscriptionLengthValueField = value;
			}
		}
		
		public string PriceSortValue {
			get {
				return this.priceSortValueField;
			}
			set {
				this.priceSortValueField = value;
			}
		}
		
		public string LengthSortValue {
			get {
				return this.lengthSortValueField;
			}
			set {
				this.lengthSortValueField = value;
			}
		}
		
		public string StatusNameValue {
			get {
				return this.statusNameValueField;
			}
			set {
				this.statusNameValueField = value;
			}
		}
		
		public string ProductUsageNameValue {
			get {
				return this.productUsageNameValueField;
			}
			set {
				this.productUsageNameValueField = value;
			}
		}
		
		public int ProductUsageIDValue {
			get {
				return this.productUsageIDValueField;
			}
			set {
				this.productUsageIDValueField = value;
			}
		}
		
		public double SubscriptionCostValue {
			get {
				return this.subscriptionCostValueField;
			}
			set {
				this.subscriptionCostValueField = value;
			}
		}
		
		public string UserNameValue {
			get {
				return this.userNameValueField;
			}
			set {
				this.userNameValueField = value;
			}
		}
		
		public int CheckValue {
			get {
				return this.checkValueField;
			}
			set {
				this.checkValueField = value;
			}
		}
		
		public int ErrorStatusValue {
			get {
				return this.errorStatusValueField;
			}
			set {
				this.errorStatusValueField = value;
			}
		}
		
		public int ProductTypeIDValue {
			get {
				return this.productTypeIDValueField;
			}
			set {
				this.productTypeIDValueField = value;
			}
		}
		
		public string ProductTypeNameValue {
			get {
				return this.productTypeNameValueField;
			}
			set {
				this.productTypeNameValueField = value;
			}
		}
		
		public int OriginatorCompanyIDValue {
			get {
				return this.originatorCompanyIDValueField;
			}
			set {
				this.originatorCompanyIDValueField = value;
			}
		}
		
		public string OriginatorCompanyValue {
			get {
				return this.originatorCompanyValueField;
			}
			set {
				this.originatorCompanyValueField = value;
			}
		}
		
		public int SubscriptionIDValue {
			get {
				return this.subscriptionIDValueField;
			}
			set {
				this.subscriptionIDValueField = value;
			}
		}
		
		public int ProductID {
			get {
				return this.productIDField;
			}
			set {
				this.productIDField = value;
			}
		}
		
		public int ParentProductID {
			get {
				return this.parentProductIDField;
			}
			set {
				this.parentProductIDField = value;
			}
		}
		
		public int ProductIDValue {
			get {
				return this.productIDValueField;
			}
			set {
				this.productIDValueField = value;
			}
		}
		
		public string ProductNameValue {
			get {
				return this.productNameValueField;
			}
			set {
				this.productNameValueField = value;
			}
		}

		public string ProductDescriptionValue {
			get {
				return this.productDescriptionValueField;
			}
			set {
				this.productDescriptionValueField = value;
			}
		}
		
		public double ProductPriceValue {
			get {
				return this.productPriceValueField;
			}
			set {
				this.productPriceValueField = value;
			}
		}
		
		public string SubscriptionNameValue {
			get {
				return this.subscriptionNameValueField;
			}
			set {
				this.subscriptionNameValueField = value;
			}
		}
		
		public string VirtualNetworkDescriptionvalue {
			get {
				return this.virtualNetworkDescriptionvalueField;
			}
			set {
				this.virtualNetworkDescriptionvalueField = value;
			}
		}
		
		public int VirtualNetworkIDValue {
			get {
				return this.virtualNetworkIDValueField;
			}
			set {
				this.virtualNetworkIDValueField = value;
			}
		}
		
		public string VirtualNetworkNameValue {
			get {
				return this.virtualNetworkNameValueField;
			}
			set {
				this.virtualNetworkNameValueField = value;
			}
		}
		
		public string VirtualNetworkTypeNameValue {
			get {
				return this.virtualNetworkTypeNameValueField;
			}
			set {
				this.virtualNetworkTypeNameValueField = value;
			}
		}
		
		public int BillingContactIDValue {
			get {
				return this.billingContactIDValueField;
			}
			set {
				this.billingContactIDValueField = value;
			}
		}
		
		public string BillingContactNameValue {
			get {
				return this.billingContactNameValueField;
			}
			set {
				this.billingContactNameValueField = value;
			}
		}
		
		public string BillingContactEmail {
			get {
				return this.billingContactEmailField;
			}
			set {
				this.billingContactEmailField = value;
			}
		}
		
		public string BillingContactFax {
			get {
				return this.billingContactFaxField;
			}
			set {
				this.billingContactFaxField = value;
			}
		}
		
		public string BillingContactPhone {
			get {
				return this.billingContactPhoneField;
			}
			set {
				this.billingContactPhoneField = value;
			}
		}
		
		public int SubscriptionDaysLeft {
			get {
				return this.subscriptionDaysLeftField;
			}
			set {
				this.subscriptionDaysLeftField = value;
			}
		}
		
		public string SubscriptionAmountValue {
			get {
				return this.subscriptionAmountValueField;
			}
			set {
				this.subscriptionAmountValueField = value;
			}
		}
		
		public string SubscriptionTypeIDValue {
			get {
				return this.subscriptionTypeIDValueField;
			}
			set {
				this.subscriptionTypeIDValueField = value;
			}
		}
		
		public string SubscriptionTypeNameValue {
			get {
				return this.subscriptionTypeNameValueField;
			}
			set {
				this.subscriptionTypeNameValueField = value;
			}
		}
		
		public string SubscriptionStartDateValue {
			get {
				return this.subscriptionStartDateValueField;
			}
			set {
				this.subscriptionStartDateValueField = value;
			}
		}
		
		public string SubscriptionEndDateValue {
			get {
				return this.subscriptionEndDateValueField;
			}
			set {
				this.subscriptionEndDateValueField = value;
			}
		}
		
		public int StatusIDValue {
			get {
				return this.statusIDValueField;
			}
			set {
				this.statusIDValueField = value;
			}
		}
		
		public int SubscriptionCompanyMapIDValue {
			get {
				return this.subscriptionCompanyMapIDValueField;
			}
			set {
				this.subscriptionCompanyMapIDValueField = value;
			}
		}
		
		public string SubscriptionCompanyMapNameValue {
			get {
				return this.subscriptionCompanyMapNameValueField;
			}
			set {
				this.subscriptionCompanyMapNameValueField = value;
			}
		}
		
		public int CompanyIDValue {
			get {
				return this.companyIDValueField;
			}
			set {
				this.companyIDValueField = value;
			}
		}
		
		public string CompanyNameValue {
			get {
				return this.companyNameValueField;
			}
			set {
				this.companyNameValueField = value;
			}
		}
		
		public int PaymentTypeIDValue {
			get {
				return this.paymentTypeIDValueField;
			}
			set {
				this.paymentTypeIDValueField = value;
			}
		}
		
		public int PaymentStatusID {
			get {
				return this.paymentStatusIDField;
			}
			set {
				this.paymentStatusIDField = value;
			}
		}
		
		public string PaymentStatusName {
			get {
				return this.paymentStatusNameField;
			}
			set {
				this.paymentStatusNameField = value;
			}
		}
		
		public string AuthorizationCodeValue {
			get {
				return this.authorizationCodeValueField;
			}
			set {
				this.authorizationCodeValueField = value;
			}
		}
		
		public string PONumberValue {
			get {
				return this.pONumberValueField;
			}
			set {
				this.pONumberValueField = value;
			}
		}
		
		public System.DateTime PaymentDateValue {
			get {
				return this.paymentDateValueField;
			}
			set {
				this.paymentDateValueField = value;
			}
		}
		
		public float PaymentValueValue {
			get {
				return this.paymentValueValueField;
			}
			set {
				this.paymentValueValueField = value;
			}
		}
		
		public int SubscriptionLocationMapIDValue {
			get {
				return this.subscriptionLocationMapIDValueField;
			}
			set {
				this.subscriptionLocationMapIDValueField = value;
			}
		}
		
		public int LocationIDValue {
			get {
				return this.locationIDValueField;
			}
			set {
				this.locationIDValueField = value;
			}
		}
		
		public int ProductParameterMapIDValue {
			get {
				return this.productParameterMapIDValueField;
			}
			set {
				this.productParameterMapIDValueField = value;
			}
		}
		
		public string ProductParameterValueValue {
			get {
				return this.productParameterValueValueField;
			}
			set {
				this.productParameterValueValueField = value;
			}
		}
		
		public int SubscriptionPackageIDValue {
			get {
				return this.subscriptionPackageIDValueField;
			}
			set {
				this.subscriptionPackageIDValueField = value;
			}
		}
		
		public int SubscriptionPackageNameValue {
			get {
				return this.subscriptionPackageNameValueField;
			}
			set {
				this.subscriptionPackageNameValueField = value;
			}
		}
		
		public int UserIDValue {
			get {
				return this.userIDValueField;
			}
			set {
				this.userIDValueField = value;
			}
		}
		
		public string LocationNameValue {
			get {
				return this.locationNameValueField;
			}
			set {
				this.locationNameValueField = value;
			}
		}
		
		public int SubscriptionProductMapId {
			get {
				return this.subscriptionProductMapIdField;
			}
			set {
				this.subscriptionProductMapIdField = value;
			}
		}
		
		public bool ProductUnLimitedLocAndUsersFlag {
			get {
				return this.productUnLimitedLocAndUsersFlagField;
			}
			set {
				this.productUnLimitedLocAndUsersFlagField = value;
			}
		}
		
		public bool ProductUnLimitedUsersForLocFlag {
			get {
				return this.productUnLimitedUsersForLocFlagField;
			}
			set {
				this.productUnLimitedUsersForLocFlagField = value;
			}
		}
		
		public object[] ChildSubscriptions {
			get {
				return this.childSubscriptionsField;
			}
			set {
				this.childSubscriptionsField = value;
			}
		}
		
		public object[] ProductsArr {
			get {
				return this.productsArrField;
			}
			set {
				this.productsArrField = value;
			}
		}
		
		public string AssignedLocations {
			get {
				return this.assignedLocationsField;
			}
			set {
				this.assignedLocationsField = value;
			}
		}
		
		public string AssignedUsers {
			get {
				return this.assignedUsersField;
			}
			set {
				this.assignedUsersField = value;
			}
		}
		
		public int AvailableUsers {
			get {
				return this.availableUsersField;
			}
			set {
				this.availableUsersField = value;
			}
		}
		
		public int MaxUsersAllowed {
			get {
				return this.maxUsersAllowedField;
			}
			set {
				this.maxUsersAllowedField = value;
			}
		}
		
		public int ConsumedUserCount {
			get {
				return this.consumedUserCountField;
			}
			set {
				this.consumedUserCountField = value;
			}
		}
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	public class GetFTPConnectionInfoCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
		
		private object[] results;
		
		internal GetFTPConnectionInfoCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
				base(exception, cancelled, userState) {
			this.results = results;
		}
		
		public FTPConnectionInfo Result {
			get {
				this.RaiseExceptionIfNecessary();
				return ((FTPConnectionInfo)(this.results[0]));
			}
		}
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	public class UpdateLocationDetailsCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
		
		private object[] results;
		
		internal UpdateLocationDetailsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
				base(exception, cancelled, userState) {
			this.results = results;
		}
		
		public int Result {
			get {
				this.RaiseExceptionIfNecessary();
				return ((int)(this.results[0]));
			}
		}
	}
}
