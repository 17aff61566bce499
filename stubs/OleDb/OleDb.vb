' Stands in for the Jet 4.0 OLE DB provider behind System.Data.OleDb (Mono's OleDb classes only throw).
' The Access database is a SQLite file opened through Mono.Data.Sqlite. The Access SQL the pages write is
' translated where SQLite reads it otherwise (#date#, top N, Now, len, mid, ? placeholders), saved queries
' (CommandType.StoredProcedure) are read from the table savedQueries, and values come back typed as Jet
' gives them (Long integers as Int32).
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    ''' <summary>
    ''' Each OleDbCommand execution builds a fresh SqliteCommand on the SqliteConnection held in the
    ''' Cn field of its OleDbConnection, so that connection must be opened before any Execute call.
    ''' Parameters are bound only by their order in the collection, and their names are never read
    ''' when binding. A transaction reaches SQLite only when it is set on the command, which then
    ''' passes on its SqliteTransaction. Rows come back through OleDbDataReader, which wraps the
    ''' SQLite reader; ExecuteScalar takes the first column of the first row from it and then closes
    ''' it.
    ''' </summary>
    Public Enum OleDbType
        [Integer] = 3
        [Char] = 129
    End Enum

    Public Class OleDbConnection
        Inherits DbConnection

        Friend ReadOnly Cn As New SqliteConnection()
        Private cs As String

        Public Sub New(ByVal connectionString As String)
            cs = connectionString
        End Sub

        Public Overrides Property ConnectionString() As String
            Get
                Return cs
            End Get
            Set(ByVal value As String)
                cs = value
            End Set
        End Property

        Public Overrides ReadOnly Property Database() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource() As String
            Get
                Return Cn.DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion() As String
            Get
                Return Cn.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State() As ConnectionState
            Get
                Return Cn.State
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw New NotSupportedException()
        End Sub

        ' Opens the file named by Data Source (|DataDirectory| expanded). A missing file is built from
        ' oa.sql in the same folder, as the shipped database.
        Public Overrides Sub Open()
            ' Only the Data Source key is read. Provider and every other key in the connection
            ' string are ignored, whereas the real OleDbConnection needs a valid Provider before
            ' it opens.
            Dim b As New DbConnectionStringBuilder()
            b.ConnectionString = cs
            Dim file As String = Path.Combine(CStr(AppDomain.CurrentDomain.GetData("DataDirectory")), CStr(b("Data Source")).Replace("|DataDirectory|", ""))
            SyncLock GetType(OleDbConnection)
                If Not IO.File.Exists(file) Then
                    Dim tmp As String = file & ".new.mdb"
                    IO.File.Delete(tmp)
                    Using c As New SqliteConnection("Data Source=" & tmp)
                        c.Open()
                        Using cmd As New SqliteCommand(IO.File.ReadAllText(Path.Combine(Path.GetDirectoryName(file), "oa.sql")), c)
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    IO.File.Move(tmp, file)
                End If
            End SyncLock
            Cn.ConnectionString = "Data Source=" & file & ";Default Timeout=30"
            Cn.Open()
        End Sub

        Public Overrides Sub Close()
            Cn.Close()
        End Sub

        ''' <summary>
        ''' The isolationLevel argument is ignored and SQLite's default transaction is begun
        ''' whatever level is asked for, while the real provider passes the level on.
        ''' </summary>
        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Return New OleDbTransaction(Me, Cn.BeginTransaction())
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OleDbCommand("", Me)
        End Function
    End Class

    Public Class OleDbTransaction
        Inherits DbTransaction

        Friend ReadOnly Tx As SqliteTransaction
        Private ReadOnly cn As OleDbConnection

        Friend Sub New(ByVal connection As OleDbConnection, ByVal tx As SqliteTransaction)
            cn = connection
            Me.Tx = tx
        End Sub

        Protected Overrides ReadOnly Property DbConnection() As DbConnection
            Get
                Return cn
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel() As IsolationLevel
            Get
                Return Tx.IsolationLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            Tx.Commit()
        End Sub

        Public Overrides Sub Rollback()
            Tx.Rollback()
        End Sub
    End Class

    Public Class OleDbCommand
        Inherits DbCommand

        Private cn As OleDbConnection
        Private tx As OleDbTransaction
        Private ReadOnly ps As New OleDbParameterCollection()

        ' Access SQL pieces SQLite reads otherwise; quoted strings and [names] are matched first so
        ' that they pass unchanged, but for like patterns, whose [%] [_] [[] classes become escapes.
        Private Shared ReadOnly AccessSql As New Regex("\blike\s*'(?:[^']|'')*'|'(?:[^']|'')*'|\[[^\]]*\]|#([^#]*)#|\bnow\b(?:\s*\(\s*\))?|\b(?:len|mid)(?=\s*\()|\?", RegexOptions.IgnoreCase)
        Private Shared ReadOnly Top As New Regex("^\s*select\s+top\s+(\d+)\s", RegexOptions.IgnoreCase)

        Public Sub New(ByVal cmdText As String)
            CommandText = cmdText
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            cn = connection
        End Sub

        Public Overrides Property CommandText() As String
        Public Overrides Property CommandTimeout() As Integer
        Public Overrides Property CommandType() As CommandType
        Public Overrides Property DesignTimeVisible() As Boolean
        Public Overrides Property UpdatedRowSource() As UpdateRowSource

        Protected Overrides Property DbConnection() As DbConnection
            Get
                Return cn
            End Get
            Set(ByVal value As DbConnection)
                cn = value
            End Set
        End Property

        Protected Overrides Property DbTransaction() As DbTransaction
            Get
                Return tx
            End Get
            Set(ByVal value As DbTransaction)
                tx = value
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters() As OleDbParameterCollection
            Get
                Return ps
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection() As DbParameterCollection
            Get
                Return ps
            End Get
        End Property

        ''' <summary>
        ''' This is an empty body, so nothing is cancelled. The real OleDbCommand.Cancel tries to
        ''' stop a running command.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OleDbParameter()
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Using c As SqliteCommand = ToSqlite()
                Return c.ExecuteNonQuery()
            End Using
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using r As OleDbDataReader = ExecuteReader(CommandBehavior.Default)
                If r.Read() Then Return r.GetValue(0)
            End Using
            Return Nothing
        End Function

        Public Shadows Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(ToSqlite().ExecuteReader(behavior))
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader(behavior)
        End Function

        ' The SQLite command for this one: a saved query's text, or the Access SQL translated, with the
        ' parameters bound in order to ?1, ?2...
        Private Function ToSqlite() As SqliteCommand
            Dim sql As String
            If CommandType = CommandType.StoredProcedure Then
                Using q As New SqliteCommand("select sql from savedQueries where name = ?1", cn.Cn)
                    q.Parameters.Add(New SqliteParameter("1", CommandText))
                    sql = q.ExecuteScalar()
                End Using
                If sql Is Nothing Then Throw New InvalidOperationException("No saved query named '" & CommandText & "'.")
            Else
                sql = JetToSqlite(CommandText)
            End If
            Dim c As New SqliteCommand(sql, cn.Cn)
            ' No check ties the command to a pending transaction. With Transaction unset the
            ' command still runs on the connection, where the real OleDbCommand throws
            ' InvalidOperationException while the connection has a local transaction open.
            If tx IsNot Nothing Then c.Transaction = tx.Tx
            For i As Integer = 0 To ps.Count - 1
                ' A parameter whose Value is Nothing is bound as DBNull, that is SQL NULL. The
                ' real provider rejects a parameter that has no value with an OleDbException.
                c.Parameters.Add(New SqliteParameter((i + 1).ToString(), If(ps(i).Value, DBNull.Value)))
            Next
            Return c
        End Function

        Private Shared Function JetToSqlite(ByVal sql As String) As String
            Dim n As Integer = 0
            sql = AccessSql.Replace(sql, Function(m As Match) As String
                                             Dim s As String = m.Value
                                             If s.StartsWith("like", StringComparison.OrdinalIgnoreCase) Then
                                                 Return s.Replace("\", "\\").Replace("[%]", "\%").Replace("[_]", "\_").Replace("[[]", "[") & " escape '\'"
                                             End If
                                             Select Case Char.ToLowerInvariant(s(0))
                                                 Case "'"c, "["c
                                                     Return s
                                                 Case "#"c
                                                     Dim d As Date
                                                     If Date.TryParse(m.Groups(1).Value, d) OrElse Date.TryParse(m.Groups(1).Value, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                                                         Return d.ToString("\'yyyy-MM-dd HH:mm:ss\'", CultureInfo.InvariantCulture)
                                                     End If
                                                     Return s
                                                 Case "n"c
                                                     Return "datetime('now','localtime')"
                                                 Case "l"c
                                                     Return "length"
                                                 Case "m"c
                                                     Return "substr"
                                                 Case Else
                                                     n += 1
                                                     Return "?" & n
                                             End Select
                                         End Function)
            Dim t As Match = Top.Match(sql)
            If t.Success Then sql = "select " & sql.Substring(t.Length) & " limit " & t.Groups(1).Value
            Return sql
        End Function
    End Class

    Public Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Shadows Property SelectCommand() As OleDbCommand
            Get
                Return MyBase.SelectCommand
            End Get
            Set(ByVal value As OleDbCommand)
                MyBase.SelectCommand = value
            End Set
        End Property
    End Class

    Public Class OleDbParameter
        Inherits DbParameter

        Public Overrides Property DbType() As DbType
        Public Overrides Property Direction() As ParameterDirection
        Public Overrides Property IsNullable() As Boolean
        Public Overrides Property ParameterName() As String
        Public Overrides Property Size() As Integer
        Public Overrides Property SourceColumn() As String
        Public Overrides Property SourceColumnNullMapping() As Boolean
        Public Overrides Property SourceVersion() As DataRowVersion
        Public Overrides Property Value() As Object

        Public Overrides Sub ResetDbType()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly list As New List(Of OleDbParameter)

        ' SQLite takes the value as it is; the type is not needed.
        Public Overloads Function Add(ByVal name As String, ByVal dataType As OleDbType) As OleDbParameter
            Dim p As New OleDbParameter With {.ParameterName = name}
            list.Add(p)
            Return p
        End Function

        Public Overrides Function Add(ByVal value As Object) As Integer
            list.Add(value)
            Return list.Count - 1
        End Function

        Public Overrides Sub AddRange(ByVal values As Array)
            For Each v As Object In values
                Add(v)
            Next
        End Sub

        Public Overrides Sub Clear()
            list.Clear()
        End Sub

        Public Overrides Function Contains(ByVal value As Object) As Boolean
            Return list.Contains(value)
        End Function

        Public Overrides Function Contains(ByVal value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            CType(list, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides ReadOnly Property Count() As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot() As Object
            Get
                Return list
            End Get
        End Property

        Public Overrides Function GetEnumerator() As IEnumerator
            Return list.GetEnumerator()
        End Function

        Protected Overrides Function GetParameter(ByVal index As Integer) As DbParameter
            Return list(index)
        End Function

        Protected Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
            ' An unknown name gives IndexOf -1, so list(-1) throws ArgumentOutOfRangeException,
            ' where the real collection throws IndexOutOfRangeException.
            Return list(IndexOf(parameterName))
        End Function

        Public Overrides Function IndexOf(ByVal value As Object) As Integer
            Return list.IndexOf(value)
        End Function

        Public Overrides Function IndexOf(ByVal parameterName As String) As Integer
            Return list.FindIndex(Function(p) p.ParameterName = parameterName)
        End Function

        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            list.Insert(index, value)
        End Sub

        Public Overrides Sub Remove(ByVal value As Object)
            list.Remove(value)
        End Sub

        Public Overrides Sub RemoveAt(ByVal index As Integer)
            list.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(ByVal parameterName As String)
            list.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
            list(index) = value
        End Sub

        Protected Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
            list(IndexOf(parameterName)) = value
        End Sub
    End Class

    ' Hands on SQLite's rows as Jet types them: integers as Int32, and a date that an expression
    ' (max(timeMark)...) returns as text as a DateTime.
    Public Class OleDbDataReader
        Inherits DbDataReader

        Private ReadOnly r As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            r = reader
        End Sub

        ' Columns without a declared type that SQLite reports as text may hold dates.
        Private Function Untyped(ByVal i As Integer) As Boolean
            Return r.GetFieldType(i) Is GetType(String) AndAlso String.IsNullOrEmpty(r.GetDataTypeName(i))
        End Function

        Public Overrides Function GetFieldType(ByVal i As Integer) As Type
            Dim t As Type = r.GetFieldType(i)
            If t Is GetType(Long) Then Return GetType(Integer)
            If Untyped(i) Then Return GetType(Object)
            Return t
        End Function

        Public Overrides Function GetValue(ByVal i As Integer) As Object
            Dim v As Object = r.GetValue(i)
            Dim d As Date
            If TypeOf v Is Long Then Return CInt(v)
            If TypeOf v Is String AndAlso Untyped(i) AndAlso Date.TryParseExact(v, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return v
        End Function

        Public Overrides Function GetValues(ByVal values() As Object) As Integer
            Dim n As Integer = Math.Min(values.Length, r.FieldCount)
            For i As Integer = 0 To n - 1
                values(i) = GetValue(i)
            Next
            Return n
        End Function

        Default Public Overrides ReadOnly Property Item(ByVal i As Integer) As Object
            Get
                Return GetValue(i)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return GetValue(r.GetOrdinal(name))
            End Get
        End Property

        Public Overrides Function GetInt32(ByVal i As Integer) As Integer
            ' CInt converts whatever the column holds. A text "12" comes back as 12, a Double 2.5
            ' as 2 (rounded to even), and a Long beyond Int32 throws OverflowException. The real
            ' GetInt32 throws InvalidCastException unless the value already is an Int32.
            Return CInt(r.GetValue(i))
        End Function

        Public Overrides Function GetDateTime(ByVal i As Integer) As Date
            ' CDate likewise parses any date text, even from a typed text column that GetValue
            ' leaves as a string. The real GetDateTime throws unless the value is already a
            ' DateTime.
            Return CDate(GetValue(i))
        End Function

        Public Overrides ReadOnly Property Depth() As Integer
            Get
                Return r.Depth
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount() As Integer
            Get
                Return r.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows() As Boolean
            Get
                Return r.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed() As Boolean
            Get
                Return r.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected() As Integer
            Get
                Return r.RecordsAffected
            End Get
        End Property

        Public Overrides Sub Close()
            r.Close()
        End Sub

        Public Overrides Function Read() As Boolean
            Return r.Read()
        End Function

        Public Overrides Function NextResult() As Boolean
            Return r.NextResult()
        End Function

        Public Overrides Function GetSchemaTable() As DataTable
            Return r.GetSchemaTable()
        End Function

        Public Overrides Function GetName(ByVal i As Integer) As String
            Return r.GetName(i)
        End Function

        Public Overrides Function GetOrdinal(ByVal name As String) As Integer
            Return r.GetOrdinal(name)
        End Function

        Public Overrides Function GetDataTypeName(ByVal i As Integer) As String
            Return r.GetDataTypeName(i)
        End Function

        Public Overrides Function IsDBNull(ByVal i As Integer) As Boolean
            Return r.IsDBNull(i)
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function

        Public Overrides Function GetBoolean(ByVal i As Integer) As Boolean
            Return r.GetBoolean(i)
        End Function

        Public Overrides Function GetByte(ByVal i As Integer) As Byte
            Return r.GetByte(i)
        End Function

        Public Overrides Function GetBytes(ByVal i As Integer, ByVal dataOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return r.GetBytes(i, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChar(ByVal i As Integer) As Char
            Return r.GetChar(i)
        End Function

        Public Overrides Function GetChars(ByVal i As Integer, ByVal dataOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return r.GetChars(i, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetDecimal(ByVal i As Integer) As Decimal
            Return r.GetDecimal(i)
        End Function

        Public Overrides Function GetDouble(ByVal i As Integer) As Double
            Return r.GetDouble(i)
        End Function

        Public Overrides Function GetFloat(ByVal i As Integer) As Single
            Return r.GetFloat(i)
        End Function

        Public Overrides Function GetGuid(ByVal i As Integer) As Guid
            Return r.GetGuid(i)
        End Function

        Public Overrides Function GetInt16(ByVal i As Integer) As Short
            Return r.GetInt16(i)
        End Function

        Public Overrides Function GetInt64(ByVal i As Integer) As Long
            Return r.GetInt64(i)
        End Function

        Public Overrides Function GetString(ByVal i As Integer) As String
            Return r.GetString(i)
        End Function
    End Class

End Namespace
