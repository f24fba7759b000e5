' Works out which bundle promotions apply for a given date, site and customer identity, and how
' many bundles the current item quantities can form. Each of the two members builds a long batch
' of SQL, runs it once through fun_TQL.Exec_Sql, and then reads the results back into the caller's
' DataTables. Both first pick promotions from TBA160_整理可用_200528 whose TBA161, TBA162 and TBA163
' restrictions are either absent or match the date, site and customer. The category function takes
' C14='C' and the free-mix function takes C14='D'. Item quantities come from the Item_2529 work
' table, which must already exist. Working tables are named through fun_TQL.Ft_Tb so the SQL
' follows DB.PubDBType, and each SELECT ... INTO creates a table, so the statements depend on
' their order in the batch.
Partial Public Class Bfun

#Region "配組活動_計算"
    '--商品類別
    Private Function fun_配組活動_計算_商品分類(
                                    ByRef DB As ClassDB _
                                    , ByVal refsbTest As System.Text.StringBuilder _
                                    , ByVal by日期 As String _
                                    , ByVal by據點代號 As String _
                                    , ByVal by顧客身份 As String _
                                    , ByRef refdtCost As DataTable _
                                    , ByRef refdtItemGroup As DataTable _
                                    , ByVal byLang As String _
                                    , ByRef errMessage As String _
                                    ) As Boolean

        ' Returns True after loading refdtItemGroup with the TBA165 rows, and refdtCost with the
        ' TBA164 rows, of every C14='C' promotion that can form at least one bundle. On an
        ' exception it sets errMessage and returns False.
        Dim SQL As String
        Dim sb As New System.Text.StringBuilder
        Dim Ts1 As String
        Dim Ts2 As String

        Try
            ' sb collects every statement so the whole chain runs as one batch; nothing reaches
            ' the database until Exec_Sql below.
            sb.Clear()

            ' This first case creates the temp table by SELECT ... INTO, so it must stay first and
            ' unconditional, since the later cases only INSERT into it. It keeps promotions with
            ' no TBA161, TBA162 or TBA163 rows at all, meaning no date, site or customer
            ' restriction. GROUP BY folds the rows the joins multiply.
            SQL = String.Format(" Select a.A01,a.C12,'ONE' as strType into {0} from (((({1} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"), fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            SQL += " inner join TBA164 b on a.A01=b.A01)"
            SQL += " left join TBA161 c on b.A01=c.A01)"
            SQL += " left join TBA162 d on b.A01=d.A01)"
            SQL += " left join TBA163 e on b.A01=e.A01)"
            SQL += " where c.A01 is null and d.A01 is null and e.A01 is null"
            SQL += " and a.C14='C'"
            SQL += " group by a.A01,a.C12"
            sb.AppendLine(SQL)

            ' Date only: some TBA161 row matches by日期, and the promotion has no TBA162 or TBA163
            ' rows.
            SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
            SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            SQL += " inner join TBA164 b on a.A01=b.A01)"
            SQL += " inner join TBA161 c on b.A01=c.A01)"
            SQL += " left join TBA162 d on b.A01=d.A01)"
            SQL += " left join TBA163 e on b.A01=e.A01)"
            SQL += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
            SQL += " and d.A01 is null and e.A01 is null"
            SQL += " and a.C14='C'"
            SQL += " group by a.A01,a.C12"
            sb.AppendLine(SQL)

            ' Date and site: TBA161 matches the date, TBA162 matches by據點代號, and there is no
            ' customer restriction.
            SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
            SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            SQL += " inner join TBA164 b on a.A01=b.A01)"
            SQL += " inner join TBA161 c on b.A01=c.A01)"
            SQL += " inner join TBA162 d on b.A01=d.A01)"
            SQL += " left join TBA163 e on b.A01=e.A01)"
            SQL += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
            SQL += String.Format(" and d.C01={0}", DB.sqlstr(by據點代號, False))
            SQL += " and e.A01 is null"
            SQL += " and a.C14='C'"
            SQL += " group by a.A01,a.C12"
            sb.AppendLine(SQL)

            ' Cases that involve TBA163 are added only for a non-blank customer identity. With a
            ' blank identity every remaining case requires e.A01 is null, so any promotion that
            ' has customer rows is left out entirely.
            If by顧客身份.Trim <> "" Then
                ' Date, site and customer all match.
                SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
                SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                SQL += " inner join TBA164 b on a.A01=b.A01)"
                SQL += " inner join TBA161 c on b.A01=c.A01)"
                SQL += " inner join TBA162 d on b.A01=d.A01)"
                SQL += " inner join TBA163 e on b.A01=e.A01)"
                SQL += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
                SQL += String.Format(" and d.C01={0}", DB.sqlstr(by據點代號, False))
                SQL += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                SQL += " and a.C14='C'"
                SQL += " group by a.A01,a.C12"
                sb.AppendLine(SQL)

                ' Date and customer match, with no site rows.
                SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
                SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                SQL += " inner join TBA164 b on a.A01=b.A01)"
                SQL += " inner join TBA161 c on b.A01=c.A01)"
                SQL += " left join TBA162 d on b.A01=d.A01)"
                SQL += " inner join TBA163 e on b.A01=e.A01)"
                SQL += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
                SQL += " and d.A01 is null"
                SQL += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                SQL += " and a.C14='C'"
                SQL += " group by a.A01,a.C12"
                sb.AppendLine(SQL)
            End If

            ' Site only: no TBA161 rows, no TBA163 rows, and TBA162 matches by據點代號.
            SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
            SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            SQL += " inner join TBA164 b on a.A01=b.A01)"
            SQL += " left join TBA161 c on b.A01=c.A01)"
            SQL += " inner join TBA162 d on b.A01=d.A01)"
            SQL += " left join TBA163 e on b.A01=e.A01)"
            SQL += String.Format(" where d.C01={0}", DB.sqlstr(by據點代號, False))
            SQL += " and c.A01 is null and e.A01 is null"
            SQL += " and a.C14='C'"
            SQL += " group by a.A01,a.C12"
            sb.AppendLine(SQL)

            If by顧客身份.Trim <> "" Then
                ' Site and customer match, with no date rows.
                SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
                SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                SQL += " inner join TBA164 b on a.A01=b.A01)"
                SQL += " left join TBA161 c on b.A01=c.A01)"
                SQL += " inner join TBA162 d on b.A01=d.A01)"
                SQL += " inner join TBA163 e on b.A01=e.A01)"
                SQL += String.Format(" where d.C01={0}", DB.sqlstr(by據點代號, False))
                SQL += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                SQL += " and c.A01 is null"
                SQL += " and a.C14='C'"
                SQL += " group by a.A01,a.C12"
                sb.AppendLine(SQL)
            End If

            If by顧客身份.Trim <> "" Then
                ' Customer only: the promotion has neither date nor site rows.
                SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
                SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                SQL += " inner join TBA164 b on a.A01=b.A01)"
                SQL += " left join TBA161 c on b.A01=c.A01)"
                SQL += " left join TBA162 d on b.A01=d.A01)"
                SQL += " inner join TBA163 e on b.A01=e.A01)"
                SQL += String.Format(" where e.C01={0}", DB.sqlstr(by顧客身份, False))
                SQL += " and c.A01 is null and d.A01 is null"
                SQL += " and a.C14='C'"
                SQL += " group by a.A01,a.C12"
                sb.AppendLine(SQL)
            End If

            ' Totals quantity per item code C01 from Item_2529. When an item appears more than
            ' once, defAmt keeps the largest value.
            SQL = String.Format(" Select C01 as A01,SUM(C02gp) as Qty,max(defAmt) as defAmt into {0} from {1}", fun_TQL.Ft_Tb(DB.PubDBType, "sumQty_200627"), fun_TQL.Ft_Tb(DB.PubDBType, "Item_2529"))
            SQL += "  group by C01"
            sb.AppendLine(SQL)

            ' Copies the collected promotions into TBA160_模式_200627 as one row per A01, C12 and
            ' strType.
            SQL = String.Format("select A01,C12,strType into {0} from {1}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_模式_200627"), fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
            SQL += " group by A01,C12,strType"
            sb.AppendLine(SQL)

            ' TBA164_OK holds the component rows of the eligible promotions. A promotion listed
            ' under several C12 values repeats its rows here, which does not change the MIN taken
            ' below.
            SQL = String.Format(" select a.* into {0} from TBA164 a", fun_TQL.Ft_Tb(DB.PubDBType, "TBA164_OK"))
            SQL += String.Format(" inner join {0} b on a.A01=b.A01", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_模式_200627"))
            sb.AppendLine(SQL)

            '能包組數
            Ts1 = fun_TQL.Ft_IIF_Isnull(DB.PubDBType, "b.Qty", "0")
            ' Ts2 is the bundle count per component row. It divides the summed quantity of the
            ' component's item C02 by the required quantity C03, with 0 used when the item has no
            ' quantity row, and Ft_Int makes the result an integer.
            Ts2 = fun_TQL.Ft_Int(DB.PubDBType, Ts1 & "/a.C03")

            ' A promotion can be built only as often as its scarcest component allows, hence MIN
            ' per A01. For example, components yielding 3 and 0 give minQty 0, so the promotion
            ' drops out of both result queries.
            SQL = " select a.A01,min(" & Ts2 & ") as minQty "
            SQL += String.Format(" into {0} from {1} a", fun_TQL.Ft_Tb(DB.PubDBType, "TBA164_OKID"), fun_TQL.Ft_Tb(DB.PubDBType, "TBA164_OK"))
            SQL += String.Format(" left join {0} b on a.C02=b.A01", fun_TQL.Ft_Tb(DB.PubDBType, "sumQty_200627"))
            SQL += " group by a.A01"
            sb.AppendLine(SQL)

            ' The caller's StringBuilder gets the exact batch text before it runs, so the text is
            ' there even when execution throws.
            refsbTest.Append(sb.ToString)

            ' Runs the whole batch; the reads below depend on the tables it creates.
            Call fun_TQL.Exec_Sql(DB, sb, 0, True, "")

            SQL = " select a.* from TBA165 a inner join "
            ' The inner GROUP BY keeps one row per qualifying A01, so the join does not repeat
            ' TBA165 rows.
            SQL += String.Format(" (select A01 from {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBA164_OKID")) & " where minQty > 0 group by A01 ) b on a.A01=b.A01"
            SQL += " order by a.A01 desc"
            refdtItemGroup = DB.GetDataTable(DB, SQL, errMessage)

            ' Clear and Reset empty the caller's table, columns included, before the ByRef
            ' reference is replaced with the freshly loaded table.
            refdtCost.Clear()
            refdtCost.Reset()

            ' Lists each component row with its promotion's minQty and its item's defAmt. The
            ' inner join on sumQty_200627 also drops components whose item has no quantity row.
            SQL = " Select a.*,b.minQty,c.defAmt from ((TBA164 a "
            SQL += String.Format(" inner join {0} b on a.A01=b.A01 )", fun_TQL.Ft_Tb(DB.PubDBType, "TBA164_OKID"))
            SQL += String.Format(" inner join {0} c on a.C02=c.A01 )", fun_TQL.Ft_Tb(DB.PubDBType, "sumQty_200627"))
            SQL += " where b.minQty > 0 order by a.A01 desc"
            refdtCost = DB.GetDataTable(DB, SQL, errMessage)

            fun_配組活動_計算_商品分類 = True
        Catch ex As Exception
            ' Callers learn of failure only through the False result and the text in errMessage.
            errMessage = Err.Description
            fun_配組活動_計算_商品分類 = False
        End Try

    End Function

    Private Function fun_配組活動_任意配計算_商品(
                                 ByRef DB As ClassDB _
                                , ByVal refsbTest As System.Text.StringBuilder _
                                , ByVal by日期 As String _
                                , ByVal by據點代號 As String _
                                , ByVal by顧客身份 As String _
                                , ByRef refdtCost As DataTable _
                                , ByRef refdtItemGroup As DataTable _
                                , ByVal byLang As String _
                                , ByRef errMessage As String _
                                ) As Boolean

        ' Applies the same eligibility rules as the category function but to C14='D' promotions.
        ' It then works out, from A and B quantity buckets, how many bundles each promotion can
        ' form. It returns True with refdtItemGroup holding every TBA165OK_528 row and refdtCost
        ' holding one summary row per A01.
        Dim SQL As String
        Dim TPGM1 As String
        Dim sb As New System.Text.StringBuilder
        ' TPGM1 holds the one temp table name that every case below writes to.
        TPGM1 = "TBA160_Temp模式_200627"

        Try
            sb.Clear()

            ' As in the category function, this case creates the table and the later cases insert
            ' into it. Each case requires a different mix of present or absent TBA161, TBA162 and
            ' TBA163 rows, so no promotion matches two cases.
            SQL = String.Format(" Select a.A01,a.C12,'ONE' as strType into {0} from (((({1} a ", fun_TQL.Ft_Tb(DB.PubDBType, TPGM1), fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            SQL += " inner join TBA164 b on a.A01=b.A01)"
            SQL += " left join TBA161 c on b.A01=c.A01)"
            SQL += " left join TBA162 d on b.A01=d.A01)"
            SQL += " left join TBA163 e on b.A01=e.A01)"
            SQL += " where c.A01 is null and d.A01 is null and e.A01 is null"
            SQL += " and a.C14='D'"
            SQL += " group by a.A01,a.C12"
            sb.AppendLine(SQL)

            SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, TPGM1))
            SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            SQL += " inner join TBA164 b on a.A01=b.A01)"
            SQL += " inner join TBA161 c on b.A01=c.A01)"
            SQL += " left join TBA162 d on b.A01=d.A01)"
            SQL += " left join TBA163 e on b.A01=e.A01)"
            SQL += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
            SQL += " and d.A01 is null and e.A01 is null"
            SQL += " and a.C14='D'"
            SQL += " group by a.A01,a.C12"
            sb.AppendLine(SQL)

            SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, TPGM1))
            SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            SQL += " inner join TBA164 b on a.A01=b.A01)"
            SQL += " inner join TBA161 c on b.A01=c.A01)"
            SQL += " inner join TBA162 d on b.A01=d.A01)"
            SQL += " left join TBA163 e on b.A01=e.A01)"
            SQL += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
            SQL += String.Format(" and d.C01={0}", DB.sqlstr(by據點代號, False))
            SQL += " and e.A01 is null"
            SQL += " and a.C14='D'"
            SQL += " group by a.A01,a.C12"
            sb.AppendLine(SQL)

            ' Skipped for a blank customer identity, so promotions restricted through TBA163
            ' cannot qualify then.
            If by顧客身份.Trim <> "" Then
                SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, TPGM1))
                SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                SQL += " inner join TBA164 b on a.A01=b.A01)"
                SQL += " inner join TBA161 c on b.A01=c.A01)"
                SQL += " inner join TBA162 d on b.A01=d.A01)"
                SQL += " inner join TBA163 e on b.A01=e.A01)"
                SQL += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
                SQL += String.Format(" and d.C01={0}", DB.sqlstr(by據點代號, False))
                SQL += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                SQL += " and a.C14='D'"
                SQL += " group by a.A01,a.C12"
                sb.AppendLine(SQL)

                SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, TPGM1))
                SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                SQL += " inner join TBA164 b on a.A01=b.A01)"
                SQL += " inner join TBA161 c on b.A01=c.A01)"
                SQL += " left join TBA162 d on b.A01=d.A01)"
                SQL += " inner join TBA163 e on b.A01=e.A01)"
                SQL += String.Format(" where c.C01={0}", DB.sqlstr(by日期, False))
                SQL += " and d.A01 is null"
                SQL += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                SQL += " and a.C14='D'"
                SQL += " group by a.A01,a.C12"
                sb.AppendLine(SQL)
            End If

            SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, TPGM1))
            SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            SQL += " inner join TBA164 b on a.A01=b.A01)"
            SQL += " left join TBA161 c on b.A01=c.A01)"
            SQL += " inner join TBA162 d on b.A01=d.A01)"
            SQL += " left join TBA163 e on b.A01=e.A01)"
            SQL += String.Format(" where d.C01={0}", DB.sqlstr(by據點代號, False))
            SQL += " and c.A01 is null and e.A01 is null"
            SQL += " and a.C14='D'"
            SQL += " group by a.A01,a.C12"
            sb.AppendLine(SQL)

            If by顧客身份.Trim <> "" Then
                SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, TPGM1))
                SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                SQL += " inner join TBA164 b on a.A01=b.A01)"
                SQL += " left join TBA161 c on b.A01=c.A01)"
                SQL += " inner join TBA162 d on b.A01=d.A01)"
                SQL += " inner join TBA163 e on b.A01=e.A01)"
                SQL += String.Format(" where d.C01={0}", DB.sqlstr(by據點代號, False))
                SQL += String.Format(" and e.C01={0}", DB.sqlstr(by顧客身份, False))
                SQL += " and c.A01 is null"
                SQL += " and a.C14='D'"
                SQL += " group by a.A01,a.C12"
                sb.AppendLine(SQL)
            End If

            If by顧客身份.Trim <> "" Then
                SQL = String.Format("insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, TPGM1))
                SQL += String.Format(" Select a.A01,a.C12,'ONE' as strType from (((({0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                SQL += " inner join TBA164 b on a.A01=b.A01)"
                SQL += " left join TBA161 c on b.A01=c.A01)"
                SQL += " left join TBA162 d on b.A01=d.A01)"
                SQL += " inner join TBA163 e on b.A01=e.A01)"
                SQL += String.Format(" where e.C01={0}", DB.sqlstr(by顧客身份, False))
                SQL += " and c.A01 is null and d.A01 is null"
                SQL += " and a.C14='D'"
                SQL += " group by a.A01,a.C12"
                sb.AppendLine(SQL)
            End If

            ' Builds the working table: each TBA165 row of an eligible promotion, plus the
            ' category type, category item code and marking type from TBA164, where the marking
            ' type is blank when C05 is null. sumQty, A_sumQty, B_sumQty and 組數 copy a.C14 only to
            ' create the columns, and the next statement sets them to 0.
            SQL = "Select b.C12 as strOrderBy,b.strType"
            SQL += " ,c.C01 as 類別,c.C02 as 類別品代碼"
            SQL += "," & fun_TQL.Ft_IIF_Isnull(DB.PubDBType, "c.C05", "''") & " as 標示種類"
            SQL += " ,a.C14 as sumQty"
            SQL += " ,a.C14 as A_sumQty"
            SQL += " ,a.C14 as B_sumQty"
            SQL += " ,a.C14 as 組數"
            SQL += " ,a.* "
            SQL += String.Format(" into {0} from ((TBA165 a inner join {1} b on a.A01=b.A01)", fun_TQL.Ft_Tb(DB.PubDBType, "TBA165OK_528"), fun_TQL.Ft_Tb(DB.PubDBType, TPGM1))
            ' A promotion with several TBA164 rows repeats each of its TBA165 rows once per TBA164
            ' row.
            SQL += " inner join TBA164 c on a.A01=c.A01)"
            SQL += " where strType='ONE'"
            sb.AppendLine(SQL)
            SQL = String.Format("update {0} set sumQty=0,A_sumQty=0,B_sumQty=0,組數=0 ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA165OK_528"))
            sb.AppendLine(SQL)
            ' Builds four quantity totals per promotion. TBA164.C01 decides which Item_2529 column
            ' is matched to TBA164.C02: 'A' matches item A01 and 'B' matches item C01. TBA164.C05
            ' decides whether the summed C02 goes to bucket A or bucket B.
            SQL = " select b.A01 as 折扣單號,sum(a.C02) as qty into " & fun_TQL.Ft_Tb(DB.PubDBType, "up_A1_240328") &
                " from " & fun_TQL.Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.A01=b.C02"
            SQL += " where b.C01='A' and b.C05='A' group by b.A01"
            sb.AppendLine(SQL)
            SQL = " select b.A01 as 折扣單號,sum(a.C02) as qty into " & fun_TQL.Ft_Tb(DB.PubDBType, "up_A2_240328") &
                " from " & fun_TQL.Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.C01=b.C02"
            SQL += " where b.C01='B' and b.C05='A' group by b.A01"
            sb.AppendLine(SQL)
            SQL = " select b.A01 as 折扣單號,sum(a.C02) as qty into " & fun_TQL.Ft_Tb(DB.PubDBType, "up_B1_240328") &
                " from " & fun_TQL.Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.A01=b.C02"
            SQL += " where b.C01='A' and b.C05='B' group by b.A01"
            sb.AppendLine(SQL)
            SQL = " select b.A01 as 折扣單號,sum(a.C02) as qty into " & fun_TQL.Ft_Tb(DB.PubDBType, "up_B2_240328") &
                " from " & fun_TQL.Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.C01=b.C02"
            SQL += " where b.C01='B' and b.C05='B'group by b.A01"
            sb.AppendLine(SQL)

            ' Only marked rows (標示種類 not blank) get bucket totals. In each bucket the first update
            ' assigns and the second adds, so A1 must run before A2 and B1 before B2. For example,
            ' A1 qty 4 followed by A2 qty 3 leaves A_sumQty 7.
            SQL = fun_TQL.Ft_Update_Join(DB.PubDBType, fun_TQL.Ft_Tb(DB.PubDBType, "TBA165OK_528"), fun_TQL.Ft_Tb(DB.PubDBType, "up_A1_240328"),
                        "a.A_sumQty=b.qty", "a.A01=b.折扣單號",
                        "strType='ONE' and 標示種類<>''")
            sb.AppendLine(SQL)
            SQL = fun_TQL.Ft_Update_Join(DB.PubDBType, fun_TQL.Ft_Tb(DB.PubDBType, "TBA165OK_528"), fun_TQL.Ft_Tb(DB.PubDBType, "up_A2_240328"),
                        "a.A_sumQty=a.A_sumQty+b.qty", "a.A01=b.折扣單號",
                                    "strType='ONE' and 標示種類<>''")
            sb.AppendLine(SQL)
            SQL = fun_TQL.Ft_Update_Join(DB.PubDBType, fun_TQL.Ft_Tb(DB.PubDBType, "TBA165OK_528"), fun_TQL.Ft_Tb(DB.PubDBType, "up_B1_240328"),
                        "a.B_sumQty = b.qty", "a.A01=b.折扣單號",
                        "strType='ONE' and 標示種類<>''")
            sb.AppendLine(SQL)
            SQL = fun_TQL.Ft_Update_Join(DB.PubDBType, fun_TQL.Ft_Tb(DB.PubDBType, "TBA165OK_528"), fun_TQL.Ft_Tb(DB.PubDBType, "up_B2_240328"),
                    "a.B_sumQty=a.B_sumQty+b.qty", "a.A01=b.折扣單號",
                        "strType='ONE' and 標示種類<>''")
            sb.AppendLine(SQL)

            '先將不同標示種類,只拿一種來計算設定數量,該筆為類別品組數
            SQL = String.Format(" Select A01,max(C01) as C01,類別,類別品代碼 into {0} from {1} ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP"), fun_TQL.Ft_Tb(DB.PubDBType, "TBA165OK_528"))
            SQL += " where sumQty>=C01 and 標示種類=''"
            SQL += " group by A01,類別,類別品代碼"
            sb.AppendLine(SQL)

            '有兩種條件,標示種類為A,數量滿足,或是null,數量滿足
            SQL = "insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP") & " (A01,C01,類別,類別品代碼)"
            SQL += String.Format(" Select A01,max(C01) as C01,類別,類別品代碼 from {0} ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA165OK_528"))
            ' A marked row qualifies only when both buckets reach their thresholds, C19 for A and
            ' C20 for B.
            SQL += " where  標示種類<>'' and A_sumQty>=C19 and B_sumQty>=C20 "
            SQL += " group by A01,類別,類別品代碼"
            sb.AppendLine(SQL)

            '有可能該類別品都沒有達到,要於此先加總組數
            '應該是A值 B值各自去找組數,但還是有可能破壞類別
            SQL = " select A01," & fun_TQL.Ft_Int(DB.PubDBType, "A_sumQty/C19") & " as 組數 into " &
                fun_TQL.Ft_Tb(DB.PubDBType, "TB_組數單號") &
                " from " & fun_TQL.Ft_Tb(DB.PubDBType, "TBA165OK_528") &
                " where 標示種類='A' and C19>0"
            sb.AppendLine(SQL)

            SQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "TB_組數單號")
            ' Does the same for rows marked 'B', using bucket B and C20.
            SQL += " select A01," & fun_TQL.Ft_Int(DB.PubDBType, "B_sumQty/C20") & " as 組數 from "
            SQL += fun_TQL.Ft_Tb(DB.PubDBType, "TBA165OK_528") & " where 標示種類='B' and C20>0"
            sb.AppendLine(SQL)

            ' The smaller count per promotion wins. For example, A_sumQty 6 with C19 2 gives 3,
            ' and B_sumQty 6 with C20 3 gives 2, so 組數 becomes 2.
            SQL = " select A01,min(組數) as 組數 into " &
                fun_TQL.Ft_Tb(DB.PubDBType, "Up_組數單號") &
                " from " & fun_TQL.Ft_Tb(DB.PubDBType, "TB_組數單號") &
                " group by A01"
            sb.AppendLine(SQL)

            ' Writes that count back onto the marked rows; unmarked rows keep the 0 set earlier.
            SQL = fun_TQL.Ft_Update_Join(DB.PubDBType, fun_TQL.Ft_Tb(DB.PubDBType, "TBA165OK_528"),
                        fun_TQL.Ft_Tb(DB.PubDBType, "Up_組數單號"),
                        "a.組數 = b.組數", "a.A01=b.A01",
                        "strType='ONE' and 標示種類<>''")
            sb.AppendLine(SQL)


            ' Runs the batch. Unlike the category function, this batch is not copied into
            ' refsbTest.
            Call fun_TQL.Exec_Sql(DB, sb, 0, True, "")

            ' Both caller tables are emptied, columns included, before the ByRef references are
            ' replaced below.
            refdtCost.Clear()
            refdtCost.Reset()

            refdtItemGroup.Clear()
            refdtItemGroup.Reset()

            SQL = "select * from " & fun_TQL.Ft_Tb(DB.PubDBType, "TBA165OK_528")
            refdtItemGroup = DB.GetDataTable(DB, SQL, errMessage)

            ' Returns one row per promotion: the smallest 組數, plus the smallest 組數*C19 and 組數*C20
            ' over its rows. For a single row with 組數 2, C19 2 and C20 3, this gives A_sumQtygp 4
            ' and B_sumQtygp 6. Any row of the promotion still at 組數 0 pulls all three to 0.
            SQL = "select A01,min(組數) as 組數,min(組數*C19) as A_sumQtygp,min(組數*C20) as B_sumQtygp from " & fun_TQL.Ft_Tb(DB.PubDBType, "TBA165OK_528") & " group by A01 order by A01 "
            refdtCost = DB.GetDataTable(DB, SQL, errMessage)


            fun_配組活動_任意配計算_商品 = True
        Catch ex As Exception
            ' On an exception the error text goes to errMessage and False is returned, the same as
            ' in the category function.
            errMessage = Err.Description
            fun_配組活動_任意配計算_商品 = False
        End Try

    End Function
#End Region

End Class
