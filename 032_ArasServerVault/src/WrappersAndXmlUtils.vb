' Adapts the ASP.NET request and response and the System.IO file and directory classes to the
' testing interfaces, each wrapper forwarding its members straight to the object it holds, and
' supplies shared SOAP helpers. XmlUtils builds and reads SOAP 1.1 envelopes: MakeFault uses
' CreateXmlDocument and MakeBody to produce a full fault document, HasFault and GetFaultString
' read one back, the item-property helpers read and edit child elements of an item node, and
' XmlDocumentToResponse writes a document to an IHttpResponse. The module also declares the
' notification kind enum and the callback type for asynchronous replies.
Imports System.IO
Imports System.Xml
Imports System.Web

#Region "Interfaces and classes used for unit tests"
''' <summary>
''' Pure pass-through adapter: every IHttpResponse member reads or writes the same member of the
''' wrapped ASP.NET response, with no buffering or extra logic.
''' </summary>
Class WrappedHttpResponse
    Implements IHttpResponse
    Private ReadOnly _response As System.Web.HttpResponse

    Sub New(ByVal response As System.Web.HttpResponse)
        ' Rejects a null response at construction with ArgumentException, so no forwarding member
        ' below needs its own null check.
        If (response Is Nothing) Then Throw New ArgumentException("Response can't be null")
        _response = response
    End Sub

#Region "IHttpResponse Members"
    Sub AddHeader(ByVal name As System.String, ByVal value As System.String) Implements IHttpResponse.AddHeader
        _response.AddHeader(name, value)
    End Sub

    Sub AppendHeader(ByVal name As System.String, ByVal value As System.String) Implements IHttpResponse.AppendHeader
        _response.AppendHeader(name, value)
    End Sub

    Property Charset() As System.String Implements IHttpResponse.Charset
        Get
            Return _response.Charset
        End Get
        Set(ByVal value As System.String)
            _response.Charset = value
        End Set
    End Property

    Sub Clear() Implements IHttpResponse.Clear
        _response.Clear()
    End Sub

    Sub ClearHeaders() Implements IHttpResponse.ClearHeaders
        _response.ClearHeaders()
    End Sub

    Property ContentType() As System.String Implements IHttpResponse.ContentType
        Get
            Return _response.ContentType
        End Get
        Set(ByVal value As System.String)
            _response.ContentType = value
        End Set
    End Property

    Property Expires() As System.Int32 Implements IHttpResponse.Expires
        Get
            Return _response.Expires
        End Get
        Set(ByVal value As System.Int32)
            _response.Expires = value
        End Set
    End Property

    Sub Flush() Implements IHttpResponse.Flush
        _response.Flush()
    End Sub

    Property Output() As System.IO.TextWriter Implements IHttpResponse.Output
        Get
            Return _response.Output
        End Get
        Set(ByVal value As System.IO.TextWriter)
            _response.Output = value
        End Set
    End Property

    Property StatusCode() As System.Int32 Implements IHttpResponse.StatusCode
        Get
            Return _response.StatusCode
        End Get
        Set(ByVal value As System.Int32)
            _response.StatusCode = value
        End Set
    End Property

    Sub TransmitFile(ByVal fileName As String, ByVal offset As Long, ByVal length As Long) Implements IHttpResponse.TransmitFile
        ' Forwards the byte range as given, so range checks against the file length are up to the
        ' caller.
        _response.TransmitFile(fileName, offset, length)
    End Sub
#End Region
End Class

''' <summary>
''' Pass-through adapter for the ASP.NET request; every collection returned is the live collection
''' of that request.
''' </summary>
Class WrappedHttpRequest
    Implements IHttpRequest

    Private ReadOnly _request As System.Web.HttpRequest

    Sub New(ByVal request As System.Web.HttpRequest)
        If (request Is Nothing) Then Throw New ArgumentException("Request can't be null")
        _request = request
    End Sub

