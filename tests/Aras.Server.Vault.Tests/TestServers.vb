Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

''' <summary>A 1024-bit RSA pair in the key format the file encryption reads, as hex text.</summary>
Friend NotInheritable Class LorreroKeys
    Friend ReadOnly PublicHex As String
    Friend ReadOnly PrivateHex As String

    Friend Sub New(ByVal keyId As String)
        Dim generator As New RsaKeyPairGenerator()
        generator.Init(New KeyGenerationParameters(New SecureRandom(), 1024))
        Dim pair As AsymmetricCipherKeyPair = generator.GenerateKeyPair()
        PublicHex = Wrap(SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(pair.Public).GetDerEncoded(), keyId)
        PrivateHex = Wrap(PrivateKeyInfoFactory.CreatePrivateKeyInfo(pair.Private).GetDerEncoded(), keyId)
    End Sub

    ' Length, version 1, cookie 0xDEADBABE, software version 1, key version 1, key id at 16, DER key from 32.
    Private Shared Function Wrap(ByVal der As Byte(), ByVal keyId As String) As String
        Dim bytes(32 + der.Length - 1) As Byte
        bytes(0) = CByte(bytes.Length >> 8) : bytes(1) = CByte(bytes.Length And &HFF)
        bytes(3) = 1 : bytes(4) = &HDE : bytes(5) = &HAD : bytes(6) = &HBA : bytes(7) = &HBE : bytes(9) = 1 : bytes(11) = 1
        Encoding.ASCII.GetBytes(keyId).CopyTo(bytes, 16)
        der.CopyTo(bytes, 32)
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function
End Class

''' <summary>
''' Debian's pyftpdlib as an FTPS server on 127.0.0.1 (explicit TLS, one user). Its self-signed
''' certificate is made once and added to Mono's trust store, where the vault's web server finds it.
''' </summary>
Friend NotInheritable Class FtpsServer
    Implements IDisposable

    Friend Const User As String = "fex", Password As String = "fexpwd"
    Friend ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "vault-ftps-" & Guid.NewGuid().ToString("N"))
    Friend ReadOnly Port As Integer = FreePort()
    Private ReadOnly _process As Process

    Friend Sub New()
        Directory.CreateDirectory(Root)
        Dim cert As String = Path.Combine(Path.GetTempPath(), "vault-tests-ftps.pem")
        Dim script As String = Path.Combine(Path.GetDirectoryName(GetType(FtpsServer).Assembly.Location), "ftps_server.py")
        _process = Process.Start(New ProcessStartInfo("/usr/bin/python3", String.Join(" ", script, Root, Port, cert, User, Password)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        If _process.StandardOutput.ReadLine() <> "ready" Then Throw New InvalidOperationException("FTPS server did not start: " & _process.StandardError.ReadToEnd())
        AddHandler _process.ErrorDataReceived, Sub(sender, e) Return
        _process.BeginErrorReadLine()
        Dim certOnly As String = Path.Combine(Root, "..", Path.GetFileName(Root) & ".crt")
        File.WriteAllText(certOnly, File.ReadAllText(cert).Split({"-----BEGIN PRIVATE KEY-----"}, StringSplitOptions.None)(0))
        Process.Start(New ProcessStartInfo("cert-sync", "--user --quiet " & certOnly) With {.UseShellExecute = False}).WaitForExit()
        File.Delete(certOnly)
    End Sub

    Friend ReadOnly Property Host() As String
        Get
            Return "ftp://127.0.0.1:" & Port
        End Get
    End Property

    Friend Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim result As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.Kill()
        _process.WaitForExit(5000)
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>
''' A local listener in the place of the server: records each POST to /Server/ and
''' answers with a SOAP envelope; any other path is not found.
''' </summary>
Friend NotInheritable Class ServerListener
    Implements IDisposable

    Friend ReadOnly Requests As New BlockingCollection(Of KeyValuePair(Of String, String))()
    Friend ReadOnly VaultTokens As New ConcurrentQueue(Of String)()
    ''' <summary>The download token the broker accepts, for the file id it was issued for.</summary>
    Friend IssuedToken As KeyValuePair(Of String, String)
    ''' <summary>The path of the last request.</summary>
    Friend LastPath As String
    ''' <summary>Milliseconds the answer to a transfer's outcome (a report with an error element) waits, as a busy server's would.</summary>
    Friend Pause As Integer
    Friend ReadOnly Url As String = "http://127.0.0.1:" & FtpsServer.FreePort()
    Private ReadOnly _listener As New HttpListener()

    Friend Sub New()
        _listener.Prefixes.Add(Url & "/")
        _listener.Start()
        Dim thread As New Thread(AddressOf Serve) With {.IsBackground = True}
        thread.Start()
    End Sub

    Private Sub Serve()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            LastPath = context.Request.Url.AbsolutePath
            If Not LastPath.StartsWith("/Server/", StringComparison.Ordinal) Then
                context.Response.StatusCode = 404
                context.Response.Close()
                Continue While
            End If
            Dim action As String = context.Request.Headers("SOAPAction")
            Dim body As String = New StreamReader(context.Request.InputStream).ReadToEnd()
            Requests.Add(New KeyValuePair(Of String, String)(action, body))
            If context.Request.Headers("VAULTTOKEN") IsNot Nothing Then VaultTokens.Enqueue(context.Request.Headers("VAULTTOKEN"))
            Dim result As String = "<Result>" & If(action = "GetItem", "<Item type='FileType' id='FT1'><mimetype>text/plain</mimetype></Item>", "<Item/>") & "</Result>"
            If context.Request.Url.AbsolutePath.EndsWith("/AuthenticationBroker.asmx", StringComparison.Ordinal) Then result = Broker(body, context.Response)
            If body.Contains("<error") Then Thread.Sleep(Pause)
            Dim answer As Byte() = Encoding.UTF8.GetBytes("<soap:Envelope xmlns:soap='http://schemas.xmlsoap.org/soap/envelope/'><soap:Body>" & result & "</soap:Body></soap:Envelope>")
            context.Response.ContentType = "text/xml"
            ' With its length, as the site answers: the caller's connection stays taken until it closes the answer.
            context.Response.ContentLength64 = answer.Length
            context.Response.OutputStream.Write(answer, 0, answer.Length)
            context.Response.Close()
        End While
    End Sub

    ''' <summary>ValidateFileDownloadTokenAndPromote: a user token for the issued token and file, else a SOAP fault.</summary>
    Private Function Broker(ByVal body As String, ByVal response As HttpListenerResponse) As String
        Dim doc As New System.Xml.XmlDocument()
        doc.LoadXml(body)
        Dim ns As New System.Xml.XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("t", "http://tempuri.org/")
        Dim call_ As System.Xml.XmlNode = doc.SelectSingleNode("//t:ValidateFileDownloadTokenAndPromote", ns)
        If call_.SelectSingleNode("t:token", ns).InnerText = IssuedToken.Key AndAlso call_.SelectSingleNode("t:param/t:fileId", ns).InnerText = IssuedToken.Value Then
            Return "<ValidateFileDownloadTokenAndPromoteResponse xmlns='http://tempuri.org/'><ValidateFileDownloadTokenAndPromoteResult>user-token</ValidateFileDownloadTokenAndPromoteResult></ValidateFileDownloadTokenAndPromoteResponse>"
        End If
        response.StatusCode = 500
        Return "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>Wrong token</faultstring></soap:Fault>"
    End Function

    ''' <summary>The body of the next request with the given SOAP action, within 60 seconds.</summary>
    Friend Function NextBody(ByVal soapAction As String) As String
        Dim until As DateTime = DateTime.UtcNow.AddSeconds(60)
        Dim request As KeyValuePair(Of String, String)
        While Requests.TryTake(request, CInt(Math.Max(0, (until - DateTime.UtcNow).TotalMilliseconds)))
            If request.Key = soapAction Then Return request.Value
        End While
        Throw New TimeoutException("No " & soapAction & " request")
    End Function

    ''' <summary>Forgets what earlier tests left.</summary>
    Friend Sub Clear()
        While Requests.TryTake(Nothing)
        End While
        While VaultTokens.TryDequeue(Nothing)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class

