Imports System.IO
Imports System.Net
Imports System.Xml
Imports Aras.Server.FileExchange.SelvaTia
Imports Xunit

''' <summary>
''' The started /Vault application: a Telrivex download request fetches an encrypted file from the
''' FTPS server into the vault tree, and vaultserver.aspx serves it back whole or in ranges.
''' </summary>
<Collection("Vault application")>
Public Class TelrivexServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Community's PublicHex and PrivateHex go into the encryption config and into every exchange
    ''' request, so the vault can decrypt the files the test encrypted.
    ''' </summary>
    Private Shared ReadOnly Community As New LorreroKeys("truaras")
    ''' <summary>
    ''' ServiceUser provides the public key sent under srv_user with id 42.
    ''' </summary>
    Private Shared ReadOnly ServiceUser As New LorreroKeys("42")
    ''' <summary>
    ''' Each test instance runs its own FTPS server, which Dispose shuts down.
    ''' </summary>
    Private ReadOnly _ftps As New FtpsServer()
    Private ReadOnly _server As ServerListener
    ''' <summary>
    ''' The array holds 100000 bytes, indexes 0 through 99999, and the Content-Range check of
    ''' 100-199/100000 depends on that length.
    ''' </summary>
    Private ReadOnly _content(99999) As Byte

    ''' <summary>
    ''' The vault application and its listener are shared across the collection, so requests left
    ''' from earlier tests are cleared first. The out folder is where encrypted files wait for
    ''' download.
    ''' </summary>
    Public Sub New(ByVal vault As VaultApplication)
        _server = vault.Listener
        _server.Clear()
        Directory.CreateDirectory(Path.Combine(_ftps.Root, "out"))
        ' A fixed seed gives the same content on every run.
        Dim random As New Random(11)
        random.NextBytes(_content)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _ftps.Dispose()
        ' Pause is reset so that a slowed test does not slow the next one on the shared listener.
        _server.Pause = 0
    End Sub

    Private Shared Function Headers() As WebHeaderCollection
        Dim result As New WebHeaderCollection()
        result.Add("SOAPAction", "PostFileExchangeRequest")
        result.Add("AUTHUSER", "admin")
        ' Every post to the exchange page carries these same headers; Main is also the dbName used
        ' in download URLs.
        result.Add("AUTHPASSWORD", "5eb65d433a752f20d1da4eb86c784c8a")
        result.Add("DATABASE", "Main")
        Return result
    End Function

    ''' <summary>Places the files on the FTPS server encrypted for the community, posts the download request and returns the new file ids the vault reports.</summary>
    Private Function TransferIntoVault(ByVal ParamArray names As String()) As String()
        ' The single plaintext file is encrypted once for each name into out/T7_name, where the T7
        ' prefix matches the txn_id element of the request.
        Dim plain As String = Path.Combine(_ftps.Root, "plain.bin"), config As String = Path.Combine(_ftps.Root, "send.xml")
        File.WriteAllBytes(plain, _content)
        File.WriteAllText(config, "<ROOT><ACTION>Encryption</ACTION><SENDERPRIVATEKEY>" & Community.PrivateHex & "</SENDERPRIVATEKEY><RECEIVER><METADATA><PUBLICKEY>" & Community.PublicHex &
            "</PUBLICKEY></METADATA></RECEIVER><FILELIST>" & String.Concat(names.Select(Function(name) "<FILE><INPUTFILE>" & plain & "</INPUTFILE><OUTPUTFILE>" &
            Path.Combine(_ftps.Root, "out", "T7_" & name) & "</OUTPUTFILE></FILE>")) & "</FILELIST></ROOT>")
        ' The config asks for Encryption, with the community's private key as sender and its
        ' public key as receiver.
        FileEncryptionAndDecryption.FileEncryptOrDecrypt(config)

        ' Each file gets rel_file_id REL0, REL1 and so on by its index. The states come back keyed
        ' by file name, so the ids are returned in the order of names.
        Dim states As Dictionary(Of String, XmlNode) = Exchange("download", names.Select(Function(name, i) "<file><rel_file_id>REL" & i & "</rel_file_id><file_name>" & name & "</file_name></file>"))
        ' Each final state's file_id is the id the vault gave the stored file.
        Return names.Select(Function(name) states(name).SelectSingleNode("file_id").InnerText).ToArray()
    End Function

    ''' <summary>Posts a request for the given files and returns, by file name, the final state the vault reports for each; each must be a success.</summary>
    Private Function Exchange(ByVal action As String, ByVal files As IEnumerable(Of String)) As Dictionary(Of String, XmlNode)
        ' The request carries the FTPS credentials and host, the in and out folders, the community
        ' keys and the service user, and the file fragments are joined unchanged.
        Dim request As String = "<FileExchange service='Aras.TelrivexTRUAras' action='" & action & "' fex_txn_id='FEX7'><txn_id>T7</txn_id>" &
            "<user_name>" & FtpsServer.User & "</user_name><user_pwd>" & FtpsServer.Password & "</user_pwd><host>" & _ftps.Host & "</host>" &
            "<upload_dir>in</upload_dir><download_dir>out</download_dir><free_comunity_public_key>" & Community.PublicHex & "</free_comunity_public_key>" &
            "<free_comunity_private_key>" & Community.PrivateHex & "</free_comunity_private_key><srv_user><id>42</id><public_key>" & ServiceUser.PublicHex & "</public_key></srv_user>" &
            "<files>" & String.Concat(files) & "</files></FileExchange>"
        Dim answer As New XmlDocument()
        Using response As HttpWebResponse = Site.Send("/Vault/TelrivexService.aspx", request, Headers())
            answer.Load(response.GetResponseStream())
        End Using
        ' The immediate answer only acknowledges the request; the outcome for each file arrives
        ' later as calls from the vault to the listener.
        Assert.Equal("Ok", answer.SelectSingleNode("/*[local-name()='Body']/Response/Result").InnerText)

        ' Each file is reported in progress, then with its outcome, and each report is followed by a
        ' log-off; the log-offs are awaited too, so that no call of the vault's is left open.
        Dim result As New Dictionary(Of String, XmlNode)()
        ' The loop stops only once there is a final report for every file and two log-offs for
        ' every file. For example, three files end after three outcomes and six log-offs.
        Dim logoffs As Integer = 0, received As KeyValuePair(Of String, String)
        While result.Count < files.Count() OrElse logoffs < 2 * files.Count()
            ' Each TryTake waits up to 60 seconds, so a silent vault fails the test instead of
            ' hanging it.
            Assert.True(_server.Requests.TryTake(received, 60000), "The vault stopped calling the server")
            If received.Key = "Logoff" Then logoffs += 1
            ' Log-offs are counted before this filter; only ProcessFileTransferResult calls carry
            ' a report.
            If received.Key <> "ProcessFileTransferResult" Then Continue While
            Dim report As New XmlDocument()
            report.LoadXml(received.Value)
            Dim state As XmlNode = report.SelectSingleNode("Item/Relationships/Item[@type='FileExchangeTxnState']")
            ' In-progress reports are skipped, and a final status other than Success fails the
            ' test.
            If state.SelectSingleNode("status").InnerText = "InProgress" Then Continue While
            Assert.Equal("Success", state.SelectSingleNode("status").InnerText)
            ' Add throws on a repeated file name, so a file reported twice with an outcome fails
            ' the test.
            result.Add(state.SelectSingleNode("file_name").InnerText, state)
        End While
        Return result
    End Function

    Private Shared Function DownloadUrl(ByVal fileId As String, ByVal name As String, ByVal rkey As String) As String
        ' The file name is escaped for the query. The tests pass as rkey a key from
        ' GenerateDownloadKey over the same id and name.
        Return "/Vault/vaultserver.aspx?dbName=Main&fileId=" & fileId & "&fileName=" & Uri.EscapeDataString(name) & "&rkey=" & rkey
    End Function

    <Fact>
    Public Sub ADownloadedExchangeFileIsStoredInTheVaultAndServedBack()
        Dim fileId As String = TransferIntoVault("report.txt")(0)

        Dim response As HttpWebResponse = Site.Send(DownloadUrl(fileId, "report.txt", New UtilsImplementation().GenerateDownloadKey(fileId, "report.txt")))
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        ' The content type follows the .txt extension of the stored name.
        Assert.Equal("text/plain", response.ContentType)
        ' All 100000 bytes equal the plaintext, which shows the vault decrypted what it fetched.
        Assert.Equal(_content, Site.ReadBytes(response))
    End Sub

    <Fact>
    Public Sub RangesAreServedAndAWrongKeyOrRangeIsRefused()
        Dim fileId As String = TransferIntoVault("data.bin")(0)
        Dim url As String = DownloadUrl(fileId, "data.bin", New UtilsImplementation().GenerateDownloadKey(fileId, "data.bin"))

        ' The range 100 to 199 is inclusive, giving 100 bytes and matching Skip(100).Take(100).
        Dim part As HttpWebResponse = Site.Send(url, range:={100, 199})
        Assert.Equal(HttpStatusCode.PartialContent, part.StatusCode)
        Assert.Equal("bytes 100-199/100000", part.Headers("Content-Range"))
        Assert.Equal(_content.Skip(100).Take(100).ToArray(), Site.ReadBytes(part))

        ' Both ends lie beyond the 100000-byte file, so the range cannot be satisfied.
        Using beyond As HttpWebResponse = Site.Send(url, range:={200000, 200010})
            Assert.Equal(HttpStatusCode.RequestedRangeNotSatisfiable, beyond.StatusCode)
        End Using
        ' A key not generated for this id and name is refused with 403.
        Using wrongKey As HttpWebResponse = Site.Send(DownloadUrl(fileId, "data.bin", New String("0"c, 32)))
            Assert.Equal(HttpStatusCode.Forbidden, wrongKey.StatusCode)
        End Using
    End Sub

    <Fact>
    Public Sub ARequestTheTransferRefusesIsAnsweredWithAFault()
        Dim answer As New XmlDocument()
        ' An unsupported service name gets an answer with no Result and a fault whose text says it
        ' is not supported.
        Using response As HttpWebResponse = Site.Send("/Vault/TelrivexService.aspx", "<FileExchange service='Aras.Other' action='download' fex_txn_id='FEX8'/>", Headers())
            answer.Load(response.GetResponseStream())
        End Using
        Assert.Null(answer.SelectSingleNode("//Result"))
        Assert.Contains("not supported", answer.SelectSingleNode("//faultstring").InnerText)
    End Sub

    <Fact>
    Public Sub AFileNotInTheVaultIsNotFound()
        ' A newly generated id matches no stored file, and its key is valid, so the only reason
        ' for refusal is the missing file.
        Dim fileId As String = Guid.NewGuid().ToString("N").ToUpperInvariant()
        Using response As HttpWebResponse = Site.Send(DownloadUrl(fileId, "gone.txt", New UtilsImplementation().GenerateDownloadKey(fileId, "gone.txt")))
            Assert.Equal(HttpStatusCode.NotFound, response.StatusCode)
        End Using
    End Sub

    ''' <summary>With the server slow to record an outcome, the vault's reports on the uploaded files overlap, each making its log-off call while its own answer is still open.</summary>
    <Fact>
    Public Sub SeveralFilesAreDownloadedAndUploadedWithinSecondsAndTheVaultStillAnswers()
        ' The pause slows the listener's answers, and the 30-second bound below must still cover
        ' three downloads and two uploads.
        _server.Pause = 500
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Dim ids As String() = TransferIntoVault("one.txt", "two.txt", "three.txt")
        ' The in folder is created before the upload, because the vault writes the uploaded files
        ' there.
        Directory.CreateDirectory(Path.Combine(_ftps.Root, "in"))
        ' The uploads reuse the first two ids by index, and the third file is kept for the
        ' download below.
        Exchange("upload", {"one.txt", "two.txt"}.Select(Function(name, i) "<file><rel_file_id>UP" & i & "</rel_file_id><file_id>" & ids(i) & "</file_id><file_name>" & name & "</file_name></file>"))
        Assert.InRange(watch.Elapsed.TotalSeconds, 0, 30)
        Assert.True(File.Exists(Path.Combine(_ftps.Root, "in", "T7_one.txt")) AndAlso File.Exists(Path.Combine(_ftps.Root, "in", "T7_two.txt")))

        ' After the overlapping reports the vault still serves the third file in full.
        Dim response As HttpWebResponse = Site.Send(DownloadUrl(ids(2), "three.txt", New UtilsImplementation().GenerateDownloadKey(ids(2), "three.txt")))
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Equal(_content, Site.ReadBytes(response))
    End Sub
