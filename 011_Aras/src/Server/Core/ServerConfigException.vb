' Exception that carries a message, and only code in this assembly can create it.
Namespace Server.Core
<Serializable()> _
    Public Class ServerConfigException
    Inherits Exception

    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
End Namespace
