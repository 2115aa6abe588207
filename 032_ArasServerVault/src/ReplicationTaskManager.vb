Imports System.Net
Imports System.Globalization
Imports System.Xml
Imports Aras.Server.Vault.Interface
Imports System.Web
Imports Aras.Net

''' <summary>
''' This class contains implementation of replication download and synchronizeVault
''' </summary>
Friend Class ReplicationTaskManager
    ''' <summary>
    ''' Taken from the vault server at construction, so every method works on the same incoming
    ''' request and request XML.
    ''' </summary>
    Private ReadOnly _context As IHttpContext
    Private ReadOnly _inDom As XmlDocument
    Private ReadOnly _vaultServer As VaultServer

    Friend Sub New(ByVal vaultServer As VaultServer)
        _vaultServer = vaultServer
        _context = vaultServer.Context
        _inDom = vaultServer.InDom
    End Sub

    ''' <summary>
    ''' Only forwards to SendAsyncRequestForReplicationExecution.
    ''' </summary>
    Friend Sub IssueExecuteReplicationTxnRequest()
        SendAsyncRequestForReplicationExecution()
    End Sub

    ''' <summary>
    ''' This function handles saving file to a vault and it must be to analize for authentication etc before it is called
    ''' </summary>
    Friend Sub ProcessExecuteReplicationTxnRequest()
        ' Expects the request XML to have a root Item with an id plus filename, from_vault and
        ' replication_type children; a missing child makes InnerText throw NullReferenceException.
        Dim elem As XmlElement = DirectCast(_inDom.SelectSingleNode("Item"), XmlElement)

        Dim dbName As String = _context.Request.Headers.Get("DATABASE")
        Dim fileId As String = elem.GetAttribute("id")
        Dim fileName As String = elem.SelectSingleNode("filename").InnerText
        Dim sourceVaultUrl As String = elem.SelectSingleNode("from_vault").InnerText
        Dim replicationType As String = elem.SelectSingleNode("replication_type").InnerText

        ' The key derived from file id and name travels to the source vault as the rkey parameter;
        ' only fileName is URL-encoded, while dbName and fileId go into the query as they are.
        Dim downloadKey As String = Utils.GenerateDownloadKey(fileId, fileName)
        Dim requestUrl As New Uri(String.Format(CultureInfo.InvariantCulture, "{0}?dbName={1}&fileId={2}&fileName={3}&rkey={4}", _
                                                sourceVaultUrl, dbName, fileId, HttpUtility.UrlEncode(fileName), downloadKey))

        ' Local destination for the downloaded content, created through VaultFactory for the same
        ' database and id.
        Dim vaultFile As IVaultFile = VaultFactory.CreateFile(dbName, fileId, _vaultServer, fileName, Nothing)

        Dim request As IHttpRequest = _context.Request
        ' Credentials and database are copied from the incoming request headers; AutoAuth is
        ' False, so SetHeaders adds no LIKEVALIDATEUSER header.
        Dim data As ReplicationHeaderData = _
            New ReplicationHeaderData("GetReplicatedFile", request.Headers.Get("AUTHUSER"), _
                                             request.Headers.Get("AUTHPASSWORD"), _
                                             request.Headers.Get("DATABASE"), False)
        Utils.DownloadFile(requestUrl, vaultFile, AddressOf SetHeaders, data)

        ' For a Move (exact, case-sensitive match) the source copy is removed after the download:
        ' PrepareDeleteFile and then ConfirmDeleteFile are posted to the source vault URL without
        ' a query string.
        If String.Equals(replicationType, "Move", StringComparison.Ordinal) Then
            Dim soapActionsList As String() = {"PrepareDeleteFile", _
                                               "ConfirmDeleteFile"}
            requestUrl = New Uri(sourceVaultUrl)
            ' Rflag makes SetHeaders add VREPLICATION to both delete calls; the same data object
            ' is reused, with only SoapAction changed per call.
            data.Rflag = True
            For Each soapAction As String In soapActionsList
                data.SoapAction = soapAction
                ' The element name and action attribute both take the SOAP action, and the file id
                ' is XML-escaped before it goes into the id attribute.
                Dim reqData As String = String.Format(CultureInfo.InvariantCulture, _
                                                      "{0}<{1}><Item type='File' action='{1}' id='{2}' /></{1}>{3}", _
                                                      "<SOAP-ENV:Envelope xmlns:SOAP-ENV=""http://schemas.xmlsoap.org/soap/envelope/""><SOAP-ENV:Body>", soapAction, System.Security.SecurityElement.Escape(fileId), "</SOAP-ENV:Body></SOAP-ENV:Envelope>")
                Dim cookieProvider As ICookieContainerProvider = CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider()
                Dim respDoc As XmlDocument = _
                        Utils.SendSyncRequest(requestUrl, reqData, cookieProvider, AddressOf SetHeaders, data)
                ' A fault stops the loop with ReplicationException, so ConfirmDeleteFile is never
                ' sent when PrepareDeleteFile fails.
                If XmlUtils.HasFault(respDoc, False) Then
                    Throw New ReplicationException(XmlUtils.GetFaultString(respDoc))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Posts the whole incoming request XML back to the request's own URL as ExecuteReplicationTxn,
    ''' carrying over the caller's cookies; no response callback is passed and the timeout is -1.
    ''' </summary>
    Private Sub SendAsyncRequestForReplicationExecution()
        Dim request As IHttpRequest = _context.Request

        Dim data As ReplicationHeaderData = _
            New ReplicationHeaderData("ExecuteReplicationTxn", request.Headers.Get("AUTHUSER"), request.Headers.Get("AUTHPASSWORD"), request.Headers.Get("DATABASE"), False)

        Dim cookieProvider As ICookieContainerProvider = CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider()
        cookieProvider.CookieContainer.Add(Aras.Utils.HttpUtilities.GetCookieCollectionFromRequest(request.HttpRequest, True))
        Utils.SendAsyncRequest(request.Url, _inDom.OuterXml, cookieProvider, Nothing, AddressOf SetHeaders, data, -1)
    End Sub


    ''' <summary>
    ''' Reports the outcome to Innovator as a ReplicationTxn item whose id comes from Item/txn_id:
    ''' Failed plus the fault text when result holds a fault, otherwise Completed with an empty
    ''' message.
    ''' </summary>
    Friend Sub VaultResponseCallback(ByVal result As XmlDocument)
        Dim txn_id As String = _inDom.SelectSingleNode("Item/txn_id").InnerText
        Dim status As String = "Completed"
        Dim status_comment As String = String.Empty
        If XmlUtils.HasFault(result, False) Then
            status = "Failed"
            status_comment = "Failed to download file from the source vault:  " & XmlUtils.GetFaultString(result)
        End If
        ' status needs no escaping because it is one of two fixed words; the id and message are
        ' XML-escaped.
        Dim aml As String = String.Format(CultureInfo.InvariantCulture, "<Item type='ReplicationTxn' id='{0}'>" & vbTab & _
                "<replication_status>{1}</replication_status>" & vbTab & _
                "<error_msg>{2}</error_msg></Item>", System.Security.SecurityElement.Escape(txn_id), status, System.Security.SecurityElement.Escape(status_comment))
        Dim innirResult As XmlDocument = _vaultServer.SendRequestToInnovatorServer(aml, "ReplicationExecutionResult")
        If XmlUtils.HasFault(innirResult, False) Then
            Dim msg As String = String.Format(CultureInfo.InvariantCulture, _
                                              "Failed to send request to Innovator - '{0}'. Error: {1}", _
                                              aml, innirResult.OuterXml)
            ' The Innovator session is closed on both paths; here it is closed before the
            ' exception so a failed report does not leave it open.
            _vaultServer.CloseInnovatorSession(True)
            Throw New ReplicationException(msg)
        End If
        _vaultServer.CloseInnovatorSession(True)
    End Sub

    ''' <summary>
    ''' Matches the header callback signature Utils expects; data must be a ReplicationHeaderData or
    ''' DirectCast throws InvalidCastException.
    ''' </summary>
    Private Shared Sub SetHeaders(ByVal wReq As HttpWebRequest, ByVal data As Object)
        Dim headerData As ReplicationHeaderData = DirectCast(data, ReplicationHeaderData)
        Utils.SetStandardHeaders(wReq, headerData.SoapAction, headerData.User, headerData.Pwd, headerData.Db, Nothing)
        If headerData.AutoAuth Then
            wReq.Headers.Add("LIKEVALIDATEUSER", "1")
        End If
        If headerData.Rflag Then
            wReq.Headers.Add("VREPLICATION", "1")
        End If
    End Sub

    Private Class ReplicationHeaderData
        Inherits HttpHeaderData

        Friend ReadOnly AutoAuth As Boolean
        ''' <summary>
        ''' Writable so one instance can be switched into replication mode between calls.
        ''' </summary>
        Friend Rflag As Boolean

        Friend Sub New(ByVal soap_action As String, ByVal user As String,
                        ByVal pwd As String, ByVal db As String, ByVal autoAuth As Boolean, Optional ByVal rflag As Boolean = False)
            MyBase.New(soap_action, user, pwd, db)
            Me.AutoAuth = autoAuth
            Me.Rflag = rflag
        End Sub
    End Class
End Class
