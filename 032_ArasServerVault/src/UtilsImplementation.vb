Imports System.Net
Imports System.IO
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text
Imports System.Collections.Specialized

Friend Class UtilsImplementation
    Implements IUtilsImplementation

    ''' <summary>
    ''' Expands "$[...]" placeholders in a URL template into the scheme, host, port, path and folder
    ''' of the current request, read from the server variables in table. The "server" values come
    ''' from SERVER_NAME, SERVER_PORT, SERVER_PORT_SECURE and SCRIPT_NAME, and the "client" values
    ''' come from HTTP_HOST, HTTPS and URL. A template without "$" is returned unchanged, without
    ''' lookups.
    ''' </summary>
    Friend Function TransformUrl(ByVal inputUrl As String, ByVal table As NameValueCollection) As String Implements IUtilsImplementation.TransformUrl
        Dim url As String

        If inputUrl.IndexOf("$", StringComparison.Ordinal) < 0 Then
            Return inputUrl
        End If

        Dim script As String 'Current script
        Dim folder_client As String
        Dim folder_server As String
        Dim path_server As String
        Dim path_client As String
        Dim http_port_server As String 'Port
        Dim http_port_client As String
        Dim http_host_client As String 'Hostname
        Dim http_host_server As String
        Dim http_prefix_client As String 'protocol for client
        Dim http_prefix_server As String 'protocol for server
        Dim pos As Integer 'position of the last slash
        Dim scriptdir As String
        Dim server_name As String
        Dim server_port As String
        Dim server_port_secure As String
        Dim http_host As String
        Dim https As String

        script = table("SCRIPT_NAME")
        server_name = table("SERVER_NAME")
        server_port = table("SERVER_PORT")
        server_port_secure = table("SERVER_PORT_SECURE")
        http_host = table("HTTP_HOST")
        https = table("HTTPS")
        url = table("URL")

        http_host_server = server_name

        ' Only the exact value "0" selects plain http; any other value, including a missing one,
        ' selects https. The default port is dropped, so secure "0" with port 80 gives "" and port
        ' 8080 gives ":8080".
        If server_port_secure = "0" Then
            http_prefix_server = "http://"

            If server_port <> "80" Then
                http_port_server = ":" & server_port
            Else
                http_port_server = ""
            End If
        Else
            http_prefix_server = "https://"
            If server_port <> "443" Then
                http_port_server = ":" & server_port
            Else
                http_port_server = ""
            End If
        End If

        ' HTTP_HOST may carry a port, so "host:8443" splits into host "host" and port "8443",
        ' while "host" alone gives an empty port.
        pos = http_host.IndexOf(":", StringComparison.Ordinal)
        If pos < 0 Then
            http_host_client = http_host
            http_port_client = ""
        Else
            http_host_client = http_host.Substring(0, pos)
            http_port_client = http_host.Substring(pos + 1)
        End If

        ' Only the exact value "off" means plain http on the client side. With "on" and port
        ' "8443", http_port_client becomes ":8443", and "443" is dropped to "".
        If https = "off" Then
            http_prefix_client = "http://"
            If http_port_client = "80" Then
                http_port_client = ""
            Else
                http_port_client = ":" & http_port_client
            End If
        Else
            http_prefix_client = "https://"

            If (http_port_client = "443") Then
                http_port_client = ""
            Else
                http_port_client = ":" & http_port_client
            End If
        End If

        'now, get the filename and path
        pos = script.LastIndexOf("/", StringComparison.Ordinal)
        ' Splits the script path into a parent path and the folder holding the script.
        ' "/app/vault/upload.aspx" gives path "/app" and folder "/vault" with its leading slash.
        ' "/vault/x.aspx" gives path "/" and folder "vault" without a slash, and "/x.aspx" gives
        ' path "/" and an empty folder.
        If pos > 0 Then
            scriptdir = script.Substring(0, pos)
            pos = scriptdir.LastIndexOf("/", StringComparison.Ordinal)
            If pos > 0 Then
                path_server = scriptdir.Substring(0, pos)
                folder_server = scriptdir.Substring(pos)
            Else
                path_server = "/"
                folder_server = scriptdir.Substring(1)
            End If
        Else
            'script is just the filename and we assume root path
            path_server = "/"
            folder_server = ""
        End If

        ' Same split as for SCRIPT_NAME, applied to the URL variable, so the client path and
        ' folder follow the address as requested rather than the script's own location.
        pos = url.LastIndexOf("/", StringComparison.Ordinal)
        If pos > 0 Then
            scriptdir = url.Substring(0, pos)
            pos = scriptdir.LastIndexOf("/", StringComparison.Ordinal)
            If pos > 0 Then
                path_client = scriptdir.Substring(0, pos)
                folder_client = scriptdir.Substring(pos)
            Else
                path_client = "/"
                folder_client = scriptdir.Substring(1)
            End If
        Else
            'script is just the filename and we assume root path
            path_client = "/"
            folder_client = ""
        End If

        ' The whole input is lowercased before substitution, so placeholders are matched only in
        ' lowercase and the returned URL, including any text outside the placeholders, comes back
        ' all lowercase. Each of the ten placeholders is replaced wherever it occurs, and a
        ' placeholder left unmatched stays in the result as literal text.
        url = LCase(inputUrl)
        url = Replace(url, "$[http_prefix_server]", http_prefix_server)
        url = Replace(url, "$[http_host_server]", http_host_server)
        url = Replace(url, "$[http_port_server]", http_port_server)
        url = Replace(url, "$[http_path_server]", path_server)
        url = Replace(url, "$[http_folder_server]", folder_server)
        url = Replace(url, "$[http_prefix_client]", http_prefix_client)
        url = Replace(url, "$[http_host_client]", http_host_client)
        url = Replace(url, "$[http_port_client]", http_port_client)
        url = Replace(url, "$[http_path_client]", path_client)
        url = Replace(url, "$[http_folder_client]", folder_client)

        Return url
    End Function

    ''' <summary>
    ''' Posts an XML body to url and blocks until the whole reply has been read and parsed into a
    ''' new document. A failed HTTP status or unparsable reply surfaces as the exception thrown by
    ''' GetResponse or LoadXml.
    ''' </summary>
    Friend Function SendSyncRequest(ByVal url As System.Uri, ByVal aml As String, ByVal cookieContainerProvider As Net.ICookieContainerProvider, ByVal shcallback As SetHttpHeadersCallback, ByVal data As Object) As System.Xml.XmlDocument Implements IUtilsImplementation.SendSyncRequest
        Dim wReq As System.Net.HttpWebRequest

        ' Prepends a UTF-8 XML declaration unless the body already starts with one, so that the
        ' declared encoding agrees with the UTF-8 bytes sent.
        Dim s As String = If(aml.StartsWith("<?xml", StringComparison.Ordinal), aml, "<?xml version='1.0' encoding='utf-8' ?>" & aml)
        Dim bs As Byte() = System.Text.Encoding.UTF8.GetBytes(s)

        wReq = CreateWebRequest(url, cookieContainerProvider)
        wReq.ContentLength = bs.Length

        ' The header callback runs after ContentLength is set but before the request stream is
        ' opened, because headers cannot be changed once the body has started.
        If Not shcallback Is Nothing Then
            shcallback(wReq, data)
        End If

        Using reqStream As Stream = wReq.GetRequestStream
            reqStream.Write(bs, 0, bs.Length)
        End Using
        Dim xdoc As System.Xml.XmlDocument = XmlUtils.CreateXmlDocument
        Using respStream As System.Net.WebResponse = wReq.GetResponse()
            Using sr As New StreamReader(respStream.GetResponseStream())
                xdoc.LoadXml(sr.ReadToEnd())
            End Using
        End Using

        Return xdoc
    End Function

    ''' <summary>
    ''' Starts a non-blocking post whose steps continue in EndRequestStreamCallback and then
    ''' ResponseCallback. Any failure along that chain is delivered to responseCallback as a fault
    ''' document instead of being thrown here.
    ''' </summary>
    Friend Sub SendAsyncRequest(ByVal url As System.Uri, ByVal aml As String, ByVal cookieContainerProvider As Net.ICookieContainerProvider, ByVal responseCallback As ResponseCallback, ByVal shcallback As SetHttpHeadersCallback, ByVal data As Object, Optional ByVal timeout As Integer = 0) Implements IUtilsImplementation.SendAsyncRequest
        Dim wReq As System.Net.HttpWebRequest

        Dim s As String = If(aml.StartsWith("<?xml", StringComparison.Ordinal), aml, "<?xml version='1.0' encoding='utf-8' ?>" & aml)
        Dim bs As Byte() = System.Text.Encoding.UTF8.GetBytes(s)

        wReq = CreateWebRequest(url, cookieContainerProvider)
        wReq.ContentLength = bs.Length

        ' A timeout of -1 means no limit, a positive value is used in milliseconds, and 0 or any
        ' other negative value leaves the request's default timeout in place.
        If timeout = -1 Then
            wReq.Timeout = -1
        ElseIf timeout > 0 Then
            wReq.Timeout = timeout
        End If

        shcallback(wReq, data)

        ' The state object carries the request, the encoded body, the result callback and the
        ' caller's data through both asynchronous steps.
        Dim reqState As AsyncRequestState = New AsyncRequestState(wReq, bs, responseCallback, data)
        Global.Aras.Server.RequestHelper.RegisterTimeout(wReq.BeginGetRequestStream(New AsyncCallback(AddressOf EndRequestStreamCallback), reqState), wReq)
    End Sub

    ''' <summary>
    ''' Streams the reply from url into the vault file, and checks the byte count against the
    ''' reply's declared length when one is given.
    ''' </summary>
    Friend Sub DownloadFile(ByVal url As System.Uri, ByVal vf As [Interface].IVaultFile, ByVal shcallback As SetHttpHeadersCallback, ByVal data As Object) Implements IUtilsImplementation.DownloadFile
        Dim ccProvider As Net.ICookieContainerProvider = Net.CookieContainerProviderFactory.GetContextBasedCookieContainerProvider(url)
        Dim wReq As System.Net.HttpWebRequest = DirectCast(Aras.Net.ApplicationRequestProvider.Instance.GetWebRequest(url, ccProvider), System.Net.HttpWebRequest)
        ' Caching is disabled and the timeout is infinite, so a large file is never served from a
        ' cache and is not cut off by a time limit.
        wReq.CachePolicy = New System.Net.Cache.HttpRequestCachePolicy(System.Net.Cache.HttpRequestCacheLevel.NoCacheNoStore)
        wReq.Timeout = -1

        If Not shcallback Is Nothing Then
            shcallback(wReq, data)
        End If

        Dim respStream As System.Net.WebResponse
        Dim s As Stream
        Try
            respStream = wReq.GetResponse()
        Catch e As WebException
            Dim errMsg As String = "Vault Server: "
            If e.Response IsNot Nothing Then
                errMsg &= DirectCast(e.Response, HttpWebResponse).StatusDescription
            Else
                errMsg &= e.Message
            End If

            Throw New WebException(errMsg, e)
        End Try

        s = respStream.GetResponseStream
        ' -1 when the answer names no length (a chunked one): then there is no size to check the file against.
        Dim contentLength As Long = respStream.ContentLength
        Dim totalBytes As Long = 0
        Dim vfStream As Stream
        vfStream = Nothing
        Try
            vfStream = vf.GetFileStream([Interface].StreamMode.Write)
            Using vfBufStream As New BufferedStream(vfStream)
                ' Once the BufferedStream owns the file stream, the local is cleared so that the
                ' Finally block disposes the raw stream only if wrapping it failed.
                vfStream = Nothing
                Dim buffer(8192) As Byte
                Dim bytesRead As Integer
                Using bufStream As New BufferedStream(s, 8192)
                    ' Copies in chunks until Read returns 0 at end of stream, counting every byte
                    ' written for the length check below.
                    While (True)
                        bytesRead = bufStream.Read(buffer, 0, 8192)
                        If bytesRead = 0 Then
                            Exit While
                        End If

                        vfBufStream.Write(buffer, 0, bytesRead)
                        totalBytes = totalBytes + bytesRead
                    End While
                End Using
            End Using
        Finally
            If vfStream IsNot Nothing Then
                vfStream.Dispose()
            End If
        End Try

        ' The check runs after both streams are closed. On a mismatch, for example 1000 bytes
        ' received against a declared 1200, the container is cleaned, any error from that cleanup
        ' is ignored, and an IOException is raised.
        If contentLength >= 0 AndAlso totalBytes <> contentLength Then
            Try
                vf.CleanContainer()
            Catch
            End Try
            Throw New IOException("Size of downloaded file does not match expected file size")
        End If
    End Sub

    ''' <summary>
    ''' Adds each header only when its value is non-empty, so callers can pass Nothing or "" for the
    ''' ones they do not use.
    ''' </summary>
    Friend Sub SetStandardHeaders(ByVal wReq As System.Net.HttpWebRequest, ByVal soapAction As String, ByVal user As String, ByVal pwd As String, ByVal db As String, ByVal userToken As String) Implements IUtilsImplementation.SetStandardHeaders
        If Not String.IsNullOrEmpty(soapAction) Then
            wReq.Headers.Add("SOAPAction", soapAction)
        End If
        If Not String.IsNullOrEmpty(user) Then
            wReq.Headers.Add("AUTHUSER", user)
        End If
        If Not String.IsNullOrEmpty(pwd) Then
            wReq.Headers.Add("AUTHPASSWORD", pwd)
        End If
        If Not String.IsNullOrEmpty(db) Then
            wReq.Headers.Add("DATABASE", db)
        End If
        If Not String.IsNullOrEmpty(userToken) Then
            wReq.Headers.Add("AUTHUSERTOKEN", userToken)
        End If
    End Sub

    ''' <summary>
    ''' Second step of SendAsyncRequest: writes the encoded body and, on success, starts reading the
    ''' response. If this step fails, the fault goes to the result callback and BeginGetResponse is
    ''' never called.
    ''' </summary>
    Private Sub EndRequestStreamCallback(ByVal asyncResult As System.IAsyncResult)
        Dim reqState As AsyncRequestState = DirectCast(asyncResult.AsyncState, AsyncRequestState)

        Dim reqStream As Stream = Nothing
        Try
            reqStream = reqState.WReq.EndGetRequestStream(asyncResult)
            reqStream.Write(reqState.Xml, 0, reqState.Xml.Length)
        Catch e As Exception
            If Not reqState.Rc Is Nothing Then
                reqState.Rc(New AsyncResponseState(reqState.Data, XmlUtils.MakeFault(e.Message, False)))
            End If
            Return
        Finally
            ' The request stream is closed in every case, including the error return, and is
            ' closed before BeginGetResponse runs because the Finally block completes first.
            If Not reqStream Is Nothing Then
                reqStream.Close()
            End If
        End Try

        Global.Aras.Server.RequestHelper.RegisterTimeout(reqState.WReq.BeginGetResponse(New AsyncCallback(AddressOf ResponseCallback), reqState), reqState.WReq)
    End Sub

    ''' <summary>
    ''' Final step of SendAsyncRequest: reads the whole reply as text and parses it. The result
    ''' callback receives either the parsed document or a fault built from the exception message,
    ''' and the response is always closed afterwards.
    ''' </summary>
    Private Sub ResponseCallback(ByVal asyncResult As IAsyncResult)
        Dim respStream As StreamReader = Nothing
        Dim ats As String
        Dim wResp As WebResponse = Nothing
        Dim reqState As AsyncRequestState = DirectCast(asyncResult.AsyncState, AsyncRequestState)
        Dim rc As ResponseCallback = reqState.Rc

        Try
            wResp = DirectCast(reqState.WReq.EndGetResponse(asyncResult), HttpWebResponse)
            respStream = New StreamReader(wResp.GetResponseStream())
            ats = respStream.ReadToEnd

            Dim doc As System.Xml.XmlDocument = XmlUtils.CreateXmlDocument
            doc.LoadXml(ats)
            If Not rc Is Nothing Then
                Dim arState As New AsyncResponseState(reqState.Data, doc)
                rc(arState)
            End If
        Catch e As Exception
            If Not rc Is Nothing Then
                Dim arState As New AsyncResponseState(reqState.Data, XmlUtils.MakeFault(e.Message, False))
                rc(arState)
            End If
        Finally
            If Not respStream Is Nothing Then
                respStream.Close()
            End If
            If Not wResp Is Nothing Then
                wResp.Close()
            End If
        End Try
    End Sub

    'The file_id starts with a 3-character prefix that matches %[a-z][a-z][a-z]
    'which is how the vault server figures out which vault it is looking at.   If
    'the file these instructions are generated from is qadoc.htm, and it resides
    'in vault 'nrm', then the file_id would be something like:
    '   nrm3B04676A7B664107AD41A2A116298A44
    Friend Function GenerateDownloadKey(ByVal fileId As String, ByVal fileName As String) As String Implements IUtilsImplementation.GenerateDownloadKey
        ' With a 32-character id, the hash input is the first 16 characters, "_#_", the file name,
        ' "_$_", and the remaining 16 characters. An id shorter than 16 characters makes Substring
        ' throw.
        Dim stringToHash As String = fileId.Substring(0, 16) + "_#_" + fileName + "_$_" + fileId.Substring(16)
        Return GenerateMd5(stringToHash)
    End Function

    ''' <summary>
    ''' Returns the MD5 of the seed's ASCII bytes as 32 uppercase hex digits. ASCIIEncoding replaces
    ''' any non-ASCII character with "?", so such names hash as if they contained "?".
    ''' </summary>
    Friend Function GenerateMd5(ByVal seed As String) As String Implements IUtilsImplementation.GenerateMd5
        Dim md5Tmp As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        Dim hash() As Byte
        Dim resStr As String = ""
        Dim ascEnc As ASCIIEncoding = Nothing
        Dim sourceBytes() As Byte

        Using md5Tmp
            'Next, always create a new ASCII encoder to turn the string into a byte stream
            ascEnc = New ASCIIEncoding()
            sourceBytes = ascEnc.GetBytes(seed)

            'Finally, build the hash from that stream
            hash = md5Tmp.ComputeHash(sourceBytes)
            Dim myIdx As Integer
            Dim tmpResStr As String
            For myIdx = 0 To hash.GetUpperBound(0)
                tmpResStr = Hex(hash(myIdx)).ToUpperInvariant()
                ' Hex gives one digit for byte values below 16, so 10 becomes "A" and is padded to
                ' "0A" to keep two digits per byte.
                If (tmpResStr.Length = 1) Then
                    tmpResStr = "0" & tmpResStr
                End If
                resStr = resStr & tmpResStr
            Next
        End Using

        Return resStr
    End Function

    Friend Function GetFileTypeInfo(ByVal fileName As String, ByVal context As IHttpContext, ByVal ccProvider As Net.ICookieContainerProvider, ByVal dbName As String, ByVal callback As SetHttpHeadersCallback, ByVal cbdata As Object) As ContentTypeInfo() Implements IUtilsImplementation.GetFileTypeInfo
        Trace.Write("Enter", "GetFileTypeInfo")
        ' Results are cached per database name in one synchronized Hashtable keyed by the
        ' lowercase extension. The table expires an absolute cache_flush_interval seconds after it
        ' is created, with no sliding expiry.
        Dim cache As Hashtable = DirectCast(context.Cache(dbName), Hashtable)
        If cache Is Nothing Then
            cache = Hashtable.Synchronized(New Hashtable)
            Dim interval As Integer = CInt(context.Application("cache_flush_interval"))
            Trace.Write("cache_flush_interval", interval.ToString(System.Globalization.CultureInfo.InvariantCulture))
            Dim validUntil As DateTime = DateTime.Now.AddSeconds(interval)
            context.Cache.Insert(dbName, cache, Nothing, validUntil, TimeSpan.Zero, System.Web.Caching.CacheItemPriority.High, Nothing)
        End If

        Dim fileExt As String = GetFileExt(fileName)
        Dim res As ContentTypeInfo()

        ' A cached entry is reused only if every item in it has a file type id. Entries built for
        ' an extension the server did not know carry Nothing as their id, so those extensions are
        ' asked for again on each call.
        If cache.Contains(fileExt) AndAlso Not DirectCast(cache(fileExt), ContentTypeInfo()).Any(Function(fileType) fileType.FileTypeId Is Nothing) Then
            res = DirectCast(cache(fileExt), ContentTypeInfo())
        Else
            res = GetFileTypeInfoFromServer(fileExt, context, ccProvider, callback, cbdata)
            cache(fileExt) = res
        End If

        Return res
    End Function

    Private Function GetFileTypeInfoFromServer(ByVal fileExt As String, ByVal cntx As IHttpContext, ByVal ccProvider As Net.ICookieContainerProvider, ByVal callback As SetHttpHeadersCallback, ByVal cbdata As Object) As ContentTypeInfo()
        Dim res As New List(Of ContentTypeInfo)
        Dim mt As String
        Dim ftid As String
        ' A name without an extension maps to application/octet-stream with an empty id, which
        ' counts as known, so it is cached without a server call.
        If fileExt = "" Then
            mt = "application/octet-stream"
            ftid = ""
            res.Add(New ContentTypeInfo(fileExt, ftid, mt))
        Else
            Dim url As String = TransformUrl(CType(cntx.Application("AppServerURL"), String), cntx.Request.ServerVariables)
            ' Splitting "]]>" across two CDATA sections keeps an extension containing it from
            ' ending the CDATA block early.
            Dim safeExt As String = fileExt.Replace("]]>", "]]]]><![CDATA[>")
            ' The four conditions match the extension as the whole comma-separated list, as its
            ' first entry, as its last entry or as a middle entry. So "htm" matches "htm",
            ' "htm,html", "shtm,htm" and "a,htm,b", but not "html".
            Dim rootFileTypeAml As String =
                "<Item type='FileType' action='get' orderBy='priority'>" &
                "  <OR>" &
                "  <extension condition='eq'><![CDATA[" & safeExt & "]]></extension>" &
                "  <extension condition='like'><![CDATA[" & safeExt & ",%]]></extension>" &
                "  <extension condition='like'><![CDATA[%," & safeExt & "]]></extension>" &
                "  <extension condition='like'><![CDATA[%," & safeExt & ",%]]></extension>" &
                "  </OR>" &
                "</Item>"
            Dim doc As System.Xml.XmlDocument = SendSyncRequest(New Uri(url), rootFileTypeAml, ccProvider, callback, cbdata)
            ' Items are taken from Envelope/Body/Result, where the envelope and body may be in the
            ' SOAP envelope namespace or in no namespace. Several matching file types come back in
            ' priority order.
            Dim nl As System.Xml.XmlNodeList = doc.SelectNodes("*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item")
            If nl Is Nothing OrElse nl.Count = 0 Then
                mt = "application/octet-stream"
                ftid = Nothing
                res.Add(New ContentTypeInfo(fileExt, ftid, mt))
            Else
                For Each elem As System.Xml.XmlElement In nl
                    mt = XmlUtils.GetItemProperty(elem, "mimetype")
                    ftid = elem.GetAttribute("id")
                    If (mt = "") Then
                        mt = "application/octet-stream"
                    End If
                    res.Add(New ContentTypeInfo(fileExt, ftid, mt))
                Next
            End If
        End If

        Return res.ToArray
    End Function

    Private Shared Function GetFileExt(ByVal fileName As String) As String

        ' The extension is the text after the last dot, lowercased. "a.b.TXT" gives "txt",
        ' "README" and "file." give "", and ".bashrc" gives "bashrc".
        Dim subs() As String = Split(fileName, ".")
        Dim fileExt As String = ""
        Dim s As Integer
        s = UBound(subs)
        If (s > 0) Then
            fileExt = subs(s)
        End If
        GetFileExt = LCase(fileExt)

    End Function

    ''' <summary>
    ''' Every request made here is a POST with text/xml content and keep-alive off, obtained from
    ''' the application's request provider together with the supplied cookie container provider.
    ''' </summary>
    Private Shared Function CreateWebRequest(ByVal url As System.Uri, ByVal ccProvider As Net.ICookieContainerProvider) As System.Net.HttpWebRequest
        Dim wReq As System.Net.HttpWebRequest = CType(Net.ApplicationRequestProvider.Instance.GetWebRequest(url, ccProvider), System.Net.HttpWebRequest)
        wReq.Method = "POST"
        wReq.ContentType = "text/xml"
        wReq.KeepAlive = False
        Return wReq
    End Function

End Class
