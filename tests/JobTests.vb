Imports System.IO
Imports ADODB
Imports ADOX
Imports NAV_ADO
Imports Xunit

''' <summary>
''' Each test works on its own new temporary file, built by the constructor, and checks one
''' behaviour of the ADO and ADOXClass members. The behaviours covered are schema listings, the
''' unique key, Seek, Command and the SQL text buffer, the null test, refusal of an existing file,
''' and appending through a Catalog. The Column helper reads one named column from the recordset's
''' current row to EOF.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' A fresh temporary directory for each instance means Create never meets a file left by
    ''' another test.
    ''' </summary>
    Private ReadOnly File As String = Path.Combine(Directory.CreateTempSubdirectory().FullName, "test.mdb")
    Private ReadOnly Conn As New Connection
    Private ReadOnly Db As New ADO

    ' Each test has a new file, made with ADOXClass, holding table T (Id key, Name, Flag) and
    ' the rows a and b, whose Name is Null.
    Public Sub New()
        Dim X As New ADOXClass
        X.Create(File)
        Conn.Open("Provider='Microsoft.Jet.OLEDB.4.0';Data Source='" & File & "'")
        X.InitTable("T", Conn)
        X.CreateColumn("Id", DataTypeEnum.adVarWChar, 10)
        X.CreateColumn("Name", DataTypeEnum.adVarWChar, 50)
        X.CreateColumn("Flag", DataTypeEnum.adBoolean, 0)
        X.CreateTable()
        X.CreateIndexColumn("Id")
        X.CreateIndex()
        ' The rows go in as b before a, so tests that expect a first depend on ORDER BY or on the
        ' index order.
        Conn.Execute("INSERT INTO T VALUES ('b', NULL, False)")
        Conn.Execute("INSERT INTO T VALUES ('a', 'x', True)")
    End Sub

    ''' <summary>
    ''' This moves the recordset to EOF, which is why each assertion below opens its own recordset.
    ''' </summary>
    Private Function Column(Rs As Recordset, Name As String) As List(Of Object)
        Column = New List(Of Object)
        While Not Rs.EOF
            Column.Add(Rs.Fields(Name).Value)
            Rs.MoveNext()
        End While
    End Function

    <Fact>
    Public Sub TablesLeaveOutViewsAndFilterByName()
        Conn.Execute("CREATE TABLE U (N INTEGER)")
        Conn.Execute("CREATE VIEW V AS SELECT * FROM T")
        ' Names come back in name order, and the view V is expected to be left out.
        Assert.Equal({"T", "U"}, Column(Db.OpenADOSchemaTables(Conn, ""), "TABLE_NAME"))
        Assert.Equal({"U"}, Column(Db.OpenADOSchemaTables(Conn, "U"), "TABLE_NAME"))
    End Sub

    <Fact>
    Public Sub CreatedTableHasItsColumnsAndUniquePrimaryKey()
        Assert.Equal({"Id", "Name", "Flag"}, Column(Db.OpenADOSchemaColums(Conn, "T"), "COLUMN_NAME"))
        ' SQLite returns integers as Long: VARCHAR maps to 202 and BIT maps to 11.
        Assert.Equal(New Object() {202L, 202L, 11L}, Column(Db.OpenADOSchemaColums(Conn, "T"), "DATA_TYPE"))
        ' IS_NULLABLE is NOT notnull, so Flag's 0 means it was declared NOT NULL.
        Assert.Equal(New Object() {1L, 1L, 0L}, Column(Db.OpenADOSchemaColums(Conn, "T"), "IS_NULLABLE"))
        Assert.Equal({"a", "b"}, Column(Conn.Execute("SELECT Id FROM T ORDER BY Id"), "Id"))
        ' A second 'a' breaks the unique index on Id.
        Assert.ThrowsAny(Of Exception)(Sub() Conn.Execute("INSERT INTO T VALUES ('a', NULL, False)"))
    End Sub

    <Fact>
    Public Sub SeekFindsKeyIgnoresBadCountAndEndsAtEofOnMissingKey()
        Dim Rs As New Recordset
        Rs.Open("T", Conn, , , CommandTypeEnum.adCmdTableDirect)
        Rs.Index = "PrimaryKey"
        Db.ADOSeek(Rs, 1, "b", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Assert.Equal(Of Object)("b", Rs.Fields("Id").Value)
        Db.ADOSeek(Rs, 11, "a", "a", "a", "a", "a", "a", "a", "a", "a", "a")
        ' The row stays at b, so a key count of 11 must leave the position unchanged.
        Assert.Equal(Of Object)("b", Rs.Fields("Id").Value)
        Db.ADOSeek(Rs, 1, "z", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' When no row matches, Seek sets Position to Rows.Count, which is EOF.
        Assert.True(Rs.EOF)
    End Sub

    <Fact>
    Public Sub CommandRunsOnItsConnection()
        Dim Cmd As New Command
        Db.SetActiveConn(Cmd, Conn)
        Cmd.CommandText = "DELETE FROM T"
        Cmd.Execute()
        Assert.Equal(0L, Conn.Execute("SELECT COUNT(*) FROM T").Fields(0).Value)
    End Sub

    <Fact>
    Public Sub SqlTextBuildsUpAndEmptiesOnlyWhenItRuns()
        Db.AddSqlStr("DELETE ")
        Db.AddSqlStr("FROM T")
        ' The pieces are joined with nothing between them, so the space must come from the first
        ' piece.
        Assert.Equal("DELETE FROM T", Db.GetSqlStr())
        Db.ExecuteSqlStr(Conn)
        Assert.Equal("", Db.GetSqlStr())
        Assert.Equal(0L, Conn.Execute("SELECT COUNT(*) FROM T").Fields(0).Value)
        Db.AddSqlStr("DELETE FROM Nowhere")
        Assert.ThrowsAny(Of Exception)(Sub() Db.ExecuteSqlStr(Conn))
        ' After a failed run, the text is kept rather than emptied.
        Assert.Equal("DELETE FROM Nowhere", Db.GetSqlStr())
    End Sub

    <Fact>
    Public Sub FieldIsNullTellsNullFromValue()
        Dim Rs = Conn.Execute("SELECT * FROM T ORDER BY Id")
        ' Ordered by Id, row a comes first with Name 'x', and then row b, whose Name is Null.
        Assert.False(Db.FieldIsNULL(Rs, 1))
        Rs.MoveNext()
        Assert.True(Db.FieldIsNULL(Rs, 1))
    End Sub

    <Fact>
    Public Sub CreateRefusesAnExistingFile()
        ' The constructor has already made File, so a second Create on it must raise.
        Assert.ThrowsAny(Of Exception)(Sub() Call New ADOXClass().Create(File))
    End Sub

    <Fact>
    Public Sub CatalogAppendsTablesOnTheConnectionItIsGiven()
        Dim Cat As New Catalog, Tbl As New Table
        Call New ADOXClass().SetActiveConn(Cat, Conn)
        Tbl.Name = "U"
        Tbl.Columns.Append("N", DataTypeEnum.adInteger)
        Cat.Tables.Append(Tbl)
        Assert.Equal({"U"}, Column(Db.OpenADOSchemaTables(Conn, "U"), "TABLE_NAME"))
    End Sub
End Class
