Imports Xunit

''' <summary>The token the vault signs its calls to the server with.</summary>
Public Class VaultTokenTests
    <Fact>
    Public Sub ATokenMadeTenMinutesAgoIsRefused()
        Dim madeAt As Func(Of DateTime, String) = Function(time)
                                                      Dim timeBytes As Byte() = BitConverter.GetBytes(time.ToBinary())
                                                      Dim randomBytes As Byte() = Guid.NewGuid().ToByteArray()
                                                      Return System.Web.HttpServerUtility.UrlTokenEncode(randomBytes.Select(Function(b, i) CByte(b Xor timeBytes(i Mod 8))).Concat(randomBytes).Concat(timeBytes).ToArray())
                                                  End Function
        Assert.True(Aras.Utils.VaultServerTokenGenerator.CheckToken(madeAt(DateTime.UtcNow)))
        Assert.False(Aras.Utils.VaultServerTokenGenerator.CheckToken(madeAt(DateTime.UtcNow.AddMinutes(-10))))
    End Sub
End Class
