Imports System.Diagnostics
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Generates a CatalogSet describing the path and contents of a particular file
''' directory structure.
''' </summary>
Public NotInheritable Class Catalogger
    ''' <summary>
    ''' Only shared members are used, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Analyzes a file path and includes it in the FileSet.
    ''' </summary>
    ''' <param name="path">Filename</param>
    ''' <param name="dataSet">FileSet</param>
    Public Shared Sub CatalogPath(ByVal path As String, ByVal dataSet As FileSet)
        CatalogPath(path, dataSet, Nothing)
    End Sub

    ''' <summary>
    ''' Analyzes a file path and includes it in the FileSet.
    ''' </summary>
    ''' <param name="path">Filename</param>
    ''' <param name="dataSet">FileSet</param>
    ''' <param name="excludePaths">Set of base paths that should be excluded from cataloging (optional)</param>
    Public Shared Sub CatalogPath(ByVal path As String, ByVal dataSet As FileSet, ByVal excludePaths As Specialized.StringCollection)
        If (Directory.Exists(path)) Then
            Dim info As DirectoryInfo = New DirectoryInfo(path)
            CatalogDir(info, Nothing, True, dataSet, excludePaths)
        Else
            ' A path naming a file rather than a folder also fails Directory.Exists and lands
            ' here.
            Throw New DirectoryNotFoundException(path & " does not exist")
        End If
    End Sub

    ''' <summary>
    ''' Analyzes a Directory and all its loose files and directories.
    ''' </summary>
    ''' <param name="info">Directory information</param>
    ''' <param name="parent">Parent directory and its catalog data</param>
    ''' <param name="isRoot">Is top?</param>
    ''' <param name="dataSet">Catalog system data set</param>
    ''' <param name="excludePaths">Set of base paths that should be excluded from cataloging</param>
    Private Shared Sub CatalogDir(ByVal info As DirectoryInfo, ByVal parent As FileSet.FilesRow, ByVal isRoot As Boolean, ByVal dataSet As FileSet, ByVal excludePaths As Specialized.StringCollection)
        If (Not excludePaths Is Nothing) Then
            Dim strEnum As Specialized.StringEnumerator = excludePaths.GetEnumerator()
            While (strEnum.MoveNext())
                Dim path As String = strEnum.Current
                ' The match is an ordinal, case-sensitive test on the full path: the folder
                ' itself or one inside it, not a sibling whose name merely begins with the same
                ' text. The starting folder itself can be excluded, leaving the dataset unchanged.
                Dim folder As String = path.TrimEnd(System.IO.Path.DirectorySeparatorChar)
                If (info.FullName = folder OrElse info.FullName.StartsWith(folder & System.IO.Path.DirectorySeparatorChar, StringComparison.Ordinal)) Then
                    Exit Sub
                End If
            End While
        End If

        Dim thisDir As FileSet.FilesRow = Nothing
        ' The starting folder gets no row of its own. Its files and immediate subfolders are added
        ' without a ParentFileId.
        If (isRoot = False) Then
            ' Create the parent entry for this dir.
            thisDir = CatalogDir(info, parent, dataSet)
        End If

        ' Process each file here.
        Dim files() As FileInfo = info.GetFiles()
        Dim i As Integer
        ' Files are cataloged before subfolders, so each folder's file rows come ahead of its
        ' subfolder rows in the table.
        For i = 0 To files.Length - 1 Step 1
            CatalogFile(files(i), thisDir, dataSet)
        Next

        ' Recurse for each directory.
        Dim dirs() As DirectoryInfo = info.GetDirectories()
        Dim j As Integer
        For j = 0 To dirs.Length - 1 Step 1
            CatalogDir(dirs(j), thisDir, False, dataSet, excludePaths)
        Next
    End Sub

    ''' <summary>
    ''' Catalogs a directory.
    ''' </summary>
    ''' <param name="info">Info record</param>
    ''' <param name="parent">Parent directory</param>
    ''' <param name="dataSet">Catalog dataset</param>
    Private Shared Function CatalogDir(ByVal info As DirectoryInfo, ByVal parent As FileSet.FilesRow, ByVal dataSet As FileSet) As FileSet.FilesRow
        Dim row As FileSet.FilesRow
        row = dataSet.Files.NewFilesRow()

        If (Not (parent Is Nothing)) Then
            ' The parent row was added earlier in the recursion, so its FileId is available when
            ' the children are cataloged.
            row.ParentFileId = parent.FileId
        End If
        With row
            .FileName = info.Name
            ' Times are stored as UTC file-time ticks: 100 ns units since 1601.
            .Created = info.CreationTime.ToFileTimeUtc()
            .Extension = info.Extension
            .LastWrite = info.LastWriteTime.ToFileTimeUtc()
            .LastAccess = info.LastAccessTime.ToFileTimeUtc()
            ' Folders carry no length or fingerprint. A Length of 0 with Directory True
            ' distinguishes them from empty files.
            .Length = 0
            .HashCode = String.Empty
            .Directory = True
            .GacDeploy = False  ' default
            .Register = False   ' default
            .FilePathName = String.Empty
            .SourcePath = info.FullName
        End With

        dataSet.Files.AddFilesRow(row)
        Return row
    End Function

    ''' <summary>
    ''' Analyzes a file and adds it to the FileSet.
    ''' </summary>
    Private Shared Sub CatalogFile(ByVal info As FileInfo, ByVal parent As FileSet.FilesRow, ByVal dataSet As FileSet)
        Dim row As FileSet.FilesRow
        row = dataSet.Files.NewFilesRow()

        With row
            .FileName = info.Name
            .Created = info.CreationTime.ToFileTimeUtc()
            .Extension = info.Extension
            .LastWrite = info.LastWriteTime.ToFileTimeUtc()
            .LastAccess = info.LastAccessTime.ToFileTimeUtc()
            .Length = info.Length
            .HashCode = GetFileHashCode(info.FullName)
            .Directory = False
            .GacDeploy = False  ' default
            .Register = False   ' default
            .FilePathName = String.Empty
            .SourcePath = info.FullName

            If (Not (parent Is Nothing)) Then
                .ParentFileId = parent.FileId
            End If
        End With

        dataSet.Files.AddFilesRow(row)
        ' The version row takes its FileID from this row, so it is created only after the file row
        ' is in the table.
        CatalogFileVersion(info, row, dataSet)
    End Sub

    ''' <summary>
    ''' Reads a file and returns a unique fingerprint as a string.
    ''' </summary>
    ''' <param name="filename">File to process</param>
    ''' <returns>Unique hash</returns>
    Private Shared Function GetFileHashCode(ByVal filename As String) As String
        Dim hashBytes() As Byte
        Dim stream As FileStream

        Try
            stream = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
        Catch ex As IOException
            ' A file that cannot be opened for reading is fingerprinted as "0" rather than
            ' stopping the scan. Only IOException is caught here; other failures propagate.
            Return "0"
        End Try

        Using hash As SHA1Managed = New SHA1Managed()
            Try
                hash.ComputeHash(stream)
            Finally
                ' The stream is closed once hashing finishes or fails. Hash is read afterwards,
                ' since it is only set by ComputeHash.
                stream.Dispose()
            End Try

            hashBytes = hash.Hash
        End Using

        Dim hexHash As StringBuilder = New StringBuilder()
        Dim h As Byte
        For Each h In hashBytes
            ' X2 gives two hex digits a byte, so 0x0A gives "0A". The 20 SHA-1 bytes therefore
            ' yield a 40 character string.
            hexHash.Append(String.Format("{0:X2}", h))
        Next
        Return hexHash.ToString()
    End Function

    ''' <summary>
    ''' Creates a file version entry (if necessary) and associates it with the given file entry.
    ''' </summary>
    ''' <param name="info">Original information</param>
    ''' <param name="row">File details</param>
    ''' <param name="dataSet">Catalog dataset</param>
    Private Shared Sub CatalogFileVersion(ByVal info As FileInfo, ByVal row As FileSet.FilesRow, ByVal dataSet As FileSet)
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(info.FullName)
        If (Not fvi Is Nothing) Then
            Dim fileVersion As FileSet.FileVersionRow
            fileVersion = dataSet.FileVersion.NewFileVersionRow()
            With fileVersion
                If (IsNumeric(fvi.FileMajorPart)) Then
                    .Major = fvi.FileMajorPart
                End If
                If (IsNumeric(fvi.FileMinorPart)) Then
                    .Minor = fvi.FileMinorPart
                End If
                If (IsNumeric(fvi.FileBuildPart)) Then
                    .Build = fvi.FileBuildPart
                End If
                If (IsNumeric(fvi.FilePrivatePart)) Then
                    .Revision = fvi.FilePrivatePart
                End If
                .FileID = row.FileId
            End With

            dataSet.FileVersion.AddFileVersionRow(fileVersion)
        End If
    End Sub

End Class
