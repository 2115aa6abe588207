' Defines a serializable server exception for a feature tree that failed to initialize. Four
' constructors cover the empty case, a fault string with a SOAP code, deserialization and wrapping
' an inner exception.
Imports System.Runtime.Serialization
Imports System.Xml

Namespace Aras.Server.Licensing
    <Serializable()> _
    Public Class FeatureTreeInitializationFailedException
        Inherits Aras.Server.Core.InnovatorServerException
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal faultString As String)
            ' Unlike the class name, the fault code "Server.FeatureTreeInitializationFailed" has
            ' no "Exception" suffix; it sits in the "SOAP-ENV" namespace.
            MyBase.new(New XmlQualifiedName("Server.FeatureTreeInitializationFailed", "SOAP-ENV"), faultString)
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.new(info, context)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
