Imports System.Net

''' <summary>
''' Groups a web request, its body bytes, response callback and caller data; the constructor just
''' stores each argument.
''' </summary>
Friend Class AsyncRequestState
    Friend WReq As HttpWebRequest
    Friend Xml() As Byte
    Friend Rc As ResponseCallback
    Friend Data As Object

    Friend Sub New(ByVal r As HttpWebRequest, ByVal x() As Byte, ByVal aRc As ResponseCallback, ByVal d As Object)
        WReq = r
        Xml = x
        Rc = aRc
        Data = d
    End Sub
End Class
