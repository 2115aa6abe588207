' Builds the client-side configuration on top of the server configuration. A private constructor
' loads innovator.xml and ServerConfig.xml through the base class, then reads the cachingModule
' and licensingModule sections from the application configuration. Callers get the instance
' through GetServerConfig. ParseXmlConfig fills in the operating parameters, the
' Windows-authentication flag, an optional hook loaded by reflection, the banner settings and the
' IEClient settings. When a hook is loaded, the banner properties pass their stored values through
' its Client_config method on every read.
Imports System.Xml
Imports System.Collections
Imports System.Reflection

Namespace Client.Core
  Public Class ClientConfig
    Inherits Aras.Server.Core.ServerConfig

#Region "private fileds"
    ''' <summary>
    ''' Maps operating_parameter keys to Integer, Long or String values. It is rebuilt on each
    ''' ParseXmlConfig call.
    ''' </summary>
    Private OperatingParameters As Hashtable
    Private ClientConfigHook As Object
    Private Client_Config_MethodInfo As MethodInfo
    Private _bannerHeight As Integer
    Private _bannerUrl As String
    ''' <summary>
    ''' Stays Nothing when the ClientConfig element or its FullWindowsAuthIsEnabled attribute is
    ''' absent, so callers can tell an unset flag from False.
    ''' </summary>
    Private _fullWindowsAuthIsEnabled As Nullable(Of Boolean)
    Private _requiredSyncMode5 As Innovator.SyncMode5
    Private _disableHttpWebRequestCacheForLocalhost As Boolean
    Private _cachingModuleConfigSection As CachingModuleConfigurationSection
    Private _licensingModuleConfigSection As LicensingConfigurationSection
#End Region

#Region "constructors"
    Private Sub New()
      MyBase.New("innovator.xml", "ServerConfig.xml")
      ' GetSection yields Nothing for a missing section, so a new section with its declared
      ' defaults is used instead. The licensingModule section below is handled the same way.
      _cachingModuleConfigSection = DirectCast(System.Configuration.ConfigurationManager.GetSection("cachingModule"), CachingModuleConfigurationSection)

      If _cachingModuleConfigSection Is Nothing Then
        _cachingModuleConfigSection = New CachingModuleConfigurationSection()
      End If

      _licensingModuleConfigSection = DirectCast(System.Configuration.ConfigurationManager.GetSection("licensingModule"), LicensingConfigurationSection)

      If _licensingModuleConfigSection Is Nothing Then
        _licensingModuleConfigSection = New LicensingConfigurationSection()
      End If
    End Sub
#End Region

#Region "class instance"
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate")> _
    Public Overloads Shared Function GetServerConfig() As Aras.Client.Core.ClientConfig
      ' Gives the base class the name "CachedServerConfig" and a factory delegate that builds a
      ' ClientConfig, then casts the returned ServerConfig to ClientConfig.
      Return CType(Aras.Server.Core.ServerConfig.GetServerConfig("CachedServerConfig", New Aras.Server.Core.ServerConfig.CreateNewInstanceRT(AddressOf ClientConfig.CreateNewInstance)), ClientConfig)
    End Function

    Private Shared Function CreateNewInstance(ByVal params() As Object) As Aras.Server.Core.ServerConfig
      Return New ClientConfig()
    End Function
#End Region