#Region "IHttpRequest Members"

    ReadOnly Property Files() As System.Web.HttpFileCollectionBase Implements IHttpRequest.Files
        Get
            ' Each read builds a new HttpFileCollectionWrapper over the same uploaded files, so
            ' two reads return different objects that show the same contents.
            Return New HttpFileCollectionWrapper(_request.Files)
        End Get
    End Property

    ReadOnly Property Form() As System.Collections.Specialized.NameValueCollection Implements IHttpRequest.Form
        Get
            Return _request.Form
        End Get
    End Property

    ReadOnly Property Headers() As System.Collections.Specialized.NameValueCollection Implements IHttpRequest.Headers
        Get
            Return _request.Headers
        End Get
    End Property

    ReadOnly Property Params() As System.Collections.Specialized.NameValueCollection Implements IHttpRequest.Params
        Get
            Return _request.Params
        End Get
    End Property

    ReadOnly Property QueryString() As System.Collections.Specialized.NameValueCollection Implements IHttpRequest.QueryString
        Get
            Return _request.QueryString
        End Get
    End Property

    ReadOnly Property ServerVariables() As System.Collections.Specialized.NameValueCollection Implements IHttpRequest.ServerVariables
        Get
            Return _request.ServerVariables
        End Get
    End Property

    ReadOnly Property HttpMethod() As String Implements IHttpRequest.HttpMethod
        Get
            Return _request.HttpMethod
        End Get
    End Property

    ReadOnly Property InputStream() As System.IO.Stream Implements IHttpRequest.InputStream
        Get
            Return _request.InputStream
        End Get
    End Property

    ReadOnly Property Url() As System.Uri Implements IHttpRequest.Url
        Get
            Return _request.Url
        End Get
    End Property

    ReadOnly Property HttpRequest() As System.Web.HttpRequest Implements IHttpRequest.HttpRequest
        Get
            ' Hands out the wrapped request itself, for callers that need members the interface
            ' does not cover.
            Return _request
        End Get
    End Property

#End Region
End Class

Class WrappedDirectoryFactory
    Implements IDirectoryInfoFactory

    ''' <summary>
    ''' Only builds a wrapper; creating a DirectoryInfo does not check the disk, so a missing path
    ''' is reported later through Exists.
    ''' </summary>
    Public Function GetInstance(ByVal path As String) As IDirectoryInfo Implements IDirectoryInfoFactory.GetInstance
        Return New WrappedDirectoryInfo(path)
    End Function
End Class

Class WrappedDirectoryInfo
    Implements IDirectoryInfo

    Private ReadOnly _directoryInfo As System.IO.DirectoryInfo

    Sub New(ByVal path As String)
        _directoryInfo = New DirectoryInfo(path)
    End Sub

    ''' <summary>
    ''' Wraps the given DirectoryInfo as is; GetDirectories and Parent use this overload to wrap
    ''' objects the framework already returned.
    ''' </summary>
    Sub New(ByVal directoryInfo As DirectoryInfo)
        _directoryInfo = directoryInfo
    End Sub

