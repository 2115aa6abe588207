Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Xml
Imports Aras.Net
Imports Aras.Server.Vault.Interface

''' <summary>
''' One vault request: its context behind the test interfaces, the application settings from
''' VaultServer.xml/VaultServerConfig.xml, and the session the vault opens on the server
''' with the caller's AUTHUSER, AUTHPASSWORD and DATABASE headers.
''' </summary>
Public Class VaultServer
    Private ReadOnly _context As IHttpContext
    Private ReadOnly _directoryFactory As IDirectoryInfoFactory = New WrappedDirectoryFactory()
    Private ReadOnly _fileStreamFactory As IFileStreamFactory = New FileStreamFactory()
    Private ReadOnly _cookieContainerProvider As ICookieContainerProvider = CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider()
    Private _inDom As XmlDocument

    Public Sub New(ByVal context As HttpContext)
        _context = New WrappedHttpContext(context)
    End Sub

    Friend ReadOnly Property Context() As IHttpContext
        Get
            Return _context
        End Get
    End Property

    Friend ReadOnly Property DirectoryFactory() As IDirectoryInfoFactory
        Get
            Return _directoryFactory
        End Get
    End Property

    Friend ReadOnly Property FileStreamFactory() As IFileStreamFactory
        Get
            Return _fileStreamFactory
        End Get
    End Property

    ''' <summary>
    ''' AppServerURL with its $[http_*] macros filled from this request's server variables.
    ''' </summary>
    Friend ReadOnly Property InnovatorServerUrl() As String
        Get
            Return Utils.TransformUrl(CStr(_context.Application("AppServerURL")), _context.Request.ServerVariables)
        End Get
    End Property

    ''' <summary>
    ''' The request body as XML, read on first use.
    ''' </summary>
    Friend ReadOnly Property InDom() As XmlDocument
        Get
            If _inDom Is Nothing Then
                _inDom = XmlUtils.CreateXmlDocument()
                Call New XmlLoader().Load(_inDom, _context.Request.InputStream)
            End If
            Return _inDom
        End Get
    End Property

    ''' <summary>
    ''' Reads the configuration into the application state. A missing file or setting leaves
    ''' "Init failed" True and the reason in "Fail Reason"; the caller holds the application lock.
    ''' </summary>
    Public Sub InitApplication()
        Dim application As IHttpApplicationState = _context.Application
        Try
            Dim config As VaultServerConfig = VaultServerConfig.GetServerConfig()
            Dim localPath As String = config.GetParameter("LocalPath")
            Dim appServerUrl As String = config.GetParameter("AppServerURL")
            If String.IsNullOrEmpty(localPath) Then Throw New System.Configuration.ConfigurationErrorsException("LocalPath is not set in VaultServerConfig.xml")
            If String.IsNullOrEmpty(appServerUrl) Then Throw New System.Configuration.ConfigurationErrorsException("AppServerURL is not set in VaultServerConfig.xml")

            ' A relative path is taken inside the application's folder.
            application("LocalPath") = Path.Combine(HttpRuntime.AppDomainAppPath, localPath)
            application("AppServerURL") = appServerUrl
            application("vault_tree_config") = config.GetParameter("vault_tree_config", "1,2,29").Split(","c)
            application("cache_flush_interval") = config.GetParameter("cache_flush_interval", "3600")
            application("Fail Reason") = Nothing
            application("Init failed") = False
        Catch ex As Exception
            application("Fail Reason") = ex.Message
            application("Init failed") = True
        End Try
    End Sub

    ''' <summary>
    ''' Posts the AML with the given SOAP action to the server in this vault's session,
    ''' with a fresh vault token, and returns the answer.
    ''' </summary>
    Friend Function SendRequestToInnovatorServer(ByVal aml As String, ByVal soapAction As String) As XmlDocument
        Return Utils.SendSyncRequest(New Uri(InnovatorServerUrl), aml, _cookieContainerProvider, AddressOf SetHeaders, soapAction)
    End Function

    Friend Sub CloseInnovatorSession(ByVal skipUnlock As Boolean)
        SendRequestToInnovatorServer(String.Format(CultureInfo.InvariantCulture, "<logoff skip_unlock='{0}'/>", If(skipUnlock, "1", "0")), "Logoff")
    End Sub

    Private Sub SetHeaders(ByVal wReq As HttpWebRequest, ByVal data As Object)
        Dim headers As System.Collections.Specialized.NameValueCollection = _context.Request.Headers
        Utils.SetStandardHeaders(wReq, CStr(data), headers.Get("AUTHUSER"), headers.Get("AUTHPASSWORD"), headers.Get("DATABASE"), Nothing)
        wReq.Headers.Add("VAULTTOKEN", Aras.Utils.VaultServerTokenGenerator.GenerateToken())
    End Sub

    ''' <summary>
    ''' Serves the request: a GET is a file download, a POST is a replication request named by its
    ''' SOAPAction header.
    ''' </summary>
    Friend Sub ProcessRequest()
        Dim request As IHttpRequest = _context.Request
        If request.HttpMethod = "GET" Then
            Download()
            Return
        End If

        Dim answer As XmlDocument
        Dim soapAction As String = request.Headers.Get(Utils.SoapActionHeader)
        Try
            Dim replication As New ReplicationTaskManager(Me)
            Select Case soapAction
                Case "PostReplicationTxn"
                    replication.IssueExecuteReplicationTxnRequest()
                    answer = OkResponse()
                Case "ExecuteReplicationTxn"
                    Try
                        replication.ProcessExecuteReplicationTxnRequest()
                        answer = OkResponse()
                    Catch ex As Exception
                        answer = XmlUtils.MakeFault(ex.Message, False)
                    End Try
                    replication.VaultResponseCallback(answer)
                Case Else
                    answer = XmlUtils.MakeFault("The vault server does not support the action '" & soapAction & "'", False)
            End Select
        Catch ex As Exception
            answer = XmlUtils.MakeFault(ex.Message, False)
        End Try
        _context.Response.ContentType = "text/xml"
        XmlUtils.XmlDocumentToResponse(answer, _context.Response)
    End Sub

    ''' <summary>
    ''' Sends the file named by dbName, fileId and fileName. The request must carry either the
    ''' replication key made from the id and name (rkey) or a download token that the
    ''' server's AuthenticationBroker accepts for this file.
    ''' </summary>
    Private Sub Download()
        Dim request As IHttpRequest = _context.Request
        Dim dbName As String = request.QueryString(Utils.DbNameParam)
        Dim fileId As String = request.QueryString("fileId")
        Dim fileName As String = request.QueryString("fileName")
        Dim rkey As String = request.QueryString("rkey")

        If rkey IsNot Nothing Then
            If Not String.Equals(rkey, Utils.GenerateDownloadKey(fileId, fileName), StringComparison.Ordinal) Then
                Throw New HttpException(403, "Invalid download key")
            End If
        Else
            Dim brokerUrl As New Uri(New Uri(InnovatorServerUrl), "AuthenticationBroker.asmx")
            Using broker As IAuthenticationBroker = New AuthenticationBrokerFactory().CreateBroker(brokerUrl, _cookieContainerProvider.CookieContainer)
                Try
                    broker.ValidateFileDownloadTokenAndPromote(request.QueryString("token"), New FileDownloadParameters() With {.fileId = fileId, .dbName = dbName}, request.Headers.Get(Utils.UserHeader), request.Headers.Get(Utils.UserPwdHeader))
                Catch ex As System.Web.Services.Protocols.SoapException
                    Throw New HttpException(403, ex.Message)
                End Try
            End Using
        End If

        Dim vaultFile As IVaultFile = VaultFactory.CreateFile(dbName, fileId, Me, fileName)
        Dim contentType As ContentTypeInfo = Utils.GetFileTypeInfo(fileName, _context, _cookieContainerProvider, dbName, AddressOf SetHeaders, "GetItem")(0)
        HttpFileSender.FillRequest(_context, vaultFile, contentType, fileName)
    End Sub

    Private Shared Function OkResponse() As XmlDocument
        Dim doc As XmlDocument = XmlUtils.CreateXmlDocument()
        Dim body As XmlElement = XmlUtils.MakeBody(doc)
        body.AppendChild(doc.CreateElement("Response")).AppendChild(doc.CreateElement("Result")).InnerText = "Ok"
        Return doc
    End Function
End Class

''' <summary>
''' The vault's download and replication address (vaultserver.aspx in web.config): it readies the
''' application as TelrivexService does and hands the request to a VaultServer.
''' </summary>
Public Class VaultServerHandler
    Implements IHttpHandler

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim vault As New VaultServer(context)
        If context.Application("Init failed") Is Nothing OrElse CBool(context.Application("Init failed")) Then
            context.Application.Lock()
            vault.InitApplication()
            context.Application.UnLock()
        End If
        If CBool(context.Application("Init failed")) Then
            Throw New HttpException(500, "Failed to initialize the application: " & CStr(context.Application("Fail Reason")))
        End If
        vault.ProcessRequest()
    End Sub
End Class
