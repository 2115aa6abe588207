''' <summary>
''' Indicates a replication error
''' </summary>
<Serializable()> _
Public Class ReplicationException
    Inherits Exception

    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
