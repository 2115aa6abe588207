' Defines a serializable server exception for feature license type errors. It offers the same four
' constructor shapes as the other licensing exceptions, and only the fault-string form sets a SOAP
' fault code.
Imports System.Runtime.Serialization
Imports System.Xml

Namespace Aras.Server.Licensing
    <Serializable()> _
    Public Class FeatureLicenseTypeException
        Inherits Aras.Server.Core.InnovatorServerException

        Public Sub New()
            MyBase.new()
        End Sub

        Public Sub New(ByVal faultString As String)
            ' The fault code is "Server.FeatureLicenseTypeException" in the "SOAP-ENV" namespace.
            MyBase.new(New XmlQualifiedName("Server.FeatureLicenseTypeException", "SOAP-ENV"), faultString)
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.new(info, context)
        End Sub

        ''' <summary>
        ''' Wraps a cause without setting any fault code here.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
