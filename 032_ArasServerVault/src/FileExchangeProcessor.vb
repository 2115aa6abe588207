#Region "Imports"

Imports System.Web.UI
Imports System.Xml
Imports System.Web
Imports System.Web.Caching
Imports System.Security.Cryptography
Imports Aras.Server.Core

#End Region

''' <summary>
''' Runs the file transfer on a pool thread through a begin/end delegate pair that a PageAsyncTask
''' drives. OnBegin must run before OnEnd, because OnEnd ends the delegate that OnBegin stored.
''' </summary>
Friend Class FileExchangeProcessor
	Private ReadOnly _httpContext As HttpContext
       Private _asyncDelegate As AsyncTaskDelegate
	Private ReadOnly _inDom As XmlDocument
	''' <summary>What the transfer threw; the page answers it as a fault (a throw on the pool thread would end the host).</summary>
	Friend TransferError As Exception

       Public Sub New(httpContext As HttpContext, xmlDoc As XmlDocument)
           _httpContext = httpContext
		_inDom = xmlDoc
       End Sub

       Public Sub ExecuteAsyncTask()

           Try
               ' Rewrites AppServerURL from this request's server variables before the transfer.
               ' It is stored back into shared Application state, so later requests see the
               ' rewritten value.
               _httpContext.Application("AppServerURL") = Utils.TransformUrl(CStr(_httpContext.Application("AppServerURL")), _httpContext.Request.ServerVariables)

               Dim belvoVo As Aras.Server.FileExchange.BelvoVo.TruExchangeService = New Aras.Server.FileExchange.BelvoVo.TruExchangeService(_httpContext, _inDom)
               belvoVo.TransferFile()
           Catch ex As Exception
               ' Any failure is logged and kept in TransferError rather than rethrown, so
               ' EndInvoke in OnEnd completes normally.
               System.Diagnostics.Trace.Write("Error transferring files: " + ex.Message)
               TransferError = ex
           End Try
       End Sub

       Public Function OnBegin( _
               ByVal sender As Object, _
               ByVal e As EventArgs, _
               ByVal cb As AsyncCallback, _
               ByVal extraData As Object) As IAsyncResult
           ' The delegate is kept in a field because EndInvoke must be called on the same instance
           ' that began the call.
           _asyncDelegate = New AsyncTaskDelegate(AddressOf ExecuteAsyncTask)
           Return _asyncDelegate.BeginInvoke(cb, extraData)
       End Function

       Public Sub OnEnd(ByVal ar As IAsyncResult)
           _asyncDelegate.EndInvoke(ar)
       End Sub

       Public Sub OnTimeout(ByVal ar As IAsyncResult)

       End Sub

       Protected Delegate Sub AsyncTaskDelegate()

End Class
