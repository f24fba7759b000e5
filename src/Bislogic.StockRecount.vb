' Recomputes stock figures kept in TBB005GS, and returns an item's quantity as of a given day.
' fun_stockRecount_GS adds up signed quantities from several document tables into a work table
' keyed by A01–A07. It collapses that table into a second work table, then writes the totals back
' into TBB005GS. fun_stockBeginning works only from the shared DB connection. It adds up signed
' quantities from the header/detail document pairs dated before a day, for one item and optionally
' one warehouse. On MSSQL it sends one combined statement; on other databases it runs one query
' per source and adds the results in code.
Partial Public Class Bislogic
#Region "庫存複核-定制"
    ''' <summary>
    ''' Rebuilds TBB005GS.C01 from the GS movement tables: keys with no movement end at 0, new keys
    ''' are inserted and existing keys are overwritten. Returns True on success; on failure it
    ''' returns False with the error text in referrmsg.
    ''' </summary>
    Public Function fun_stockRecount_GS(ByRef DB As ClassDB, ByRef referrmsg As String) As Boolean
        referrmsg = ""
        Dim strSql As String = ""
        Dim strSqlS As New System.Text.StringBuilder
        Try
            strSqlS.Clear()
            ' Drops both work tables before SELECT INTO recreates them. SELECT INTO fails when its
            ' target exists, and a run that failed midway leaves these tables behind because the
            ' drops at the end are then skipped.
            strSql = String.Format(" Drop Table {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBB005GS_23919"))
            strSqlS.AppendLine(strSql)
            strSql = String.Format(" Drop Table {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBB005UpGS_23919"))
            strSqlS.AppendLine(strSql)
            fun_TQL.Exec_Sql(DB, strSqlS, 0, False, "")
            '期初
            strSql = " select b.C01 as A01"
            strSql = strSql & ",'A' as A02"
            strSql = strSql & ",b.C02 as A03"
            strSql = strSql & ",b.C03 as A04"
            strSql = strSql & ",b.C04 as A05"
            strSql = strSql & ",b.C05 as A06"
            strSql = strSql & ",b.C06 as A07"
            strSql = strSql & "," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C07") & " as C01"
            ' SELECT INTO creates the work table from this result, so its column set (A01–A07 plus
            ' C01) fixes the column list every later insert must match.
            strSql = strSql & " into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB005GS_23919")
            ' The inner join to the TBB006 header keeps only TBB007GS detail rows whose header
            ' exists; the header columns are not otherwise used.
            strSql = strSql & " from TBB006 a inner join TBB007GS b on a.A01=b.A01 and a.A02=b.A02"
            strSql = strSql & " group by b.C01,b.C02,b.C03,b.C04,b.C05,b.C06"
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()
            '採購退貨
            strSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB005GS_23919") & " (A01,A02,A03,A04,A05,A06,A07,C01)"
            strSql = strSql & " select C01,'A',C02,C03,C04,C05,C06"
            ' Each source is added with a fixed sign. The opening balance, TBB021GS, TBB015GS and
            ' TBB011RGS are added as +C07. TBB019GS, TBB017GS, TBB011GS and the first TBB108GS
            ' pass are added as -C07. A02 is the literal 'A' in every row, so every key built here
            ' has A02='A'.
            strSql = strSql & "," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-C07") & " as C01"
            strSql = strSql & " from TBB019GS group by C01,C02,C03,C04,C05,C06"
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()
            '進貨驗收
            strSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB005GS_23919") & " (A01,A02,A03,A04,A05,A06,A07,C01)"
            strSql = strSql & " select C01,'A',C02,C03,C04,C05,C06"
            strSql = strSql & "," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "C07") & " as C01"
            strSql = strSql & " from TBB021GS group by C01,C02,C03,C04,C05,C06"
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()

            '銷售發貨
            strSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB005GS_23919") & " (A01,A02,A03,A04,A05,A06,A07,C01)"
            strSql = strSql & " select C01,'A',C02,C03,C04,C05,C06"
            strSql = strSql & "," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "C07") & " as C01"
            strSql = strSql & " from TBB015GS group by C01,C02,C03,C04,C05,C06"
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()
            '銷售退貨
            strSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB005GS_23919") & " (A01,A02,A03,A04,A05,A06,A07,C01)"
            strSql = strSql & " select C01,'A',C02,C03,C04,C05,C06"
            strSql = strSql & "," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-C07") & " as C01"
            strSql = strSql & " from TBB017GS  group by C01,C02,C03,C04,C05,C06"
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()
            '領料出庫
            strSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB005GS_23919") & " (A01,A02,A03,A04,A05,A06,A07,C01)"
            strSql = strSql & " select C01,'A',C02,C03,C04,C05,C06"
            strSql = strSql & "," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-C07") & " as C01"
            strSql = strSql & " from TBB011GS  group by C01,C02,C03,C04,C05,C06"
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()
            '退料入庫
            strSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB005GS_23919") & " (A01,A02,A03,A04,A05,A06,A07,C01)"
            strSql = strSql & " select C01,'A',C02,C03,C04,C05,C06"
            strSql = strSql & "," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "C07") & " as C01"
            strSql = strSql & " from TBB011RGS  group by C01,C02,C03,C04,C05,C06"
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()
            '盤虧單
            strSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB005GS_23919") & " (A01,A02,A03,A04,A05,A06,A07,C01)"
            strSql = strSql & " select C01,'A',C02,C03,C04,C05,C06"
            strSql = strSql & "," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-C07") & " as C01"
            strSql = strSql & " from TBB108GS  group by C01,C02,C03,C04,C05,C06"
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()
            '盤盈單
            strSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB005GS_23919") & " (A01,A02,A03,A04,A05,A06,A07,C01)"
            ' The same TBB108GS rows are read a second time with C09 taking the place of C02 as
            ' the A03 key, and with a positive sign. Example: a row with C02='W1', C09='W2', C07=5
            ' gives -5 under W1 and +5 under W2.
            strSql = strSql & " select C01,'A',C09 as C02,C03,C04,C05,C06"
            strSql = strSql & "," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "C07") & " as C01"
            strSql = strSql & " from TBB108GS  group by C01,C09,C03,C04,C05,C06"
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()
            '把需要更新的無出來 先把計算值存入下面  在更新
            strSql = " select A01,A02,A03,A04,A05,A06,A07,SUM(C01) as C01 "
            strSql = strSql & String.Format("into {0} from {1} " _
                                            , fun_TQL.Ft_Tb(DB.PubDBType, "TBB005UpGS_23919") _
                                            , fun_TQL.Ft_Tb(DB.PubDBType, "TBB005GS_23919"))
            strSql = strSql & " Group by A01,A02,A03,A04,A05,A06,A07"
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()
            '現值 庫存調整歸零
            strSql = " Update TBB005GS SET C01=0"
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()
            '先處理原來沒有資料的但計算有資料的情況
            strSql = " insert into TBB005GS (A01,A02,A03,A04,A05,A06,A07,C01,C02,C03,C04,C05,C06,C07,C08)  "
            ' New rows get the rounded total and fixed defaults: empty strings for C02, C06, C07
            ' and C08, and 0 for C03–C05. Example: a total of 3.14159 is stored as 3.14.
            strSql = strSql & " select a.A01,a.A02,a.A03,a.A04,a.A05,a.A06,a.A07,round(a.C01,2) as C01,'' as C02,0 as C03,0 as C04,0 as C05,'' as C06,'' as C07,'' as C08"
            strSql = strSql & String.Format(" from {0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBB005UpGS_23919"))
            strSql = strSql & " left join TBB005GS b on a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03 and a.A04=b.A04 and a.A05=b.A05 and a.A06=b.A06 and a.A07=b.A07"
            ' The left join with a null right side selects only calculated keys that have no
            ' TBB005GS row yet.
            strSql = strSql & " where b.A01 is null"
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()
            '其他有資料的 以原來的加上計算的 更新
            strSql = fun_TQL.Ft_Update_Join(DB.PubDBType, _
                                            "TBB005GS", _
                                            fun_TQL.Ft_Tb(DB.PubDBType, "TBB005UpGS_23919"), _
                                            "a.C01=round(b.C01,2)", _
                                            "a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03 and a.A04=b.A04 and a.A05=b.A05 and a.A06=b.A06 and a.A07=b.A07")
            ' The update joins on all seven key columns and sets C01 to the rounded total. Rows
            ' inserted just above also match and receive the same value again.
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()

            ' Removes both work tables only on the success path.
            strSql = String.Format(" Drop Table {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBB005GS_23919"))
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()
            strSql = String.Format(" Drop Table {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBB005UpGS_23919"))
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()

        Catch ex As Exception
            ' Err.Description gives the message of the exception just caught. Any statements that
            ' already ran stay applied, because nothing here undoes them.
            referrmsg = Err.Description
            Return False
        End Try
        Return True
    End Function
#End Region
#Region "庫存期初"
    ''' <summary>
    ''' Computes the quantity of item strItem before day strDay, returned through bleQty. If strWh
    ''' is not blank, only documents for that warehouse count. Returns False with the message in
    ''' ErrMessage when any query fails.
    ''' </summary>
    Public Function fun_stockBeginning(ByRef DB As ClassDB, _
                                       ByVal strWh As String, _
                                       ByVal strDay As String, _
                                       ByVal strItem As String, _
                                       ByRef bleQty As Double, _
                                       ByRef ErrMessage As String) As Boolean
        Dim strSqlC As String
        Dim strSqlS As New System.Text.StringBuilder
        Try
            ' Both branches add up the same nine signed subqueries. MSSQL gets them as one SELECT
            ' of added scalar subqueries, so a single GetData call returns the total.
            If DB.PubDBType = "MSSQL" Then
                strSqlS.Clear()
                ' Starts a SELECT with no FROM clause; each appended parenthesised subquery
                ' becomes one term of a single arithmetic expression.
                strSqlS.AppendLine("Select ")
                '材料 移動平均
                strSqlC = " select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & " from TBB014 a  "
                strSqlC = strSqlC & " inner join TBB015 b on a.A01=b.A01 and a.A02=b.A02"
                ' {0} is filled with the quoted day and {1} with the quoted item. The comparison
                ' is strict, so documents dated on strDay itself are excluded.
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                ' The warehouse filter is added only when strWh trims to non-empty; otherwise the
                ' sum covers every warehouse. Each header table uses its own warehouse column
                ' (C18, C13, C11, C10, C43, C02, C03).
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C18={0} ", DB.sqlstr(strWh, False))
                ' The warehouse clause is already appended, so this Format fills only the day and
                ' item placeholders in the whole fragment.
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                ' Each aggregate without GROUP BY yields exactly one row, which lets the subquery
                ' act as a scalar term. The trailing plus joins it to the next term.
                strSqlS.AppendLine("(" & strSqlC & ")+")
                '驗退 數量
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C03") & " from TBB016 a  "
                strSqlC = strSqlC & " inner join TBB017 b on a.A01=b.A01 and a.A02=b.A02"
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C13={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                strSqlS.AppendLine("(" & strSqlC & ")+")

                '退貨單
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C04") & " from TBB018 a  "
                strSqlC = strSqlC & " inner join TBB019 b on a.A01=b.A01 and a.A02=b.A02"
                ' TBB019 and TBB021 match the item on b.C02, whereas the other detail tables use
                ' b.C01.
                strSqlC = strSqlC & " where a.C01 < {0} and b.C02={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C11={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                strSqlS.AppendLine("(" & strSqlC & ")+")
                '驗收單 數量
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & " from TBB020 a  "
                strSqlC = strSqlC & " inner join TBB021 b on a.A01=b.A01 and a.A02=b.A02"
                strSqlC = strSqlC & " where a.C01 < {0} and b.C02={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C10={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                strSqlS.AppendLine("(" & strSqlC & ")+")
                '領料單 數量  領料出
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C02") & " from TBB009 a  "
                strSqlC = strSqlC & " inner join TBB011 b on a.A01=b.A01 and a.A02=b.A02"
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C43={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                strSqlS.AppendLine("(" & strSqlC & ")+")
                '現場退料
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " from TBB009R a  "
                strSqlC = strSqlC & " inner join TBB011R b on a.A01=b.A01 and a.A02=b.A02"
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C43={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                strSqlS.AppendLine("(" & strSqlC & ")+")

                '發貨單 數量
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " from TBB006 a  "
                strSqlC = strSqlC & " inner join TBB007 b on a.A01=b.A01 and a.A02=b.A02"
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C13={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                strSqlS.AppendLine("(" & strSqlC & ")+")
                '帳面報廢 單
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C02") & " from TBB107 a  "
                ' TBB108 is joined to TBB107 on A01 only, unlike the other pairs, which also match
                ' A02.
                strSqlC = strSqlC & " inner join TBB108 b on a.A01=b.A01 "
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                ' TBB107/TBB108 is read twice: negated under warehouse column C02 and added under
                ' C03. With a blank strWh both terms cover the same rows and cancel. Example: 4
                ' units give -4 + 4 = 0.
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C02={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                strSqlS.AppendLine("(" & strSqlC & ")+")
                '帳面報廢 單
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " from TBB107 a  "
                strSqlC = strSqlC & " inner join TBB108 b on a.A01=b.A01 "
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C03={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                ' The last term has no trailing plus, so the expression stays valid.
                strSqlS.AppendLine("(" & strSqlC & ")")

                ' One round trip yields the complete total; bleQty is assigned only if the whole
                ' statement succeeds.
                bleQty = CType(DB.GetData(DB, strSqlS.ToString, False), Double)
            Else
                ' Other database types get the same nine queries run one by one. The first result
                ' sets bleQty and each later one is added to it.
                strSqlC = " select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & " from TBB014 a  "
                strSqlC = strSqlC & " inner join TBB015 b on a.A01=b.A01 and a.A02=b.A02"
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C18={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                bleQty = CType(DB.GetData(DB, strSqlC, False), Double)
                '驗退 數量
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C03") & " from TBB016 a  "
                strSqlC = strSqlC & " inner join TBB017 b on a.A01=b.A01 and a.A02=b.A02"
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C13={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                ' bleQty is ByRef, so if a later query throws, the caller still sees the partial
                ' sum built so far, together with a False result.
                bleQty = bleQty + CType(DB.GetData(DB, strSqlC, False), Double)

                '退貨單
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C04") & " from TBB018 a  "
                strSqlC = strSqlC & " inner join TBB019 b on a.A01=b.A01 and a.A02=b.A02"
                strSqlC = strSqlC & " where a.C01 < {0} and b.C02={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C11={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                bleQty = bleQty + CType(DB.GetData(DB, strSqlC, False), Double)
                '驗收單 數量
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & " from TBB020 a  "
                strSqlC = strSqlC & " inner join TBB021 b on a.A01=b.A01 and a.A02=b.A02"
                strSqlC = strSqlC & " where a.C01 < {0} and b.C02={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C10={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                bleQty = bleQty + CType(DB.GetData(DB, strSqlC, False), Double)
                '領料單 數量  領料出
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C02") & " from TBB009 a  "
                strSqlC = strSqlC & " inner join TBB011 b on a.A01=b.A01 and a.A02=b.A02"
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C43={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                bleQty = bleQty + CType(DB.GetData(DB, strSqlC, False), Double)
                '現場退料
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " from TBB009R a  "
                strSqlC = strSqlC & " inner join TBB011R b on a.A01=b.A01 and a.A02=b.A02"
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C43={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                bleQty = bleQty + CType(DB.GetData(DB, strSqlC, False), Double)

                '發貨單 數量
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " from TBB006 a  "
                strSqlC = strSqlC & " inner join TBB007 b on a.A01=b.A01 and a.A02=b.A02"
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C13={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                bleQty = bleQty + CType(DB.GetData(DB, strSqlC, False), Double)
                '帳面報廢 單
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C02") & " from TBB107 a  "
                strSqlC = strSqlC & " inner join TBB108 b on a.A01=b.A01 "
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C02={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                bleQty = bleQty + CType(DB.GetData(DB, strSqlC, False), Double)
                '帳面報廢 單
                strSqlC = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " from TBB107 a  "
                strSqlC = strSqlC & " inner join TBB108 b on a.A01=b.A01 "
                strSqlC = strSqlC & " where a.C01 < {0} and b.C01={1}"
                If Fun_Days.Trim(strWh) <> "" Then strSqlC = strSqlC & String.Format(" and a.C03={0} ", DB.sqlstr(strWh, False))
                strSqlC = String.Format(strSqlC, DB.sqlstr(strDay, False), DB.sqlstr(strItem, False))
                bleQty = bleQty + CType(DB.GetData(DB, strSqlC, False), Double)
            End If

        Catch ex As Exception
            ' Reports only the message text. In the MSSQL branch bleQty keeps the value it had
            ' before the call.
            ErrMessage = Err.Description
            Return False
        End Try
        Return True
    End Function
#End Region

End Class
