''' <summary>
''' Tracks a transaction id with a file-id list that starts empty, a user token and a flag starting
''' False.
''' </summary>
Friend Class InternalTransaction
    Friend ID As String
    Friend filesIDs As List(Of String)
    Friend UserToken As String
    Friend IsImplicit As Boolean

    Friend Sub New(ByVal tranId As String)
        ID = tranId
        filesIDs = New List(Of String)()
        IsImplicit = False
    End Sub
End Class
