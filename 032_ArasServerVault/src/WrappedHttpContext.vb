Imports System.Web
Imports System.Web.Caching

''' <summary>
''' The wrappers are created once per context and returned on every access.
''' </summary>
Class WrappedHttpContext
    Implements IHttpContext

    ''' <summary>
    ''' Reads context.Application, Request and Response right away, so a null context fails here
    ''' with a NullReferenceException rather than on a later property access.
    ''' </summary>
    Public Sub New(context As HttpContext)
        _context = context
        _application = New WrappedHttpApplicationState(context.Application)
        _request = New WrappedHttpRequest(context.Request)
        _response = New WrappedHttpResponse(context.Response)
    End Sub

    ''' <summary>
    ''' Kept only so Cache can read from the framework context; Application, Request and Response
    ''' are served from the wrappers built in the constructor.
    ''' </summary>
    Private ReadOnly _context As HttpContext
    Private ReadOnly _application As IHttpApplicationState

    Private ReadOnly _request As IHttpRequest

    Private ReadOnly _response As IHttpResponse

    Public ReadOnly Property Application As IHttpApplicationState Implements IHttpContext.Application
        Get
            Return _application
        End Get
    End Property

    ''' <summary>
    ''' Returned unwrapped, as the framework Cache type.
    ''' </summary>
    Public ReadOnly Property Cache As Cache Implements IHttpContext.Cache
        Get
            ' Each read goes back to the underlying HttpContext, unlike the other three
            ' properties, which return stored fields.
            Return _context.Cache
        End Get
    End Property

    ''' <summary>
    ''' Because the backing fields are ReadOnly, Request, Response and Application can't be replaced
    ''' with other wrappers after construction.
    ''' </summary>
    Public ReadOnly Property Request As IHttpRequest Implements IHttpContext.Request
        Get
            Return _request
        End Get
    End Property

    Public ReadOnly Property Response As IHttpResponse Implements IHttpContext.Response
        Get
            Return _response
        End Get
    End Property
End Class
