Imports System.IO
Imports Renlarex.SelleVio.Deployment
Imports Xunit

''' <summary>
''' Catalogger.CatalogPath on a real folder tree.
''' </summary>
Public Class CataloggerTests
    ''' <summary>
    ''' Rows, parent links, hash and version rows; the excluded folder is skipped.
    ''' </summary>
    <Fact>
    Public Sub CatalogsTreeAndSkipsExcludedFolder()
        ' Each run gets a fresh temporary folder, so every row comes from the tree built below,
        ' and the Finally block removes it even when an assert fails.
        Dim root As String = Directory.CreateTempSubdirectory().FullName
        Try
            File.WriteAllText(Path.Combine(root, "a.txt"), "abc")
            Directory.CreateDirectory(Path.Combine(root, "sub"))
            File.WriteAllText(Path.Combine(root, "sub", "b.txt"), "hello")
            Directory.CreateDirectory(Path.Combine(root, "skip"))
            File.WriteAllText(Path.Combine(root, "skip", "c.txt"), "x")
            Dim excluded As New Specialized.StringCollection()
            ' The excluded collection holds the full path of the skip folder, so neither it nor
            ' c.txt may get a Files row.
            excluded.Add(Path.Combine(root, "skip"))

            Dim ds As New FileSet()
            Catalogger.CatalogPath(root, ds, excluded)

            ' Keying by FileName works only because every name in this tree is unique; a duplicate
            ' name would make ToDictionary throw.
            Dim rows = ds.Files.Rows.Cast(Of FileSet.FilesRow)().ToDictionary(Function(r) r.FileName)
            Assert.Equal(New String() {"a.txt", "b.txt", "sub"}, rows.Keys.OrderBy(Function(k) k).ToArray())
            ' Entries directly under root keep ParentFileId as DBNull, since root itself gets no
            ' row.
            Assert.True(rows("a.txt").IsNull("ParentFileId"))
            Assert.True(rows("sub").IsNull("ParentFileId"))
            Assert.True(rows("sub").Directory)
            ' b.txt points at its folder through the auto-increment FileId.
            Assert.Equal(rows("sub").FileId, rows("b.txt").ParentFileId)
            Assert.Equal(3L, rows("a.txt").Length)
            Assert.Equal("A9993E364706816ABA3E25717850C26C9CD0D89D", rows("a.txt").HashCode)
            Assert.Equal(File.GetLastWriteTimeUtc(Path.Combine(root, "a.txt")).ToFileTimeUtc(), rows("a.txt").LastWrite)
            ' The test expects one version row for each of a.txt and b.txt.
            Assert.Equal(2, ds.FileVersion.Rows.Count)
            Assert.All(ds.FileVersion.Rows.Cast(Of FileSet.FileVersionRow)(), Sub(v) Assert.Equal(0, v.Major))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    ''' <summary>
    ''' A path that does not exist throws DirectoryNotFoundException.
    ''' </summary>
    <Fact>
    Public Sub MissingPathThrows()
        ' A new GUID under the temp folder names a path that should not exist.
        Dim missing As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Assert.Throws(Of DirectoryNotFoundException)(Sub() Catalogger.CatalogPath(missing, New FileSet()))
    End Sub
End Class
