' Verifies signed update content against an RSA public key embedded in the assembly. The key is
' loaded once, when the class is first used. Verify then checks a Base64 signature over the UTF-8
' bytes of the content, using SHA-1.
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.IO
Imports System.Xml.Serialization
Imports System.Text

Namespace Common.Cryptography
  ''' <summary>
  ''' Provides methods for digital signature RSA algorithm.
  ''' </summary>
  Friend Class RSACryptoHelper
    ''' <summary>
    ''' The initializer runs InitializeCryptoProvider, which also sets _deserializerRsaParameters.
    ''' That field has no initializer of its own, so the value set there is kept.
    ''' </summary>
    Private Shared _cryptoProvider As RSACryptoServiceProvider = InitializeCryptoProvider()
    Private Shared _deserializerRsaParameters As XmlSerializer

    Private Sub New()
    End Sub

    Private Shared Function InitializeCryptoProvider() As RSACryptoServiceProvider
      _cryptoProvider = New RSACryptoServiceProvider()
      _deserializerRsaParameters = New XmlSerializer(GetType(RSAParameters))

      Dim executingAssembly As Assembly = Reflection.Assembly.GetExecutingAssembly()

      Dim parameters As RSAParameters
      Using stream As Stream = executingAssembly.GetManifestResourceStream("public_key")
        Dim rsa As Object = _deserializerRsaParameters.Deserialize(stream)
        ' A Nothing deserialization result imports empty parameters instead of failing here.
        parameters = If(rsa Is Nothing, New RSAParameters(), DirectCast(rsa, RSAParameters))
        _cryptoProvider.ImportParameters(parameters)
      End Using
      Return _cryptoProvider
    End Function

    Friend Shared Function Verify(ByVal info As Service.UpdateInfo) As Boolean
      If String.IsNullOrEmpty(info.signature) Then Return False
      ' A signature that is not valid Base64 throws FormatException. Only a missing or empty
      ' signature returns False.
      Dim signature() As Byte = Convert.FromBase64String(info.signature)
      Dim dataBytes() As Byte = Encoding.UTF8.GetBytes(info.content)

      Dim isVerified As Boolean
      Using hashAlgorithm As New SHA1CryptoServiceProvider

        isVerified = _cryptoProvider.VerifyData(dataBytes, hashAlgorithm, signature)
      End Using
      Return isVerified
    End Function
  End Class
End Namespace
