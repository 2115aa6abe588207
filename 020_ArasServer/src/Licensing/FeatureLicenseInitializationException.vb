' Defines a serializable server exception raised when feature licensing fails to initialize. Its
' constructors cover the empty case, a fault string with a fixed SOAP fault code, serialization,
' and wrapping an inner exception.
Imports System.Runtime.Serialization
Imports System.Xml

Namespace Aras.Server.Licensing
    <Serializable()> _
    Public Class FeatureLicenseInitializationException
        Inherits Aras.Server.Core.InnovatorServerException

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal faultString As String)
            ' The fault code is the qualified name "Server.FeatureLicenseInitializationException"
            ' in the "SOAP-ENV" namespace.
            MyBase.new(New XmlQualifiedName("Server.FeatureLicenseInitializationException", "SOAP-ENV"), faultString)
        End Sub

        ''' <summary>
        ''' The formatter calls this when rebuilding a serialized instance.
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.new(info, context)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