''' <summary>
''' The started /Vault application pointed at a ServerListener: the deployed copy of
''' VaultServerConfig.xml gets the listener's address, and a touched web.config restarts the
''' application so that it reads it again (it keeps AppServerURL in its application state). The
''' shipped settings (web/Vault) are put back at the end.
''' </summary>
Public NotInheritable Class VaultApplication
    Implements IDisposable

    Friend ReadOnly Listener As New ServerListener()
    Private ReadOnly _config As String = Path.Combine(Site.VaultFolder, "VaultServerConfig.xml")
    Private ReadOnly _shipped As String = File.ReadAllText(Path.Combine(Site.VaultFolder, "..", "..", "..", "web", "Vault", "VaultServerConfig.xml"))

    Public Sub New()
        Try
            PointAt("/Server/InnovatorServer.aspx")
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>Points the vault at the given path on the listener and waits until its calls arrive there.</summary>
    Friend Sub PointAt(ByVal serverPath As String)
        Dim config As New System.Xml.XmlDocument()
        config.LoadXml(_shipped)
        config.SelectSingleNode("/VaultServer/AppServerURL").InnerText = Listener.Url & serverPath
        config.Save(_config)
        Restart()
        ' A download by token has the vault ask the broker beside AppServerURL.
        Dim broker As String = serverPath.Substring(0, serverPath.LastIndexOf("/"c) + 1) & "AuthenticationBroker.asmx"
        ' The host may lose a request that meets the restart, or restart twice: until three probes in a row reach the broker.
        Dim until As DateTime = DateTime.UtcNow.AddSeconds(120), turned As Integer = 0
        Do
            Listener.LastPath = Nothing
            Try
                Site.Send("/Vault/vaultserver.aspx?dbName=probe&fileId=0123456789ABCDEF0123456789ABCDEF&fileName=probe&token=probe", timeout:=5000).Close()
            Catch ex As WebException
                ' A request that meets the restart may be cut off, or left unanswered.
            End Try
            turned = If(Listener.LastPath = broker, turned + 1, 0)
            If turned = 3 Then Return
            Thread.Sleep(300)
        Loop While DateTime.UtcNow < until
        Throw New TimeoutException("The vault did not turn to " & serverPath & " (does " & ConfigurationManager.AppSettings("Site") & " serve " & Site.VaultFolder & "?)")
    End Sub

    Private Shared Sub Restart()
        File.SetLastWriteTimeUtc(Path.Combine(Site.VaultFolder, "web.config"), DateTime.UtcNow)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.WriteAllText(_config, _shipped)
        Restart()
        Listener.Dispose()
    End Sub
