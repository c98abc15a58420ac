' Wraps ADO calls for COM callers that pass in their own Connection, Command and Recordset
' objects: table and column schema queries, index seeks on keys of up to ten columns, and null
' checks on fields. It also builds SQL text in one instance field. AddSqlStr appends pieces,
' GetSqlStr reads the text, and ExecuteSqlStr runs it on the given connection and then empties it,
' so a statement must be fully built before it is executed.
Option Strict Off
Option Explicit On

Imports ADODB


<ComClass("7ef84450-d473-4b44-851a-6d8ee0482e04", "d85288c8-3f50-4146-95e9-29d80115167f", "eca7016e-3b83-4ff2-a698-605d9b3993b8")> Public Class ADO

#Region "COM GUIDs"
    Public Const ClassId As String = "7ef84450-d473-4b44-851a-6d8ee0482e04"
    Public Const InterfaceId As String = "d85288c8-3f50-4146-95e9-29d80115167f"
    Public Const EventsId As String = "eca7016e-3b83-4ff2-a698-605d9b3993b8"
#End Region

    ''' <summary>
    ''' Starts as Nothing, and VB string concatenation treats Nothing as empty, so the first
    ''' AddSqlStr yields just the new piece.
    ''' </summary>
    Private SqlStr As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The restriction array follows the adSchemaTables order: catalog, schema, table name, table
    ''' type. "TABLE" keeps only ordinary tables, and an empty TableName leaves the name
    ''' unrestricted so all of them are returned.
    ''' </summary>
    Public Function OpenADOSchemaTables(ByRef ADOConn As Connection, ByVal TableName As String) As Recordset
        If TableName <> "" Then
            OpenADOSchemaTables = ADOConn.OpenSchema(SchemaEnum.adSchemaTables, New Object() {Nothing, Nothing, TableName, "TABLE"})
        Else
            OpenADOSchemaTables = ADOConn.OpenSchema(SchemaEnum.adSchemaTables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        End If
    End Function

    Public Function OpenADOSchemaColums(ByRef ADOConn As Connection, ByVal TableName As String) As Recordset
        ' Only the table name, in third place after catalog and schema, restricts the column rows.
        OpenADOSchemaColums = ADOConn.OpenSchema(SchemaEnum.adSchemaColumns, New Object() {Nothing, Nothing, TableName})
    End Function

    Public Sub ADOSeek(ByRef ADORecSet As Recordset, ByVal NoOfFields As Integer, ByVal Field1 As Object, ByVal Field2 As Object, ByVal Field3 As Object, ByVal Field4 As Object, ByVal Field5 As Object, ByVal Field6 As Object, ByVal Field7 As Object, ByVal Field8 As Object, ByVal Field9 As Object, ByVal Field10 As Object)
        ' NoOfFields sets how many leading values form the seek key, matched against the
        ' recordset's current index. For example, 2 finds the first record whose first two key
        ' columns equal Field1 and Field2. Any count outside 1 to 10 matches no case, and no seek
        ' is made.
        Select Case NoOfFields
            Case 1
                ADORecSet.Seek(New Object() {Field1}, SeekEnum.adSeekFirstEQ)
            Case 2
                ADORecSet.Seek(New Object() {Field1, Field2}, SeekEnum.adSeekFirstEQ)
            Case 3
                ADORecSet.Seek(New Object() {Field1, Field2, Field3}, SeekEnum.adSeekFirstEQ)
            Case 4
                ADORecSet.Seek(New Object() {Field1, Field2, Field3, Field4}, SeekEnum.adSeekFirstEQ)
            Case 5
                ADORecSet.Seek(New Object() {Field1, Field2, Field3, Field4, Field5}, SeekEnum.adSeekFirstEQ)
            Case 6
                ADORecSet.Seek(New Object() {Field1, Field2, Field3, Field4, Field5, Field6}, SeekEnum.adSeekFirstEQ)
            Case 7
                ADORecSet.Seek(New Object() {Field1, Field2, Field3, Field4, Field5, Field6, Field7}, SeekEnum.adSeekFirstEQ)
            Case 8
                ADORecSet.Seek(New Object() {Field1, Field2, Field3, Field4, Field5, Field6, Field7, Field8}, SeekEnum.adSeekFirstEQ)
            Case 9
                ADORecSet.Seek(New Object() {Field1, Field2, Field3, Field4, Field5, Field6, Field7, Field8, Field9}, SeekEnum.adSeekFirstEQ)
            Case 10
                ADORecSet.Seek(New Object() {Field1, Field2, Field3, Field4, Field5, Field6, Field7, Field8, Field9, Field10}, SeekEnum.adSeekFirstEQ)
        End Select
    End Sub

    Public Sub SetActiveConn(ByRef ADOComm As Command, ByRef ADOConn As Connection)
        ADOComm.ActiveConnection = ADOConn
    End Sub

    Public Sub AddSqlStr(ByVal NewStr As String)
        SqlStr = SqlStr + NewStr
    End Sub

    Public Sub ExecuteSqlStr(ByRef ADOConn As Connection)
        ' The buffer is emptied only after Execute returns, so if Execute raises an error the SQL
        ' text is kept.
        ADOConn.Execute(SqlStr)
        SqlStr = ""
    End Sub

    Public Function GetSqlStr() As String
        GetSqlStr = SqlStr
    End Function

    Public Function FieldIsNULL(ByRef ADORecSet As Recordset, ByVal FieldNo As Integer) As Boolean
        FieldIsNULL = IsDBNull(ADORecSet.Fields(FieldNo).Value)
    End Function
End Class
