' Stand-in for Microsoft's ADOX COM library, which cannot be had here: it makes the SQLite file
' that the ADODB stand-in opens, and its tables and indexes. It holds only the members that
' NAV_ADO and its host call.
Imports System.IO
Imports ADODB

Namespace ADOX
    Public Enum ColumnAttributesEnum
        adColFixed = 1
        adColNullable = 2
    End Enum

    Public Enum DataTypeEnum
        adInteger = 3
        adBoolean = 11
        adVarWChar = 202
    End Enum

    Public Class Catalog
        Public Property ActiveConnection As Connection

        ' SQLite reads a file of no bytes as an empty database. An existing file raises, as with Jet.
        Public Sub Create(ConnectString As String)
            File.Open(Connection.FileOf(ConnectString), FileMode.CreateNew).Dispose()
        End Sub

        Public ReadOnly Property Tables As Tables
            Get
                Return New Tables With {.Catalog = Me}
            End Get
        End Property
    End Class

    Public Class Tables
        Friend Catalog As Catalog

        Public Sub Append(Item As Table)
            Item.Connection = Catalog.ActiveConnection
            Item.Connection.Execute("CREATE TABLE " & Quote(Item.Name) & " (" & String.Join(", ", Item.Columns.Select(Function(c) c.Definition())) & ")")
            ' Jet pads the values of a fixed-length text column with spaces to its length.
            Dim Pad = String.Join(", ", Item.Columns.Where(Function(c) c.Type = DataTypeEnum.adVarWChar AndAlso (c.Attributes And ColumnAttributesEnum.adColFixed) <> 0).Select(Function(c) Quote(c.Name) & " = " & Quote(c.Name) & " || substr('" & Space(c.DefinedSize) & "', length(" & Quote(c.Name) & ") + 1)"))
            If Pad <> "" Then
                For Each Change In {"INSERT", "UPDATE"}
                    Item.Connection.Execute("CREATE TRIGGER " & Quote(Item.Name & "." & Change) & " AFTER " & Change & " ON " & Quote(Item.Name) & " BEGIN UPDATE " & Quote(Item.Name) & " SET " & Pad & " WHERE rowid = NEW.rowid; END")
                Next
            End If
        End Sub
    End Class

    Public Class Column
        Public Property Name As String
        Public Property Type As DataTypeEnum
        Public Property DefinedSize As Integer
        Public Property Attributes As ColumnAttributesEnum

        ' ADODB's OpenSchema reads the ADO type back from these SQL types; adColFixed makes a text
        ' column fixed-length (CHAR). A column without adColNullable is NOT NULL, as in Jet.
        Friend Function Definition() As String
            Select Case Type
                Case DataTypeEnum.adInteger : Definition = "INTEGER"
                Case DataTypeEnum.adBoolean : Definition = "BIT"
                Case DataTypeEnum.adVarWChar : Definition = If((Attributes And ColumnAttributesEnum.adColFixed) = 0, "VARCHAR(", "CHAR(") & DefinedSize & ")"
                Case Else : Throw New NotSupportedException("The ADOX stand-in has no type " & Type)
            End Select
            Return Quote(Name) & " " & Definition & If((Attributes And ColumnAttributesEnum.adColNullable) = 0, " NOT NULL", "")
        End Function
    End Class

    Public Class Columns
        Inherits List(Of Column)

        Public Sub Append(Name As String, Optional Type As DataTypeEnum = DataTypeEnum.adVarWChar, Optional DefinedSize As Integer = 0)
            Add(New Column With {.Name = Name, .Type = Type, .DefinedSize = DefinedSize})
        End Sub
    End Class

    Public Class Table
        Friend Connection As Connection
        Public Property Name As String
        Public ReadOnly Property Columns As New Columns

        Public ReadOnly Property Indexes As Indexes
            Get
                Return New Indexes With {.Table = Me}
            End Get
        End Property
    End Class

    Public Class Index
        Public Property Name As String
        Public Property Unique As Boolean
        Public Property PrimaryKey As Boolean
        Public ReadOnly Property Columns As New Columns
    End Class

    Public Class Indexes
        Friend Table As Table

        ' SQLite names an index once in a file, so it is made as "<table>.<index>", where
        ' ADODB's Seek looks for it. A primary key is unique.
        Public Sub Append(Item As Index)
            Table.Connection.Execute("CREATE " & If(Item.Unique Or Item.PrimaryKey, "UNIQUE ", "") & "INDEX " & Quote(Table.Name & "." & Item.Name) & " ON " & Quote(Table.Name) & " (" & String.Join(", ", Item.Columns.Select(Function(c) Quote(c.Name))) & ")")
        End Sub
    End Class
End Namespace
