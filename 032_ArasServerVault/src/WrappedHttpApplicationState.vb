' Adapts HttpApplicationState to IHttpApplicationState by forwarding locking, keyed reads and
' writes, and enumeration to the wrapped instance.
Imports System.Collections
Imports System.Web

Class WrappedHttpApplicationState
    Implements IHttpApplicationState
    Public Sub New(application As HttpApplicationState)
        _application = application
    End Sub

    Public Sub Lock() Implements IHttpApplicationState.Lock
        _application.Lock()
    End Sub

    Public Sub UnLock() Implements IHttpApplicationState.UnLock
        _application.UnLock()
    End Sub

    Private ReadOnly _application As HttpApplicationState

    ''' <summary>
    ''' Implements the interface's Item under the name Indexer, passing keys straight through.
    ''' </summary>
    Public Property Indexer(key As String) As Object Implements IHttpApplicationState.Item
        Get
            Return _application.Item(key)
        End Get
        Set(value As Object)
            _application.Item(key) = value
        End Set
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IHttpApplicationState.GetEnumerator
        Return _application.GetEnumerator()
    End Function
End Class
