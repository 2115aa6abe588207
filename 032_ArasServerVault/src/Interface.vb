' Defines the seams that let server code run against substitutes in unit tests: HTTP context,
' request, response and application state; directory and file access; stream creation; the
' authentication broker and its factory; general request utilities; and XML loading. Factory
' interfaces hand out the other abstractions, so callers obtain directories, streams and brokers
' through an interface rather than constructing them. A second group, in the Interface namespace,
' describes a vault file, the containers it can live in, how a container is cleaned, and whether a
' file stream is opened for reading or writing.
Imports Aras.Net

#Region "Interfaces and Classes used for Unit Testing"

Interface IHttpContext
    ReadOnly Property Application() As IHttpApplicationState
    ReadOnly Property Response() As IHttpResponse
    ReadOnly Property Request() As IHttpRequest
    ''' <summary>
    ''' Cache is the concrete ASP.NET cache type, not an abstraction, so code that uses it still
    ''' needs a real cache instance.
    ''' </summary>
    ReadOnly Property Cache() As System.Web.Caching.Cache

End Interface

''' <summary>
''' Shared across requests: a read-modify-write of Item should be wrapped in a Lock/UnLock pair, and
''' each Lock must be matched by UnLock or other requests stay blocked.
''' </summary>
Interface IHttpApplicationState
    Inherits System.Collections.IEnumerable

    Sub Lock()
    Sub UnLock()

    Default Property Item(ByVal key As String) As Object

End Interface

Interface IHttpResponse

    Property Charset() As String
    Property ContentType() As String

    Property Expires() As Integer

    Property Output() As System.IO.TextWriter

    Sub AddHeader(ByVal name As System.String, ByVal value As System.String)
    Sub AppendHeader(ByVal name As System.String, ByVal value As System.String)
    Sub Clear()
    Sub ClearHeaders()

    Sub Flush()
    Property StatusCode() As Int32
    ''' <summary>
    ''' Sends only the byte range from offset for length bytes of the named file, which supports
    ''' partial or resumed downloads.
    ''' </summary>
    Sub TransmitFile(ByVal fileName As String, ByVal offset As Long, ByVal length As Long)
End Interface

Interface IHttpRequest
    ReadOnly Property Files() As System.Web.HttpFileCollectionBase
    ReadOnly Property Form() As System.Collections.Specialized.NameValueCollection
    ReadOnly Property Headers() As System.Collections.Specialized.NameValueCollection
    ReadOnly Property Params() As System.Collections.Specialized.NameValueCollection
    ReadOnly Property QueryString() As System.Collections.Specialized.NameValueCollection
    ReadOnly Property ServerVariables() As System.Collections.Specialized.NameValueCollection

    ReadOnly Property HttpMethod() As String
    ReadOnly Property InputStream() As System.IO.Stream
    ReadOnly Property Url() As System.Uri
    ''' <summary>
    ''' Exposes the underlying concrete request, so any code that reads it cannot be driven by a
    ''' substitute through this interface alone.
    ''' </summary>
    ReadOnly Property HttpRequest() As System.Web.HttpRequest

End Interface

Interface IDirectoryInfoFactory
    ''' <summary>
    ''' Takes a path and returns a directory abstraction, letting tests hand back directories that
    ''' exist only in memory.
    ''' </summary>
    Function GetInstance(ByVal path As String) As IDirectoryInfo
End Interface

Interface IDirectoryInfo
    ReadOnly Property Exists() As Boolean

    ReadOnly Property Name() As String
    ReadOnly Property FullName() As String
    ReadOnly Property Parent() As IDirectoryInfo

    ''' <summary>
    ''' Returns wrapped entries, so callers work only with IFileInfo and IDirectoryInfo and never
    ''' with the System.IO types.
    ''' </summary>
    Function GetFiles() As IFileInfo()
    Function GetDirectories() As IDirectoryInfo()

    Sub Create()
    Sub Delete()
End Interface

Interface IFileInfo
    ReadOnly Property Exists() As Boolean

    ReadOnly Property Name() As String
    ReadOnly Property FullName() As String

    ReadOnly Property Length() As Long

    Sub MoveTo(ByVal destFileName As String)
    Sub Delete()
End Interface

Public Interface IFileStreamFactory
    Function GetFileStream(ByVal path As String, ByVal mode As System.IO.FileMode, ByVal access As System.IO.FileAccess) As System.IO.Stream
End Interface

''' <summary>
''' Inherits IDisposable, so each broker returned by the factory belongs to its caller and should be
''' disposed, for example in a Using block.
''' </summary>
Interface IAuthenticationBroker
    Inherits IDisposable

    Function ValidateFileDownloadTokenAndPromote(ByVal fileToken As String, ByVal param As FileDownloadParameters, ByVal userName As String, ByVal _userPassword As String) As String
