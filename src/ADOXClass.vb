' Creates Jet database files and their tables through ADOX, and keeps a catalog, a table and an
' index in fields between calls. The calls go in this order: InitTable, then CreateColumn for each
' field, then CreateTable to append the table, then CreateIndexColumn for each key field.
' CreateIndex comes last; it appends the key and clears all three fields, so the next table starts
' again with InitTable.
Option Strict Off
Option Explicit On

Imports ADODB
Imports ADOX

<ComClass("41cd4305-3d8c-43eb-b900-a24d7c30b635", "56d215ae-d6a0-4b71-b29d-d98a096f3789", "f8b96b13-211d-4d3b-94a3-1b66df9c7fd2")> Public Class ADOXClass

#Region "COM GUIDs"
    Public Const ClassId As String = "41cd4305-3d8c-43eb-b900-a24d7c30b635"
    Public Const InterfaceId As String = "56d215ae-d6a0-4b71-b29d-d98a096f3789"
    Public Const EventsId As String = "f8b96b13-211d-4d3b-94a3-1b66df9c7fd2"
#End Region

    Private ADOXCat As Catalog
    Private ADOXTable As Table
    Private ADOXIndex As Index

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The ADOXCat parameter hides the field of the same name, so this sets the caller's catalog
    ''' and leaves the field unchanged.
    ''' </summary>
    Public Sub SetActiveConn(ByRef ADOXCat As Catalog, ByRef ADOConn As Connection)
        ADOXCat.ActiveConnection = ADOConn
    End Sub

    Public Sub Create(ByVal FileName As String)
        Dim ADOXCat As Catalog : ADOXCat = New Catalog
        ' The file name is placed in single quotes in the Jet 4.0 connection string.
        ADOXCat.Create("Provider='Microsoft.Jet.OLEDB.4.0';Data Source='" + FileName + "'")
        ADOXCat = Nothing
    End Sub

    Public Sub InitTable(ByVal TableName As String, ByRef ADOConn As Connection)
        ADOXCat = New Catalog
        ADOXTable = New Table
        ADOXCat.ActiveConnection = ADOConn
        ADOXTable.Name = TableName
    End Sub

    Public Sub CreateTable()
        Dim i As Integer

        ' Attributes must be set before the append below, because they take effect when the table
        ' is created. Boolean columns keep their default attributes.
        For i = 0 To ADOXTable.Columns.Count - 1
            If ADOXTable.Columns(i).Type <> ADOX.DataTypeEnum.adBoolean Then
                ADOXTable.Columns(i).Attributes = ColumnAttributesEnum.adColNullable
            End If
        Next i
        ADOXCat.Tables.Append(ADOXTable)
    End Sub

    Public Sub CreateColumn(ByVal FieldName As String, ByVal FieldType As Integer, ByVal FieldLength As Integer)
        ADOXTable.Columns.Append(FieldName, FieldType, FieldLength)
    End Sub

    Public Sub CreateIndex()
        ADOXTable.Indexes.Append(ADOXIndex)
        ADOXTable = Nothing
        ADOXIndex = Nothing
        ADOXCat = Nothing
    End Sub

    Public Sub CreateIndexColumn(ByVal FieldName As String)
        ' The first call creates a unique primary index named PrimaryKey. Later calls add more
        ' columns to it, building a composite key until CreateIndex clears the field.
        If ADOXIndex Is Nothing Then
            ADOXIndex = New Index
            ADOXIndex.Name = "PrimaryKey"
            ADOXIndex.Unique = True
            ADOXIndex.PrimaryKey = True
        End If
        ADOXIndex.Columns.Append(FieldName, ADOX.DataTypeEnum.adVarWChar)
    End Sub
End Class
