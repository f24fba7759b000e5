' Builds a quantity balance per warehouse and item as of a stop day. It collects signed quantity
' sums from several header/detail table pairs into a scratch table, then totals them into
' ItemInvTb_200912. fun_stockDayStop first drops both work tables. It then queues one SELECT INTO
' and a chain of INSERT ... SELECT statements into TempTb_200703, adds the final grouping query,
' and passes the whole batch to fun_TQL.Exec_SqlMSAC. Every table name passes through
' fun_TQL.Ft_Tb with DB.PubDBType. The scratch table is dropped in Finally, while ItemInvTb_200912
' remains until the next call drops it.
Partial Public Class Bislogic
    '期末結存起資料 20211014
    Public Function fun_stockDayStop(ByRef DB As ClassDB, ByVal byStopDay As String, ByVal byWHID As String, ByVal byTempTb As String, ByRef referrMessage As String) As Boolean
        Dim StrSql As String, iRec As Long, StrErrors As String
        Dim sSql As New System.Text.StringBuilder
        Dim sSqlTmp As New System.Text.StringBuilder

        Try
            sSql.Clear()
            ' Both work tables are dropped up front because SELECT INTO fails when its target
            ' already exists; these drops run as their own batch before the queued statements.
            sSql.AppendLine(String.Format(" Drop Table {0}", fun_TQL.Ft_Tb(DB.PubDBType, "ItemInvTb_200912")))
            sSql.AppendLine(String.Format(" Drop Table {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TempTb_200703")))
            Call fun_TQL.Exec_Sql(DB, sSql, 0, False, "")

            sSqlTmp.Clear()

            '銷貨＋銷退＋銷折讓
            StrSql = " select a.C18 as WhID,b.C01 as ItemID," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & " as Qty "
            StrSql += String.Format(" into {0} from TBB014 a ", fun_TQL.Ft_Tb(DB.PubDBType, "TempTb_200703"))
            StrSql += " inner join TBB015 b on a.A01=b.A01 and a.A02=b.A02 "
            ' Only headers dated strictly before byStopDay are counted, so rows dated on the stop
            ' day itself are left out.
            StrSql += String.Format(" where a.C01 < {0}", DB.sqlstr(byStopDay, False))
            ' A blank byWHID leaves every warehouse in; a Nothing byWHID throws on Trim, is
            ' caught, and the function returns False.
            If byWHID.Trim <> "" Then StrSql += String.Format(" and a.C18={0}", DB.sqlstr(byWHID, False))
            StrSql += " Group by a.C18,b.C01"
            sSqlTmp.AppendLine(StrSql)

            StrSql = String.Format(" insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TempTb_200703"))
            ' The quantity is negated here, so rows from this source lower the balance.
            StrSql += " select a.C13 as WhID,b.C01 as ItemID," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C03") & " as Qty from TBB016 a  "
            StrSql += " inner join TBB017 b on a.A01=b.A01 and a.A02=b.A02"
            StrSql += String.Format(" where a.C01 < {0}", DB.sqlstr(byStopDay, False))
            If byWHID.Trim <> "" Then StrSql += String.Format(" and a.C13={0}", DB.sqlstr(byWHID, False))
            StrSql += " Group by a.C13,b.C01"
            sSqlTmp.AppendLine(StrSql)

            StrSql = String.Format(" insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TempTb_200703"))
            StrSql += " select a.C11 as WhID,b.C02 as ItemID," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C04") & " as Qty  from TBB018 a  "
            StrSql += " inner join TBB019 b on a.A01=b.A01 and a.A02=b.A02"
            StrSql += String.Format(" where a.C01 < {0}", DB.sqlstr(byStopDay, False))
            If byWHID.Trim <> "" Then StrSql += String.Format(" and a.C11={0}", DB.sqlstr(byWHID, False))
            StrSql += " Group by a.C11,b.C02"
            sSqlTmp.AppendLine(StrSql)

            StrSql = String.Format(" insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TempTb_200703"))
            StrSql += " select a.C10 as WhID,b.C02 as ItemID," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & " as Qty  from TBB020 a  "
            StrSql += " inner join TBB021 b on a.A01=b.A01 and a.A02=b.A02"
            StrSql += String.Format(" where a.C01 < {0}", DB.sqlstr(byStopDay, False))
            If byWHID.Trim <> "" Then StrSql += String.Format(" and a.C10={0}", DB.sqlstr(byWHID, False))
            StrSql += " Group by a.C10,b.C02"
            sSqlTmp.AppendLine(StrSql)

            '借入＋借出
            StrSql = String.Format(" insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TempTb_200703"))
            StrSql += " select a.C43 as WhID,b.C01 as ItemID," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C02") & " as Qty  from TBB009 a  "
            StrSql += " inner join TBB011 b on a.A01=b.A01 and a.A02=b.A02"
            StrSql += String.Format(" where a.C01 < {0}", DB.sqlstr(byStopDay, False))
            If byWHID.Trim <> "" Then StrSql += String.Format(" and a.C43={0}", DB.sqlstr(byWHID, False))
            StrSql += " Group by a.C43,b.C01"
            sSqlTmp.AppendLine(StrSql)

            StrSql = String.Format(" insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TempTb_200703"))
            StrSql += " select a.C43 as WhID,b.C01 as ItemID," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as Qty  from TBB009R a  "
            StrSql += " inner join TBB011R b on a.A01=b.A01 and a.A02=b.A02"
            StrSql += String.Format(" where a.C01 < {0}", DB.sqlstr(byStopDay, False))
            If byWHID.Trim <> "" Then StrSql += String.Format(" and a.C43={0}", DB.sqlstr(byWHID, False))
            StrSql += " Group by a.C43,b.C01"
            sSqlTmp.AppendLine(StrSql)

            '進貨＋進退
            StrSql = String.Format(" insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TempTb_200703"))
            StrSql += " select a.C13 as WhID,b.C01 as ItemID," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as Qty  from TBB006 a  "
            StrSql += " inner join TBB007 b on a.A01=b.A01 and a.A02=b.A02"
            StrSql += String.Format(" where a.C01 < {0}", DB.sqlstr(byStopDay, False))
            If byWHID.Trim <> "" Then StrSql += String.Format(" and a.C13={0}", DB.sqlstr(byWHID, False))
            StrSql += " Group by a.C13,b.C01"
            sSqlTmp.AppendLine(StrSql)

            '調撥
            StrSql = String.Format(" insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TempTb_200703"))
            ' Transfers are read twice from TBB107: here grouped by C02 with the quantity negated,
            ' and below grouped by C03 with it positive, so one transfer row lowers one warehouse
            ' and raises the other.
            StrSql += " select a.C02 as WhID,b.C01 as ItemID," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C02") & " as Qty  from TBB107 a  "
            ' Unlike the other sources, this join matches on A01 alone.
            StrSql += " inner join TBB108 b on a.A01=b.A01 "
            StrSql += String.Format(" where a.C01 < {0}", DB.sqlstr(byStopDay, False))
            If byWHID.Trim <> "" Then StrSql += String.Format(" and a.C02={0}", DB.sqlstr(byWHID, False))
            StrSql += " Group by a.C02,b.C01"
            sSqlTmp.AppendLine(StrSql)

            StrSql = String.Format(" insert into {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TempTb_200703"))
            StrSql += " select a.C03 as WhID,b.C01 as ItemID," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as Qty  from TBB107 a  "
            StrSql += " inner join TBB108 b on a.A01=b.A01 "
            StrSql += String.Format(" where a.C01 < {0}", DB.sqlstr(byStopDay, False))
            If byWHID.Trim <> "" Then StrSql += String.Format(" and a.C03={0}", DB.sqlstr(byWHID, False))
            StrSql += " Group by a.C03,b.C01"
            sSqlTmp.AppendLine(StrSql)

            '庫存彙總 ItemInvTb
            StrSql = String.Format(" select WhID,ItemID,sum(Qty) as Qty into {0} from {1} group by WhID,ItemID", fun_TQL.Ft_Tb(DB.PubDBType, "ItemInvTb_200912"), fun_TQL.Ft_Tb(DB.PubDBType, "TempTb_200703"))
            sSqlTmp.AppendLine(StrSql)
            ' The statements are passed together in one StringBuilder, in the order they were
            ' appended above.
            Call fun_TQL.Exec_SqlMSAC(DB, sSqlTmp, False, Nothing)

        Catch ex As Exception
            ' The error text goes back through referrMessage, and Finally still runs before False
            ' is returned.
            referrMessage = Err.Description
            Return False
        Finally
            sSql.Clear()
            ' Only the scratch table is dropped here; ItemInvTb_200912 holds the result and is
            ' left in place.
            sSql.AppendLine(String.Format(" Drop Table {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TempTb_200703")))
            Call fun_TQL.Exec_Sql(DB, sSql, 0, False, "")

        End Try

        ' This line is reached only when no exception was thrown inside Try.
        Return True

    End Function


End Class