End Class

<CollectionDefinition("Vault application")>
Public Class VaultApplicationCollection
    Implements ICollectionFixture(Of VaultApplication)
End Class

''' <summary>Requests to the started vault application at the address the Site setting names.</summary>
Friend Module Site
    ''' <summary>The folder the start lays the vault application out in: run/www/Vault.</summary>
    Friend ReadOnly VaultFolder As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(VaultApplication).Assembly.Location), "..", "..", "..", "..", "..", "run", "www", "Vault"))

    Friend Function Send(ByVal path As String, Optional ByVal body As String = Nothing, Optional ByVal headers As WebHeaderCollection = Nothing, Optional ByVal range As Long() = Nothing, Optional ByVal timeout As Integer = 0) As HttpWebResponse
        Dim request As HttpWebRequest = CType(WebRequest.Create(ConfigurationManager.AppSettings("Site") & path), HttpWebRequest)
        If timeout > 0 Then request.Timeout = timeout
        If headers IsNot Nothing Then request.Headers.Add(headers)
        If range IsNot Nothing Then request.AddRange(range(0), range(1))
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "text/xml"
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            Using stream As Stream = request.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Try
            Return CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            Return CType(ex.Response, HttpWebResponse)
        End Try
    End Function

    Friend Function ReadBytes(ByVal response As HttpWebResponse) As Byte()
        Using memory As New MemoryStream()
            response.GetResponseStream().CopyTo(memory)
            response.Close()
            Return memory.ToArray()
        End Using
    End Function
End Module
