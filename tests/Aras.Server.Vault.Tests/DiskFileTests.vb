Imports System.IO
Imports Aras.Server.Vault.Interface
Imports Xunit

''' <summary>A vault file in a temporary vault tree on disk.</summary>
Public Class DiskFileTests
    Implements IDisposable

    ''' <summary>
    ''' The id has 32 characters. Its first character and the next two name the first two folder
    ''' levels, and the remaining 29 name the third level, which is how the paths below are built.
    ''' </summary>
    Private Const FileId As String = "0123456789ABCDEF0123456789ABCDEF"
    ''' <summary>
    ''' Each test instance gets its own root under the temp folder, and Dispose removes it.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "vault-disk-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The root is deleted recursively, and only if a test actually created it.
        If Directory.Exists(_root) Then Directory.Delete(_root, True)
    End Sub

    <Fact>
    Public Sub MovingAFileToTheContainerItIsInKeepsIt()
        ' The path is built by hand as database, then the first character, then the next two, then
        ' the remaining 29, matching the widths that TreeSettings returns.
        Dim folder As String = Path.Combine(_root, "Main", "0", "12", FileId.Substring(3))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "a.txt"), "kept")
        Dim factory As New WrappedDirectoryFactory()
        ' The root directory comes from the factory, and TreeSettings provides the tree widths
        ' through application state.
        Dim vaultFile As New DiskFile("Main", FileId, "a.txt", Nothing, factory.GetInstance(_root), factory, New FileStreamFactory(), New TreeSettings())

        ' Moving a file to the permanent container it already sits in must leave its content where
        ' it was.
        vaultFile.Move(VaultFileContainer.PermanentContainer)
        Assert.Equal("kept", File.ReadAllText(Path.Combine(folder, "a.txt")))
    End Sub

    ''' <summary>The application state a DiskFile reads: the widths of the vault tree's folder levels.</summary>
    Private NotInheritable Class TreeSettings
        Implements IHttpContext, IHttpApplicationState

        ''' <summary>
        ''' Application returns this same object, so DiskFile's reads of application state land on
        ''' Item below.
        ''' </summary>
        Private ReadOnly Property Application() As IHttpApplicationState Implements IHttpContext.Application
            Get
                Return Me
            End Get
        End Property
        ''' <summary>
        ''' Response, Request and Cache are left as Nothing; only application state is answered.
        ''' </summary>
        Private ReadOnly Property Response() As IHttpResponse Implements IHttpContext.Response
        Private ReadOnly Property Request() As IHttpRequest Implements IHttpContext.Request
        Private ReadOnly Property Cache() As System.Web.Caching.Cache Implements IHttpContext.Cache

        Private Sub Lock() Implements IHttpApplicationState.Lock
        End Sub
        Private Sub UnLock() Implements IHttpApplicationState.UnLock
        End Sub
        Default Public Property Item(ByVal key As String) As Object Implements IHttpApplicationState.Item
            Get
                ' Only vault_tree_config has a value, three widths that add up to 32, the length
                ' of the id. Any other key gives Nothing, and assignments are ignored.
                Return If(key = "vault_tree_config", New String() {"1", "2", "29"}, Nothing)
            End Get
            Set(ByVal value As Object)
            End Set
        End Property
        ''' <summary>
        ''' Enumeration is not supported and gives Nothing.
        ''' </summary>
        Private Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub AFileSentWithoutALengthIsDownloadedWhole()
        ' A free port from FtpsServer serves here as a plain HTTP listener.
        Dim url As String = "http://127.0.0.1:" & FtpsServer.FreePort() & "/"
        Dim listener As New System.Net.HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        Try
            ' The answer comes in chunks, with no Content-Length.
            listener.BeginGetContext(Sub(result)
                                         ' The callback handles one request. Sending in chunks
                                         ' leaves out Content-Length, so the download has to read
                                         ' until the stream ends instead of trusting a length.
                                         Dim response As System.Net.HttpListenerResponse = listener.EndGetContext(result).Response
                                         response.SendChunked = True
                                         Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes("sent in chunks")
                                         response.OutputStream.Write(bytes, 0, bytes.Length)
                                         response.Close()
                                     End Sub, Nothing)
            Dim factory As New WrappedDirectoryFactory()
            Dim vaultFile As New DiskFile("Main", FileId, "b.txt", Nothing, factory.GetInstance(_root), factory, New FileStreamFactory(), New TreeSettings())
            Dim utils As New UtilsImplementation()
            ' DownloadFile writes the received bytes into the vault file, which lands in the tree
            ' path derived from the id; the last two arguments are left as Nothing.
            utils.DownloadFile(New Uri(url), vaultFile, Nothing, Nothing)
            Assert.Equal("sent in chunks", File.ReadAllText(Path.Combine(_root, "Main", "0", "12", FileId.Substring(3), "b.txt")))
        Finally
            ' Closing in Finally frees the port even when the download or the assertion fails.
            listener.Close()
        End Try
    End Sub
End Class
