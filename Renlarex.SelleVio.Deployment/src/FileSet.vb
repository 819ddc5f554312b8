''' <summary>
''' Typed DataSet that Catalogger fills: the tables Files and FileVersion.
''' </summary>
Public Class FileSet
    Inherits DataSet

    ''' <summary>
    ''' Creates the set with its two tables.
    ''' </summary>
    Public Sub New()
        Files = New FilesDataTable()
        FileVersion = New FileVersionDataTable()
        Tables.Add(Files)
        Tables.Add(FileVersion)
    End Sub

    ''' <summary>
    ''' One row per cataloged file or folder.
    ''' </summary>
    Public ReadOnly Property Files As FilesDataTable

    ''' <summary>
    ''' One row per cataloged file with its version parts.
    ''' </summary>
    Public ReadOnly Property FileVersion As FileVersionDataTable

    ''' <summary>
    ''' The Files table; FileId is an auto-increment key.
    ''' </summary>
    Public Class FilesDataTable
        Inherits DataTable

        ''' <summary>
        ''' Creates the table and its columns.
        ''' </summary>
        Public Sub New()
            MyBase.New("Files")
            Dim id As DataColumn = Columns.Add("FileId", GetType(Integer))
            id.AutoIncrement = True
            PrimaryKey = New DataColumn() {id}
            Columns.Add("ParentFileId", GetType(Integer))
            For Each name As String In New String() {"FileName", "Extension", "HashCode", "FilePathName", "SourcePath"}
                Columns.Add(name, GetType(String))
            Next
            For Each name As String In New String() {"Created", "LastWrite", "LastAccess", "Length"}
                Columns.Add(name, GetType(Long))
            Next
            For Each name As String In New String() {"Directory", "GacDeploy", "Register"}
                Columns.Add(name, GetType(Boolean))
            Next
        End Sub

        ''' <summary>
        ''' Creates a detached row of this table.
        ''' </summary>
        Public Function NewFilesRow() As FilesRow
            Return CType(NewRow(), FilesRow)
        End Function

        ''' <summary>
        ''' Adds a row to this table.
        ''' </summary>
        Public Sub AddFilesRow(ByVal row As FilesRow)
            Rows.Add(row)
        End Sub

        ''' <summary>
        ''' Makes the table build FilesRow rows.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New FilesRow(builder)
        End Function
    End Class

    ''' <summary>
    ''' A row of the Files table.
    ''' </summary>
    Public Class FilesRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>Key of this row.</summary>
        Public Property FileId As Integer
            Get
                Return CInt(Me("FileId"))
            End Get
            Set(ByVal value As Integer)
                Me("FileId") = value
            End Set
        End Property

        ''' <summary>FileId of the folder row holding this one.</summary>
        Public Property ParentFileId As Integer
            Get
                Return CInt(Me("ParentFileId"))
            End Get
            Set(ByVal value As Integer)
                Me("ParentFileId") = value
            End Set
        End Property

        ''' <summary>Name of the file or folder.</summary>
        Public Property FileName As String
            Get
                Return CStr(Me("FileName"))
            End Get
            Set(ByVal value As String)
                Me("FileName") = value
            End Set
        End Property

        ''' <summary>Extension, with its dot.</summary>
        Public Property Extension As String
            Get
                Return CStr(Me("Extension"))
            End Get
            Set(ByVal value As String)
                Me("Extension") = value
            End Set
        End Property

        ''' <summary>SHA-1 hex text of the content.</summary>
        Public Property HashCode As String
            Get
                Return CStr(Me("HashCode"))
            End Get
            Set(ByVal value As String)
                Me("HashCode") = value
            End Set
        End Property

        ''' <summary>Deployment path name.</summary>
        Public Property FilePathName As String
            Get
                Return CStr(Me("FilePathName"))
            End Get
            Set(ByVal value As String)
                Me("FilePathName") = value
            End Set
        End Property

        ''' <summary>Full path the row was cataloged from.</summary>
        Public Property SourcePath As String
            Get
                Return CStr(Me("SourcePath"))
            End Get
            Set(ByVal value As String)
                Me("SourcePath") = value
            End Set
        End Property

        ''' <summary>Creation time as UTC file-time ticks.</summary>
        Public Property Created As Long
            Get
                Return CLng(Me("Created"))
            End Get
            Set(ByVal value As Long)
                Me("Created") = value
            End Set
        End Property

        ''' <summary>Last write time as UTC file-time ticks.</summary>
        Public Property LastWrite As Long
            Get
                Return CLng(Me("LastWrite"))
            End Get
            Set(ByVal value As Long)
                Me("LastWrite") = value
            End Set
        End Property

        ''' <summary>Last access time as UTC file-time ticks.</summary>
        Public Property LastAccess As Long
            Get
                Return CLng(Me("LastAccess"))
            End Get
            Set(ByVal value As Long)
                Me("LastAccess") = value
            End Set
        End Property

        ''' <summary>Length in bytes (0 for folders).</summary>
        Public Property Length As Long
            Get
                Return CLng(Me("Length"))
            End Get
            Set(ByVal value As Long)
                Me("Length") = value
            End Set
        End Property

        ''' <summary>True for a folder.</summary>
        Public Property Directory As Boolean
            Get
                Return CBool(Me("Directory"))
            End Get
            Set(ByVal value As Boolean)
                Me("Directory") = value
            End Set
        End Property

        ''' <summary>Deploy to the GAC.</summary>
        Public Property GacDeploy As Boolean
            Get
                Return CBool(Me("GacDeploy"))
            End Get
            Set(ByVal value As Boolean)
                Me("GacDeploy") = value
            End Set
        End Property

        ''' <summary>Register on deployment.</summary>
        Public Property Register As Boolean
            Get
                Return CBool(Me("Register"))
            End Get
            Set(ByVal value As Boolean)
                Me("Register") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The FileVersion table.
    ''' </summary>
    Public Class FileVersionDataTable
        Inherits DataTable

        ''' <summary>
        ''' Creates the table and its columns.
        ''' </summary>
        Public Sub New()
            MyBase.New("FileVersion")
            For Each name As String In New String() {"FileID", "Major", "Minor", "Build", "Revision"}
                Columns.Add(name, GetType(Integer))
            Next
        End Sub

        ''' <summary>
        ''' Creates a detached row of this table.
        ''' </summary>
        Public Function NewFileVersionRow() As FileVersionRow
            Return CType(NewRow(), FileVersionRow)
        End Function

        ''' <summary>
        ''' Adds a row to this table.
        ''' </summary>
        Public Sub AddFileVersionRow(ByVal row As FileVersionRow)
            Rows.Add(row)
        End Sub

        ''' <summary>
        ''' Makes the table build FileVersionRow rows.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New FileVersionRow(builder)
        End Function
    End Class

    ''' <summary>
    ''' A row of the FileVersion table.
    ''' </summary>
    Public Class FileVersionRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>FileId of the Files row.</summary>
        Public Property FileID As Integer
            Get
                Return CInt(Me("FileID"))
            End Get
            Set(ByVal value As Integer)
                Me("FileID") = value
            End Set
        End Property

        ''' <summary>Major version part.</summary>
        Public Property Major As Integer
            Get
                Return CInt(Me("Major"))
            End Get
            Set(ByVal value As Integer)
                Me("Major") = value
            End Set
        End Property

        ''' <summary>Minor version part.</summary>
        Public Property Minor As Integer
            Get
                Return CInt(Me("Minor"))
            End Get
            Set(ByVal value As Integer)
                Me("Minor") = value
            End Set
        End Property

        ''' <summary>Build version part.</summary>
        Public Property Build As Integer
            Get
                Return CInt(Me("Build"))
            End Get
            Set(ByVal value As Integer)
                Me("Build") = value
            End Set
        End Property

        ''' <summary>Revision version part.</summary>
        Public Property Revision As Integer
            Get
                Return CInt(Me("Revision"))
            End Get
            Set(ByVal value As Integer)
                Me("Revision") = value
            End Set
        End Property
    End Class
End Class
