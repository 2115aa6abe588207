''' <summary>
''' Holds the SOAP action, user, password and database that header callbacks copy onto outgoing
''' requests; the constructor stores them unchanged.
''' </summary>
Friend Class HttpHeaderData
    Friend SoapAction As String
    Friend User As String
    Friend Pwd As String
    Friend Db As String

    Friend Sub New(ByVal soap_action As String, ByVal user As String,
                          ByVal pwd As String, ByVal db As String)
        SoapAction = soap_action
        Me.User = user
        Me.Pwd = pwd
        Me.Db = db
    End Sub
End Class
