' Stands in for the SQL Server client classes the project uses (System.Data.OleDb with Provider=SQLOLEDB, and
' System.Data.SqlClient in ClassMSDB): the same names in namespace DrareLix, so the project's files bind to them.
' The server is PostgreSQL 15 reached through Npgsql; TSqlTranslator turns each command's T-SQL into PostgreSQL.
Imports Npgsql

Namespace DrareLix

    Public Class OleDbConnection
        Implements IDisposable
        Public Property ConnectionString As String = ""
        Friend Pg As NpgsqlConnection
        Friend Tran As NpgsqlTransaction

        Public Sub Open()
            Dim b As New NpgsqlConnectionStringBuilder()
            ' Only host, port, database, user and password are read from the connection string
            ' here; other keys, such as Provider or Integrated Security, are dropped, whereas
            ' OleDb hands them to its provider.
            For Each part In ConnectionString.Split(";"c)
                Dim i = part.IndexOf("="c)
                If i < 0 Then Continue For
                Dim v = part.Substring(i + 1).Trim()
                Select Case part.Substring(0, i).Trim().ToLowerInvariant()
                    Case "data source", "server", "host"
                        Dim hp = v.Split(","c)
                        b.Host = hp(0)
                        If hp.Length > 1 Then b.Port = CInt(hp(1))
                    Case "initial catalog", "database" : b.Database = v
                    Case "user id", "uid", "user" : b.Username = v
                    Case "password", "pwd" : b.Password = v
                End Select
            Next
            b.Pooling = False
            Pg = New NpgsqlConnection(b.ConnectionString)
            Pg.Open()
            Using c As New NpgsqlCommand(TSqlTranslator.CompatSql, Pg)
                c.ExecuteNonQuery()
            End Using
        End Sub

        Public Function BeginTransaction() As OleDbTransaction
            Tran = Pg.BeginTransaction()
            Return New OleDbTransaction(Me)
        End Function

        Public Sub Close()
            If Pg IsNot Nothing Then Pg.Dispose()
            Pg = Nothing
            Tran = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbTransaction
        Private ReadOnly Cn As OleDbConnection
        Friend Sub New(c As OleDbConnection)
            Cn = c
        End Sub
        Public Sub Commit()
            Cn.Tran.Commit()
            Cn.Tran = Nothing
        End Sub
        Public Sub Rollback()
            Cn.Tran.Rollback()
            Cn.Tran = Nothing
        End Sub
    End Class

    ''' <summary>OLE DB parameters are positional: the n-th value fills the n-th ? marker.</summary>
    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)
        ''' <summary>
        ''' Gives back the value itself, where OleDb's AddWithValue returns the new OleDbParameter.
        ''' </summary>
        Public Function AddWithValue(name As String, value As Object) As Object
            Values.Add(If(value, DBNull.Value))
            Return value
        End Function
        Public Sub Clear()
            Values.Clear()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Values.Count
            End Get
        End Property
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Public Property Connection As OleDbConnection
        Public Property CommandTimeout As Integer = 30
        Public Property CommandText As String = ""
        ''' <summary>
        ''' Ignored here, because Run always uses the connection's open transaction, whereas OleDb
        ''' throws when a command whose Transaction is unset runs on a connection with a pending
        ''' transaction.
        ''' </summary>
        Public Property Transaction As OleDbTransaction
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        ''' <summary>
        ''' Runs the batch statement by statement, as SQL Server does: a failing statement is undone alone
        ''' (under a savepoint inside a transaction), the rest still runs, and the first error is raised at the end.
        ''' Gives the first result set (or Nothing) and the rows affected.
        ''' </summary>
        Friend Function Run(ByRef affected As Integer) As DataTable
            Dim result As DataTable = Nothing
            Dim firstError As Exception = Nothing
            Dim pg = Connection.Pg
            affected = -1
            For Each st In TSqlTranslator.Translate(CommandText, Parameters.Count)
                If st.Sql = "" Then Continue For
                Dim tran = Connection.Tran
                Try
                    If tran IsNot Nothing Then tran.Save("s")
                    Using c As New NpgsqlCommand(st.Sql, pg)
                        c.CommandTimeout = CommandTimeout
                        For i = 0 To Parameters.Values.Count - 1
                            If Not st.Sql.Contains("@p" & i) Then Continue For
                            ' Text goes as varchar, so that Compat.sql's = and <> for varchar compare it.
                            If TypeOf Parameters.Values(i) Is String Then
                                c.Parameters.AddWithValue("p" & i, NpgsqlTypes.NpgsqlDbType.Varchar, Parameters.Values(i))
                            Else
                                c.Parameters.AddWithValue("p" & i, Parameters.Values(i))
                            End If
                        Next
                        If st.IsQuery AndAlso result Is Nothing Then
                            Using r = c.ExecuteReader()
                                result = TSqlTranslator.LoadTable(r, st.Names)
                            End Using
                        Else
                            Dim n = c.ExecuteNonQuery()
                            If st.CountsRows AndAlso n >= 0 Then affected = Math.Max(affected, 0) + n
                        End If
                    End Using
                    If tran IsNot Nothing Then tran.Release("s")
                Catch ex As Exception
                    If tran IsNot Nothing Then tran.Rollback("s")
                    If firstError Is Nothing Then firstError = ex
                End Try
            Next
            ' Raised as a plain Exception, not an OleDbException, so a Catch written for
            ' OleDbException does not catch it.
            If firstError IsNot Nothing Then Throw New Exception(firstError.Message, firstError)
            Return result
        End Function

        Public Function ExecuteNonQuery() As Integer
            Dim n As Integer
            Run(n)
            Return n
        End Function

        Public Function ExecuteScalar() As Object
            Dim t = Run(0)
            If t Is Nothing OrElse t.Rows.Count = 0 OrElse t.Columns.Count = 0 Then Return Nothing
            Return t.Rows(0)(0)
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(If(Run(0), New DataTable))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Public Property SelectCommand As OleDbCommand

        Public Function Fill(table As DataTable) As Integer
            Dim t = SelectCommand.Run(0)
            If t Is Nothing Then Return 0
            For Each col As DataColumn In t.Columns
                If Not table.Columns.Contains(col.ColumnName) Then table.Columns.Add(col.ColumnName, col.DataType)
            Next
            table.BeginLoadData()
            For Each row As DataRow In t.Rows
                Dim nr = table.NewRow()
                For Each col As DataColumn In t.Columns
                    nr(col.ColumnName) = row(col)
                Next
                table.Rows.Add(nr)
            Next
            table.EndLoadData()
            Return t.Rows.Count
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A reader over the first result set, already read from the server.</summary>
    Public Class OleDbDataReader
        Inherits System.Data.Common.DbDataReader
        Private ReadOnly R As DataTableReader
        Friend Sub New(t As DataTable)
            R = t.CreateDataReader()
        End Sub
        Public Overrides Function GetSchemaTable() As DataTable
            Return R.GetSchemaTable()
        End Function
        Public Overrides Sub Close()
            R.Close()
        End Sub
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return R.IsClosed
            End Get
        End Property
        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return R.FieldCount
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return R.HasRows
            End Get
        End Property
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                ' Always -1 here, whereas OleDb's reader reports the rows the batch changed.
                Return -1
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(i As Integer) As Object
            Get
                Return R(i)
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return R(name)
            End Get
        End Property
        Public Overrides Function Read() As Boolean
            Return R.Read()
        End Function
        Public Overrides Function NextResult() As Boolean
            ' Always False, because only the first result set is kept, where OleDb moves on to the
            ' batch's next result set.
            Return False
        End Function
        Public Overrides Function GetBoolean(i As Integer) As Boolean
            Return R.GetBoolean(i)
        End Function
        Public Overrides Function GetByte(i As Integer) As Byte
            Return R.GetByte(i)
        End Function
        Public Overrides Function GetBytes(i As Integer, o As Long, buf As Byte(), bo As Integer, n As Integer) As Long
            Return R.GetBytes(i, o, buf, bo, n)
        End Function
        Public Overrides Function GetChar(i As Integer) As Char
            Return R.GetChar(i)
        End Function
        Public Overrides Function GetChars(i As Integer, o As Long, buf As Char(), bo As Integer, n As Integer) As Long
            Return R.GetChars(i, o, buf, bo, n)
        End Function
        Public Overrides Function GetDataTypeName(i As Integer) As String
            Return R.GetDataTypeName(i)
        End Function
        Public Overrides Function GetDateTime(i As Integer) As Date
            Return R.GetDateTime(i)
        End Function
        Public Overrides Function GetDecimal(i As Integer) As Decimal
            Return R.GetDecimal(i)
        End Function
        Public Overrides Function GetDouble(i As Integer) As Double
            Return R.GetDouble(i)
        End Function
        Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
            Return R.GetEnumerator()
        End Function
        Public Overrides Function GetFieldType(i As Integer) As Type
            Return R.GetFieldType(i)
        End Function
        Public Overrides Function GetFloat(i As Integer) As Single
            Return R.GetFloat(i)
        End Function
        Public Overrides Function GetGuid(i As Integer) As Guid
            Return R.GetGuid(i)
        End Function
        Public Overrides Function GetInt16(i As Integer) As Short
            Return R.GetInt16(i)
        End Function
        Public Overrides Function GetInt32(i As Integer) As Integer
            Return R.GetInt32(i)
        End Function
        Public Overrides Function GetInt64(i As Integer) As Long
            Return R.GetInt64(i)
        End Function
        Public Overrides Function GetName(i As Integer) As String
            Return R.GetName(i)
        End Function
        Public Overrides Function GetOrdinal(name As String) As Integer
            Return R.GetOrdinal(name)
        End Function
        Public Overrides Function GetString(i As Integer) As String
            Return R.GetString(i)
        End Function
        Public Overrides Function GetValue(i As Integer) As Object
            Return R.GetValue(i)
        End Function
        Public Overrides Function GetValues(values As Object()) As Integer
            Return R.GetValues(values)
        End Function
        Public Overrides Function IsDBNull(i As Integer) As Boolean
            Return R.IsDBNull(i)
        End Function
    End Class

    ' ClassMSDB's SqlClient names: the same stand-in.
    Public Class SqlConnection
        Inherits OleDbConnection
    End Class
    Public Class SqlCommand
        Inherits OleDbCommand
    End Class
    Public Class SqlDataAdapter
        Inherits OleDbDataAdapter
    End Class

End Namespace
