Imports System.Net

''' <summary>
''' Creates brokers exposed only through IAuthenticationBroker, so callers can be given
''' substitutes.
''' </summary>
Class AuthenticationBrokerFactory
    Implements IAuthenticationBrokerFactory
    Public Function CreateBroker(uri As Uri, cookieContainer As CookieContainer) As IAuthenticationBroker Implements IAuthenticationBrokerFactory.CreateBroker
        Return New WrappedAuthenticationBroker(New AuthenticationBroker(uri, cookieContainer))
    End Function
End Class

''' <summary>
''' Forwards token validation to the wrapped broker and owns it: disposing this object disposes
''' the client.
''' </summary>
Class WrappedAuthenticationBroker
    Implements IAuthenticationBroker


    Private ReadOnly Client As AuthenticationBroker
    Public Sub New(brokerClient As AuthenticationBroker)
        Client = brokerClient
    End Sub

    Public Function ValidateFileDownloadTokenAndPromote(fileToken As String, param As FileDownloadParameters, userName As String, userPassword As String) As String Implements IAuthenticationBroker.ValidateFileDownloadTokenAndPromote
        Return Client.ValidateFileDownloadTokenAndPromote(fileToken, param, userName, userPassword)
    End Function

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                Client.Dispose()
            End If
        End If
        ' Set even when called with disposing False, so the client is never disposed after
        ' that.
        disposedValue = True
    End Sub

#Region "IDisposable Support"
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
