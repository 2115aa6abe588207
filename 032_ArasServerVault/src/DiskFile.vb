' Stores vaulted files on disk and finds them again, each file in its own container directory
' built from the database name and segments of the file ID cut to the lengths in the tree
' configuration. The constructor resolves four candidate containers up front (permanent, recycle
' bin, per-transaction and failed transactions). It then works out which one holds the file and
' records that in _currentLocation. Length, Exists, streaming, transmitting, moving and cleaning
' all read that recorded location, and CopyFrom, Save and Move update it. Every built path is
' checked to stay under its base directory. Directory creation and empty-directory pruning lock on
' shared objects keyed by repository folder.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Web
Imports Aras.Server.Vault.Interface

''' <summary>
''' Encapsulates the retrieval and persistence of vaulted files to and from
''' the disk.
''' </summary>
Friend Class DiskFile
       Implements IVaultFile

       ''' <summary>
       ''' Shared by every instance, so each construction replaces it for all of them; it is read
       ''' only inside the two constructors.
       ''' </summary>
       Private Shared _context As IHttpContext

	''' <summary>
	''' The root vaulting directory.
	''' </summary>
       Private ReadOnly _rootDir As IDirectoryInfo

	''' <summary>
	''' The vaulting directory structure.
	''' </summary>
       Private ReadOnly _treeStruct As String()

       ''' <summary>
       ''' Turns path strings into directory wrappers; used for every container lookup and for
       ''' re-checking existence by full path.
       ''' </summary>
       Private ReadOnly _directoryFactory As IDirectoryInfoFactory

       ''' <summary>
       ''' Opens the write stream in CopyFrom and both stream kinds in GetFileStream.
       ''' </summary>
       Private ReadOnly _fileStreamFactory As IFileStreamFactory

	''' <summary>
	''' The name of the directory that holds files pending promotion.
	''' </summary>
	Friend Const TransactionsDirectory = ".transactions"

       ''' <summary>
       ''' Placed directly under the database folder, with the file ID segments beneath it, e.g.
       ''' root\db\.failedTransactions\A\BC.
       ''' </summary>
       Friend Const FailedTransactionsDirectoryName As String = ".failedTransactions"

       ''' <summary>
       ''' Placed directly under the vault root, ahead of the database name, so a bin container
       ''' mirrors the permanent layout below it.
       ''' </summary>
       Friend Const VaultRecycleBinDirectoryName As String = "VaultRecycleBin"

       Private ReadOnly _fileId As String

       ''' <summary>
       ''' May be Nothing; the per-transaction container is then the same path as the permanent one,
       ''' because GetContainerDirectory ignores an empty transaction ID.
       ''' </summary>
       Private ReadOnly _transactionId As String

       Private ReadOnly _transaction As IDirectoryInfo

       Private ReadOnly _failedTransactions As IDirectoryInfo

       ' Keeps track of currently-existing repository folders (the first repository subfolder under the VaultRoot)
       Private Shared ReadOnly _directorySyncCache As New ConcurrentDictionary(Of String, Object)()

	''' <summary>
	''' Initializes a new instance of the <see cref="DiskFile" /> class.
	''' </summary>
	''' <param name="dbName "> The name of the database </param>
	''' <param name="fileId">The file ID of the requested file.</param>
	''' <param name="fileName">The path of an existing file.</param>
	''' <param name="transactionId">The transaction ID of the file.</param>
       Public Sub New(ByVal dbName As String, _
                      ByVal fileId As String, _
                      ByVal fileName As String, _
                      ByVal transactionId As String, _
                      ByVal directoryFactory As IDirectoryInfoFactory, _
                      ByVal fileStreamFactory As IFileStreamFactory, _
                      context As IHttpContext)
           _fileId = fileId
           _transactionId = transactionId
           _dbName = dbName
           _directoryFactory = directoryFactory
           _fileStreamFactory = fileStreamFactory
           _context = context

           ' The vault root is read from the application-state entry "LocalPath".
           _rootDir = _directoryFactory.GetInstance(CStr(_context.Application("LocalPath")))
           ' Each entry is a string that GetContainerDirectory converts to a segment length of the
           ' file ID; it must be set before the container lookups below.
           _treeStruct = DirectCast(_context.Application("vault_tree_config"), String())

           ' These four lookups need _rootDir and _treeStruct already assigned, and they must run
           ' before the file name or location is resolved, since both resolutions read these
           ' containers.
           _container = GetContainerDirectory(dbName, fileId, Nothing, False, False)
           _recycleBin = GetContainerDirectory(dbName, fileId, Nothing, True, False)
           _transaction = GetContainerDirectory(dbName, fileId, transactionId, False, False)
           _failedTransactions = GetContainerDirectory(dbName, fileId, Nothing, False, True)

           ' Without a name, the containers are scanned for a lone file, which fixes both name and
           ' location; with a name, only the location is searched for by matching that name.
           If (fileName Is Nothing) Then
               _fileName = GetFileNameFromContainer(transactionId)
           Else
               _fileName = fileName
               _currentLocation = GetCurrentLocation()
           End If
       End Sub

       ''' <summary>
       ''' Same steps as the public constructor, except that the root directory is passed in instead
       ''' of being read from "LocalPath".
       ''' </summary>
       Friend Sub New(ByVal dbName As String, _
             ByVal fileId As String, _
             ByVal fileName As String, _
             ByVal transactionId As String, _
             ByVal rootDir As IDirectoryInfo, _
             ByVal directoryFactory As IDirectoryInfoFactory, _
             ByVal fileStreamFactory As IFileStreamFactory, _
             context As IHttpContext)
           _fileId = fileId
           _transactionId = transactionId
           _dbName = dbName
           _directoryFactory = directoryFactory
           _fileStreamFactory = fileStreamFactory
           _context = context

           _rootDir = rootDir
           _treeStruct = DirectCast(_context.Application("vault_tree_config"), String())

           _container = GetContainerDirectory(dbName, fileId, Nothing, False, False)
           _recycleBin = GetContainerDirectory(dbName, fileId, Nothing, True, False)
           _transaction = GetContainerDirectory(dbName, fileId, transactionId, False, False)
           _failedTransactions = GetContainerDirectory(dbName, fileId, Nothing, False, True)

           If (fileName Is Nothing) Then
               _fileName = GetFileNameFromContainer(transactionId)
           Else
               _fileName = fileName
               _currentLocation = GetCurrentLocation()
           End If
       End Sub

#Region " File Name/Location Helpers "

       ''' <summary>
       ''' Containers are tried in the order transaction, permanent, recycle bin. One qualifies only
       ''' if it exists and holds exactly one file, whatever its name, and as a side effect that
       ''' container becomes the current location. The failed-transactions container is not
       ''' searched. If none qualifies, an IOException is thrown.
       ''' </summary>
       Private Function GetFileNameFromContainer(ByVal transactionId As String) As String
           ' find a name of a file inside the container
           If transactionId IsNot Nothing AndAlso _transaction.Exists AndAlso _transaction.GetFiles().Count() = 1 Then
               _currentLocation = VaultFileContainer.TransactionDirectory
               Return _transaction.GetFiles().First().Name
           ElseIf _container.Exists AndAlso _container.GetFiles().Count() = 1 Then
               _currentLocation = VaultFileContainer.PermanentContainer
               Return _container.GetFiles().First().Name
           ElseIf _recycleBin.Exists AndAlso _recycleBin.GetFiles().Count() = 1 Then
               _currentLocation = VaultFileContainer.RecycleBin
               Return _recycleBin.GetFiles().First().Name
           Else
               Throw New IOException(String.Format(CultureInfo.InvariantCulture, "File with id {0} cannot be found in any of its containers.", _fileId))
           End If
       End Function

       ''' <summary>
       ''' Checks transaction, recycle bin and failed transactions in turn, and falls back to
       ''' permanent without checking it. Each check compares only the first file returned by
       ''' GetFiles with the expected path of _fileName. The transaction container counts only when
       ''' a transaction ID is set, because without one it is the same path as the permanent
       ''' container and would otherwise claim permanent files.
       ''' </summary>
       Private Function GetCurrentLocation() As VaultFileContainer

           Dim file As IFileInfo
           Dim filePath As String

           If _transaction.Exists Then
               file = GetFileFromDirectory(_transaction)
               filePath = GetFilePath(_transaction)
               If Not [String].IsNullOrEmpty(_transactionId) AndAlso file IsNot Nothing AndAlso file.FullName = filePath Then
                   Return VaultFileContainer.TransactionDirectory
               End If
           End If

           If _recycleBin.Exists Then
               file = GetFileFromDirectory(_recycleBin)
               filePath = GetFilePath(_recycleBin)
               If file IsNot Nothing AndAlso file.FullName = filePath Then
                   Return VaultFileContainer.RecycleBin
               End If
           End If

           If _failedTransactions.Exists Then
               file = GetFileFromDirectory(_failedTransactions)
               filePath = GetFilePath(_failedTransactions)
               If file IsNot Nothing AndAlso file.FullName = filePath Then
                   Return VaultFileContainer.FailedTransactionsDirectory
               End If
           End If
           Return VaultFileContainer.PermanentContainer
       End Function

       ''' <summary>
       ''' Worked example: root R, tree config {"1","2"}, file ID "ABCDEF" and database "db" give
       ''' the segments Mid(1,1)="A" and Mid(2,2)="BC", so the path is R\db\A\BC. The bin form is
       ''' R\VaultRecycleBin\db\A\BC and transaction T gives R\db\.transactions\T\A\BC. A
       ''' transaction ID takes precedence over the failed flag. Characters beyond the summed
       ''' segment lengths are not used in the path.
       ''' </summary>
       Private Function GetContainerDirectory(ByVal dbName As String, ByVal fileId As String, ByVal transactionId As String, ByVal isBinDirectory As Boolean, ByVal isFailedTransactionsDirectory As Boolean) As IDirectoryInfo
           ' Each file stored in the vault is stored in its own subdirectory beneath
           ' the VaultRoot.  This method returns the path to the file's container directory.

           Dim startLength As Short = 1

           Dim containerFolder As String = _rootDir.FullName

           If (isBinDirectory) Then
               containerFolder = Path.Combine(containerFolder, VaultRecycleBinDirectoryName)
           End If

           containerFolder = Path.Combine(containerFolder, dbName)

           If Not [String].IsNullOrEmpty(transactionId) Then
               containerFolder = Path.Combine(containerFolder, Path.Combine(TransactionsDirectory, transactionId))
           ElseIf (isFailedTransactionsDirectory) Then
               containerFolder = Path.Combine(containerFolder, FailedTransactionsDirectoryName)
           End If

           For i As Integer = 0 To UBound(_treeStruct)
               containerFolder = Path.Combine(containerFolder, Mid(fileId, startLength, CType(_treeStruct(i), Short)))
               startLength += CType(_treeStruct(i), Short)
           Next
           ' The finished path must resolve under the vault root; a database name or transaction
           ' ID that climbs out with ".." segments raises IOException.
           Return _directoryFactory.GetInstance(EnsureWithinDirectory(_rootDir.FullName, containerFolder))
       End Function

       ''' <summary>
       ''' Both paths are normalized with GetFullPath and stripped of trailing separators. The
       ''' candidate passes if it equals the base or starts with the base plus a separator, ignoring
       ''' case. The separator suffix keeps a sibling such as C:\vault2 from passing for base
       ''' C:\vault. The original candidate string is returned, not the normalized one.
       ''' </summary>
       Private Shared Function EnsureWithinDirectory(ByVal baseDirectory As String, ByVal candidatePath As String) As String
           Dim basePath As String = Path.GetFullPath(baseDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
           Dim fullPath As String = Path.GetFullPath(candidatePath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
           If Not fullPath.Equals(basePath, StringComparison.OrdinalIgnoreCase) AndAlso
              Not fullPath.StartsWith(basePath & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
               Throw New IOException(String.Format(CultureInfo.InvariantCulture, "Path '{0}' is outside of '{1}'.", candidatePath, baseDirectory))
           End If
           Return candidatePath
       End Function

       Private ReadOnly _container As IDirectoryInfo

       ''' <summary>
       ''' Recycle-bin container for this file ID; the file's location is RecycleBin while it sits
       ''' here.
       ''' </summary>
       Private ReadOnly _recycleBin As IDirectoryInfo

       ''' <summary>
       ''' Also used by DeleteEmptyDirectories as a folder name at which upward pruning stops.
       ''' </summary>
       Private ReadOnly _dbName As String

