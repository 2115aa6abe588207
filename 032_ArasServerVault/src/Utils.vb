Imports System.Net
Imports System.Xml
Imports Aras.Server.Vault.Interface
Imports Aras.Net

''' <summary>
''' Every method forwards to the shared Implementation, so assigning a different
''' IUtilsImplementation to that field changes the behaviour of every caller in the process.
''' </summary>
Friend Class Utils

    ''' <summary>
    ''' Header names for outgoing vault requests; ReplicationTaskManager reads the same AUTHUSER,
    ''' AUTHPASSWORD and DATABASE names as string literals.
    ''' </summary>
    Friend Const SoapActionHeader As String = "SOAPAction"
    Friend Const UserHeader As String = "AUTHUSER"
    Friend Const UserPwdHeader As String = "AUTHPASSWORD"
    Friend Const DbNameHeader As String = "DATABASE"
    Friend Const UserToken As String = "AUTHUSERTOKEN"
    Friend Const VaultIdHeader As String = "VAULTID"

    Friend Const DbNameParam As String = "dbName"
    Friend Const BufSize As Integer = 8192
    ''' <summary>
    ''' Backing object for all members, created when Utils is first used.
    ''' </summary>
    Friend Shared Implementation As IUtilsImplementation = New UtilsImplementation()

    ''' <summary>
    ''' This function maps the input url for file ID into a local data location based on the mappings specified in the config file
    ''' </summary>
    ''' <param name="inputUrl"></param>
    ''' <param name="table"></param>
    ''' <returns></returns>
    Friend Shared Function TransformUrl(ByVal inputUrl As String, ByVal table As System.Collections.Specialized.NameValueCollection) As String
        Return Implementation.TransformUrl(inputUrl, table)
    End Function


    Friend Shared Function SendSyncRequest(ByVal url As Uri, ByVal aml As String, ByVal cookieContainerProvider As ICookieContainerProvider, ByVal shcallback As SetHttpHeadersCallback, ByVal data As Object) As XmlDocument
        Return Implementation.SendSyncRequest(url, aml, cookieContainerProvider, shcallback, data)
    End Function

    ''' <summary>
    ''' timeout defaults to 0; ReplicationTaskManager passes -1, and passes Nothing as
    ''' responseCallback.
    ''' </summary>
    Friend Shared Sub SendAsyncRequest(ByVal url As Uri, ByVal aml As String, ByVal cookieContainerProvider As ICookieContainerProvider, ByVal responseCallback As ResponseCallback, ByVal shcallback As SetHttpHeadersCallback, ByVal data As Object, Optional ByVal timeout As Integer = 0)
        Implementation.SendAsyncRequest(url, aml, cookieContainerProvider, responseCallback, shcallback, data, timeout)
    End Sub

    Friend Shared Sub DownloadFile(ByVal url As Uri, ByVal vaultFile As IVaultFile, ByVal shcallback As SetHttpHeadersCallback, ByVal data As Object)
        Implementation.DownloadFile(url, vaultFile, shcallback, data)
    End Sub


    Friend Shared Sub SetStandardHeaders(ByVal wReq As HttpWebRequest, ByVal soapAction As String, ByVal user As String, ByVal pwd As String, ByVal db As String, ByVal userToken As String)
        Implementation.SetStandardHeaders(wReq, soapAction, user, pwd, db, userToken)
    End Sub


    ''' <summary>
    ''' ReplicationTaskManager sends this value as the rkey query parameter when fetching a file
    ''' from a source vault.
    ''' </summary>
    Friend Shared Function GenerateDownloadKey(ByVal fileId As String, ByVal fileName As String) As String
        Return Implementation.GenerateDownloadKey(fileId, fileName)
    End Function

    Friend Shared Function GenerateMd5(ByVal seed As String) As String
        Return Implementation.GenerateMd5(seed)
    End Function

    Friend Shared Function GetFileTypeInfo(ByVal fileName As String, ByVal context As IHttpContext, ByVal ccProvider As ICookieContainerProvider, ByVal dbName As String, ByVal callback As SetHttpHeadersCallback, ByVal cbdata As Object) As ContentTypeInfo()
        Return Implementation.GetFileTypeInfo(fileName, context, ccProvider, dbName, callback, cbdata)
    End Function
End Class