#Region "IDirectoryInfo Members"

    ReadOnly Property Exists() As Boolean Implements IDirectoryInfo.Exists
        Get
            Return _directoryInfo.Exists
        End Get
    End Property

    ReadOnly Property Name() As String Implements IDirectoryInfo.Name
        Get
            Return _directoryInfo.Name
        End Get
    End Property

    ReadOnly Property FullName() As String Implements IDirectoryInfo.FullName
        Get
            Return _directoryInfo.FullName
        End Get
    End Property

    ReadOnly Property Parent() As IDirectoryInfo Implements IDirectoryInfo.Parent
        Get
            ' A new wrapper is built on each read. For a root directory the framework's Parent is
            ' Nothing, and that Nothing is still wrapped, so the result's members will fail there.
            Return New WrappedDirectoryInfo(_directoryInfo.Parent)
        End Get
    End Property

    Function GetFiles() As IFileInfo() Implements IDirectoryInfo.GetFiles
        Dim fileInfos As System.IO.FileInfo() = _directoryInfo.GetFiles()
        ' VB array bounds are upper indexes, so Length - 1 yields exactly Length slots: 3 files
        ' give upper bound 2 and indexes 0 to 2; an empty directory gives -1 and a zero-length
        ' array.
        Dim files As IFileInfo() = New WrappedFileInfo(fileInfos.Length - 1) {}

        For i = 0 To fileInfos.Length - 1
            files(i) = New WrappedFileInfo(fileInfos(i))
        Next

        Return files
    End Function

    Function GetDirectories() As IDirectoryInfo() Implements IDirectoryInfo.GetDirectories
        Dim directoryInfos As DirectoryInfo() = _directoryInfo.GetDirectories
        ' Sized the same way as in GetFiles: n subdirectories give upper bound n - 1, and none
        ' gives an empty array.
        Dim dirs As IDirectoryInfo() = New WrappedDirectoryInfo(directoryInfos.Length - 1) {}

        For i = 0 To directoryInfos.Length - 1
            dirs(i) = New WrappedDirectoryInfo(directoryInfos(i))
        Next

        Return dirs
    End Function

    Sub Create() Implements IDirectoryInfo.Create
        _directoryInfo.Create()
    End Sub

    Sub Delete() Implements IDirectoryInfo.Delete
        ' Uses the non-recursive Delete, so the framework throws if the directory still holds
        ' files or subdirectories.
        _directoryInfo.Delete()
    End Sub

#End Region
End Class

Class WrappedFileInfo
    Implements IFileInfo

    Private ReadOnly _fileInfo As System.IO.FileInfo

    Sub New(ByVal path As String)
        _fileInfo = New System.IO.FileInfo(path)
    End Sub

    Sub New(ByVal fileInfo As System.IO.FileInfo)
        _fileInfo = fileInfo
    End Sub

#Region "IFileInfo Members"

    ReadOnly Property Exists() As Boolean Implements IFileInfo.Exists
        Get
            Return _fileInfo.Exists
        End Get
    End Property

    ReadOnly Property Name() As String Implements IFileInfo.Name
        Get
            Return _fileInfo.Name
        End Get
    End Property

    ReadOnly Property FullName() As String Implements IFileInfo.FullName
        Get
            Return _fileInfo.FullName
        End Get
    End Property

    ReadOnly Property Length() As Long Implements IFileInfo.Length
        Get
            Return _fileInfo.Length
        End Get
    End Property

    Sub MoveTo(ByVal destFileName As String) Implements IFileInfo.MoveTo
        ' Relocates the underlying file; afterwards the wrapped FileInfo refers to the new
        ' location.
        _fileInfo.MoveTo(destFileName)
    End Sub

    Sub Delete() Implements IFileInfo.Delete
        _fileInfo.Delete()
    End Sub

#End Region
End Class

Class XmlLoader
    Implements IXmlLoader

    Sub Load(ByVal document As XmlDocument, ByVal stream As System.IO.Stream) Implements IXmlLoader.Load
        ' Clearing the resolver before Load keeps the parser from fetching external DTDs or
        ' entities that the incoming stream refers to.
        document.XmlResolver = Nothing
        document.Load(stream)
    End Sub
End Class
#End Region

#Region "XML helpers"

