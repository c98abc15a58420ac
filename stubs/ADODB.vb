' Stand-in for Microsoft's ADODB COM library, which cannot be had here: a SQLite file, reached
' through Microsoft.Data.Sqlite, takes the place of the Jet database file. It holds only the
' members that NAV_ADO and its host call.
Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Namespace ADODB
    Public Enum SchemaEnum
        adSchemaColumns = 4
        adSchemaTables = 20
    End Enum

    Public Enum SeekEnum
        adSeekFirstEQ = 1
    End Enum

    Public Enum CommandTypeEnum
        adCmdTableDirect = 512
    End Enum

    Friend Module Sql
        Public Function Quote(Name As String) As String
            Return """" & Name.Replace("""", """""") & """"
        End Function
    End Module

    Public Class Connection
        Private Db As SqliteConnection

        ' Tables and views, SQLite's own left out; the stand-in has no catalog or schema, so a
        ' restriction on either matches nothing.
        Private Const Tables As String = "SELECT NULL TABLE_CATALOG, NULL TABLE_SCHEMA, name TABLE_NAME, upper(type) TABLE_TYPE FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite%' AND $0 IS NULL AND $1 IS NULL AND ($2 IS NULL OR name = $2)"

        ' Data Source names the file; the provider is passed over.
        Friend Shared Function FileOf(ConnectionString As String) As String
            Return New DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}("Data Source")
        End Function

        ' As with Jet, a missing file raises.
        Public Sub Open(ConnectionString As String)
            Db = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = FileOf(ConnectionString), .Mode = SqliteOpenMode.ReadWrite}.ToString())
            Db.Open()
        End Sub

        Public Sub Close()
            Db.Close()
        End Sub

        Friend Function Reader(Text As String, ParamArray Values() As Object) As SqliteDataReader
            Dim Cmd = Db.CreateCommand()
            Cmd.CommandText = Text
            For i = 0 To Values.Length - 1
                Cmd.Parameters.AddWithValue("$" & i, If(Values(i), DBNull.Value))
            Next
            Return Cmd.ExecuteReader()
        End Function

        Public Function Execute(CommandText As String) As Recordset
            Return New Recordset(Reader(CommandText))
        End Function

        ' Restrictions: catalog, schema, table name and, for tables, table type; Nothing for none.
        ' DATA_TYPE is read back from the SQL type that ADOX.Column gives each ADO type.
        Public Function OpenSchema(Schema As SchemaEnum, Restrictions As Object()) As Recordset
            ReDim Preserve Restrictions(3)
            If Schema = SchemaEnum.adSchemaTables Then
                Return New Recordset(Reader(Tables & " AND ($3 IS NULL OR upper(type) = $3) ORDER BY name", Restrictions))
            End If
            Return New Recordset(Reader("SELECT TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, p.name COLUMN_NAME, p.cid + 1 ORDINAL_POSITION, NOT p.""notnull"" IS_NULLABLE, " &
                "CASE WHEN p.type = 'INTEGER' THEN 3 WHEN p.type = 'BIT' THEN 11 WHEN p.type LIKE 'VARCHAR%' THEN 202 WHEN p.type LIKE 'CHAR%' THEN 130 END DATA_TYPE, " &
                "NULLIF(CAST(substr(p.type, instr(p.type, '(') + 1) AS INTEGER), 0) CHARACTER_MAXIMUM_LENGTH " &
                "FROM (" & Tables & ") t, pragma_table_info(t.TABLE_NAME) p ORDER BY TABLE_NAME, p.cid", Restrictions))
        End Function
    End Class

    Public Class Field
        Public Property Value As Object
    End Class

    ' Holds the rows that its query gave; a Null comes back as DBNull.Value.
    Public Class Recordset
        Private Names As String(), Rows As New List(Of Object()), Position As Integer
        Private Conn As Connection, Source As String

        Public Property Index As String

        Public Sub New()
        End Sub

        Friend Sub New(Reader As DbDataReader)
            Load(Reader)
        End Sub

        Private Sub Load(Reader As DbDataReader)
            Using Reader
                Names = Enumerable.Range(0, Reader.FieldCount).Select(AddressOf Reader.GetName).ToArray()
                Rows.Clear()
                Position = 0
                While Reader.Read()
                    Dim Row(Reader.FieldCount - 1) As Object
                    Reader.GetValues(Row)
                    Rows.Add(Row)
                End While
            End Using
        End Sub

        ' Options adCmdTableDirect opens the whole table named Source, else Source is SQL text.
        Public Sub Open(Source As String, ActiveConnection As Connection, Optional CursorType As Integer = -1, Optional LockType As Integer = -1, Optional Options As Integer = -1)
            Me.Source = Source
            Conn = ActiveConnection
            Load(Conn.Reader(If(Options = CommandTypeEnum.adCmdTableDirect, "SELECT * FROM " & Quote(Source), Source)))
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return Position >= Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            Position += 1
        End Sub

        Public ReadOnly Property Fields(Key As Object) As Field
            Get
                If TypeOf Key Is String Then Key = Array.FindIndex(Names, Function(n) String.Equals(n, Key, StringComparison.OrdinalIgnoreCase))
                Return New Field With {.Value = Rows(Position)(Key)}
            End Get
        End Property

        ' Orders the table by the columns of Index, made by ADOX as "<table>.<index>", and moves to
        ' the first record whose leading index columns equal KeyValues; where none does, to EOF.
        Public Sub Seek(KeyValues As Object(), SeekOption As SeekEnum)
            Dim Keys As New Recordset(Conn.Reader("SELECT name FROM pragma_index_info($0) ORDER BY seqno", Source & "." & Index))
            Dim Columns = Keys.Rows.Select(Function(r) CStr(r(0))).ToArray()
            Load(Conn.Reader("SELECT * FROM " & Quote(Source) & " ORDER BY " & String.Join(", ", Columns.Select(AddressOf Quote))))
            Position = Rows.FindIndex(Function(Row) Enumerable.Range(0, KeyValues.Length).All(Function(i) Row(Array.IndexOf(Names, Columns(i))) = KeyValues(i)))
            If Position < 0 Then Position = Rows.Count
        End Sub
    End Class

    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String

        Public Function Execute() As Recordset
            Return ActiveConnection.Execute(CommandText)
        End Function
    End Class
End Namespace
