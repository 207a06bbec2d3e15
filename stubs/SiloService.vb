' Stand-in for SiloService, the client of the company's database server, which can't be had here.
' It does the server's work in-process: it decrypts each message as the server does, runs its SQL on the SQLite file
' ActiveCloud.db in the working folder and answers encrypted, FetchRecords with the rows in ADO's XML persistence format.
' The program's SQL is SQL Server's: only what SQLite lacks is bridged (TOP n, GETDATE, FORMAT, UPDATE ... FROM ... INNER JOIN),
' and dates that SQLite keeps as the program wrote them are read back as dates, as SQL Server's datetime columns give them.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SiloService
    Public Class SiloFunctions
        Private ReadOnly Key As String = My.Settings.EncryptionKey 'The server's key, that the program shares: here from the same setting
        Public Property Timeout As Integer = 30000

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(GetDateFunction))
            SqliteFunction.RegisterFunction(GetType(FormatFunction))
        End Sub

        Public Function FetchRecords(SQL As String) As String
            Try
                Using Connection As New SqliteConnection("Data Source=ActiveCloud.db"), Command As SqliteCommand = Prepare(SQL, Connection), Reader = Command.ExecuteReader()
                    Return EncryptTripleDES(RowsetXml(Reader), Key)
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Function ExecuteCommand(SQL As String) As String
            Dim Result As String = "OK"
            Try
                Using Connection As New SqliteConnection("Data Source=ActiveCloud.db"), Command As SqliteCommand = Prepare(SQL, Connection)
                    Command.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Result = ex.Message
            End Try
            Return EncryptTripleDES(Result, Key)
        End Function

        Private Function Prepare(SQL As String, Connection As SqliteConnection) As SqliteCommand
            SQL = DecryptTripleDES(SQL, Key)
            SQL = Regex.Replace(SQL, "^\s*Select\s+TOP\s+(\d+)\s+(.*)$", "Select $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            SQL = Regex.Replace(SQL, "^(\s*UPDATE\s+(\w+)\s+SET\s+.*?)\s+FROM\s+\2\s+INNER\s+JOIN\s+(\w+)\s+ON\s+(.*?)\s+WHERE\s+(.*)$", "$1 FROM $3 WHERE ($4) AND ($5)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Connection.Open()
            Return New SqliteCommand(SQL, Connection) With {.CommandTimeout = Timeout \ 1000}
        End Function

        Private Shared Function RowsetXml(Reader As SqliteDataReader) As String
            Dim S As XNamespace = "uuid:BDC6E3F0-6DA3-11d1-A2A3-00C04FD626D1"
            Dim Dt As XNamespace = "uuid:C2F41010-65B3-11d1-A29F-00AA00C14882"
            Dim Rs As XNamespace = "urn:schemas-microsoft-com:rowset"
            Dim Z As XNamespace = "#RowsetSchema"
            Dim Row As New XElement(S + "ElementType", New XAttribute("name", "row"), New XAttribute("content", "eltOnly"))
            For Column As Integer = 0 To Reader.FieldCount - 1
                Row.Add(New XElement(S + "AttributeType", New XAttribute("name", "c" & Column), New XAttribute(Rs + "name", Reader.GetName(Column)),
                    New XElement(S + "datatype", New XAttribute(Dt + "type", DataType(Reader.GetFieldType(Column))))))
            Next
            Dim Data As New XElement(Rs + "data")
            Do While Reader.Read()
                Dim Record As New XElement(Z + "row")
                For Column As Integer = 0 To Reader.FieldCount - 1
                    Dim Value As Object = If(Reader.GetFieldType(Column) Is GetType(Date) AndAlso Not Reader.IsDBNull(Column), CDate(Reader.GetString(Column)).ToString("s"), Reader.GetValue(Column))
                    If Not IsDBNull(Value) Then Record.Add(New XAttribute("c" & Column, Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)))
                Next
                Data.Add(Record)
            Loop
            Return New XElement("xml", New XAttribute(XNamespace.Xmlns + "s", S), New XAttribute(XNamespace.Xmlns + "dt", Dt), New XAttribute(XNamespace.Xmlns + "rs", Rs),
                New XAttribute(XNamespace.Xmlns + "z", Z), New XElement(S + "Schema", New XAttribute("id", "RowsetSchema"), Row), Data).ToString()
        End Function

        Private Shared Function DataType(FieldType As Type) As String
            Select Case Type.GetTypeCode(FieldType)
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : Return "int"
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : Return "float"
                Case TypeCode.Boolean : Return "boolean"
                Case TypeCode.DateTime : Return "dateTime"
                Case Else : Return "string"
            End Select
        End Function

        <SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
        Private Class GetDateFunction
            Inherits SqliteFunction
            Public Overrides Function Invoke(Args() As Object) As Object
                Return Now.ToString("yyyy-MM-dd HH:mm:ss")
            End Function
        End Class

        <SqliteFunction(Name:="FORMAT", Arguments:=2, FuncType:=FunctionType.Scalar)>
        Private Class FormatFunction
            Inherits SqliteFunction
            Public Overrides Function Invoke(Args() As Object) As Object
                Return CDate(Args(0)).ToString(CStr(Args(1)))
            End Function
        End Class
    End Class
End Namespace
