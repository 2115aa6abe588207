Imports Aras.Server.Vault
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.Web.Configuration

Namespace Global.Aras.Utils
Module VaultServerTokenGenerator

    ' Seconds a token is accepted after it is made: the vault makes a new one for each request as it sends it.
    Private Const TokenTimeout As Integer = 100

    Public Function GenerateToken() As String
        Dim currentTimeBytes As Byte() = BitConverter.GetBytes(DateTime.UtcNow.ToBinary())
        Dim randomBytes As Byte() = Guid.NewGuid().ToByteArray()
        Dim tokenBlop As Byte() = XorEncryptDecrypt(randomBytes, currentTimeBytes).Concat(randomBytes).Concat(currentTimeBytes).ToArray()
        Return HttpServerUtility.UrlTokenEncode(tokenBlop)
    End Function

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")> Public Function CheckToken(token As String) As Boolean
        Try
            'backwards conversion with decryption
            Dim token64 = HttpServerUtility.UrlTokenDecode(token)
            Dim timeBytes = token64.Skip(32).ToArray
            Dim storedGuid = New Guid(token64.Take(16).ToArray)
            Dim computedGuid = New Guid(XorEncryptDecrypt(token64.Skip(16).Take(16), timeBytes).ToArray)

            Return storedGuid = computedGuid AndAlso (DateTime.UtcNow - DateTime.FromBinary(BitConverter.ToInt64(timeBytes, 0))).TotalSeconds <= TokenTimeout
        Catch ex As Exception
            'any problem with converting something => bad token
            Return False
        End Try
    End Function

    Private Function XorEncryptDecrypt(input As IEnumerable(Of Byte), pattern As IList(Of Byte)) As IEnumerable(Of Byte)
        Return input.Select(Function(b, i) CByte(b Xor pattern.Item(i Mod pattern.Count)))
    End Function
End Module
End Namespace
