' Server exception for replication failures, always raised with one fixed qualified fault code.
Imports Aras.Server.Core
Imports Aras.IOM
Imports System.Xml

Namespace Aras.Server.Replication
    <Serializable()> _
    Public Class ReplicationException
        Inherits InnovatorServerException
        Friend Shared ReadOnly Property FaultCodeValue() As XmlQualifiedName
            Get
                Return New XmlQualifiedName("Aras.Server.Replication.ReplicationException", "SOAP-ENV")
            End Get
        End Property
        Friend Sub New(ByVal faultString As String)
            MyBase.New(FaultCodeValue, faultString)
        End Sub
        Friend Sub New(ByVal item As Item)
            ' The item's error string becomes the fault message.
            MyBase.New(FaultCodeValue, item.getErrorString())
        End Sub
    End Class

End Namespace