Class XmlUtils

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Starts from the Aras.Net helper's document and then keeps whitespace text nodes, so content
    ''' loaded and saved again keeps its original spacing.
    ''' </summary>
    Friend Shared Function CreateXmlDocument() As XmlDocument
        Dim doc As XmlDocument = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument()
        doc.PreserveWhitespace = True
        Return doc
    End Function

    ''' <summary>
    ''' Builds Envelope and Body in the SOAP 1.1 namespace with the SOAP-ENV prefix and returns Body
    ''' for the caller to fill. An existing root is replaced and dropped, not moved inside Body: a
    ''' document whose root is Item ends up holding only an empty envelope.
    ''' </summary>
    Friend Shared Function MakeBody(ByVal xmlDom As XmlDocument) As XmlElement
        Dim envelope As XmlElement = xmlDom.CreateElement("SOAP-ENV", "Envelope", "http://schemas.xmlsoap.org/soap/envelope/")
        Dim body As XmlElement = DirectCast(envelope.AppendChild(xmlDom.CreateElement("SOAP-ENV", "Body", "http://schemas.xmlsoap.org/soap/envelope/")), XmlElement)

        If xmlDom.DocumentElement IsNot Nothing Then
            xmlDom.ReplaceChild(envelope, xmlDom.DocumentElement)
        Else
            xmlDom.AppendChild(envelope)
        End If

        Return body
    End Function

    ''' <summary>
    ''' Returns a new document shaped as Envelope, Body, Fault, holding faultcode SOAP-ENV:Server,
    ''' the faultstring, and a detail element with legacy_detail and legacy_faultactor in the
    ''' Innovator fault namespace under the af prefix.
    ''' </summary>
    Friend Shared Function MakeFault(ByVal errorMessage As String, ByVal needAppendStack As Boolean) As XmlDocument
        Dim doc As XmlDocument = CreateXmlDocument()
        Dim body As XmlElement = MakeBody(doc)
        Dim fault As XmlElement = DirectCast(body.AppendChild(doc.CreateElement("SOAP-ENV", "Fault", "http://schemas.xmlsoap.org/soap/envelope/")), XmlElement)

        ' Declares the af prefix on Fault as a namespace attribute; the detail children below are
        ' created in the same namespace, so they serialize with that prefix.
        Dim faultNamespace As XmlAttribute = doc.CreateAttribute("xmlns:af")
        faultNamespace.InnerText = "http://www.aras.com/InnovatorFault"
        fault.SetAttributeNode(faultNamespace)

        Dim faultCode As XmlElement = doc.CreateElement("faultcode")
        ' The SOAP-ENV prefix in this value resolves through the declaration MakeBody put on the
        ' envelope.
        faultCode.InnerText = "SOAP-ENV:Server"
        fault.AppendChild(faultCode)

        Dim faultString As XmlElement = doc.CreateElement("faultstring")
        ' A null message becomes an empty faultstring element rather than leaving the text unset.
        faultString.InnerText = If(String.IsNullOrEmpty(errorMessage), "", errorMessage)
        fault.AppendChild(faultString)

        Dim detail As XmlElement = doc.CreateElement("detail")
        Dim legacyDetail As XmlElement = DirectCast(detail.AppendChild(doc.CreateElement("af", "legacy_detail", faultNamespace.InnerText)), XmlElement)
        legacyDetail.InnerText = errorMessage
        detail.AppendChild(legacyDetail)

        Dim legacyFaultActor As XmlElement = DirectCast(detail.AppendChild(doc.CreateElement("af", "legacy_faultactor", faultNamespace.InnerText)), XmlElement)
        If needAppendStack Then
            ' Environment.StackTrace captures the stack at this call, meaning where MakeFault was
            ' invoked, not the trace of any exception that led here.
            legacyFaultActor.InnerText = System.Environment.StackTrace
        End If
        detail.AppendChild(legacyFaultActor)

        fault.AppendChild(detail)

        Return doc
    End Function

    ''' <summary>
    ''' Matches Envelope, Body and Fault by local name in either the SOAP 1.1 namespace or no
    ''' namespace. With ignoreZeroFaultCode set, only a Fault with a faultcode child whose text is
    ''' not 0 counts: faultcode 0 gives False, SOAP-ENV:Server gives True, and a Fault with no
    ''' faultcode child also gives False.
    ''' </summary>
    Friend Shared Function HasFault(ByVal dom As XmlDocument, ByVal ignoreZeroFaultCode As Boolean) As Boolean
        Dim result As Boolean

        If ignoreZeroFaultCode Then
            result = dom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Fault' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')][faultcode!='0']") IsNot Nothing
        Else
            result = dom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Fault' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]") IsNot Nothing
        End If

        Return result
    End Function

    Friend Shared Function GetFaultString(ByVal dom As XmlDocument) As String
        ' Takes the first faultstring under the first matching Fault, and returns an empty string
        ' rather than Nothing when there is no fault, so callers can use the result directly in
        ' messages.
        Dim faultStringNode As XmlNode = dom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Fault' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/faultstring")
        Dim result As String

        If faultStringNode Is Nothing Then
            result = ""
        Else
            result = faultStringNode.InnerText
        End If

        Return result
    End Function

    ''' <summary>
    ''' propertyName is an XPath relative to item. Returns Nothing when the property is absent, the
    ''' id of a nested Item when there is one, and otherwise the text: an owner holding an Item with
    ''' id A1 yields A1, and a name holding x yields x. A nested Item without an id yields an empty
    ''' string.
    ''' </summary>
    Friend Shared Function GetItemProperty(ByVal item As XmlElement, ByVal propertyName As String) As String
        Dim prop As XmlNode = item.SelectSingleNode(propertyName)
        If prop Is Nothing Then
            Return Nothing
        End If

        Dim propItem As XmlElement = DirectCast(prop.SelectSingleNode("./Item"), XmlElement)
        If propItem Is Nothing Then
            Return prop.InnerText
        End If

        Return propItem.GetAttribute("id")
    End Function

    ''' <summary>
    ''' Removes only the first match, and RemoveChild needs that match to be a direct child of item,
    ''' so propertyName should name a child element, not a deeper path.
    ''' </summary>
    Friend Shared Sub RemoveItemProperty(ByVal item As XmlNode, ByVal propertyName As String)
        Dim prop As XmlNode = item.SelectSingleNode(propertyName)
        If prop IsNot Nothing Then
            item.RemoveChild(prop)
        End If
    End Sub

    ''' <summary>
    ''' When the property is missing it is created with propertyName as the element name, so that
    ''' argument must be a plain name there. doc must own item, and setting InnerText replaces any
    ''' nested Item element with the text.
    ''' </summary>
    Friend Shared Sub SetItemProperty(ByVal doc As XmlDocument, ByVal item As XmlNode, ByVal propertyName As String, ByVal propertyValue As String)
        Dim prop As XmlNode = item.SelectSingleNode(propertyName)
        If prop Is Nothing Then
            prop = doc.CreateElement(propertyName)
            prop = item.AppendChild(prop)
        End If
        prop.InnerText = propertyValue
    End Sub

    Friend Shared Sub XmlDocumentToResponse(ByVal xmlDoc As XmlDocument, ByVal response As IHttpResponse)
        Dim settings As New XmlWriterSettings()
        ' Leaves out the XML declaration so only the envelope goes to the response; setting the
        ' content type is left to the caller.
        settings.OmitXmlDeclaration = True

        ' Disposing the writer flushes it, and by default XmlWriter does not close the underlying
        ' TextWriter, so the response output stays usable afterwards.
        Using writer As XmlWriter = XmlWriter.Create(response.Output, settings)
            xmlDoc.Save(writer)
        End Using
    End Sub

End Class

#End Region

#Region "Asynchronous communication classes"

Enum NotificationEventType
    onDemand
    onChange
End Enum

''' <summary>
''' Signature of the callback that IUtilsImplementation.SendAsyncRequest takes to deliver a reply;
''' the whole reply state arrives as a single AsyncResponseState argument.
''' </summary>
Delegate Sub ResponseCallback(ByVal result As AsyncResponseState)
#End Region