#End Region

#Region " Disk Operations "

       ''' <summary>
       ''' AllButTheFile deletes every file except the one named _fileName, TheFile deletes only
       ''' that one, and All deletes everything. Directories left empty are then pruned upward.
       ''' Existence is checked on a fresh instance built from the full path, and a missing
       ''' container is a no-op.
       ''' </summary>
       Private Sub Clean(ByVal container As IDirectoryInfo, Optional ByVal type As ContainerCleanMode = ContainerCleanMode.AllButTheFile)
           If Not _directoryFactory.GetInstance(container.FullName).Exists Then Return
           Dim existingRevisions() As IFileInfo = container.GetFiles()
           For value As Integer = 0 To existingRevisions.Length - 1
               Dim file As IFileInfo = existingRevisions(value)
               If type = ContainerCleanMode.AllButTheFile And file.Name <> _fileName Then
                   file.Delete()
               ElseIf type = ContainerCleanMode.TheFile And file.Name.Equals(_fileName) Then
                   file.Delete()
               ElseIf type = ContainerCleanMode.All Then
                   file.Delete()
               End If
           Next value
           DeleteEmptyDirectories(container.FullName)
       End Sub

       ''' <summary>
       ''' Joins the container and the current file name, and rejects a name that would escape the
       ''' container, such as one containing "..\".
       ''' </summary>
       Private Function GetFilePath(ByVal container As IDirectoryInfo) As String
           Return EnsureWithinDirectory(container.FullName, Path.Combine(container.FullName, _fileName))
       End Function

       ''' <summary>
       ''' Returns the first entry of GetFiles or Nothing; callers rely on a container holding a
       ''' single file.
       ''' </summary>
       Private Shared Function GetFileFromDirectory(ByVal container As IDirectoryInfo) As IFileInfo
           Dim files() As IFileInfo = container.GetFiles()
           Return If(files.Length > 0, files(0), Nothing)
       End Function

       ''' <summary>
       ''' The upload is written under the current _fileName in the given container, which is
       ''' created first if it is missing.
       ''' </summary>
       Private Sub CreateAndSave(ByVal directoryInfo As IDirectoryInfo, ByVal httpPostedFile As HttpPostedFileBase)
           CreateDirectoryIfNeeded(directoryInfo)
           httpPostedFile.SaveAs(GetFilePath(directoryInfo))
       End Sub

       ''' <summary>
       ''' The key is the path relative to the root, up to and including the first folder after the
       ''' database folder. Example: R\VaultRecycleBin\db\A\BC gives relative path
       ''' VaultRecycleBin\db\A\BC, which contains \db\, so the key is VaultRecycleBin\db\A. A
       ''' relative path without a surrounding \db\, such as db\A\BC, keeps the common key. The
       ''' target must lie under the root, and the root's FullName must end without a separator for
       ''' the Substring offset to line up.
       ''' </summary>
       Private Function GetDirectorySynchronizationObject(ByVal targetDirectory As IDirectoryInfo, ByVal databaseName As String) As Object
           Dim syncObj As Object = Nothing
           If targetDirectory IsNot Nothing Then
               Dim targetDirectoryFullName As String = targetDirectory.FullName
               Dim targetDirName As String = targetDirectoryFullName.Substring(_rootDir.FullName.Length + 1)
               Dim syncObjKey As String = "_commonSyncObject_"
               If Not [String].IsNullOrEmpty(targetDirName) Then
                   Dim dbSubFolder As String = Path.DirectorySeparatorChar & databaseName & Path.DirectorySeparatorChar
                   Dim subFolderStartPosition As Integer = targetDirName.IndexOf(dbSubFolder, StringComparison.Ordinal)
                   If subFolderStartPosition > -1 Then
                       Dim pathToDbFolder As String = targetDirName.Substring(0, subFolderStartPosition + dbSubFolder.Length)
                       Dim tmpPath As String = targetDirName.Substring(pathToDbFolder.Length)
                       syncObjKey = pathToDbFolder & tmpPath.Substring(0, tmpPath.IndexOf(Path.DirectorySeparatorChar))
                   End If
               End If

               If Not _directorySyncCache.ContainsKey(syncObjKey) Then
                   syncObj = New Object()
                   ' If another thread added the key first, TryAdd leaves that entry, and
                   ' TryGetValue then replaces the new object with the stored one, so both threads
                   ' lock the same object.
                   _directorySyncCache.TryAdd(syncObjKey, syncObj)
                   _directorySyncCache.TryGetValue(syncObjKey, syncObj)
               Else
                   syncObj = _directorySyncCache(syncObjKey)
               End If
           Else
               ' With no directory there is nothing to key on, so a private object is returned and
               ' no other caller can contend for it.
               syncObj = New Object()
           End If
           Return syncObj
       End Function

       ''' <summary>
       ''' Deletes a directory and all of it's parents that have no contents.
       ''' </summary>
       ''' <param name="path">The path.</param>
       Private Sub DeleteEmptyDirectories(ByVal path As String)
           ' Takes the lock shared with CreateDirectoryIfNeeded for the same repository key, so
           ' pruning and creation of one branch do not interleave.
           Dim currentDir As IDirectoryInfo = _directoryFactory.GetInstance(path)
           Dim syncObj As Object = GetDirectorySynchronizationObject(currentDir, _dbName)
           SyncLock syncObj
               ' Climbs upward deleting each empty directory. It stops at a missing or non-empty
               ' directory, or at one named exactly like the database or ".transactions", so those
               ' fixed levels survive. Example: emptying R\db\.failedTransactions\A\BC removes BC,
               ' A and .failedTransactions, then stops at db.
               While (currentDir.Exists _
                      AndAlso currentDir.GetDirectories().Length = 0 _
                      AndAlso currentDir.GetFiles().Length = 0 _
                      AndAlso Not currentDir.Name.Equals(_dbName) _
                      AndAlso Not currentDir.Name.Equals(TransactionsDirectory))
                   currentDir.Delete()
                   currentDir = currentDir.Parent
               End While
           End SyncLock
       End Sub

       ''' <summary>
       ''' The bin copy is moved in only when the target holds no files; otherwise the target's
       ''' existing file is kept. Either way every file left in the bin container is then deleted.
       ''' GetFilesToMove runs first and throws FileNotFoundException if a named file is absent from
       ''' the bin.
       ''' </summary>
       Private Sub RestoreFile(ByVal targetDirectory As IDirectoryInfo)
           Dim sourceDirectory As IDirectoryInfo = _recycleBin

           CreateDirectoryIfNeeded(targetDirectory)
           Dim source As IEnumerable(Of IFileInfo) = GetFilesToMove(sourceDirectory)
           If targetDirectory.GetFiles().Count() = 0 Then
               For Each file As IFileInfo In source
                   file.MoveTo(Path.Combine(targetDirectory.FullName, file.Name))
               Next
           End If
           For Each file As IFileInfo In sourceDirectory.GetFiles()
               file.Delete()
           Next
       End Sub

       ''' <summary>
       ''' Unless it is the source folder, the target is emptied before the source is checked. Cleaning can delete the now-empty
       ''' target folder, so it must be recreated before the move. If the source then holds more
       ''' than one file, the target has already been emptied when the IOException is thrown.
       ''' </summary>
       Private Sub MoveFile(ByVal sourceDirectory As IDirectoryInfo, ByVal targetDirectory As IDirectoryInfo, ByVal targetName As String)
           ' The target name can differ from _fileName when Move(IVaultFile) moves the file under
           ' another file's name.
           Dim targetPath As String = EnsureWithinDirectory(targetDirectory.FullName, Path.Combine(targetDirectory.FullName, targetName))

           'Clean the folder for target file
           If Not String.Equals(sourceDirectory.FullName, targetDirectory.FullName, StringComparison.OrdinalIgnoreCase) Then
               Clean(targetDirectory, ContainerCleanMode.All)
           End If

           'Create folder for target file
           CreateDirectoryIfNeeded(targetDirectory)

           'Move the file
           Dim source As IEnumerable(Of IFileInfo) = GetFilesToMove(sourceDirectory)
           ' When _fileName is set, GetFilesToMove yields at most one file, so this case arises
           ' only for an unnamed file in a container with several entries.
           If source.Count() > 1 Then
               Throw New IOException(String.Format(CultureInfo.InvariantCulture, "Move file: source directory '{0}' contains more than one file.", sourceDirectory.FullName))
           End If
           For Each file As IFileInfo In source
               ' Skips a move onto itself, e.g. a move within the same container under the same
               ' name.
               If file.FullName <> targetPath Then file.MoveTo(targetPath)
           Next
       End Sub

       ''' <summary>
       ''' With no current name, every file in the directory is returned. Otherwise exactly the file
       ''' at the expected full path is returned, or FileNotFoundException is thrown.
       ''' </summary>
       Private Function GetFilesToMove(ByVal sourceDirectory As IDirectoryInfo) As IEnumerable(Of IFileInfo)
           Dim filesToMove As IFileInfo() = sourceDirectory.GetFiles()

           If [String].IsNullOrEmpty(_fileName) Then
               Return filesToMove
           End If

           Dim fullFilePath As String = Path.Combine(sourceDirectory.FullName, _fileName)
           For i As Integer = 0 To filesToMove.Length - 1
               If filesToMove(i).FullName = fullFilePath Then
                   Return New IFileInfo() {filesToMove(i)}
               End If
           Next
           Throw New FileNotFoundException("File " & _fileName & " doesn't exist")
       End Function

       ''' <summary>
       ''' Any value not listed, TransactionDirectory included, maps to the per-transaction
       ''' container.
       ''' </summary>
       Private Function GetContainerFromEnumeration(ByVal directory As VaultFileContainer) As IDirectoryInfo
           Select Case directory
               Case VaultFileContainer.FailedTransactionsDirectory
                   Return _failedTransactions
               Case VaultFileContainer.PermanentContainer
                   Return _container

               Case VaultFileContainer.RecycleBin
                   Return _recycleBin

               Case Else

                   Return _transaction
           End Select
       End Function

#End Region

#Region " File API "

       ''' <summary>
       ''' Creates the directory if it doesn't exist.
       ''' </summary>
       ''' <param name="directory">The directory.</param>
       Private Sub CreateDirectoryIfNeeded(ByVal directory As IDirectoryInfo)
           ' Locks on the same object DeleteEmptyDirectories uses for the same key, so a branch
           ' cannot be pruned between the existence check and Create.
           Dim syncObj As Object = GetDirectorySynchronizationObject(directory, _dbName)
           SyncLock syncObj
               If Not directory.Exists Then directory.Create()
           End SyncLock
       End Sub

       ''' <summary>
       ''' Gets selected file's ID.
       ''' </summary>
       ''' <value>The ID.</value>
       Friend ReadOnly Property Id() As String Implements IVaultFile.Id
           Get
               Return _fileId
           End Get
       End Property

       ''' <value>The length of the file.</value>
       Friend ReadOnly Property Length() As Long Implements IVaultFile.Length
           Get
               ' Measures the first file in the recorded container without checking its name.
               ' Returns 0 for a missing name, a missing or empty container, or a file that no
               ' longer exists.
               Dim container As IDirectoryInfo = GetContainerFromEnumeration(_currentLocation)
               If ([String].IsNullOrEmpty(_fileName) OrElse Not container.Exists) Then Return 0
               Dim targetFile As IFileInfo = GetFileFromDirectory(container)
               If targetFile Is Nothing Then Return 0
               Return If(targetFile.Exists, targetFile.Length, 0L)
           End Get
       End Property

       ''' <summary>
       ''' Set by the constructor and changed afterwards only by a successful Rename.
       ''' </summary>
       Private _fileName As String

       ''' <value>The name of the file.</value>
       Public ReadOnly Property Name() As String Implements IVaultFile.Name
           Get
               Return _fileName
           End Get
       End Property

       ''' <summary>
       ''' Set during construction and updated by CopyFrom, Move(VaultFileContainer) and Save;
       ''' Move(IVaultFile) and Rename leave it unchanged.
       ''' </summary>
       Private _currentLocation As VaultFileContainer

       ''' <summary>
       ''' Determines whether the selected file exists.
       ''' </summary>
       ''' <value><c>True</c> if the selected file exists; otherwise <c>False</c>.</value>
       Friend ReadOnly Property Exists() As Boolean Implements IVaultFile.Exists
           Get
               ' True only when the first file in the recorded container is exactly the expected
               ' path and still exists.
               If [String].IsNullOrEmpty(_fileName) Then Return False
               Dim container As IDirectoryInfo = GetContainerFromEnumeration(_currentLocation)
               If Not container.Exists Then Return False
               Dim targetFile As IFileInfo = GetFileFromDirectory(container)
               Dim filePath As String = GetFilePath(container)
               Return (targetFile IsNot Nothing AndAlso targetFile.FullName = filePath AndAlso targetFile.Exists)
           End Get
       End Property

