''' <summary>
''' Store File type info coming from the innovator.
''' </summary>
''' <remarks>
''' Values which come from the innovator.<br></br>
''' <seealso cref="Utils.GetFileTypeInfo(String, IHttpContext, Aras.Net.ICookieContainerProvider, String, SetHttpHeadersCallback, Object)"></seealso>
''' </remarks>
Friend Class ContentTypeInfo
    Private ReadOnly _ext As String
    Private ReadOnly _typeId As String
    Private ReadOnly _mime As String

    Friend Sub New(ByVal extention As String, ByVal fileTypeId As String, ByVal mimeType As String)
        _ext = extention
        _typeId = fileTypeId
        _mime = mimeType
    End Sub

    Friend ReadOnly Property Extention() As String
        Get
            Return _ext
        End Get
    End Property

    Friend ReadOnly Property FileTypeId() As String
        Get
            Return _typeId
        End Get
    End Property

    Friend ReadOnly Property MimeType() As String
        Get
            Return _mime
        End Get
    End Property
End Class