End Class

''' <summary>
''' Download tokens: the vault has the server's AuthenticationBroker check the token for
''' the file, and signs its own calls to the server with a vault token.
''' </summary>
<Collection("Vault application")>
Public Class DownloadTokenTests
    Implements IDisposable

    ''' <summary>
    ''' This is the same id as in DiskFileTests. Its first character, the next two and the remaining
    ''' 29 form the folder path built in the constructor.
    ''' </summary>
    Private Const FileId As String = "0123456789ABCDEF0123456789ABCDEF"
    Private ReadOnly _vault As VaultApplication
    Private ReadOnly _server As ServerListener
    Private ReadOnly _file As String
    ' A new extension each run, so the vault asks the server for its file type (it keeps the answers).
    Private ReadOnly _name As String = "note." & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly _url As String

    Public Sub New(ByVal vault As VaultApplication)
        _vault = vault
        _server = vault.Listener
        _server.Clear()
        ' The listener issues this token for this file id, which makes it the only token accepted
        ' in these tests.
        _server.IssuedToken = New KeyValuePair(Of String, String)("issued-token-1", FileId)
        ' Each test appends its token to this URL.
        _url = "/Vault/vaultserver.aspx?dbName=Main&fileId=" & FileId & "&fileName=" & _name & "&token="
        ' The vault tree of the started application: run/www/Vault/App_Data/Vault/<db>/<1>/<2>/<29>/name.
        _file = Path.Combine(Site.VaultFolder, "App_Data", "Vault", "Main", "0", "12", FileId.Substring(3), _name)
        ' The file is written straight into the started application's vault tree, and Dispose
        ' deletes it.
        Directory.CreateDirectory(Path.GetDirectoryName(_file))
        File.WriteAllText(_file, "vaulted text")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(_file)
    End Sub

    <Fact>
    Public Sub AnIssuedTokenOpensTheFileAndAWrongOneIsRefused()
        Dim response As HttpWebResponse = Site.Send(_url & "issued-token-1")
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Equal("vaulted text", System.Text.Encoding.UTF8.GetString(Site.ReadBytes(response)))
        Dim vaultToken As String = Nothing
        ' The vault's call to the server carried a vault token that the listener recorded. It
        ' passes CheckToken, and cutting off its first four characters makes the check fail.
        Assert.True(_server.VaultTokens.TryDequeue(vaultToken))
        Assert.True(Aras.Utils.VaultServerTokenGenerator.CheckToken(vaultToken))
        Assert.False(Aras.Utils.VaultServerTokenGenerator.CheckToken(vaultToken.Substring(4)))

        ' A token the listener did not issue is refused with 403.
        Using refused As HttpWebResponse = Site.Send(_url & "forged-token")
            Assert.Equal(HttpStatusCode.Forbidden, refused.StatusCode)
        End Using
    End Sub

    <Fact>
    Public Sub AWrongServerUrlLeavesTheFileUnserved()
        ' No server at this address: the broker cannot be asked, so the token is not taken.
        _vault.PointAt("/Wrong/InnovatorServer.aspx")
        Try
            Using response As HttpWebResponse = Site.Send(_url & "issued-token-1")
                ' The failure must be a 500, and the body must not contain the file's text.
                Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode)
                Assert.DoesNotContain("vaulted text", New StreamReader(response.GetResponseStream()).ReadToEnd())
            End Using
        Finally
            ' Finally restores the address, because other tests in the collection share the vault
            ' application.
            _vault.PointAt("/Server/InnovatorServer.aspx")
        End Try
    End Sub
