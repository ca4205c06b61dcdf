' Oracle クライアントとサーバーの代役: SQLite ファイル (Data Source=) へ Mono.Data.Sqlite で渡す
Namespace System.Data.OracleClient
    Public Class OracleConnection
        Friend C As SqliteConnection
        Public ConnectionString As String
        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(NVL))
            SqliteFunction.RegisterFunction(GetType(DECODE))
        End Sub
        Public Sub New(s As String)
            ConnectionString = s
        End Sub
        Public Sub Open()
            C = New SqliteConnection(ConnectionString & ";FailIfMissing=True") : C.Open()
        End Sub
        Public Sub Close()
            If C IsNot Nothing Then C.Close()
        End Sub
        Public ReadOnly Property State As ConnectionState
            Get
                Return If(C Is Nothing, ConnectionState.Closed, C.State)
            End Get
        End Property
    End Class

    <SqliteFunction(Name:="NVL", Arguments:=2)>
    Class NVL : Inherits SqliteFunction
        Public Overrides Function Invoke(a() As Object) As Object
            Return If(TypeOf a(0) Is DBNull, a(1), a(0))
        End Function
    End Class

    <SqliteFunction(Name:="DECODE", Arguments:=-1)>
    Class DECODE : Inherits SqliteFunction
        Public Overrides Function Invoke(a() As Object) As Object
            For i = 1 To a.Length - 2 Step 2
                If Convert.ToString(a(0)) = Convert.ToString(a(i)) Then Return a(i + 1)
            Next
            Return If(a.Length Mod 2 = 0, a(a.Length - 1), DBNull.Value)
        End Function
    End Class

    Public Class OracleParameter
        Public ParameterName As String, Value As Object
        Public Sub New(n As String, v As Object)
            ParameterName = n : Value = v
        End Sub
    End Class

    Public Class OracleCommand
        Public CommandText As String, Connection As OracleConnection
        Public Parameters As New List(Of OracleParameter)
        Public Sub New()
        End Sub
        Public Sub New(s As String, c As OracleConnection)
            CommandText = s : Connection = c
        End Sub
        Public Function ExecuteReader() As OracleDataReader
            Using q As New SqliteCommand(Ora(CommandText), Connection.C)
                For Each p In Parameters
                    q.Parameters.Add(New SqliteParameter(":" & p.ParameterName.TrimStart(":"c), p.Value))
                Next
                Using r = q.ExecuteReader()
                    Return New OracleDataReader(r)
                End Using
            End Using
        End Function
        ' 旧式外部結合 "X = B.C(+)" を FROM 句の LEFT JOIN B ON X = B.C に書き換える
        Private Shared Function Ora(s As String) As String
            Const W = "(?i)\b(WHERE|AND)\s+([\w.:]+\s*=\s*(\w+)\.\w+)\s*\(\+\)"
            Dim ms = Regex.Matches(s, W).Cast(Of Match)
            Return Regex.Replace(Regex.Replace(s, W, "$1 1=1"), "(?i)\bFROM\s+(\w+\s+\w+(\s*,\s*\w+\s+\w+)+)",
                Function(m)
                    Dim f = "", o = ""
                    For Each t In m.Groups(1).Value.Split(","c)
                        Dim c = ms.Where(Function(x) x.Groups(3).Value = t.Trim.Split(" "c).Last).Select(Function(x) x.Groups(2).Value)
                        If c.Any Then o &= " LEFT JOIN " & t & " ON " & String.Join(" AND ", c) Else f &= "," & t
                    Next
                    Return "FROM " & f.Substring(1) & o
                End Function)
        End Function
    End Class

    ' 全行を読み込み、列の型を揃える (数値だけの列は Decimal、他は String)
    Public Class OracleDataReader : Inherits DbDataReader
        Private N As New List(Of String), T As New List(Of Type), D As New List(Of Object()), P As Integer = -1, X As Boolean
        Friend Sub New(r As SqliteDataReader)
            For i = 0 To r.FieldCount - 1 : N.Add(r.GetName(i)) : Next
            While r.Read
                Dim v(N.Count - 1) As Object : r.GetValues(v) : D.Add(v)
            End While
            For i = 0 To N.Count - 1
                Dim k = 0, s = 0
                For Each v In D
                    If TypeOf v(i) Is Long OrElse TypeOf v(i) Is Double Then k += 1 Else If Not TypeOf v(i) Is DBNull Then s += 1
                Next
                T.Add(If(k > 0 And s = 0, GetType(Decimal), GetType(String)))
                For Each v In D
                    If Not TypeOf v(i) Is DBNull Then v(i) = Convert.ChangeType(v(i), T(i))
                Next
            Next
        End Sub
        Public Overrides Function Read() As Boolean
            P += 1 : Return P < D.Count
        End Function
        Public Overrides Function GetValue(i%) As Object
            Return D(P)(i)
        End Function
        Public Overrides Function GetOrdinal(s As String) As Integer
            Return N.FindIndex(Function(x) String.Equals(x, s, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Overrides Function GetValues(v() As Object) As Integer
            Dim c = Math.Min(v.Length, N.Count) : Array.Copy(D(P), v, c) : Return c
        End Function
        Public Overrides Function GetName(i%) As String
            Return N(i)
        End Function
        Public Overrides Function GetFieldType(i%) As Type
            Return T(i)
        End Function
        Public Overrides Function GetDataTypeName(i%) As String
            Return T(i).Name
        End Function
        Public Overrides Function IsDBNull(i%) As Boolean
            Return TypeOf D(P)(i) Is DBNull
        End Function
        Public Overrides Function GetBoolean(i%) As Boolean
            Return D(P)(i)
        End Function
        Public Overrides Function GetByte(i%) As Byte
            Return D(P)(i)
        End Function
        Public Overrides Function GetChar(i%) As Char
            Return D(P)(i)
        End Function
        Public Overrides Function GetDateTime(i%) As Date
            Return D(P)(i)
        End Function
        Public Overrides Function GetDecimal(i%) As Decimal
            Return D(P)(i)
        End Function
        Public Overrides Function GetDouble(i%) As Double
            Return D(P)(i)
        End Function
        Public Overrides Function GetFloat(i%) As Single
            Return D(P)(i)
        End Function
        Public Overrides Function GetGuid(i%) As Guid
            Return D(P)(i)
        End Function
        Public Overrides Function GetInt16(i%) As Short
            Return D(P)(i)
        End Function
        Public Overrides Function GetInt32(i%) As Integer
            Return D(P)(i)
        End Function
        Public Overrides Function GetInt64(i%) As Long
            Return D(P)(i)
        End Function
        Public Overrides Function GetString(i%) As String
            Return D(P)(i)
        End Function
        Public Overrides Function GetBytes(i As Integer, o As Long, b() As Byte, bo As Integer, l As Integer) As Long
            Throw New NotSupportedException
        End Function
        Public Overrides Function GetChars(i As Integer, o As Long, b() As Char, bo As Integer, l As Integer) As Long
            Throw New NotSupportedException
        End Function
        Public Overrides Function GetEnumerator() As Collections.IEnumerator
            Return New DbEnumerator(Me)
        End Function
        Public Overrides Function GetSchemaTable() As DataTable
            Return Nothing
        End Function
        Public Overrides Function NextResult() As Boolean
            Return False
        End Function
        Public Overrides Sub Close()
            X = True
        End Sub
        Default Public Overrides ReadOnly Property Item(i%) As Object
            Get
                Return D(P)(i)
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(s As String) As Object
            Get
                Return D(P)(GetOrdinal(s))
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return X
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return D.Count > 0
            End Get
        End Property
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return N.Count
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
