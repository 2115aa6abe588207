' Configuration section holding three string settings for a feature-license service: an action
' namespace, a service name and a service URL. Each property reads and writes the base class's
' value store under its attribute name. The action namespace and service name are optional and
' fall back to their declared defaults, while the service URL is marked required.
Imports System.Configuration

Namespace Client.Core
	Public Class LicensingConfigurationSection
		Inherits ConfigurationSection

		<ConfigurationProperty("actionNamespace", DefaultValue:="http://vendor.example/", IsRequired:=False)> _
		Public Property ActionNamespace() As String
			Get
				' The indexer returns the declared DefaultValue when the attribute is absent from
				' configuration.
				Return CStr(Me("actionNamespace"))
			End Get
			Set(ByVal value As String)
				Me("actionNamespace") = value
			End Set
		End Property

		<ConfigurationProperty("serviceName", DefaultValue:="IFeatureLicenseService", IsRequired:=False)> _
		Public Property ServiceName() As String
			Get
				Return CStr(Me("serviceName"))
			End Get
			Set(ByVal value As String)
				Me("serviceName") = value
			End Set
		End Property

		<ConfigurationProperty("serviceUrl", DefaultValue:="https://www.vendor.example/productservices/FeatureLicenseService/FeatureLicenseService.svc", IsRequired:=True)> _
		Public Property ServiceUrl() As String
			Get
				Return CStr(Me("serviceUrl"))
			End Get
			Set(ByVal value As String)
				Me("serviceUrl") = value
			End Set
		End Property


	End Class
End Namespace
