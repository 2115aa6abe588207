Imports System.Xml

''' <summary>
''' Pairs caller data with an XML document; the constructor simply stores both.
''' </summary>
Friend Class AsyncResponseState
    Friend Data As Object
    Friend Doc As XmlDocument

    Friend Sub New(ByVal aData As Object, ByVal aDoc As XmlDocument)
        Data = aData
        Doc = aDoc
    End Sub
End Class