End Interface

Interface IAuthenticationBrokerFactory
    ''' <summary>
    ''' The cookie container passed in is used by the broker it creates, which lets cookies carry
    ''' over between the broker and the caller's other requests.
    ''' </summary>
    Function CreateBroker(ByVal uri As Uri, ByVal cookieContainer As System.Net.CookieContainer) As IAuthenticationBroker
End Interface

''' <summary>
''' Lets a caller add or change headers on an outgoing HttpWebRequest before it is sent, receiving a
''' caller-supplied data object alongside the request.
''' </summary>
Delegate Sub SetHttpHeadersCallback(ByVal request As System.Net.HttpWebRequest, ByVal data As Object)

Interface IUtilsImplementation
    Function TransformUrl(ByVal inputUrl As String, ByVal table As System.Collections.Specialized.NameValueCollection) As String
    Function SendSyncRequest(ByVal url As Uri, ByVal aml As String, ByVal cookieContainerProvider As ICookieContainerProvider, ByVal shcallback As SetHttpHeadersCallback, ByVal data As Object) As System.Xml.XmlDocument
    ''' <summary>
    ''' Returns at once; the reply goes to responseCallback. A timeout of 0 is the default when the
    ''' argument is left out.
    ''' </summary>
    Sub SendAsyncRequest(ByVal url As Uri, ByVal aml As String, ByVal cookieContainerProvider As ICookieContainerProvider, ByVal responseCallback As ResponseCallback, ByVal shcallback As SetHttpHeadersCallback, ByVal data As Object, Optional ByVal timeout As Integer = 0)
    Sub DownloadFile(ByVal url As System.Uri, ByVal vf As [Interface].IVaultFile, ByVal shcallback As SetHttpHeadersCallback, ByVal data As Object)
    Sub SetStandardHeaders(ByVal wReq As System.Net.HttpWebRequest, ByVal soapAction As String, ByVal user As String, ByVal pwd As String, ByVal db As String, ByVal userToken As String)
    Function GenerateDownloadKey(ByVal fileId As String, ByVal fileName As String) As String
    Function GenerateMd5(ByVal seed As String) As String
    ''' <summary>
    ''' Returns an array of content-type entries for the file name, using the context, cookie
    ''' provider, database name and header callback for its request.
    ''' </summary>
    Function GetFileTypeInfo(ByVal fileName As String, ByVal context As IHttpContext, ByVal ccProvider As ICookieContainerProvider, ByVal dbName As String, ByVal callback As SetHttpHeadersCallback, ByVal cbdata As Object) As ContentTypeInfo()
End Interface

Interface IXmlLoader
    Sub Load(ByVal document As System.Xml.XmlDocument, ByVal stream As System.IO.Stream)
End Interface
#End Region

#Region "Other Interface declarations"
Namespace [Interface]

    ''' <summary>
    ''' Chooses what CleanContainer-style cleanup removes: everything, only the given file, or
    ''' everything except that file.
    ''' </summary>
    Enum ContainerCleanMode
        All
        TheFile
        AllButTheFile
    End Enum

    Interface IVaultFile
        ReadOnly Property Name() As String
        ReadOnly Property Id() As String
        ReadOnly Property Exists() As Boolean
        ReadOnly Property Length() As Long

        ''' <summary>
        ''' The target is picked by container kind rather than by a path, so where each container
        ''' lives on disk is left to the implementation.
        ''' </summary>
        Sub Save(ByVal [file] As System.Web.HttpPostedFileBase, ByVal directory As VaultFileContainer)

        ''' <summary>
        ''' Writes the byte range from offset for length bytes to the response, matching
        ''' IHttpResponse.TransmitFile.
        ''' </summary>
        Sub Transmit(ByVal response As IHttpResponse, ByVal offset As Long, ByVal length As Long)

        Sub CopyFrom(ByVal vaultFile As IVaultFile)

        Sub Rename(ByVal newName As String)

        Sub Move(ByVal targetContainer As VaultFileContainer)

        ''' <summary>
        ''' Two overloads: one moves into a container by kind, the other onto the location of
        ''' another vault file.
        ''' </summary>
        Sub Move(ByVal targetVaultFile As IVaultFile)

        Function GetFileStream(ByVal mode As StreamMode) As System.IO.Stream

        Sub CleanContainer()

    End Interface

    Enum StreamMode
        Read
        Write
    End Enum

    ''' <summary>
    ''' Values are explicit and run 0, 1, 2, 4 with no member for 3, so any stored or compared
    ''' number keeps its meaning even if members are reordered.
    ''' </summary>
    Enum VaultFileContainer
        PermanentContainer = 0
        RecycleBin = 1
        TransactionDirectory = 2
        FailedTransactionsDirectory = 4
    End Enum

End Namespace
#End Region