End Class

''' <summary>The $[http_*] macros of a configured server address.</summary>
Public Class TransformUrlTests
    <Fact>
    Public Sub ServerAndClientMacrosTakeTheirOwnHostAndPort()
        ' The server side (SERVER_NAME and SERVER_PORT) and the client side (HTTP_HOST) are given
        ' different hosts and ports, so each macro's source can be told apart.
        Dim variables As New System.Collections.Specialized.NameValueCollection() From {
            {"SERVER_NAME", "vault.local"}, {"SERVER_PORT", "8080"}, {"SERVER_PORT_SECURE", "0"}, {"HTTP_HOST", "front.local:81"},
            {"HTTPS", "off"}, {"URL", "/Vault/x.aspx"}, {"SCRIPT_NAME", "/Vault/x.aspx"}}
        ' The server macros take SERVER_NAME and SERVER_PORT with an http prefix, since
        ' SERVER_PORT_SECURE is 0. The client macros take host and port from HTTP_HOST.
        Assert.Equal("http://vault.local:8080/a http://front.local:81/b", New UtilsImplementation().TransformUrl(
            "$[http_prefix_server]$[http_host_server]$[http_port_server]/a $[http_prefix_client]$[http_host_client]$[http_port_client]/b", variables))
    End Sub

    <Fact>
    Public Sub AClientOnHttpsGetsTheHttpsPrefix()
        ' SERVER_PORT_SECURE stays 0 while HTTPS is on, which shows that the client prefix follows
        ' HTTPS and not the server's secure flag.
        Dim variables As New System.Collections.Specialized.NameValueCollection() From {
            {"SERVER_NAME", "vault.local"}, {"SERVER_PORT", "8080"}, {"SERVER_PORT_SECURE", "0"}, {"HTTP_HOST", "front.local:444"},
            {"HTTPS", "on"}, {"URL", "/Vault/x.aspx"}, {"SCRIPT_NAME", "/Vault/x.aspx"}}
        Assert.Equal("https://front.local:444/b", New UtilsImplementation().TransformUrl("$[http_prefix_client]$[http_host_client]$[http_port_client]/b", variables))
    End Sub
End Class
