Imports System.Xml.XPath
Imports System.Net
Imports System.Runtime.Serialization

''' <summary>
''' Exception generated when the response is a soap fault
''' </summary>
<Serializable()> _
Public Class SoapFaultException
    Inherits Exception

    Private _status As HttpStatusCode
    Private _xmlDoc As IXPathNavigable

    ''' <summary>
    ''' Soap Fault Code
    ''' </summary>
    Public Property Status() As HttpStatusCode
        Get
            Return _status
        End Get
        Private Set(ByVal value As HttpStatusCode)
            _status = value
        End Set
    End Property

    ''' <summary>
    ''' The XML received
    ''' </summary>
    Public Property XmlDoc() As IXPathNavigable
        Get
            Return _xmlDoc
        End Get
        Private Set(ByVal value As IXPathNavigable)
            _xmlDoc = value
        End Set
    End Property

    ''' <summary>
    ''' Constructor with a description
    ''' </summary>
    ''' <param name="msg">String with the description</param>
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub

    ''' <summary>
    ''' Constructor with a code (httpStatus) and a description
    ''' </summary>
    ''' <param name="msg">String with the description</param>
    ''' <param name="httpStatus">Soap Fault Code</param>
    Public Sub New(ByVal msg As String, ByVal httpStatus As HttpStatusCode)
        MyBase.New(msg)
        Status = httpStatus
    End Sub

    ''' <summary>
    ''' Constructor with a code (httpStatus) and the response
    ''' </summary>
    ''' <param name="xml">The XML received</param>
    ''' <param name="httpStatus">Soap Fault Code</param>
    Public Sub New(ByVal xml As IXPathNavigable, ByVal httpStatus As HttpStatusCode)
        Status = httpStatus
        XmlDoc = xml
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(ByVal msg As String, ByVal innerException As Exception)
        MyBase.New(msg, innerException)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        _status = CType(info.GetInt32("Status"), HttpStatusCode)
        Dim xml As String = info.GetString("XmlDoc")
        If xml IsNot Nothing Then _xmlDoc = New XPathDocument(New System.IO.StringReader(xml))
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("Status", CInt(_status))
        info.AddValue("XmlDoc", If(_xmlDoc Is Nothing, Nothing, _xmlDoc.CreateNavigator().OuterXml))
    End Sub
End Class
