Imports Aras.Server.Vault.Interface

''' <summary>
''' Wraps a single vault file, fixed at construction and exposed read-only through VaultFile.
''' </summary>
Friend Class TransactionDataStructure
    Private ReadOnly _file As IVaultFile

    Friend Sub New(ByVal [file] As IVaultFile)
        _file = [file]
    End Sub

    Friend ReadOnly Property VaultFile() As IVaultFile
        Get
            Return _file
        End Get
    End Property
End Class
