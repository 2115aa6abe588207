''' <summary>
''' Provides various methods for retrieving the correct vault file based
''' on the currently-selected vault server.
''' </summary>
Friend NotInheritable Class VaultFactory
	''' <summary>
	''' Returns a vault file from the default vault server.
	''' </summary>
	''' <param name="fileId">The file ID.</param>
       Friend Shared Function CreateFile(ByVal dbName As String, ByVal fileId As String, ByVal server As VaultServer, Optional ByVal fileName As String = Nothing, Optional ByVal transactionId As String = Nothing) As [Interface].IVaultFile
           ' Always a disk-backed file. Without a fileName, the name is discovered from the
           ' file's containers, which throws if none holds exactly one file.
           Return New DiskFile(dbName, fileId, fileName, transactionId, server.DirectoryFactory, server.FileStreamFactory, server.Context)
       End Function

       ''' <summary>
       ''' Only shared members are used, so no instances are created.
       ''' </summary>
       Private Sub New()
       End Sub
End Class
