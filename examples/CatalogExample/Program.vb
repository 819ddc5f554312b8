Imports Renlarex.SelleVio.Deployment

''' <summary>
''' Catalogs the folder named by args(0) and prints one line per Files row.
''' </summary>
Module Program
    ''' <summary>
    ''' Entry point.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim ds As New FileSet()
        Catalogger.CatalogPath(args(0), ds)
        For Each row As FileSet.FilesRow In ds.Files.Rows
            Dim parent As String = If(row.IsNull("ParentFileId"), "-", row.ParentFileId.ToString())
            Console.WriteLine("{0} {1} {2} {3} {4} {5}", row.FileId, parent, row.Directory, row.Length, row.HashCode, row.SourcePath)
        Next
    End Sub
End Module