#End Region

#Region " Transfer API "

       ''' <summary>
       ''' Copies the file into the current file location from the supplied file
       ''' object.
       ''' </summary>
       ''' <param name="vf">An <see cref="DiskFile" /> object.</param>
       Friend Sub CopyFrom(ByVal vf As IVaultFile) Implements IVaultFile.CopyFrom
           ' The copy always goes to the permanent container, whatever the current location.
           If Not vf.Exists Then
               Throw New FileNotFoundException("Passed file " & vf.Name & " doesn't exist")
           End If

           ' Emptied before copying, so any earlier content is gone even if the copy fails.
           Clean(_container, ContainerCleanMode.All) 'Clean up the container

           Dim totalByteRead As Long = 0
           Dim length As Int64
           Dim readerStream As Stream = Nothing
           Dim writerStream As Stream = Nothing
           Try
               CreateDirectoryIfNeeded(_container)
               writerStream = _fileStreamFactory.GetFileStream(GetFilePath(_container), FileMode.Create, FileAccess.Write)
               readerStream = vf.GetFileStream(StreamMode.Read)

               length = readerStream.Length
               ' Once a stream is wrapped, the BufferedStream owns it and disposes it. The local
               ' is cleared so that Finally disposes only a stream not yet handed over, e.g. the
               ' writer when opening the reader fails.
               Using target As New BufferedStream(writerStream, BuffSize)
                   writerStream = Nothing
                   Using source As New BufferedStream(readerStream, BuffSize)
                       readerStream = Nothing
                       ' Declares indices 0 to BuffSize, one element more than each Read uses.
                       Dim buffer((BuffSize)) As Byte
                       While True
                           Dim lastByte As Integer = source.Read(buffer, 0, BuffSize)
                           If (lastByte = 0) Then
                               Exit While
                           End If
                           target.Write(buffer, 0, lastByte)
                           totalByteRead += lastByte
                       End While
                   End Using
               End Using
           Finally
               If writerStream IsNot Nothing Then
                   writerStream.Dispose()
               End If
               If readerStream IsNot Nothing Then
                   readerStream.Dispose()
               End If
           End Try

           ' Bytes copied are compared with the source length taken before the loop. On a mismatch
           ' the partial file is removed, ignoring cleanup errors, and an IOException is raised.
           If totalByteRead <> length Then
               Try
                   Clean(_container, ContainerCleanMode.TheFile)
               Catch
               End Try
               Throw New IOException("Failed to copy the file " & vf.Name)
           End If

           _currentLocation = VaultFileContainer.PermanentContainer
       End Sub

       ''' <summary>
       ''' Size in bytes of each read and of both BufferedStream buffers.
       ''' </summary>
       Private Const BuffSize As Integer = 8192

       ''' <summary>
       ''' Returns a new read or append stream for this file.
       ''' </summary>
       ''' <param name="mode">Stream mode: "read" or "write"</param>
       ''' <returns>A <see cref="FileStream" /> for the file.</returns>
       Friend Function GetFileStream(ByVal mode As StreamMode) As System.IO.Stream Implements IVaultFile.GetFileStream
           ' Read opens the file at the recorded location and fails if it is missing. Any other
           ' mode ensures that the permanent container exists, then creates or truncates the file
           ' at the recorded location's path.
           Dim container As IDirectoryInfo = GetContainerFromEnumeration(_currentLocation)
           Dim path As String = GetFilePath(container)
           Select Case mode
               Case StreamMode.Read
                   Return _fileStreamFactory.GetFileStream(path, FileMode.Open, FileAccess.Read)
               Case Else
                   CreateDirectoryIfNeeded(_container)
                   Return _fileStreamFactory.GetFileStream(path, FileMode.Create, FileAccess.Write)
           End Select
       End Function

       ''' <summary>
       ''' Moves this file to the specified directory type.
       ''' </summary>
       Friend Sub Move(ByVal targetContainer As VaultFileContainer) Implements IVaultFile.Move
           Dim sourceDirectory As IDirectoryInfo = GetContainerFromEnumeration(_currentLocation)
           Dim targetDirectory As IDirectoryInfo = GetContainerFromEnumeration(targetContainer)
           ' Leaving the recycle bin goes through RestoreFile; every other move, bin to bin
           ' included, goes through MoveFile.
           If _currentLocation = VaultFileContainer.RecycleBin AndAlso targetContainer <> VaultFileContainer.RecycleBin Then
               RestoreFile(targetDirectory)
           Else
               MoveFile(sourceDirectory, targetDirectory, _fileName)
           End If
           ' The source branch is pruned if the move left it empty, and only then is the new
           ' location recorded.
           DeleteEmptyDirectories(sourceDirectory.FullName)
           _currentLocation = targetContainer
       End Sub

       ''' <summary>
       ''' Moves this file to a different container, giving it a new file ID.
       ''' </summary>
       ''' <param name="targetVaultFile">Container to move file to.</param>
       Friend Sub Move(ByVal targetVaultFile As IVaultFile) Implements IVaultFile.Move
           ' The target is the permanent container of the other file's ID within this file's
           ' database, and the file takes the other file's name there.
           Dim targetDirectory As IDirectoryInfo = GetContainerDirectory(_dbName, targetVaultFile.Id, Nothing, False, False)
           Dim sourceDirectory As IDirectoryInfo = GetContainerFromEnumeration(_currentLocation)

           MoveFile(sourceDirectory, targetDirectory, targetVaultFile.Name)
           DeleteEmptyDirectories(sourceDirectory.FullName)
       End Sub

       ''' <summary>
       ''' Renames attached file in its container.
       ''' </summary>
       ''' <param name="newName">The new name of attached file.</param>
       Friend Sub Rename(ByVal newName As String) Implements IVaultFile.Rename
           ' Works only on the permanent container, whatever the recorded location, and moves its
           ' first file. _fileName changes only after the move succeeds; any failure is rethrown
           ' as IOException naming both paths.
           Dim oldPath As String = GetFilePath(_container)
           Dim newPath As String = EnsureWithinDirectory(_container.FullName, Path.Combine(_container.FullName, newName))
           Try
               Dim vaultFile As IFileInfo = GetFileFromDirectory(_container)
               vaultFile.MoveTo(newPath)
               _fileName = newName
           Catch ex As Exception
               Throw New IOException("Error moving file " & oldPath & " to " & newPath & ".", ex)
           End Try
       End Sub

       ''' <summary>
       ''' Saves the specified posted file as selected file object.
       ''' </summary>
       Friend Sub [Save](ByVal httpPostedFile As HttpPostedFileBase, ByVal vaultFileContainerDirectory As VaultFileContainer) Implements IVaultFile.Save
           ' The recorded location switches to the chosen container only after the save completes.
           Dim targetDir As IDirectoryInfo = GetContainerFromEnumeration(vaultFileContainerDirectory)
           CreateAndSave(targetDir, httpPostedFile)
           _currentLocation = vaultFileContainerDirectory
       End Sub

       ''' <summary>
       ''' Transmits the selected file to the specified response.
       ''' </summary>
       ''' <param name="response"> The HTTP response. </param>
       ''' <param name="offset">How many bytes to start the transmission at.</param>
       ''' <param name="length">How many bytes to transmit.</param>
       Friend Sub Transmit(ByVal response As IHttpResponse, ByVal offset As Long, ByVal length As Long) Implements IVaultFile.Transmit
           ' Offset and length go unchanged to TransmitFile for the file at the recorded location.
           Dim targetDir As IDirectoryInfo = GetContainerFromEnumeration(_currentLocation)
           response.TransmitFile(GetFilePath(targetDir), offset, length)
       End Sub

       ''' <summary>
       ''' Remove all files from default container.
       ''' </summary>
       ''' <remarks>
       ''' Temporary solution
       ''' </remarks>
       Friend Sub CleanContainer() Implements IVaultFile.CleanContainer
           ' Deletes every file in the recorded container, then prunes directories left empty.
           Dim targetDir As IDirectoryInfo = GetContainerFromEnumeration(_currentLocation)
           Clean(targetDir, ContainerCleanMode.All)
       End Sub

#End Region

   End Class

   ''' <summary>
   ''' Opens a FileStream with the given mode and access and the default sharing.
   ''' </summary>
   Public Class FileStreamFactory
       Implements IFileStreamFactory
       Public Function GetFileStream(path As String, mode As FileMode, access As FileAccess) As Stream Implements IFileStreamFactory.GetFileStream
           Return New FileStream(path, mode, access)
       End Function
   End Class
