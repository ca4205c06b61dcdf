' Oracle クライアントとサーバーの代役: SQLite ファイル (Data Source=) へ Mono.Data.Sqlite で渡す
Namespace System.Data.OracleClient
    Public Class OracleConnection
        Friend Sqlite As SqliteConnection
        Public ConnectionString As String
        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(NVL))
            SqliteFunction.RegisterFunction(GetType(DECODE))
        End Sub
        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub
        Public Sub Open()
            ' Unlike the real class, which connects to an Oracle server, this opens the SQLite
            ' file named by Data Source=, and FailIfMissing makes a missing file throw instead of
            ' creating an empty database.
            Sqlite = New SqliteConnection(ConnectionString & ";FailIfMissing=True") : Sqlite.Open()
        End Sub
        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Close()
        End Sub
        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Sqlite Is Nothing, ConnectionState.Closed, Sqlite.State)
            End Get
        End Property
    End Class

    <SqliteFunction(Name:="NVL", Arguments:=2)>
    Class NVL : Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return If(TypeOf args(0) Is DBNull, args(1), args(0))
        End Function
    End Class

    <SqliteFunction(Name:="DECODE", Arguments:=-1)>
    Class DECODE : Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            For i = 1 To args.Length - 2 Step 2
                ' Values are compared by their string form, so the number 1 matches the text '1',
                ' whereas Oracle converts each search value to the type of the first one before
                ' comparing.
                If Convert.ToString(args(0)) = Convert.ToString(args(i)) Then Return args(i + 1)
            Next
            Return If(args.Length Mod 2 = 0, args(args.Length - 1), DBNull.Value)
        End Function
    End Class

    Public Class OracleParameter
        Public ParameterName As String, Value As Object
        Public Sub New(name As String, value As Object)
            ParameterName = name : Me.Value = value
        End Sub
    End Class

    Public Class OracleCommand
        Public CommandText As String, Connection As OracleConnection
        Public Parameters As New List(Of OracleParameter)
        Public Sub New()
        End Sub
        Public Sub New(commandText As String, connection As OracleConnection)
            Me.CommandText = commandText : Me.Connection = connection
        End Sub
        Public Function ExecuteReader() As OracleDataReader
            Using command As New SqliteCommand(ToSqlite(CommandText), Connection.Sqlite)
                For Each parameter In Parameters
                    command.Parameters.Add(New SqliteParameter(":" & parameter.ParameterName.TrimStart(":"c), parameter.Value))
                Next
                ' All rows are copied out here, before the SQLite reader and command are disposed,
                ' so the returned reader keeps working after the connection closes, unlike the
                ' real reader, which reads from the open connection.
                Using reader = command.ExecuteReader()
                    Return New OracleDataReader(reader)
                End Using
            End Using
        End Function
        ' 旧式外部結合 "X = B.C(+)" を FROM 句の LEFT JOIN B ON X = B.C に書き換える
        Private Shared Function ToSqlite(sql As String) As String
            Const OuterJoinPattern = "(?i)\b(WHERE|AND)\s+([\w.:]+\s*=\s*(\w+)\.\w+)\s*\(\+\)"
            Dim outerJoins = Regex.Matches(sql, OuterJoinPattern).Cast(Of Match)
            Return Regex.Replace(Regex.Replace(sql, OuterJoinPattern, "$1 1=1"), "(?i)\bFROM\s+(\w+\s+\w+(\s*,\s*\w+\s+\w+)+)",
                Function(fromClause)
                    Dim innerTables = "", leftJoins = ""
                    For Each table In fromClause.Groups(1).Value.Split(","c)
                        Dim conditions = outerJoins.Where(Function(outerJoin) outerJoin.Groups(3).Value = table.Trim.Split(" "c).Last).Select(Function(outerJoin) outerJoin.Groups(2).Value)
                        If conditions.Any Then leftJoins &= " LEFT JOIN " & table & " ON " & String.Join(" AND ", conditions) Else innerTables &= "," & table
                    Next
                    Return "FROM " & innerTables.Substring(1) & leftJoins
                End Function)
        End Function
    End Class

    ' 全行を読み込み、列の型を揃える (数値だけの列は Decimal、他は String)
    Public Class OracleDataReader : Inherits DbDataReader
        Private names As New List(Of String), types As New List(Of Type), rows As New List(Of Object()), position As Integer = -1, closed As Boolean
        Friend Sub New(reader As SqliteDataReader)
            For column = 0 To reader.FieldCount - 1 : names.Add(reader.GetName(column)) : Next
            While reader.Read
                Dim row(names.Count - 1) As Object : reader.GetValues(row) : rows.Add(row)
            End While
            For column = 0 To names.Count - 1
                Dim numericCount = 0, otherCount = 0
                For Each row In rows
                    If TypeOf row(column) Is Long OrElse TypeOf row(column) Is Double Then numericCount += 1 Else If Not TypeOf row(column) Is DBNull Then otherCount += 1
                Next
                ' Every column comes back as Decimal or String: a column holding only numbers
                ' (nulls ignored) becomes Decimal and anything else, dates included, becomes
                ' String, whereas the real reader reports Oracle's own column types.
                types.Add(If(numericCount > 0 And otherCount = 0, GetType(Decimal), GetType(String)))
                For Each row In rows
                    If Not TypeOf row(column) Is DBNull Then row(column) = Convert.ChangeType(row(column), types(column))
                Next
            Next
        End Sub
        Public Overrides Function Read() As Boolean
            position += 1 : Return position < rows.Count
        End Function
        Public Overrides Function GetValue(ordinal As Integer) As Object
            Return rows(position)(ordinal)
        End Function
        Public Overrides Function GetOrdinal(name As String) As Integer
            Return names.FindIndex(Function(columnName) String.Equals(columnName, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Overrides Function GetValues(values() As Object) As Integer
            Dim count = Math.Min(values.Length, names.Count) : Array.Copy(rows(position), values, count) : Return count
        End Function
        Public Overrides Function GetName(ordinal As Integer) As String
            Return names(ordinal)
        End Function
        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return types(ordinal)
        End Function
        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return types(ordinal).Name
        End Function
        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return TypeOf rows(position)(ordinal) Is DBNull
        End Function
        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return rows(position)(ordinal)
        End Function
        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return rows(position)(ordinal)
        End Function
        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return rows(position)(ordinal)
        End Function
        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return rows(position)(ordinal)
        End Function
        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return rows(position)(ordinal)
        End Function
        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return rows(position)(ordinal)
        End Function
        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return rows(position)(ordinal)
        End Function
        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return rows(position)(ordinal)
        End Function
        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return rows(position)(ordinal)
        End Function
        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return rows(position)(ordinal)
        End Function
        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return rows(position)(ordinal)
        End Function
        Public Overrides Function GetString(ordinal As Integer) As String
            Return rows(position)(ordinal)
        End Function
        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Throw New NotSupportedException
        End Function
        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Throw New NotSupportedException
        End Function
        Public Overrides Function GetEnumerator() As Collections.IEnumerator
            Return New DbEnumerator(Me)
        End Function
        Public Overrides Function GetSchemaTable() As DataTable
            ' No schema table is built here; the real reader returns a DataTable describing the
            ' columns.
            Return Nothing
        End Function
        Public Overrides Function NextResult() As Boolean
            Return False
        End Function
        Public Overrides Sub Close()
            closed = True
        End Sub
        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return rows(position)(ordinal)
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return rows(position)(GetOrdinal(name))
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return closed
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return rows.Count > 0
            End Get
        End Property
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return names.Count
            End Get
        End Property
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return -1
            End Get
        End Property
        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property
    End Class
End Namespace
