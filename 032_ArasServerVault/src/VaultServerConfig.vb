Imports System.Web

Imports System.Xml
Imports Aras.Web.Configuration

''' <summary>
''' Parses the VaultServerConfig.xml file to retrieve server configuration information.
''' </summary>	
Public Class VaultServerConfig
    Inherits ServerConfig

    ''' <summary>
    ''' Private; instances are obtained only through GetServerConfig.
    ''' </summary>
    Private Sub New()
        MyBase.New("VaultServer.xml", "VaultServerConfig.xml")
    End Sub

    Public Shared Shadows Function GetServerConfig() As VaultServerConfig
        ' The base class is given the key "CachedServerConfig" and a factory used to build the
        ' instance.
        Return CType(ServerConfig.GetServerConfig("CachedServerConfig", AddressOf CreateNewInstance), VaultServerConfig)
    End Function

    Protected Shared Function CreateNewInstance(ParamArray parameters() As Object) As ServerConfig
        Return New VaultServerConfig()
    End Function

#Region "Component configuration file parsing"

    ' XML Config from file or XML Config from server
    Private _appXmlConfig As XmlDocument
Private Const VaultXPath As String = "/VaultServer/"

    ''' <summary>
    ''' Only stores the document. Every parameter lookup queries it again.
    ''' </summary>
    Protected Overrides Sub ParseXmlConfig(ByVal xmlConfig As XmlDocument)
        _appXmlConfig = xmlConfig
    End Sub

    ''' <summary>
    ''' Returns an application configuration parameter from the VaultServer.xml file.
    ''' </summary>
    ''' <param name="name">Name of parameter to retrieve.</param>
    ''' <returns>The value of the specified parameter (or null if the parameter is not defined or the configuration file does not exist).</returns>
    Public Function GetParameter(ByVal name As String) As String
        Return GetParameter(name, Nothing)
    End Function

    ''' <summary>
    ''' The name is appended to "/VaultServer/", so it acts as an XPath expression relative to
    ''' that element. A missing node yields defaultValue. InnerText joins all of the node's
    ''' descendant text.
    ''' </summary>
    Public Function GetParameter(ByVal parName As String, ByVal defaultValue As String) As String
        Dim xnd As XmlNode = _appXmlConfig.SelectSingleNode(VaultXPath & parName)
        Return If(xnd Is Nothing, defaultValue, xnd.InnerText)
    End Function

#End Region
End Class