#Region "properties"
    Protected Overrides Sub ParseXmlConfig(ByVal xmlConfig As XmlDocument)
      ' A Nothing document leaves every field as it was, because the base parse is skipped too.
      If xmlConfig Is Nothing Then Return

      MyBase.ParseXmlConfig(xmlConfig)

      Me.OperatingParameters = New Hashtable

      Dim operatingParameterNodeList As XmlNodeList = xmlConfig.SelectNodes("/Innovator/operating_parameter")
      Dim nextElement As XmlElement, key As String, valueType As String, value As Object
      For Each nextElement In operatingParameterNodeList
        key = nextElement.GetAttribute("key")
        valueType = nextElement.GetAttribute("type")
        value = nextElement.GetAttribute("value")

        ' Only the types "int" and "lng" are converted, and Integer.Parse and Long.Parse throw on
        ' non-numeric text. Any other type keeps the raw string. For example, type="int"
        ' value="30" stores Integer 30.
        If valueType = "int" Then
          value = Integer.Parse(CType(value, String))
        ElseIf valueType = "lng" Then
          value = Long.Parse(CType(value, String))
        End If

        ' A repeated key overwrites the earlier entry, so the last element in document order wins.
        Me.OperatingParameters(key) = value
      Next

      Dim clientConfigSection As XmlElement = xmlConfig.SelectSingleNode("/Innovator/ClientConfig")

      If clientConfigSection IsNot Nothing Then

        Dim FullWindowsAuthIsEnabledStr As String = clientConfigSection.GetAttribute("FullWindowsAuthIsEnabled")
        If Not String.IsNullOrEmpty(FullWindowsAuthIsEnabledStr) Then
          ' Only the exact lowercase text "true" gives True. "True" or any other non-empty text
          ' gives False.
          _fullWindowsAuthIsEnabled = FullWindowsAuthIsEnabledStr.Equals("true", StringComparison.Ordinal)
        End If

        Dim assemblyName As String = clientConfigSection.GetAttribute("AssemblyName")

        If Not String.IsNullOrEmpty(assemblyName) Then
          Dim typeName As String = clientConfigSection.GetAttribute("TypeName")
          ' The hook type is created by name through its parameterless constructor. Its
          ' Client_config(String, Object) method is kept for Invoke_Client_Config, and
          ' SetApplicationCfg then receives the whole configuration document.
          Dim configHookAssembly As Assembly = Assembly.Load(assemblyName)
          Me.ClientConfigHook = configHookAssembly.CreateInstance(typeName)
          Dim ClientConfigHookType As Type = Me.ClientConfigHook.GetType()
          Me.Client_Config_MethodInfo = ClientConfigHookType.GetMethod("Client_config", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.FlattenHierarchy, Nothing, New Type() {GetType(String), GetType(Object)}, Nothing)

          ClientConfigHookType.InvokeMember("SetApplicationCfg", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod, Nothing, Me.ClientConfigHook, New Object() {xmlConfig}, Globalization.CultureInfo.InvariantCulture)
        End If
      End If

      ' Both sections are parsed after the base class and the hook. Without /Innovator/UI-Tailoring
      ' the banner keeps its defaults.
      ParseUITailoringSection(xmlConfig)
      ParseIeClientSection(xmlConfig)
    End Sub

    ''' <summary>
    ''' A missing UI-Tailoring element or an empty banner_height gives a height of 50. Any other
    ''' banner_height must be an integer in invariant culture, or Integer.Parse throws.
    ''' </summary>
    Private Sub ParseUITailoringSection(ByVal xmlConfig As XmlDocument)
      Const bannerHeightDefaultValue As Integer = 50

      Dim uiTailoringNode As XmlElement = CType(xmlConfig.SelectSingleNode("/Innovator/UI-Tailoring"), XmlElement)
      Dim bannerHeightStr As String = uiTailoringNode?.GetAttribute("banner_height")
      If String.IsNullOrEmpty(bannerHeightStr) Then
        _bannerHeight = bannerHeightDefaultValue
      Else
        _bannerHeight = Integer.Parse(bannerHeightStr, System.Globalization.CultureInfo.InvariantCulture)
      End If

      ' GetAttribute gives an empty string for a missing attribute. A missing element makes the
      ' null-conditional call yield Nothing, which If turns into String.Empty.
      _bannerUrl = If(uiTailoringNode?.GetAttribute("banner_url"), String.Empty)
    End Sub

    Private Sub ParseIeClientSection(ByVal xmlConfig As XmlDocument)
      Const RequiredSyncMode5Name As String = "RequiredSyncMode5"
      Const DisableHttpWebRequestCacheForLocalhostName As String = "DisableHttpWebRequestCacheForLocalhost"

      ' Both values are reset before reading, so a reparse without IEClient elements does not keep
      ' earlier settings. The value -1 remains when no RequiredSyncMode5 attribute is present.
      _requiredSyncMode5 = -1
      _disableHttpWebRequestCacheForLocalhost = False

      Dim ieClientSection As XmlNodeList = xmlConfig.SelectNodes("/Innovator/IEClient")
      If ieClientSection Is Nothing Then
        Return
      End If

      ' Each IEClient element is read in document order. A later element with a non-empty
      ' attribute overrides an earlier one.
      For Each element As XmlElement In ieClientSection

        Dim requiredSyncMode5Str As String = element.GetAttribute(RequiredSyncMode5Name)
        If Not String.IsNullOrEmpty(requiredSyncMode5Str) Then
          ' Enum.Parse throws ArgumentException for text that is neither a member name nor a
          ' number.
          _requiredSyncMode5 = CType([Enum].Parse(GetType(Innovator.SyncMode5), requiredSyncMode5Str), Innovator.SyncMode5)
        End If

        Dim disableHttpWebRequestCacheForLocalhostStr As String = element.GetAttribute(DisableHttpWebRequestCacheForLocalhostName)
        ' TryParse accepts "true" or "false" in any letter case. Any other text leaves the value
        ' False.
        If Not String.IsNullOrEmpty(disableHttpWebRequestCacheForLocalhostStr) AndAlso Not Boolean.TryParse(disableHttpWebRequestCacheForLocalhostStr, _disableHttpWebRequestCacheForLocalhost) Then
          _disableHttpWebRequestCacheForLocalhost = False
        End If
      Next
    End Sub

    ''' <summary>
    ''' Without a hook, the stored value comes back unchanged. With a hook, the hook's Client_config
    ''' result for that key replaces it.
    ''' </summary>
    Private Function Invoke_Client_Config(ByVal key As String, ByVal value As Integer) As Integer
      Dim result As Integer = value
      If Me.ClientConfigHook IsNot Nothing Then
        result = CType(Me.Client_Config_MethodInfo.Invoke(Me.ClientConfigHook, New Object() {key, value}), Integer)
      End If
      Return result
    End Function

    Private Function Invoke_Client_Config(ByVal key As String, ByVal value As String) As String
      Dim result As String = value
      If Me.ClientConfigHook IsNot Nothing Then
        result = CType(Me.Client_Config_MethodInfo.Invoke(Me.ClientConfigHook, New Object() {key, value}), String)
      End If
      Return result
    End Function

    Public ReadOnly Property BannerHeight() As Integer
      Get
        Dim result As Integer = Invoke_Client_Config("banner_height", _bannerHeight)
        Return result
      End Get
    End Property
    Public ReadOnly Property BannerUrl() As Uri
      Get
        ' The hook-adjusted text becomes a relative or absolute Uri. Text that Uri rejects yields
        ' Nothing instead of an exception.
        Try
          Dim result = New Uri(Invoke_Client_Config("banner_url", _bannerUrl), UriKind.RelativeOrAbsolute)
          Return result
        Catch ex As ArgumentException
          Return Nothing
        Catch ex As UriFormatException
          Return Nothing
        End Try
      End Get
    End Property

    Public ReadOnly Property UseCachingModule() As Boolean
      Get
        Return _cachingModuleConfigSection.ModuleEnabled
      End Get
    End Property


    Public ReadOnly Property SaltForCachedUrls() As String
      Get
        Dim filesRevision = _cachingModuleConfigSection.FilesRevision
        Dim applicationVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        filesRevision += "_" + applicationVersion
        Return filesRevision
      End Get
    End Property

    Public ReadOnly Property ConfigFilePath() As String
      Get
        Return _configFilePath
      End Get
    End Property

    Public ReadOnly Property FullWindowsAuthIsEnabled As Nullable(Of Boolean)
      Get
        Return _fullWindowsAuthIsEnabled
      End Get
    End Property

    Public ReadOnly Property ActionNamespace As String
      Get
        Return _licensingModuleConfigSection.ActionNamespace
      End Get
    End Property

    Public ReadOnly Property ServiceName As String
      Get
        Return _licensingModuleConfigSection.ServiceName
      End Get
    End Property

    Public ReadOnly Property ServiceUrl As String
      Get
        Return _licensingModuleConfigSection.ServiceUrl
      End Get
    End Property

    Public ReadOnly Property RequiredSyncMode5() As Innovator.SyncMode5
      Get
        Return _requiredSyncMode5
      End Get
    End Property

    Public ReadOnly Property DisableHttpWebRequestCacheForLocalhost() As Boolean
      Get
        Return _disableHttpWebRequestCacheForLocalhost
      End Get
    End Property
#End Region


#Region "methods"
    ''' <summary>
    ''' Returns Nothing for an unknown key, as Hashtable does. Otherwise it returns the stored
    ''' Integer, Long or String.
    ''' </summary>
    Public Function GetOperatingParameter(ByVal parameterName As String) As Object
      Return Me.OperatingParameters(parameterName)
    End Function

    ''' <summary>
    ''' Falls back to defaultValue when the key is missing or maps to Nothing.
    ''' </summary>
    Public Function GetOperatingParameter(ByVal parameterName As String, ByVal defaultValue As Object) As Object
      Dim value As Object = Me.GetOperatingParameter(parameterName)
      Return If(value Is Nothing, defaultValue, value)
    End Function
#End Region

  End Class
End Namespace
