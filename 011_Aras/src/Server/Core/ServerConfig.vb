Imports System.Web
Imports System.Globalization
Imports System.Web.Caching
Imports System.Xml
Imports System.IO
Imports System.Threading

Namespace Server.Core
''' <summary>
''' Base class for reading configs
''' </summary>
Public Class ServerConfig
    Private Shared ReadOnly Readerlock As New ReaderWriterLock
    ''' <summary>
    ''' Absolute path to basic config file
    ''' </summary>
    Friend BasicConfigFilePath As String
    ''' <summary>
    ''' Absolute path to main config file
    ''' </summary>
    Protected XmlConfigFilePath As String
    ''' <summary>
    ''' Instance creation time.
    ''' </summary>
    Protected CreationTime As DateTime = DateTime.Now

    Protected Shared Function GetServerConfig(ByVal cachedInstanceKey As String, ByVal createNewInstance As CreateNewInstanceRT) As ServerConfig
        ' An empty array rather than Nothing, so factories can read parameters without a null
        ' check.
        Return GetServerConfig(cachedInstanceKey, createNewInstance, New [Object]() {})
    End Function
    ''' <summary>
    ''' Gets instance from cache, by key <paramref name="cachedInstanceKey"/>.
    ''' If the instance is absent in cache, then create it by <paramref name="createNewInstance"/> with params <paramref name="parameters"/>.
    ''' </summary>
    Protected Shared Function GetServerConfig(ByVal cachedInstanceKey As String, ByVal createNewInstance As CreateNewInstanceRT, ByVal parameters As Object()) As ServerConfig
        If createNewInstance Is Nothing Then Throw New ArgumentNullException("createNewInstance")
        Dim instance As ServerConfig
        ' get from cache
        Readerlock.AcquireReaderLock(-1)
        Try
            instance = DirectCast(HttpRuntime.Cache.Get(cachedInstanceKey), ServerConfig)
        Finally
            Readerlock.ReleaseReaderLock()
        End Try
        If instance Is Nothing Then
            ' The factory runs outside the lock. A constructor that reads the basic config file
            ' does so here.
            instance = createNewInstance(parameters)
            ' Parsing happens before the entry is added, so a cached instance is always already
            ' parsed. If either step throws, nothing is cached and the next call tries again.
            instance.ParseXmlConfig()
            ' store to cache
            Readerlock.AcquireWriterLock(-1)
            Try
                ' The dependency is given CreationTime, so a file change made while the instance
                ' was being built also drops the entry.
                HttpRuntime.Cache.Add(cachedInstanceKey, instance, instance.GetCacheDependency, Cache.NoAbsoluteExpiration, Cache.NoSlidingExpiration, CacheItemPriority.Normal, Nothing)
            Finally
                Readerlock.ReleaseWriterLock()
            End Try
        End If
        Return instance
    End Function

    ''' <summary>
    ''' Creates a new instance of XmlDocument.
    ''' </summary>
    ''' <returns>new instance of XmlDocument</returns>
    Friend Shared Function CreateXmlDocument() As XmlDocument
        Return Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument()
    End Function

    ''' <summary>
    ''' Constructor from main and basic config file names.
    ''' </summary>
    ''' <param name="basicConfigFileName">The basic config file name.</param>
    ''' <param name="configFileName">The main config file name.</param>
    Protected Sub New(ByVal basicConfigFileName As String, ByVal configFileName As String)
        BasicConfigFilePath = GetAbsoluteConfigFilePath(basicConfigFileName)
        XmlConfigFilePath = GetAbsoluteConfigFilePath(configFileName)
        Dim xmlBasicConfig As XmlDocument = CreateXmlDocument()
        xmlBasicConfig.Load(BasicConfigFilePath)
        ' Only a non-empty value attribute on the root element replaces the default main path. A
        ' relative path is joined to the application folder.
        Dim xmlPath As XmlNode = xmlBasicConfig.SelectSingleNode("/ConfigFilePath/@value[.!='']")
        If xmlPath IsNot Nothing Then XmlConfigFilePath = System.IO.Path.Combine(AppDomain.CurrentDomain.SetupInformation.ApplicationBase, xmlPath.InnerText)
    End Sub
    Protected Shared Function GetAbsoluteConfigFilePath(ByVal configFileName As String) As String
        ' Plain string concatenation with no separator added.
        Return AppDomain.CurrentDomain.SetupInformation.ApplicationBase & configFileName
    End Function
    ''' <summary>
    ''' Constructor from main config file name.
    ''' </summary>
    ''' <param name="configFileName"> The main config file name.</param>
    Protected Sub New(ByVal configFileName As String)
        XmlConfigFilePath = GetAbsoluteConfigFilePath(configFileName)
    End Sub
    ''' <summary>
    ''' Creates a new instance of the cache dependency.
    ''' </summary>
    Protected Overridable Function GetCacheDependency() As CacheDependency
        Dim cacheDependency() As String
        ' An upper bound of 1 gives two elements.
        ReDim cacheDependency(1)
        ' BasicConfigFilePath is set only by the two-file constructor.
        cacheDependency(0) = Path.GetFullPath(BasicConfigFilePath)
        cacheDependency(1) = Path.GetFullPath(XmlConfigFilePath)
        Return New CacheDependency(cacheDependency, CreationTime)
    End Function

    ''' <summary>
    ''' Reads xml main config file content. XmlConfigFilePath should be assigned correct path before the call.
    ''' </summary>
    Protected Overridable Sub ParseXmlConfig()
        Dim xmlDocument As XmlDocument = CreateXmlDocument()
        xmlDocument.Load(XmlConfigFilePath)
        ParseXmlConfig(xmlDocument)
    End Sub
    ''' <summary>
    ''' Reads xml configuration settings.
    ''' </summary>
    ''' <param name="xmlConfig">Document to read.</param>
    Protected Overridable Sub ParseXmlConfig(ByVal xmlConfig As XmlDocument)
    End Sub
    ''' <summary>
    ''' Gets Config creation Time
    ''' </summary>
    ''' <remarks>May be used to choose most recent Config object. </remarks>
    Public Function GetCreationTime() As String
        ' Invariant culture keeps the text the same whatever the server culture is.
        Return CreationTime.ToString(CultureInfo.InvariantCulture)
    End Function
    Protected Delegate Function CreateNewInstanceRT(ByVal parameters As Object()) As ServerConfig
End Class
End Namespace
