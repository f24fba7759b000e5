' Builds SQL fragments that differ between Access and SQL Server, choosing the form from a
' database type string, and runs batches of SQL text through a ClassDB's command and adapter. Each
' Ft_ function returns text for the caller to splice into a statement. Only the exact string
' "ACCESS" selects the Access form (Ft_Like and Ft_Isnumeric upper-case it first), and every other
' value gets the SQL Server form. The Ft_TBB5 builders nest Ft_IIF_ISnull_Sum and Ft_Int into
' parenthesized subqueries over TBB005 and TBA011GRIT. Exec_Sql and Exec_SqlMSAC send a
' StringBuilder's text whole when the type is "MSSQL"; otherwise they split it at line breaks,
' fold continuation lines with CkAccSQLarr1 and run each statement in turn, clearing the builder
' only after success.
Imports System.Data.OleDb
Module fun_TQL
    ''' <summary>
    ''' Supplies an image-typed placeholder value: Access gets a plain null, other types a
    ''' zero-length binary literal cast to image; the type is matched case-sensitively.
    ''' </summary>
    Public Function Ft_ImageCol(ByVal PubDBType As String) As String
        Dim cReturn = ""
        Select Case PubDBType

            Case "ACCESS"

                cReturn = " null "

            Case Else

                cReturn = " cast(0x as image) "


        End Select

        Return cReturn
    End Function
    ''' <summary>
    ''' 模糊如何查询
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="ByAndOr"></param>
    ''' <param name="ByColName"></param>
    ''' <param name="ByValues"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_Like(ByRef DB As ClassDB, ByVal ByAndOr As String, ByVal ByColName As String, ByVal ByValues As String) As String
        Dim cReturn = ""
        ' Upper-casing lets "access" or "Access" pick the Access form here, unlike the functions
        ' that take PubDBType directly.
        Select Case DB.PubDBType.ToUpper
            Case "ACCESS"

                ' The Access form is a case-insensitive substring test: InStr gives the 1-based
                ' position of the lower-cased value inside the lower-cased column, so any nonzero
                ' result means found.
                cReturn = " {0} InStr(1,LCase({1}),LCase({2}),0) <>0 "
                cReturn = String.Format(cReturn, ByAndOr, ByColName, DB.sqlstr(ByValues, False))

            Case Else
                cReturn = " {0} {1} like {2} "
                ' The value is wrapped in % on both sides before DB.sqlstr renders it, so ByAndOr
                ' "and", column "name" and value "ab" give " and name like " followed by the
                ' rendering of "%ab%".
                cReturn = String.Format(cReturn, ByAndOr, ByColName, DB.sqlstr("%" & ByValues & "%", False))
        End Select
        Return cReturn
    End Function
   
    ''' <summary>
    ''' 判断是否为数固定
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="ByColName"></param>
    ''' <param name="ByChackValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_Isnumeric(ByRef DB As ClassDB, ByVal ByColName As String, ByVal ByChackValue As Boolean) As String
        Dim cReturn As String = ""
        ' Access compares IsNumeric with the Boolean literals true/false, while SQL Server's
        ' ISNUMERIC returns 1 or 0, so the compared value differs by branch; the column name is
        ' trimmed in both.
        Select Case DB.PubDBType.ToUpper
            Case "ACCESS"

                If ByChackValue Then
                    cReturn = "isnumeric({0})=true"
                    cReturn = String.Format(cReturn, ByColName.Trim)
                Else
                    cReturn = "isnumeric({0})=false"
                    cReturn = String.Format(cReturn, ByColName.Trim)
                End If
            Case Else

                If ByChackValue Then
                    cReturn = "isnumeric({0})=1"
                    cReturn = String.Format(cReturn, ByColName.Trim)
                Else
                    cReturn = "isnumeric({0})=0"
                    cReturn = String.Format(cReturn, ByColName.Trim)
                End If

        End Select


        Return cReturn

    End Function
    ''' <summary>
    ''' 查看第一次出现的位置
    ''' </summary>
    ''' <param name="PubDBType"></param>
    ''' <param name="byValue_big"></param>
    ''' <param name="byValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_Instr(ByVal PubDBType As String, ByVal byValue_big As String, ByVal byValue As String) As String
        Dim cReturn As String = ""
        Select Case PubDBType

            Case "ACCESS"

                cReturn = " instr({0},{1})"
                cReturn = String.Format(cReturn, byValue_big, byValue)

            Case Else

                ' Argument order is swapped here: CHARINDEX takes the sought text first and the
                ' searched text second, while Access instr takes the searched text first; both
                ' give a 1-based position, or 0 when absent.
                cReturn = " CHARINDEX({1},{0})"
                cReturn = String.Format(cReturn, byValue_big, byValue)


        End Select

        Return cReturn

    End Function
    ''' <summary>
    ''' 查看第几天
    ''' </summary>
    ''' <param name="PubDBType"></param>
    ''' <param name="byValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_datepart(ByVal PubDBType As String, ByVal byValue As String) As String
        Dim strRet As String = ""
        Select Case PubDBType

            Case "ACCESS"

                ' Both forms return the day-of-week number of byValue, which is inserted unquoted,
                ' so it must already be a column or a SQL date expression.
                strRet = " datepart('w',{0}) "
                strRet = String.Format(strRet, byValue)

            Case Else

                strRet = " datepart(weekday,{0}) "
                strRet = String.Format(strRet, byValue)


        End Select

        Return strRet

    End Function
    ''' <summary>
    ''' 转为小数点位2位
    ''' </summary>
    ''' <param name="PubDBType"></param>
    ''' <param name="byValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_Cdbl(ByVal PubDBType As String, ByVal byValue As String) As String
        Dim cReturn As String = ""
        Select Case PubDBType

            Case "ACCESS"

                ' Access converts to double without rounding, while the SQL Server form casts to
                ' decimal(16,2) and so rounds to two decimals; results can differ past the second
                ' decimal.
                cReturn = " cdbl({0})"
                cReturn = String.Format(cReturn, byValue)

            Case Else

                cReturn = " cast({0} as decimal(16,2))"
                cReturn = String.Format(cReturn, byValue)

        End Select
        Return cReturn

    End Function
    ''' <summary>
    ''' 查看数据等不等于
    ''' </summary>
    ''' <param name="PubDBType"></param>
    ''' <param name="ByChackValue"></param>
    ''' <param name="ByChackTrue"></param>
    ''' <param name="byChackFalse"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_IIF(ByVal PubDBType As String, ByVal ByChackValue As String, ByVal ByChackTrue As String, ByVal byChackFalse As String) As String
        Dim cReturn As String = ""
        Select Case PubDBType

            Case "ACCESS"

                ' All three parts are trimmed and inserted as raw SQL, so ("MSSQL","x>0","1","0")
                ' gives " case When x>0 Then 1 else 0 END ".
                cReturn = "iif({0},{1},{2})"
                cReturn = String.Format(cReturn, ByChackValue.Trim, ByChackTrue.Trim, byChackFalse.Trim)

            Case Else

                cReturn = " case When {0} Then {1} else {2} END "
                cReturn = String.Format(cReturn, ByChackValue.Trim, ByChackTrue.Trim, byChackFalse.Trim)
        End Select

        Return cReturn
    End Function
    ''' <summary>
    ''' 临时表名
    ''' </summary>
    ''' <param name="PubDBType"></param>
    ''' <param name="byTabName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_TableTemp(ByVal PubDBType As String, ByVal byTabName As String) As String
        Dim cReturn As String = ""
        ' The name comes back with a leading space; outside Access the # prefix makes it a SQL
        ' Server local temporary table, while Access gets the bare name of an ordinary table.
        Select Case PubDBType

            Case "ACCESS"

                cReturn = " " + byTabName
            Case Else

                cReturn = " #" + byTabName
        End Select

        Return cReturn
    End Function
    ''' <summary>
    ''' 表名 临时
    ''' </summary>
    ''' <param name="PubDBType"></param>
    ''' <param name="byTabName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_Tb(ByVal PubDBType As String, ByVal byTabName As String) As String
        Dim cReturn As String = ""
        ' Produces the same text as Ft_TableTemp for every input.
        Select Case PubDBType

            Case "ACCESS"

                cReturn = " " + byTabName
            Case Else

                cReturn = " #" + byTabName
        End Select

        Return cReturn
    End Function
    ''' <summary>
    ''' 更新 join
    ''' </summary>
    ''' <param name="PubDBType"></param>
    ''' <param name="byATabName"></param>
    ''' <param name="byBTabName"></param>
    ''' <param name="bySetValue"></param>
    ''' <param name="byjoinValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_Update_Join(ByVal PubDBType As String, ByVal byATabName As String, ByVal byBTabName As String, _
                               ByVal bySetValue As String, ByVal byjoinValue As String) As String

        Dim cReturn As String = ""
        Select Case PubDBType


            Case "ACCESS"

                ' The set and join texts must use the aliases a and b; Access lists both tables in
                ' the UPDATE with the join as the WHERE condition, while SQL Server updates alias
                ' a through FROM ... INNER JOIN ... ON.
                cReturn = " Update {0} a, {1} b set {2} where {3}"
                cReturn = String.Format(cReturn, byATabName, byBTabName, bySetValue, byjoinValue)

            Case Else

                cReturn = " Update a set {2} From {0} a inner join {1} b on {3}"
                cReturn = String.Format(cReturn, byATabName, byBTabName, bySetValue, byjoinValue)

        End Select

        Return cReturn
    End Function
    ''' <summary>
    ''' 更新 join where
    ''' </summary>
    ''' <param name="PubDBType"></param>
    ''' <param name="byATabName"></param>
    ''' <param name="byBTabName"></param>
    ''' <param name="bySetValue"></param>
    ''' <param name="byjoinValue"></param>
    ''' <param name="byWhereValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_Update_Join(ByVal PubDBType As String, ByVal byATabName As String, ByVal byBTabName As String, _
                                   ByVal bySetValue As String, ByVal byjoinValue As String, ByVal byWhereValue As String) As String

        Dim cReturn As String = ""
        Select Case PubDBType


            Case "ACCESS"

                ' The extra filter is ANDed onto the join condition for Access and becomes a
                ' separate Where clause in the SQL Server form.
                cReturn = " Update {0} a, {1} b set {2} where {3} and {4}"
                cReturn = String.Format(cReturn, byATabName, byBTabName, bySetValue, byjoinValue, byWhereValue)

            Case Else

                cReturn = " Update a set {2} From {0} a inner join {1} b on {3} Where {4}"
                cReturn = String.Format(cReturn, byATabName, byBTabName, bySetValue, byjoinValue, byWhereValue)

        End Select

        Return cReturn
    End Function
    ''' <summary>
    ''' 更新 join join where
    ''' </summary>
    ''' <param name="PubDBType"></param>
    ''' <param name="byATabName"></param>
    ''' <param name="byBTabName"></param>
    ''' <param name="byCTabName"></param>
    ''' <param name="bySetValue"></param>
    ''' <param name="byAjoinValue"></param>
    ''' <param name="byBjoinValue"></param>
    ''' <param name="byWhereValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_Update_Join_Join(ByVal PubDBType As String, ByVal byATabName As String, ByVal byBTabName As String, ByVal byCTabName As String, _
                                   ByVal bySetValue As String, ByVal byAjoinValue As String, ByVal byBjoinValue As String, ByVal byWhereValue As String) As String

        Dim cReturn As String = ""
        Select Case PubDBType


            Case "ACCESS"

                ' Aliases are a, b and c; Access ANDs both join conditions and the filter into
                ' WHERE, while SQL Server uses byAjoinValue and byBjoinValue as the ON clauses of
                ' the two inner joins in that order.
                cReturn = " Update {0} a, {1} b, {2} c set {3} where {4} and {5} and {6}"
                cReturn = String.Format(cReturn, byATabName, byBTabName, byCTabName, bySetValue, byAjoinValue, byBjoinValue, byWhereValue)

            Case Else

                cReturn = " Update a set {3} From {0} a inner join {1} b on {4} inner join {2} c on {5} Where {6}"
                cReturn = String.Format(cReturn, byATabName, byBTabName, byCTabName, bySetValue, byAjoinValue, byBjoinValue, byWhereValue)

        End Select

        Return cReturn
    End Function

    ''' <summary>
    ''' 取最大值，如果没有则转换为指定值
    ''' </summary>
    ''' <param name="PubDBType"></param>
    ''' <param name="ByColName"></param>
    ''' <param name="byIsNullValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_IIF_ISnull_MAX(ByVal PubDBType As String, ByVal ByColName As String, ByVal byIsNullValue As String) As String
        Dim cReturn As String = ""
        Select Case PubDBType

            Case "ACCESS"

                ' MAX over no rows or only nulls yields null, which is replaced by byIsNullValue;
                ' ("MSSQL","ID","0") gives " isnull(max(ID),0)".
                cReturn = " iif(isnull(max({0})),{1},max({0}))"
                cReturn = String.Format(cReturn, ByColName, byIsNullValue)

            Case Else

                cReturn = " isnull(max({0}),{1})"
                cReturn = String.Format(cReturn, ByColName, byIsNullValue)
        End Select

        Return cReturn
    End Function
    ''' <summary>
    ''' 检查数据是否为null 给于空值
    ''' </summary>
    ''' <param name="PubDBType"></param>
    ''' <param name="ByColName"></param>
    ''' <param name="byIsNullValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_IIF_Isnull(ByVal PubDBType As String, ByVal ByColName As String, ByVal byIsNullValue As String) As String
        Dim cReturn As String = ""
        Select Case PubDBType

            Case "ACCESS"

                ' Unlike the MAX and SUM variants, both arguments are trimmed here.
                cReturn = "iif(isnull({0}),{1},{0})"
                cReturn = String.Format(cReturn, ByColName.Trim, byIsNullValue.Trim)

            Case Else

                cReturn = " isnull({0},{1})"
                cReturn = String.Format(cReturn, ByColName.Trim, byIsNullValue.Trim)
        End Select

        Return cReturn
    End Function
    ''' <summary>
    ''' 检查数是否都为null如果是则转换为0
    ''' </summary>
    ''' <param name="PubDBType"></param>
    ''' <param name="ByColName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_IIF_ISnull_Sum(ByVal PubDBType As String, ByVal ByColName As String) As String
        Dim cReturn As String = ""
        Select Case PubDBType

            Case "ACCESS"

                ' SUM over only null values is null; this turns that into 0, so a missing total
                ' reads as 0 in the Ft_TBB5 subqueries.
                cReturn = " iif(isnull(sum({0})),0,sum({0}))"
                cReturn = String.Format(cReturn, ByColName)

            Case Else

                cReturn = " isnull(sum({0}),0)"
                cReturn = String.Format(cReturn, ByColName)
        End Select

        Return cReturn
    End Function

    ''' <summary>
    ''' Produces an empty text column of a given width: SQL Server casts '' to nvarchar(byLen),
    ''' while Access gets a literal of byLen spaces, so "3" gives three spaces in quotes. For Access
    ''' byLen must parse as a non-negative integer, or Convert.ToInt32 or Space throws.
    ''' </summary>
    Public Function Ft_Cast_nvarchar(ByVal PubDBType As String, ByVal byLen As String)

        Dim cReturn As String = ""
        Select Case PubDBType

            Case "ACCESS"

                cReturn = String.Format("{0}", "'" & Space(Convert.ToInt32(byLen)) & "'")


            Case Else

                cReturn = String.Format("cast('' as nvarchar({0})) ", byLen)
        End Select

        Return cReturn
    End Function

    ''' <summary>
    ''' Access int() and SQL Server FLOOR both round toward negative infinity, so -2.5 becomes -3 in
    ''' either branch and the two forms agree on negative values.
    ''' </summary>
    Public Function Ft_Int(ByVal PubDBType As String, ByVal cValue As String) As String
        Dim cReturn As String = ""
        Select Case PubDBType

            Case "ACCESS"

                cReturn = String.Format(" int({0}) ", cValue)

            Case Else

                cReturn = String.Format(" FLOOR({0}) ", cValue)


        End Select


        Return cReturn

    End Function
    ''' <summary>
    ''' 总仓库与没有此仓库
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="byNotWHID"></param>
    ''' <param name="leGroup"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_TBB5NotWh_Sum(ByRef DB As ClassDB, ByVal byNotWHID As String, Optional ByVal leGroup As Boolean = False)

        Dim o As String
        ' Without leGroup the result is one row per A01 with null-safe totals of C01, C03, C04 and
        ' C05 over TBB005 rows whose A03 is not byNotWHID. The text is a parenthesized subquery
        ' with no alias, so the caller must add one.
        If Not leGroup Then

            o = "(select A01,"
            o += Ft_IIF_ISnull_Sum(DB.PubDBType, "C01") & " as C01,"
            o += Ft_IIF_ISnull_Sum(DB.PubDBType, "C03") & " as C03,"
            o += Ft_IIF_ISnull_Sum(DB.PubDBType, "C04") & " as C04,"
            o += Ft_IIF_ISnull_Sum(DB.PubDBType, "C05") & " as C05 "
            o += String.Format(" from TBB005 where A03<>{0} Group by A01)", DB.sqlstr(byNotWHID, False))
        Else


            ' With leGroup, each TBA011GRIT row's C01 is matched to those per-A01 totals, each
            ' total is divided by that row's C02 and floored, and the smallest result per x.A01 is
            ' kept. Rows needing C02 2 and 3 of items holding 10 and 7 give floor(5)=5 and
            ' floor(2.33)=2, so C01 is 2.
            o = "(Select x.A01,"

            o += "min(" & Ft_Int(DB.PubDBType, "y.YC01/x.C02") & ") as C01,"
            o += "min(" & Ft_Int(DB.PubDBType, "y.YC03/x.C02") & ") as C03,"
            o += "min(" & Ft_Int(DB.PubDBType, "y.YC04/x.C02") & ") as C04,"
            o += "min(" & Ft_Int(DB.PubDBType, "y.YC05/x.C02") & ") as C05"

            o += " from (TBA011GRIT x "
            o += "     left join  (select A01,"
            o += Ft_IIF_ISnull_Sum(DB.PubDBType, "C01") & " as YC01,"
            o += Ft_IIF_ISnull_Sum(DB.PubDBType, "C03") & " as YC03,"
            o += Ft_IIF_ISnull_Sum(DB.PubDBType, "C04") & " as YC04,"
            o += Ft_IIF_ISnull_Sum(DB.PubDBType, "C05") & " as YC05 "
            o += String.Format(" from TBB005 where A03<>{0} Group by A01) y on x.C01=y.A01) Group by x.A01)", DB.sqlstr(byNotWHID, False))
        End If
        Return o
    End Function
    ''' <summary>
    ''' 总仓库所有的总和
    ''' </summary>
    ''' <param name="PubDBType"></param>
    ''' <param name="leGroup"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Ft_TBB5Sum(ByVal PubDBType As String, Optional ByVal leGroup As Boolean = False)
        Dim o As String

        ' Same two shapes as Ft_TBB5NotWh_Sum, but over every TBB005 row with no A03 filter.
        If Not leGroup Then

            o = "(select A01,"
            o += Ft_IIF_ISnull_Sum(PubDBType, "C01") & " as C01,"
            o += Ft_IIF_ISnull_Sum(PubDBType, "C03") & " as C03,"
            o += Ft_IIF_ISnull_Sum(PubDBType, "C04") & " as C04,"
            o += Ft_IIF_ISnull_Sum(PubDBType, "C05") & " as C05 "
            o += " from TBB005 Group by A01)"
        Else
            o = " (Select x.A01,"

            o += "min(" & Ft_Int(PubDBType, "y.YC01/x.C02") & ") as C01,"
            o += "min(" & Ft_Int(PubDBType, "y.YC03/x.C02") & ") as C03,"
            o += "min(" & Ft_Int(PubDBType, "y.YC04/x.C02") & ") as C04,"
            o += "min(" & Ft_Int(PubDBType, "y.YC05/x.C02") & ") as C05"

            o += " from (TBA011GRIT x "
            o += "     left join  (select A01,"
            o += Ft_IIF_ISnull_Sum(PubDBType, "C01") & " as YC01,"
            o += Ft_IIF_ISnull_Sum(PubDBType, "C03") & " as YC03,"
            o += Ft_IIF_ISnull_Sum(PubDBType, "C04") & " as YC04,"
            o += Ft_IIF_ISnull_Sum(PubDBType, "C05") & " as YC05 "
            o += "     from TBB005 Group by A01) y on x.C01=y.A01) Group by x.A01)"


        End If

        Return o
    End Function
    ''' <summary>
    ''' Restricted to TBB005 rows whose A03 equals cPwID, with single quotes doubled for the
    ''' literal. The plain form returns the unsummed C01, C03 and C04 columns; the grouped form
    ''' derives only C01 and C04 as in Ft_TBB5Sum and fixes C03 at 0.
    ''' </summary>
    Public Function Ft_TBB5_A01C01(ByVal PubDBType As String, ByVal cPwID As String, Optional ByVal leGroup As Boolean = False)
        Dim o As String

        If Not leGroup Then
            o = "(select A01,C01,C03,C04 from TBB005 where A03='" & Replace(cPwID, "'", "''") & "')"
        Else
            o = " (Select x.A01,"

            o += "min(" & Ft_Int(PubDBType, "y.YC01/x.C02") & ") as C01,0 as C03,"
            o += "min(" & Ft_Int(PubDBType, "y.YC04/x.C02") & ") as C04"

            o += " from (TBA011GRIT x "
            o += "     left join  (select A01,"
            o += Ft_IIF_ISnull_Sum(PubDBType, "C01") & " as YC01,"
            o += Ft_IIF_ISnull_Sum(PubDBType, "C04") & " as YC04"
            o += "     from TBB005 where A03='" & Replace(cPwID, "'", "''") & "' Group by A01) y on x.C01=y.A01) Group by x.A01)"


        End If

        Return o
    End Function
    ''' <summary>
    ''' 执行sqlMSAC
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="sb"></param>
    ''' <param name="re_tb"></param>
    ''' <param name="tbx"></param>
    ''' <remarks></remarks>
    Public Sub Exec_SqlMSAC(ByRef DB As ClassDB, ByRef sb As Text.StringBuilder, Optional ByVal re_tb As Boolean = False, Optional ByRef tbx As DataTable = Nothing)
        Dim dr As OleDbDataReader

        Try
            ' An empty builder does nothing and raises no error; sb is cleared only after every
            ' statement succeeds, so on failure its text stays for the caller.
            If sb.Length > 0 Then


                ' The exact string "MSSQL" sends the whole text as one batch; any other type goes
                ' through the per-line path below.
                If DB.PubDBType = "MSSQL" Then

                    ' With re_tb, tbx must already be a DataTable, since it is filled from the
                    ' reader's result.
                    If re_tb = True Then

                        DB.objCmd.CommandText = sb.ToString
                        dr = DB.objCmd.ExecuteReader
                        tbx.Load(dr)
                        If Not dr.IsClosed Then
                            dr.Close()
                        End If

                    Else
                        DB.objCmd.CommandText = sb.ToString
                        DB.objCmd.ExecuteNonQuery()
                    End If
                Else

                    ' Splitting at line breaks means each Access statement must end with a line
                    ' break; the piece after the final break is skipped by the loops below.
                    Dim a() As String = sb.ToString.Split(vbNewLine)
                    ' Folds continuation lines into the statement above them, so multi-line
                    ' statements run as one command.
                    CkAccSQLarr1(a)
                    ' nLast walks back from the last line-terminated piece over empty ones,
                    ' stopping at index 0; pieces INSERT, SELECT, empty and the trailing remainder
                    ' give nLast 1, the SELECT.
                    Dim nLast As Integer = UBound(a) - 1
                    Do While nLast > 0 AndAlso a(nLast) = ""
                        nLast -= 1
                    Loop
                    For i = 0 To UBound(a) - 1
                        If a(i) <> "" Then

                            ' With re_tb, the last non-blank line-terminated piece fills tbx, so
                            ' that statement must be the SELECT.
                            If (i = nLast And re_tb = True) Then

                                DB.objCmd.CommandText = a(i)
                                DB.objAdapt.SelectCommand = DB.objCmd
                                ' The adapter adds the SELECT's rows to tbx; every earlier piece
                                ' has already run as a non-query.
                                DB.objAdapt.Fill(tbx)

                            Else
                                DB.objCmd.CommandText = a(i)
                                DB.objCmd.ExecuteNonQuery()
                            End If
                        End If
                    Next

                End If


                sb.Clear()

            End If


        Catch ex As Exception
            Err.Description = Err.Description
            ' Any failure from either path reaches the caller as error number 1 through Err.Raise.
            Err.Raise(1)

        End Try

    End Sub
    ''' <summary>
    ''' 返回是/否执行
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="sb"></param>
    ''' <param name="nRec"></param>
    ''' <param name="lShow"></param>
    ''' <param name="cMess"></param>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    Public Function Exec_Sql(ByRef DB As ClassDB, ByRef sb As Text.StringBuilder, _
                             Optional ByRef nRec As Int64 = Nothing, Optional ByVal lShow As Boolean = True, Optional ByRef cMess As String = "") As Boolean

        Try

            If sb.Length > 0 Then


                ' MSSQL runs the whole text at once; a failure there goes to the outer handler,
                ' which sets cMess and returns False when lShow is off.
                If DB.PubDBType = "MSSQL" Then

                    DB.objCmd.CommandText = sb.ToString
                    DB.objCmd.ExecuteNonQuery()

                Else

                    Dim a() As String = sb.ToString.Split(vbNewLine)


                    CkAccSQLarr1(a)


                    ' Each statement runs on its own; with lShow off a failing statement is
                    ' skipped, the rest still run and the function still returns True.
                    For i = 0 To UBound(a) - 1
                        If a(i) <> "" Then
                            Try

                                DB.objCmd.CommandText = a(i)
                                DB.objCmd.ExecuteNonQuery()


                            Catch ex As Exception

                                ' With lShow on, the error is raised into the outer handler, which
                                ' sets cMess and raises again, so nothing after the failing
                                ' statement runs.
                                If lShow Then
                                    Err.Description = Err.Description
                                    Err.Raise(1)
                                End If

                            End Try
                        End If
                    Next


                End If

                ' Cleared only when no error escaped, so after a failure the builder keeps its
                ' text.
                sb.Clear()

            End If

            Return True

        Catch ex As Exception
            ' The False return below is reached only when lShow is off.
            cMess = Err.Description
            If lShow Then
                Err.Raise(1)
            End If

            Return False

        End Try

    End Function
    Private Function CkAccSQLarr1(ByRef cnStrArr() As String) As Boolean
        Dim lunion As Boolean = False
        Dim cnStr As String = ""
        Dim cnStr_fir As String = ""

        ' Walking backward lets a run of continuation lines collapse in one pass: for pieces
        ' SELECT a, FROM t, WHERE x, piece 2 is appended to piece 1, then that combined piece to
        ' piece 0, leaving one statement and two empty entries.
        For i = UBound(cnStrArr) - 1 To 0 Step -1
            ' Spaces, CR and LF are removed only for this test, so indentation doesn't hide the
            ' leading keyword; the pieces themselves keep their text.
            cnStr = cnStrArr(i).Replace(" ", "").Replace(vbCr, "").Replace(vbLf, "")
            ' Piece 0 is never merged upward, and the last array element is never examined,
            ' matching the callers' loops that skip it.
            If cnStr <> "" AndAlso i > 0 Then

                ' A line beginning, case-insensitively, with anything other than INSERT, DELETE,
                ' UPDATE, SELECT, DROP or CREATE counts as a continuation, so a statement starting
                ' with any other keyword is joined to the one above.
                If Left(cnStr, 6).ToUpper <> "INSERT" And Left(cnStr, 6).ToUpper <> "DELETE" And Left(cnStr, 6).ToUpper <> "UPDATE" _
                    And Left(cnStr, 6).ToUpper <> "SELECT" And Left(cnStr, 4).ToUpper <> "DROP" _
                    And Left(cnStr, 6).ToUpper <> "CREATE" Then

                    lunion = True
                    cnStrArr(i - 1) += vbNewLine + cnStrArr(i)
                    cnStrArr(i) = ""
                End If
            End If

        Next
        Return True


    End Function

    Public Function fun_sqlstr_ReplaceSS1(ByVal by_Data As String) As String

        Try

            ' This test uses String.Trim over all whitespace, while Trim(...) below is the Visual
            ' Basic Trim, which strips spaces only; whitespace-only input is returned unchanged
            ' and untrimmed.
            If by_Data.Trim <> "" Then

                ' Quotes become spaces and are then trimmed off the ends, so "'x'" gives " x " and
                ' then "x"; a lone "'" stays as one space because the second check sees only
                ' whitespace.
                by_Data = Replace(Trim(by_Data), "'", " ")

                If by_Data.Trim <> "" Then

                    ' Tabs are removed everywhere in the text, not only at the ends.
                    by_Data = Replace(Trim(by_Data), Chr(9), "")

                End If

            End If
            Return by_Data

        Catch ex As Exception

            ' A Nothing argument makes .Trim throw, and this handler hands Nothing back.
            Return by_Data

        End Try

    End Function
    ''' <summary>
    ''' Performs the same steps as fun_sqlstr_ReplaceSS1, with the same results for every input.
    ''' </summary>
    Public Function fun_sqlstr_ReplaceSS2(ByVal by_Data As String) As String

        Try

            If by_Data.Trim <> "" Then

                by_Data = Replace(Trim(by_Data), "'", " ")


                If by_Data.Trim <> "" Then

                    by_Data = Replace(Trim(by_Data), Chr(9), "")

                End If

            End If
            Return by_Data

        Catch ex As Exception

            Return by_Data

        End Try

    End Function
    ''' <summary>
    ''' Performs the same steps as fun_sqlstr_ReplaceSS1, with the same results for every input.
    ''' </summary>
    Public Function fun_sqlstr_ReplaceSS3(ByVal by_Data As String) As String

        Try

            If by_Data.Trim <> "" Then

                by_Data = Replace(Trim(by_Data), "'", " ")

                If by_Data.Trim <> "" Then

                    by_Data = Replace(Trim(by_Data), Chr(9), "")

                End If

            End If
            Return by_Data

        Catch ex As Exception

            Return by_Data

        End Try

    End Function
    ''' <summary>
    ''' Performs the same steps as fun_sqlstr_ReplaceSS1, with the same results for every input.
    ''' </summary>
    Public Function fun_sqlstr_ReplaceSS4(ByVal by_Data As String) As String

        Try

            If by_Data.Trim <> "" Then

                by_Data = Replace(Trim(by_Data), "'", " ")

                If by_Data.Trim <> "" Then

                    by_Data = Replace(Trim(by_Data), Chr(9), "")

                End If
            End If
            Return by_Data

        Catch ex As Exception

            Return by_Data

        End Try

    End Function
End Module
