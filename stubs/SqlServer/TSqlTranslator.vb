' Part of the SQL Server stand-in: turns the T-SQL the project writes into PostgreSQL.
' ScriptDom parses the batch; each rule below records text edits (position, length, new text) on the
' statement's own text, so the SQL keeps its form except where a rule changes it. To add a rule: one
' Visit override in Rules (or one entry in TypeNames / a function in Compat.sql).
Imports System.IO
Imports System.Text
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Namespace DrareLix

    Friend Class PgStatement
        Public Sql As String
        Public IsQuery As Boolean
        Public CountsRows As Boolean
        Public Names As Dictionary(Of String, String)
    End Class

    Friend Module TSqlTranslator

        Private _compat As String
        ''' <summary>Compat.sql: the functions and operators SQL Server has and PostgreSQL lacks.</summary>
        Public ReadOnly Property CompatSql As String
            Get
                If _compat Is Nothing Then
                    Using s = GetType(PgStatement).Assembly.GetManifestResourceStream("Compat.sql"), r As New StreamReader(s)
                        _compat = r.ReadToEnd()
                    End Using
                End If
                Return _compat
            End Get
        End Property

        ''' <summary>Every name as the SQL has written it (lower case -> written), for result column names.</summary>
        Private ReadOnly Written As New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)

        ''' <summary>SQL Server type names -> PostgreSQL; Nothing keeps the name. Fixed-length text becomes varchar:
        ''' trailing spaces do not count in = anyway, and char against varchar would find no single operator.</summary>
        Private ReadOnly TypeNames As New Dictionary(Of SqlDataTypeOption, String) From {
            {SqlDataTypeOption.NVarChar, "varchar"}, {SqlDataTypeOption.NChar, "varchar"}, {SqlDataTypeOption.Char, "varchar"},
            {SqlDataTypeOption.NText, "text"}, {SqlDataTypeOption.Text, "text"},
            {SqlDataTypeOption.Image, "bytea"}, {SqlDataTypeOption.VarBinary, "bytea"}, {SqlDataTypeOption.Binary, "bytea"},
            {SqlDataTypeOption.DateTime, "timestamp"}, {SqlDataTypeOption.SmallDateTime, "timestamp"}, {SqlDataTypeOption.DateTime2, "timestamp"},
            {SqlDataTypeOption.Money, "numeric(19,4)"}, {SqlDataTypeOption.SmallMoney, "numeric(10,4)"},
            {SqlDataTypeOption.Bit, "smallint"}, {SqlDataTypeOption.TinyInt, "smallint"},
            {SqlDataTypeOption.Float, "float8"}, {SqlDataTypeOption.UniqueIdentifier, "uuid"}}

        Public Function Translate(sql As String, paramCount As Integer) As List(Of PgStatement)
            If paramCount > 0 Then sql = NumberMarkers(sql)
            Dim errors As IList(Of ParseError) = Nothing
            Dim script = New TSql160Parser(False).Parse(New StringReader(sql), errors)
            If errors.Count > 0 Then Throw New Exception(errors(0).Message & " (" & errors(0).Line & "," & errors(0).Column & ")")
            Dim list As New List(Of PgStatement)
            Dim vars As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each batch In DirectCast(script, TSqlScript).Batches
                For Each st In batch.Statements
                    Dim r As New Rules(sql, st, vars)
                    st.Accept(r)
                    Dim p As New PgStatement With {
                        .Sql = r.Result(),
                        .IsQuery = r.IsQuery OrElse (TypeOf st Is SelectStatement AndAlso DirectCast(st, SelectStatement).Into Is Nothing),
                        .CountsRows = TypeOf st Is InsertStatement OrElse TypeOf st Is UpdateStatement OrElse TypeOf st Is DeleteStatement OrElse TypeOf st Is SelectStatement,
                        .Names = r.Names}
                    list.Add(p)
                Next
            Next
            Return list
        End Function

        ''' <summary>OLE DB ? markers (outside quotes) become @p0, @p1, ... for Npgsql.</summary>
        Private Function NumberMarkers(sql As String) As String
            Dim sb As New StringBuilder
            Dim inQuote = False, n = 0
            For Each ch In sql
                If ch = "'"c Then inQuote = Not inQuote
                If ch = "?"c AndAlso Not inQuote Then
                    sb.Append("@p" & n) : n += 1
                Else
                    sb.Append(ch)
                End If
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Reads a result into a DataTable, giving the columns back with the case the SQL wrote them.</summary>
        Public Function LoadTable(r As System.Data.Common.DbDataReader, names As Dictionary(Of String, String)) As DataTable
            Dim t As New DataTable
            For i = 0 To r.FieldCount - 1
                Dim n = r.GetName(i), w As String = Nothing
                If names.TryGetValue(n.ToLowerInvariant(), w) OrElse Written.TryGetValue(n.ToLowerInvariant(), w) Then n = w
                Dim u = n, k = 0
                While t.Columns.Contains(u) AndAlso t.Columns(u).ColumnName.Equals(u, StringComparison.OrdinalIgnoreCase)
                    k += 1 : u = n & k
                End While
                t.Columns.Add(u, r.GetFieldType(i))
            Next
            Dim vals(r.FieldCount - 1) As Object
            t.BeginLoadData()
            While r.Read()
                r.GetValues(vals)
                t.Rows.Add(vals)
            End While
            t.EndLoadData()
            Return t
        End Function

        ''' <summary>The rules: each Visit records edits on the statement text.</summary>
        Private Class Rules
            Inherits TSqlFragmentVisitor
            Private ReadOnly Sql As String
            Private ReadOnly St As TSqlStatement
            Private ReadOnly Vars As Dictionary(Of String, String)
            Private ReadOnly Edits As New List(Of Tuple(Of Integer, Integer, String))
            Private ReadOnly InUnion As New HashSet(Of TSqlFragment)
            Private Whole As String
            Public IsQuery As Boolean
            Public ReadOnly Names As New Dictionary(Of String, String)

            Public Sub New(sql As String, st As TSqlStatement, vars As Dictionary(Of String, String))
                Me.Sql = sql : Me.St = st : Me.Vars = vars
                ' Token rules: #temp names, N'..', LIKE, names as written.
                For i = st.FirstTokenIndex To st.LastTokenIndex
                    Dim tk = st.ScriptTokenStream(i)
                    Select Case tk.TokenType
                        Case TSqlTokenType.Identifier
                            If tk.Text.StartsWith("#") Then
                                Edit(tk.Offset, tk.Text.Length, """" & tk.Text.ToLowerInvariant() & """")
                            ElseIf tk.Text.Any(Function(c) Char.IsUpper(c)) Then
                                Names(tk.Text.ToLowerInvariant()) = tk.Text
                                Written.TryAdd(tk.Text.ToLowerInvariant(), tk.Text)
                            End If
                        Case TSqlTokenType.QuotedIdentifier
                            If tk.Text.StartsWith("[") Then Edit(tk.Offset, tk.Text.Length, tk.Text.Substring(1, tk.Text.Length - 2))
                        Case TSqlTokenType.UnicodeStringLiteral
                            Edit(tk.Offset, 1, "")
                        Case TSqlTokenType.Like
                            Edit(tk.Offset, tk.Text.Length, "ILIKE")
                    End Select
                Next
            End Sub

            Private Sub Edit(pos As Integer, len As Integer, text As String)
                Edits.Add(Tuple.Create(pos, len, text))
            End Sub

            Private Function EndOf(f As TSqlFragment) As Integer
                Return f.StartOffset + f.FragmentLength
            End Function

            ''' <summary>The text from start to end with the edits inside applied.</summary>
            Private Function Render(start As Integer, [end] As Integer) As String
                Dim sb As New StringBuilder
                Dim pos = start
                For Each e In Edits.Where(Function(x) x.Item1 >= start AndAlso x.Item1 + x.Item2 <= [end]).OrderBy(Function(x) x.Item1)
                    If e.Item1 < pos Then Continue For
                    sb.Append(Sql, pos, e.Item1 - pos).Append(e.Item3)
                    pos = e.Item1 + e.Item2
                Next
                sb.Append(Sql, pos, [end] - pos)
                Return sb.ToString()
            End Function

            Private Function Render(f As TSqlFragment) As String
                Return Render(f.StartOffset, EndOf(f))
            End Function

            Public Function Result() As String
                If Whole IsNot Nothing Then Return Whole
                Return Render(St)
            End Function

            ' TOP n -> LIMIT n (in parentheses inside a UNION).
            Public Overrides Sub Visit(node As BinaryQueryExpression)
                InUnion.Add(node.FirstQueryExpression)
                InUnion.Add(node.SecondQueryExpression)
            End Sub

            Public Overrides Sub Visit(node As QuerySpecification)
                NameUnnamed(node)
                If node.TopRowFilter Is Nothing Then Return
                Dim topTok = node.ScriptTokenStream.Skip(node.FirstTokenIndex).First(Function(t) t.TokenType = TSqlTokenType.Top)
                Edit(topTok.Offset, EndOf(node.TopRowFilter) - topTok.Offset, "")
                Dim n = Render(node.TopRowFilter.Expression)
                If InUnion.Contains(node) Then
                    Edit(node.StartOffset, 0, "(")
                    Edit(EndOf(node), 0, " LIMIT " & n & ")")
                Else
                    Edit(EndOf(node), 0, " LIMIT " & n)
                End If
            End Sub

            ' Result columns SQL Server leaves unnamed (not a column, no alias) get ADO.NET Fill's names Column1, Column2, ...
            Private Sub NameUnnamed(node As QuerySpecification)
                Dim sel = TryCast(St, SelectStatement)
                If sel Is Nothing OrElse sel.Into IsNot Nothing Then Return
                Dim q = sel.QueryExpression
                While TypeOf q Is BinaryQueryExpression OrElse TypeOf q Is QueryParenthesisExpression
                    q = If(TypeOf q Is BinaryQueryExpression, DirectCast(q, BinaryQueryExpression).FirstQueryExpression, DirectCast(q, QueryParenthesisExpression).QueryExpression)
                End While
                If q IsNot node Then Return
                Dim k = 0
                For Each e In node.SelectElements.OfType(Of SelectScalarExpression)()
                    ' A column in parentheses, as distinct(a.item), keeps the column's name.
                    Dim x = e.Expression
                    While TypeOf x Is ParenthesisExpression : x = DirectCast(x, ParenthesisExpression).Expression : End While
                    If e.ColumnName Is Nothing AndAlso Not TypeOf x Is ColumnReferenceExpression Then
                        k += 1 : Edit(EndOf(e), 0, " AS ""Column" & k & """")
                    End If
                Next
            End Sub

            ' SELECT ... INTO #t and CREATE TABLE #t: session temp tables.
            Public Overrides Sub Visit(node As SelectStatement)
                If node.Into IsNot Nothing AndAlso node.Into.BaseIdentifier.Value.StartsWith("#") Then Edit(node.Into.StartOffset, 0, "TEMP ")
            End Sub

            Public Overrides Sub Visit(node As CreateTableStatement)
                If node.SchemaObjectName.BaseIdentifier.Value.StartsWith("#") Then Edit(node.SchemaObjectName.StartOffset, 0, "TEMP ")
            End Sub

            ' Type names.
            Public Overrides Sub Visit(node As SqlDataTypeReference)
                Dim pg As String = Nothing
                If Not TypeNames.TryGetValue(node.SqlDataTypeOption, pg) Then
                    If node.Parameters.Any(Function(p) TypeOf p Is MaxLiteral) Then Edit(node.StartOffset, node.FragmentLength, "text")
                    Return
                End If
                If pg.EndsWith("char") AndAlso node.Parameters.Count > 0 AndAlso Not TypeOf node.Parameters(0) Is MaxLiteral Then
                    pg &= "(" & node.Parameters(0).Value & ")"
                ElseIf pg.EndsWith("char") Then
                    pg = "text"
                End If
                Edit(node.StartOffset, node.FragmentLength, pg)
            End Sub

            ' int identity(1,1) -> generated by default as identity.
            Public Overrides Sub Visit(node As IdentityOptions)
                Edit(node.StartOffset, node.FragmentLength, "generated by default as identity")
            End Sub

            ' 0x... -> bytea.
            Public Overrides Sub Visit(node As BinaryLiteral)
                Edit(node.StartOffset, node.FragmentLength, "'\x" & node.Value.Substring(2) & "'::bytea")
            End Sub

            ' datepart(weekday, x): the part name becomes text for Compat.sql's datepart.
            Public Overrides Sub Visit(node As FunctionCall)
                If node.FunctionName.Value.Equals("datepart", StringComparison.OrdinalIgnoreCase) AndAlso node.Parameters.Count = 2 Then
                    Edit(node.Parameters(0).StartOffset, node.Parameters(0).FragmentLength, "'" & Render(node.Parameters(0)).ToLowerInvariant() & "'")
                End If
            End Sub

            ' x = '' : the blank text goes as varchar, so that Compat.sql's operators read it as 0 when x is a number.
            Public Overrides Sub Visit(node As BooleanComparisonExpression)
                For Each e In {node.FirstExpression, node.SecondExpression}
                    Dim s = TryCast(e, StringLiteral)
                    If s IsNot Nothing AndAlso s.Value.Trim() = "" Then Edit(EndOf(s), 0, "::varchar ")
                Next
            End Sub

            ' UPDATE a SET a.x=... FROM T a INNER JOIN U b ON c [INNER JOIN V c ON d] [WHERE w]
            ' -> UPDATE T a SET x=... FROM U b [INNER JOIN V c ON d] WHERE c [AND (w)]
            Public Overrides Sub ExplicitVisit(node As UpdateStatement)
                MyBase.ExplicitVisit(node)
                Dim u = node.UpdateSpecification
                If u.FromClause Is Nothing OrElse u.FromClause.TableReferences.Count <> 1 Then Return
                Dim sets = String.Join(", ", u.SetClauses.Cast(Of AssignmentSetClause).Select(
                    Function(s) s.Column.MultiPartIdentifier.Identifiers.Last().Value & " = " & Render(s.NewValue)))
                Dim j = TryCast(u.FromClause.TableReferences(0), QualifiedJoin)
                If j Is Nothing Then
                    ' UPDATE a SET a.x=... FROM T a [WHERE w]
                    Whole = "UPDATE " & Render(u.FromClause.TableReferences(0)) & " SET " & sets &
                        If(u.WhereClause Is Nothing, "", " " & Render(u.WhereClause))
                    Return
                End If
                Dim joins As New List(Of QualifiedJoin)
                While TypeOf j.FirstTableReference Is QualifiedJoin
                    joins.Insert(0, j)
                    j = DirectCast(j.FirstTableReference, QualifiedJoin)
                End While
                Dim sb As New StringBuilder("UPDATE " & Render(j.FirstTableReference) & " SET " & sets)
                sb.Append(" FROM " & Render(j.SecondTableReference))
                For Each jj In joins
                    sb.Append(" " & Render(EndOf(jj.FirstTableReference), EndOf(jj)))
                Next
                sb.Append(" WHERE (" & Render(j.SearchCondition) & ")")
                If u.WhereClause IsNot Nothing Then sb.Append(" AND (" & Render(u.WhereClause.SearchCondition) & ")")
                Whole = sb.ToString()
            End Sub

            ' ALTER TABLE t ALTER COLUMN c type [NULL]
            Public Overrides Sub ExplicitVisit(node As AlterTableAlterColumnStatement)
                MyBase.ExplicitVisit(node)
                If node.DataType Is Nothing Then Return
                Dim c = node.ColumnIdentifier.Value, t = Render(node.DataType)
                Whole = "ALTER TABLE " & Render(node.SchemaObjectName) & " ALTER COLUMN " & c & " TYPE " & t & " USING " & c & "::" & t
                If node.AlterTableAlterColumnOption = AlterTableAlterColumnOption.Null Then Whole &= ", ALTER COLUMN " & c & " DROP NOT NULL"
            End Sub

            ' BImages: DECLARE @p varbinary(16) / SELECT @p = TEXTPTR(col) FROM t WHERE w / READTEXT t.col @p offset size.
            ' The pointer remembers its row's FROM ... WHERE; READTEXT reads the bytes from there.
            Public Overrides Sub ExplicitVisit(node As DeclareVariableStatement)
                Whole = ""
            End Sub

            Public Overrides Sub ExplicitVisit(node As SelectStatement)
                Dim q = TryCast(node.QueryExpression, QuerySpecification)
                If q IsNot Nothing AndAlso q.SelectElements.Count = 1 AndAlso TypeOf q.SelectElements(0) Is SelectSetVariable Then
                    Dim sv = DirectCast(q.SelectElements(0), SelectSetVariable)
                    MyBase.ExplicitVisit(node)
                    Vars(sv.Variable.Name) = Render(q.FromClause.StartOffset, EndOf(q))
                    Whole = ""
                    Return
                End If
                MyBase.ExplicitVisit(node)
            End Sub

            Public Overrides Sub ExplicitVisit(node As ReadTextStatement)
                Dim col = node.Column.MultiPartIdentifier.Identifiers.Last().Value
                Whole = "SELECT substring(" & col & " from (" & Render(node.Offset) & ")+1 for " & Render(node.Size) & ") " &
                    Vars(DirectCast(node.TextPointer, VariableReference).Name)
                IsQuery = True
            End Sub
        End Class

    End Module

End Namespace
