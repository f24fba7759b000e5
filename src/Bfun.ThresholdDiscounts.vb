' Builds and runs SQL batches that pick rows of TBA160_整理可用_200528 whose optional restrictions fit
' the given arguments: rows in TBA161, TBA162 and TBA163 are compared with by日期, by據點代號 and
' by顧客身份. A restriction table with no row for an A01 does not limit it. The first two methods
' differ only in the C14 value they accept ('' and 'F'); both fill TBA160_Temp模式_200528 and tag
' rows with no TBA164 link 'ALL' and linked rows 'ONE'. The third method takes C14='B' rows into
' TBA160_Temp模式_200627 and uses totals from Item_2529 to count how many complete sets each TBA164
' group can form. It returns the groups with at least one set as two DataTables. Each method
' appends its generated SQL to refsbTest before running it and reports an exception through
' errMessage and a False return.
Option Strict Off

Partial Public Class Bfun
    ''' <summary>
    ''' Fills the work table with C14='' rows. For any A01, each of TBA161, TBA162 and TBA163 either
    ''' has rows for it or not, and one statement below covers each such pattern. Every table that
    ''' is present must have a row whose C01 equals the matching argument. Returns True once the
    ''' batch has run.
    ''' </summary>
    Private Function fun_消費數量滿額折扣(ByRef DB As ClassDB,
                                ByVal refsbTest As System.Text.StringBuilder,
                                ByVal by日期 As String,
                                ByVal by據點代號 As String,
                                ByVal by顧客身份 As String,
                                ByRef errMessage As String) As Boolean
        Dim sql As String
        Dim sbSql As New Text.StringBuilder

        Try
            sbSql.Clear()

            '---------------------------------------------------------------
            sql = " Select a.A01,a.C12,'ALL' as strType "
            ' SELECT INTO creates the work table, so this statement must come first and the table
            ' must not exist yet; every later statement inserts into it. It keeps only rows with
            ' no row in any of TBA161 to TBA164, which therefore apply without restriction and are
            ' tagged 'ALL'.
            sql += String.Format(" into {0} from (((({1} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"), fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            ' Each join is wrapped in its own parentheses, so the four joins chain onto alias a as
            ' nested pairs.
            sql += " left join TBA161 b on a.A01=b.A01)"
            sql += " left join TBA162 c on a.A01=c.A01)"
            sql += " left join TBA163 d on a.A01=d.A01)"
            sql += " left join TBA164 e on a.A01=e.A01)"
            ' A left join followed by 'is null' works as an anti-join: a row of a survives only
            ' when that table has no row with the same A01.
            sql += " where b.A01 is null and c.A01 is null and d.A01 is null and e.A01 is null "
            ' The C14 value is all that separates this method's rows from those of the other two
            ' methods, which use 'F' and 'B'.
            sql += " and a.C14=''"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
            ' From here on TBA164 is inner-joined, so only rows linked in TBA164 are considered,
            ' and they are tagged 'ONE'. This pattern covers rows that have no TBA161, TBA162 or
            ' TBA163 row at all.
            sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            sql += " inner join TBA164 b on a.A01=b.A01)"
            sql += " left join TBA161 c on b.A01=c.A01)"
            sql += " left join TBA162 d on b.A01=d.A01)"
            sql += " left join TBA163 e on b.A01=e.A01)"
            sql += " where c.A01 is null and d.A01 is null and e.A01 is null"
            sql += " and a.C14=''"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
            sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            sql += " inner join TBA164 b on a.A01=b.A01)"
            sql += " inner join TBA161 c on b.A01=c.A01)"
            sql += " left join TBA162 d on b.A01=d.A01)"
            sql += " left join TBA163 e on b.A01=e.A01)"
            ' Pattern with TBA161 only. The inner join and the equality mean the row qualifies
            ' when any of its TBA161 rows has C01 equal to by日期. A row whose TBA161 rows all
            ' differ is picked by no statement.
            sql += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
            sql += " and d.A01 is null and e.A01 is null"
            sql += " and a.C14=''"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
            sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            sql += " inner join TBA164 b on a.A01=b.A01)"
            sql += " inner join TBA161 c on b.A01=c.A01)"
            sql += " inner join TBA162 d on b.A01=d.A01)"
            sql += " left join TBA163 e on b.A01=e.A01)"
            ' Pattern with TBA161 and TBA162 both matching and no TBA163 row.
            sql += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
            sql += String.Format(" and d.C01={0}", DB.sqlstr(by據點代號, False))
            sql += " and e.A01 is null"
            sql += " and a.C14=''"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            If by顧客身份.Trim <> "" Then
                ' Pattern with all three restriction tables present and matching.
                sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
                sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                sql += " inner join TBA164 b on a.A01=b.A01)"
                sql += " inner join TBA161 c on b.A01=c.A01)"
                sql += " inner join TBA162 d on b.A01=d.A01)"
                sql += " inner join TBA163 e on b.A01=e.A01)"
                sql += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
                sql += String.Format(" and d.C01={0}", DB.sqlstr(by據點代號, False))
                sql += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                sql += " and a.C14=''"
                sbSql.AppendLine(sql)
                '-----------------------------------------------------

                sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
                ' Pattern with TBA161 and TBA163 present and no TBA162 row. Example: an A01 has
                ' TBA161 C01 'd1' and TBA163 C01 'g1'. Called with by日期 'd1' and by顧客身份 'g1', only
                ' this statement selects it. With a blank identity this statement is not added,
                ' and the TBA161-only statement rejects it because e.A01 is not null.
                sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                sql += " inner join TBA164 b on a.A01=b.A01)"
                sql += " inner join TBA161 c on b.A01=c.A01)"
                sql += " left join TBA162 d on b.A01=d.A01)"
                sql += " inner join TBA163 e on b.A01=e.A01)"
                sql += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
                sql += " and d.A01 is null"
                sql += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                sql += " and a.C14=''"
                sbSql.AppendLine(sql)
            End If
            '-----------------------------------------------------
            sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
            sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            sql += " inner join TBA164 b on a.A01=b.A01)"
            sql += " left join TBA161 c on b.A01=c.A01)"
            sql += " inner join TBA162 d on b.A01=d.A01)"
            sql += " left join TBA163 e on b.A01=e.A01)"
            ' Pattern with TBA162 only, matched on by據點代號.
            sql += String.Format(" where d.C01={0}", DB.sqlstr(by據點代號, False))
            sql += " and c.A01 is null and e.A01 is null"
            sql += " and a.C14=''"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            If by顧客身份.Trim <> "" Then

                sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
                sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                sql += " inner join TBA164 b on a.A01=b.A01)"
                sql += " left join TBA161 c on b.A01=c.A01)"
                sql += " inner join TBA162 d on b.A01=d.A01)"
                sql += " inner join TBA163 e on b.A01=e.A01)"
                ' Pattern with TBA162 and TBA163 present and no TBA161 row.
                sql += String.Format(" where d.C01={0}", DB.sqlstr(by據點代號, False))
                sql += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                sql += " and c.A01 is null"
                sql += " and a.C14=''"
                sbSql.AppendLine(sql)

            End If
            '-----------------------------------------------------
            If by顧客身份.Trim <> "" Then
                sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
                sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                sql += " inner join TBA164 b on a.A01=b.A01)"
                sql += " left join TBA161 c on b.A01=c.A01)"
                sql += " left join TBA162 d on b.A01=d.A01)"
                sql += " inner join TBA163 e on b.A01=e.A01)"
                ' Pattern with TBA163 only, matched on by顧客身份.
                sql += String.Format(" where e.C01={0}", DB.sqlstr(by顧客身份, False))
                sql += " and c.A01 is null and d.A01 is null"
                sql += " and a.C14=''"
                sbSql.AppendLine(sql)
            End If

            ' The SQL text goes into refsbTest before execution, so the caller has it even if
            ' execution throws. The trailing AppendLine runs only on success.
            refsbTest.Append(sbSql.ToString)

            ' The whole batch, with the create statement first, is handed over in a single call.
            fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)
            refsbTest.AppendLine()

            Return True
        Catch ex As Exception
            ' Inside the Catch, Err.Description carries the message of the caught exception.
            errMessage = Err.Description

            Return False
        End Try


    End Function

    ''' <summary>
    ''' Runs the same statement patterns as fun_消費數量滿額折扣 but accepts C14='F'. It creates the same
    ''' TBA160_Temp模式_200528 with SELECT INTO, so that table has to be absent before whichever of
    ''' the two methods runs.
    ''' </summary>
    Private Function fun_消費金額滿額折扣(ByRef DB As ClassDB,
                                ByVal refsbTest As System.Text.StringBuilder,
                                ByVal by日期 As String,
                                ByVal by據點代號 As String,
                                ByVal by顧客身份 As String,
                                ByRef errMessage As String) As Boolean
        Dim sql As String
        Dim sbSql As New Text.StringBuilder

        Try
            sbSql.Clear()
            '------------------------------------------------------------
            sql = " Select a.A01,a.C12,'ALL' as strType "
            sql += String.Format(" into {0} from (((({1} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"), fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            sql += " left join TBA161 b on a.A01=b.A01)"
            sql += " left join TBA162 c on a.A01=c.A01)"
            sql += " left join TBA163 d on a.A01=d.A01)"
            sql += " left join TBA164 e on a.A01=e.A01)"
            sql += " where b.A01 is null and c.A01 is null and d.A01 is null and e.A01 is null "
            ' Only rows with C14='F' are taken in this method, in every statement.
            sql += " and a.C14='F'"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
            sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            ' TBA164 is inner-joined from here, so these rows are tagged 'ONE'. The left-joined
            ' tables are keyed on b.A01, which equals a.A01 through the join.
            sql += " inner join TBA164 b on a.A01=b.A01)"
            sql += " left join TBA161 c on b.A01=c.A01)"
            sql += " left join TBA162 d on b.A01=d.A01)"
            sql += " left join TBA163 e on b.A01=e.A01)"
            sql += " where c.A01 is null and d.A01 is null and e.A01 is null"
            sql += " and a.C14='F'"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
            sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            sql += " inner join TBA164 b on a.A01=b.A01)"
            sql += " inner join TBA161 c on b.A01=c.A01)"
            sql += " left join TBA162 d on b.A01=d.A01)"
            sql += " left join TBA163 e on b.A01=e.A01)"
            sql += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
            sql += " and d.A01 is null and e.A01 is null"
            sql += " and a.C14='F'"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
            sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            sql += " inner join TBA164 b on a.A01=b.A01)"
            sql += " inner join TBA161 c on b.A01=c.A01)"
            sql += " inner join TBA162 d on b.A01=d.A01)"
            sql += " left join TBA163 e on b.A01=e.A01)"
            sql += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
            sql += String.Format(" and d.C01={0}", DB.sqlstr(by據點代號, False))
            sql += " and e.A01 is null"
            sql += " and a.C14='F'"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            If by顧客身份.Trim <> "" Then
                sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
                sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                sql += " inner join TBA164 b on a.A01=b.A01)"
                sql += " inner join TBA161 c on b.A01=c.A01)"
                sql += " inner join TBA162 d on b.A01=d.A01)"
                sql += " inner join TBA163 e on b.A01=e.A01)"
                sql += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
                sql += String.Format(" and d.C01={0}", DB.sqlstr(by據點代號, False))
                sql += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                sql += " and a.C14='F'"
                sbSql.AppendLine(sql)
                '-----------------------------------------------------

                sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
                sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                sql += " inner join TBA164 b on a.A01=b.A01)"
                sql += " inner join TBA161 c on b.A01=c.A01)"
                sql += " left join TBA162 d on b.A01=d.A01)"
                sql += " inner join TBA163 e on b.A01=e.A01)"
                sql += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
                sql += " and d.A01 is null"
                sql += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                sql += " and a.C14='F'"
                sbSql.AppendLine(sql)
            End If
            '-----------------------------------------------------
            sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
            sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            sql += " inner join TBA164 b on a.A01=b.A01)"
            sql += " left join TBA161 c on b.A01=c.A01)"
            sql += " inner join TBA162 d on b.A01=d.A01)"
            sql += " left join TBA163 e on b.A01=e.A01)"
            ' Pattern with TBA162 only. by日期 plays no part here because TBA161 must be absent.
            sql += String.Format(" where d.C01={0}", DB.sqlstr(by據點代號, False))
            sql += " and c.A01 is null and e.A01 is null"
            sql += " and a.C14='F'"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            If by顧客身份.Trim <> "" Then

                sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
                sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                sql += " inner join TBA164 b on a.A01=b.A01)"
                sql += " left join TBA161 c on b.A01=c.A01)"
                sql += " inner join TBA162 d on b.A01=d.A01)"
                sql += " inner join TBA163 e on b.A01=e.A01)"
                sql += String.Format(" where d.C01={0}", DB.sqlstr(by據點代號, False))
                sql += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                sql += " and c.A01 is null"
                sql += " and a.C14='F'"
                sbSql.AppendLine(sql)

            End If
            '-----------------------------------------------------
            If by顧客身份.Trim <> "" Then
                sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
                sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                sql += " inner join TBA164 b on a.A01=b.A01)"
                sql += " left join TBA161 c on b.A01=c.A01)"
                sql += " left join TBA162 d on b.A01=d.A01)"
                sql += " inner join TBA163 e on b.A01=e.A01)"
                sql += String.Format(" where e.C01={0}", DB.sqlstr(by顧客身份, False))
                sql += " and c.A01 is null and d.A01 is null"
                sql += " and a.C14='F'"
                sbSql.AppendLine(sql)
            End If

            ' The text is appended before execution, as in the method above.
            refsbTest.Append(sbSql.ToString)

            fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)
            refsbTest.AppendLine()

            Return True
        Catch ex As Exception
            ' The method returns False, with the exception message in errMessage.
            errMessage = Err.Description

            Return False
        End Try


    End Function

    ''' <summary>
    ''' Finds which C14='B' TBA164 groups qualify and how many complete sets the summed Item_2529
    ''' quantities cover. The results go to refdtItemGroup and refdtCost. The batch builds five work
    ''' tables in order, each read by a later step, and two queries then read them back. There is no
    ''' 'ALL' pass, so only rows linked in TBA164 can qualify.
    ''' </summary>
    Private Function fun_配組活動_計算(ByRef DB As ClassDB,
                                ByVal refsbTest As System.Text.StringBuilder,
                                ByVal by日期 As String,
                                ByVal by據點代號 As String,
                                ByVal by顧客身份 As String,
                                ByRef refdtCost As DataTable,
                                ByRef refdtItemGroup As DataTable,
                                ByVal byLang As String,
                                ByRef errMessage As String) As Boolean
        Dim sql As String
        Dim sbSql As New Text.StringBuilder
        ' These hold SQL expression fragments that fun_TQL produces for the current PubDBType.
        Dim ttStr1, ttStr2 As String

        Try
            sbSql.Clear()
            '---------------------------------------------------------------
            sql = String.Format(" Select a.A01,a.C12,'ONE' as strType into {0} from (((({1} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"), fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            sql += " inner join TBA164 b on a.A01=b.A01)"
            sql += " left join TBA161 c on b.A01=c.A01)"
            sql += " left join TBA162 d on b.A01=d.A01)"
            sql += " left join TBA163 e on b.A01=e.A01)"
            sql += " where c.A01 is null and d.A01 is null and e.A01 is null"
            sql += " and a.C14='B'"
            sql += " group by a.A01,a.C12"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
            sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            sql += " inner join TBA164 b on a.A01=b.A01)"
            sql += " inner join TBA161 c on b.A01=c.A01)"
            sql += " left join TBA162 d on b.A01=d.A01)"
            sql += " left join TBA163 e on b.A01=e.A01)"
            ' Pattern with TBA161 only, matched on by日期.
            sql += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
            sql += " and d.A01 is null and e.A01 is null"
            sql += " and a.C14='B'"
            sql += " group by a.A01,a.C12"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
            sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            sql += " inner join TBA164 b on a.A01=b.A01)"
            sql += " inner join TBA161 c on b.A01=c.A01)"
            sql += " inner join TBA162 d on b.A01=d.A01)"
            sql += " left join TBA163 e on b.A01=e.A01)"
            sql += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
            sql += String.Format(" and d.C01={0}", DB.sqlstr(by據點代號, False))
            sql += " and e.A01 is null"
            sql += " and a.C14='B'"
            sql += " group by a.A01,a.C12"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            If by顧客身份.Trim <> "" Then
                sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
                sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                sql += " inner join TBA164 b on a.A01=b.A01)"
                sql += " inner join TBA161 c on b.A01=c.A01)"
                sql += " inner join TBA162 d on b.A01=d.A01)"
                sql += " inner join TBA163 e on b.A01=e.A01)"
                sql += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
                sql += String.Format(" and d.C01={0}", DB.sqlstr(by據點代號, False))
                sql += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                sql += " and a.C14='B'"
                sql += " group by a.A01,a.C12"
                sbSql.AppendLine(sql)
                '-----------------------------------------------------
                sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
                sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                sql += " inner join TBA164 b on a.A01=b.A01)"
                sql += " inner join TBA161 c on b.A01=c.A01)"
                sql += " left join TBA162 d on b.A01=d.A01)"
                sql += " inner join TBA163 e on b.A01=e.A01)"
                sql += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
                sql += " and d.A01 is null"
                sql += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                sql += " and a.C14='B'"
                sql += " group by a.A01,a.C12"
                sbSql.AppendLine(sql)
            End If
            '-----------------------------------------------------
            sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
            sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            sql += " inner join TBA164 b on a.A01=b.A01)"
            sql += " left join TBA161 c on b.A01=c.A01)"
            sql += " inner join TBA162 d on b.A01=d.A01)"
            sql += " left join TBA163 e on b.A01=e.A01)"
            ' Pattern with TBA162 only, matched on by據點代號.
            sql += String.Format(" where d.C01={0}", DB.sqlstr(by據點代號, False))
            sql += " and c.A01 is null and e.A01 is null"
            sql += " and a.C14='B'"
            sql += " group by a.A01,a.C12"
            sbSql.AppendLine(sql)
            '-----------------------------------------------------
            If by顧客身份.Trim <> "" Then

                sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
                sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                sql += " inner join TBA164 b on a.A01=b.A01)"
                sql += " left join TBA161 c on b.A01=c.A01)"
                sql += " inner join TBA162 d on b.A01=d.A01)"
                sql += " inner join TBA163 e on b.A01=e.A01)"
                sql += String.Format(" where d.C01={0}", DB.sqlstr(by據點代號, False))
                sql += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                sql += " and c.A01 is null"
                sql += " and a.C14='B'"
                sql += " group by a.A01,a.C12"
                sbSql.AppendLine(sql)

            End If
            '-----------------------------------------------------
            If by顧客身份.Trim <> "" Then
                sql = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
                sql += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                sql += " inner join TBA164 b on a.A01=b.A01)"
                sql += " left join TBA161 c on b.A01=c.A01)"
                sql += " left join TBA162 d on b.A01=d.A01)"
                sql += " inner join TBA163 e on b.A01=e.A01)"
                sql += String.Format(" where e.C01={0}", DB.sqlstr(by顧客身份, False))
                sql += " and c.A01 is null and d.A01 is null"
                sql += " and a.C14='B'"
                sql += " group by a.A01,a.C12"
                sbSql.AppendLine(sql)
            End If

            '------------------------------------------
            sql = String.Format(" Select A01,SUM(C02gp) as Qty,max(defAmt) as defAmt into {0} from {1}", fun_TQL.Ft_Tb(DB.PubDBType, "sumQty_200627"), fun_TQL.Ft_Tb(DB.PubDBType, "Item_2529"))
            sql += "  group by A01"
            sbSql.AppendLine(sql)

            ' Grouping on all three columns leaves one row per (A01, C12, strType) across all the
            ' inserts above.
            sql = String.Format("select A01,C12,strType into {0} from {1}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_模式_200627"), fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
            sql += " group by A01,C12,strType"
            sbSql.AppendLine(sql)

            ' TBA164_OK copies every TBA164 row of a qualifying A01. An A01 listed with several
            ' C12 values has its rows copied once per value, and the min taken next gives the same
            ' result either way.
            sql = String.Format(" select a.* into {0} from TBA164 a", fun_TQL.Ft_Tb(DB.PubDBType, "TBA164_OK"))
            sql += String.Format(" inner join {0} b on a.A01=b.A01", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_模式_200627"))
            sbSql.AppendLine(sql)

            ' A missing total becomes 0, so a component with no Item_2529 rows counts as 0 sets.
            ' Without this it would be a null, which min would skip.
            ttStr1 = fun_TQL.Ft_IIF_Isnull(DB.PubDBType, "b.Qty", "0")
            ttStr2 = fun_TQL.Ft_Int(DB.PubDBType, ttStr1 & "/a.C03")
            ' minQty is the fewest sets any component of a group can supply. Example: components P
            ' (C03=2, Qty 6) and Q (C03=3, Qty 9) give 3 and 3, so minQty is 3. If Q had no total,
            ' its 0 would make minQty 0, and the group would drop out below.
            sql = " select a.A01,min(" & ttStr2 & ") as minQty "
            sql += String.Format(" into {0} from {1} a", fun_TQL.Ft_Tb(DB.PubDBType, "TBA164_OKID"), fun_TQL.Ft_Tb(DB.PubDBType, "TBA164_OK"))
            sql += String.Format(" left join {0} b on a.C02=b.A01", fun_TQL.Ft_Tb(DB.PubDBType, "sumQty_200627"))
            sql += " group by a.A01"
            sbSql.AppendLine(sql)


            refsbTest.Append(sbSql.ToString)

            ' The batch must complete before the reads below, because they query TBA164_OKID and
            ' sumQty_200627.
            fun_TQL.Exec_Sql(DB, sbSql, 0L, True, "")

            ' refdtItemGroup gets the TBA165 rows of groups that can form at least one set, in
            ' descending A01 order. Grouping the subquery keeps each TBA165 row from being
            ' repeated.
            sql = " select a.* from TBA165 a inner join "
            sql = sql & String.Format(" (select A01 from {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA164_OKID")) & " where minQty > 0 group by A01 ) b on a.A01=b.A01"
            sql += " order by a.A01 desc"
            refdtItemGroup = DB.GetDataTable(DB, sql, errMessage)

            ' Clear and Reset empty the rows and schema of the DataTable the caller passed in.
            ' refdtCost is then pointed at the newly loaded table.
            refdtCost.Clear()
            refdtCost.Reset()
            ' Each row is a TBA164 component of a qualifying group, with the group's minQty and
            ' the component's defAmt. A group with minQty above 0 has a total for every component,
            ' so the inner join to sumQty_200627 drops none of that group's rows.
            sql = " Select a.*,b.minQty,c.defAmt from ((TBA164 a "
            sql += String.Format(" inner join {0} b on a.A01=b.A01 )", fun_TQL.Ft_Tb(DB.PubDBType, "TBA164_OKID"))
            sql += String.Format(" inner join {0} c on a.C02=c.A01 )", fun_TQL.Ft_Tb(DB.PubDBType, "sumQty_200627"))
            sql += " where b.minQty > 0 order by a.A01 desc"
            refdtCost = DB.GetDataTable(DB, sql, errMessage)

            ' The return value reports only whether an exception was thrown. It does not check
            ' what the two reads wrote to errMessage.
            Return True
        Catch ex As Exception
            errMessage = Err.Description

            Return False
        End Try

    End Function

End Class
