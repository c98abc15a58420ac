' Does a host's part: drives NAV_ADO.ADOXClass and NAV_ADO.ADO on a new database file, handing
' them plain ADODB and ADOX objects.
Imports ADODB
Imports ADOX
Imports NAV_ADO

''' <summary>
''' Main takes a new database file path in Args(0) and runs the ADOXClass calls in a fixed order:
''' create the file, open the connection, then InitTable, the columns, CreateTable, the index column
''' and CreateIndex. The file has to exist before Open, because Connection.Open opens it read-write
''' and raises on a missing file. It then queues and runs SQL inserts through the ADO object, lists
''' the table schema, seeks by key, deletes through a Command and adds a second table through a
''' Catalog.
''' </summary>
Module Program
    Sub Main(Args As String())
        Dim X As New ADOXClass, Db As New ADO, Conn As New Connection
        X.Create(Args(0))
        ' Connection.Open reads only Data Source from this string and passes over the Provider
        ' part.
        Conn.Open("Provider='Microsoft.Jet.OLEDB.4.0';Data Source='" & Args(0) & "'")
        X.InitTable("Customer", Conn)
        X.CreateColumn("No", DataTypeEnum.adVarWChar, 10)
        X.CreateColumn("Name", DataTypeEnum.adVarWChar, 50)
        X.CreateColumn("Blocked", DataTypeEnum.adBoolean, 0)
        X.CreateTable()
        X.CreateIndexColumn("No")
        X.CreateIndex()

        ' Nothing here adds a space between pieces, so the split insert below keeps its trailing
        ' space inside the first piece.
        Db.AddSqlStr("INSERT INTO Customer VALUES ('C1', 'Adams', False)")
        Db.ExecuteSqlStr(Conn)
        Db.AddSqlStr("INSERT INTO Customer ")
        Db.AddSqlStr("VALUES ('C2', NULL, True)")
        Db.ExecuteSqlStr(Conn)
        PrintTables(Db, Conn)
        Dim Rs = Db.OpenADOSchemaColums(Conn, "Customer")
        While Not Rs.EOF
            ' DATA_TYPE is read back from the SQL type, so VARCHAR columns No and Name show 202
            ' and the BIT column Blocked shows 11.
            Console.WriteLine("  " & Rs.Fields("COLUMN_NAME").Value & ": type " & Rs.Fields("DATA_TYPE").Value)
            Rs.MoveNext()
        End While

        Rs = New Recordset
        Rs.Open("Customer", Conn, , , CommandTypeEnum.adCmdTableDirect)
        ' Recordset.Seek looks for the index named "Customer.PrimaryKey", so this name must match
        ' the one the index was given.
        Rs.Index = "PrimaryKey"
        Db.ADOSeek(Rs, 1, "C2", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Console.WriteLine("Seek C2:")
        For i = 0 To 2
            ' For C2, field 1 (Name) was inserted as NULL, so this prints "Null" for it.
            Console.WriteLine("  field " & i & ": " & If(Db.FieldIsNULL(Rs, i), "Null", Rs.Fields(i).Value))
        Next

        Dim Cmd As New Command, Cat As New Catalog, Tbl As New Table
        ' Command.Execute calls ActiveConnection.Execute, so it fails on Nothing unless a
        ' connection is set first.
        Db.SetActiveConn(Cmd, Conn)
        Cmd.CommandText = "DELETE FROM Customer WHERE Blocked = True"
        Cmd.Execute()
        ' Only C2 has Blocked = True, so the count drops from 2 to 1.
        Console.WriteLine("Customers left: " & Conn.Execute("SELECT COUNT(*) FROM Customer").Fields(0).Value)
        X.SetActiveConn(Cat, Conn)
        Tbl.Name = "Vendor"
        Tbl.Columns.Append("No", DataTypeEnum.adVarWChar, 10)
        ' Tables.Append creates the table on Catalog.ActiveConnection; a column appended without
        ' attributes becomes VARCHAR(10) NOT NULL.
        Cat.Tables.Append(Tbl)
        PrintTables(Db, Conn)
        Conn.Close()
    End Sub

    Sub PrintTables(Db As ADO, Conn As Connection)
        Dim Rs = Db.OpenADOSchemaTables(Conn, "")
        While Not Rs.EOF
            Console.WriteLine("Table " & Rs.Fields("TABLE_NAME").Value)
            Rs.MoveNext()
        End While
    End Sub
End Module
