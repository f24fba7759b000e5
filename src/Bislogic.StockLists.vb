' Builds stock-movement lists, either for an on-screen query or for a printed report. Every public
' function follows the same sequence on the shared DB connection. It drops the work table
' prnItemList, calls a pri_Data_StockChangeList builder that the following selects rely on to fill
' it, reads it back with joins, and then drops it again. The Quest functions return one flat table
' for a single item, with a running balance computed in code. The prn functions return a table of
' distinct items and a table of their movements, and every failure ends in the Catch, which
' returns False with the message in errMessage.
Option Strict Off
Option Explicit On

Imports System.Text
Partial Public Class Bislogic


    ''' <summary>
    ''' Returns the movements of strItemCode in document order, with a running balance and the
    ''' item's unit on every row; it passes an empty edit type and True to the A03 builder.
    ''' </summary>
    Public Function fun_QuestStockChangeList(ByRef DB As ClassDB, ByVal strUday As String, ByVal strBDay As String, ByVal strStoreP As String, ByVal strItemCode As String, ByVal strWH As String, ByVal byLanguage As String, ByRef refdt As DataTable, ByRef errMessage As String) As Boolean
        Dim sql As New StringBuilder
        Try
            ' Fill appends to existing rows, so the caller's table is emptied first to keep rows
            ' from an earlier call out of the result.
            refdt.Clear()

            sql.Clear()
            ' Removes any prnItemList left behind, for example by an earlier call that failed
            ' before its closing drop, so the builder starts without it.
            sql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "prnItemList"))
            Exec_Sql(DB, sql, 0, False, "")
            ' A False from the builder is turned into a raised error so that it reaches the same
            ' Catch as any other exception, carrying the builder's message.
            If pri_Data_StockChangeList_A03(DB, strUday, strBDay, strStoreP, strItemCode, strWH, "", byLanguage, True, errMessage) = False Then
                Err.Description = errMessage
                Err.Raise(1)
            End If

            sql.Clear()
            ' 異動後庫存 starts as a numeric zero and 單位 as an empty string; both are only placeholders
            ' that the loop below overwrites. 異動量CMD is a second copy of Qty.
            sql.AppendLine(" select a.Days as 日期,a.SN as 單據編號,c.C01 as 據點,a.Type as 異動別")
            sql.AppendLine(",a.Qty as 異動量")
            sql.AppendLine(",a.Qty as 異動量CMD")
            sql.AppendLine("," & Ft_Cdbl(DB.PubDBType, "0") & " as 異動後庫存,'' as 單位,")
            ' 人員 is built by Ft_IIF_Isnull from the joined b.C02 and the raw a.emp, so a movement
            ' whose Emp has no match in TBA007 still has a value to show.
            sql.AppendLine(Ft_IIF_Isnull(DB.PubDBType, "b.C02", "a.emp") & " as 人員 ")
            sql.AppendLine(",a.SNA03")
            sql.AppendLine(" from ((" & Ft_Tb(DB.PubDBType, "prnItemList") & " a ")
            sql.AppendLine(" left join TBA007 b on a.Emp=b.A01)")
            sql.AppendLine(" left join TBA106 c on a.WhID=c.A01)")
            ' The filter keeps only strItemCode even if the builder wrote rows for other items;
            ' sqlstr formats the code as a literal.
            sql.AppendLine(String.Format(" where a.Item={0}", DB.sqlstr(strItemCode, False)))
            ' This order decides the running balance, because the loop sums rows in the order they
            ' arrive.
            sql.AppendLine(" order by a.days,a.createDay,a.sno,a.SN")

            ' The command and adapter belong to DB, so this reuses and overwrites whatever command
            ' text they held before.
            DB.objCmd.CommandText = sql.ToString
            DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(refdt)

            ' The unit is looked up once for the item and copied into every row, because the query
            ' above leaves 單位 empty.
            Dim strUnit As String = DB.GetData(DB, "select b.C01 from TBA011 a left join TBA105 b on a.C07=b.A01 where a.A01=" & DB.sqlstr(strItemCode, False), False)

            Dim intStocks As Double = 0

            ' Each row's balance is the sum of 異動量 from the first row through itself, starting
            ' from zero; quantities 10, -3 and 5 give balances of 10, 7 and 12.
            For i As Integer = 0 To refdt.Rows.Count - 1
                refdt.Rows(i).Item("單位") = strUnit
                refdt.Rows(i).Item("異動後庫存") = intStocks + CDBL_X(refdt.Rows(i).Item("異動量"))
                intStocks += refdt.Rows(i).Item("異動量")
            Next
            ' This drop runs only on success; after an error the Catch returns first, and
            ' prnItemList stays until the next call's opening drop.
            sql.Clear()
            sql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "prnItemList"))
            Exec_Sql(DB, sql, 0, False, "")
            Return True
        Catch ex As Exception
            ' Err.Description holds either the message set before Err.Raise or the text of any
            ' other exception caught here.
            errMessage = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does the same as fun_QuestStockChangeList, except that str批號 and str有效日 are also handed to
    ''' the _GS builder to narrow what it writes.
    ''' </summary>
    Public Function fun_QuestStockChangeList_GS(ByRef DB As ClassDB, ByVal strUday As String, ByVal strBDay As String, ByVal strStoreP As String, ByVal strItemCode As String, ByVal strWH As String, ByVal str批號 As String, ByVal str有效日 As String, ByVal byLanguage As String, ByRef refdt As DataTable, ByRef errMessage As String) As Boolean
        Dim sql As New StringBuilder
        Try
            refdt.Clear()

            sql.Clear()
            sql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "prnItemList"))
            Exec_Sql(DB, sql, 0, False, "")
            ' Of the builders, only this one takes the two extra arguments; the select and the
            ' loop that follow match the non-GS version exactly.
            If pri_Data_StockChangeList_A03_GS(DB, strUday, strBDay, strStoreP, strItemCode, strWH, str批號, str有效日, "", byLanguage, True, errMessage) = False Then
                Err.Description = errMessage
                Err.Raise(1)
            End If

            sql.Clear()
            sql.AppendLine(" select a.Days as 日期,a.SN as 單據編號,c.C01 as 據點,a.Type as 異動別")
            sql.AppendLine(",a.Qty as 異動量")
            sql.AppendLine(",a.Qty as 異動量CMD")
            sql.AppendLine("," & Ft_Cdbl(DB.PubDBType, "0") & " as 異動後庫存,'' as 單位,")
            sql.AppendLine(Ft_IIF_Isnull(DB.PubDBType, "b.C02", "a.emp") & " as 人員 ")
            sql.AppendLine(",a.SNA03")
            sql.AppendLine(" from ((" & Ft_Tb(DB.PubDBType, "prnItemList") & " a ")
            sql.AppendLine(" left join TBA007 b on a.Emp=b.A01)")
            sql.AppendLine(" left join TBA106 c on a.WhID=c.A01)")
            sql.AppendLine(String.Format(" where a.Item={0}", DB.sqlstr(strItemCode, False)))
            sql.AppendLine(" order by a.days,a.createDay,a.sno,a.SN")

            DB.objCmd.CommandText = sql.ToString
            DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(refdt)

            Dim strUnit As String = DB.GetData(DB, "select b.C01 from TBA011 a left join TBA105 b on a.C07=b.A01 where a.A01=" & DB.sqlstr(strItemCode, False), False)

            Dim intStocks As Double = 0

            ' The running balance is computed the same way as in fun_QuestStockChangeList, so it
            ' depends on the same ordering.
            For i As Integer = 0 To refdt.Rows.Count - 1
                refdt.Rows(i).Item("單位") = strUnit
                refdt.Rows(i).Item("異動後庫存") = intStocks + CDBL_X(refdt.Rows(i).Item("異動量"))
                intStocks += refdt.Rows(i).Item("異動量")
            Next
            sql.Clear()
            sql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "prnItemList"))
            Exec_Sql(DB, sql, 0, False, "")
            Return True
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Produces report data. refdtMaster lists each item found in prnItemList, and refdtDtill holds
    ''' every movement row; neither is filtered by item after the builder runs.
    ''' </summary>
    Public Function fun_prnStockChangeList(ByRef DB As ClassDB, ByVal strUday As String, ByVal strBDay As String, ByVal strStoreP As String, ByVal strItemCode As String, ByVal strWH As String, ByVal byLanguage As String, ByRef refdtMaster As DataTable, ByRef refdtDtill As DataTable, ByRef errMessage As String) As Boolean
        Dim strSQl As String
        Dim sql As New StringBuilder
        Try
            ' These Clear calls empty the caller's original tables, while the later GetDataTable
            ' assignments replace the ByRef references with new tables.
            refdtMaster.Clear()
            refdtDtill.Clear()

            sql.Clear()
            sql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "prnItemList"))
            Exec_Sql(DB, sql, 0, False, "")
            ' This uses the non-A03 builder with True, whereas fun_QuestStockChangeList uses the
            ' A03 one.
            If pri_Data_StockChangeList(DB, strUday, strBDay, strStoreP, strItemCode, strWH, "", byLanguage, True, errMessage) = False Then
                Err.Description = errMessage
                Err.Raise(1)
            End If
            ' Master rows are one per item with its name and unit; the unit falls back to an empty
            ' string through Ft_IIF_Isnull when there is no match. These selects name the table
            ' through Ft_TableTemp rather than Ft_Tb.
            strSQl = " select distinct(a.item),b.C01 as itemName," & Ft_IIF_Isnull(DB.PubDBType, "c.C01", "''") & " as 單位 "
            strSQl &= " from ((" & Ft_TableTemp(DB.PubDBType, "prnItemList") & " a "
            strSQl &= " left join TBA011 b on a.Item=b.A01 ) "
            strSQl &= " left join TBA105 c on b.C07=c.A01) order by a.item "
            refdtMaster = DB.GetDataTable(DB, strSQl, errMessage)
            ' GetDataTable reports failure by leaving text in errMessage, so a non-empty message
            ' is raised to reach the Catch.
            If errMessage <> "" Then
                Err.Description = errMessage
                Err.Raise(1)
            End If

            ' Detail rows keep all prnItemList columns plus the employee and location names, in
            ' the same order as the Quest queries.
            strSQl = " select a.*,b.C02 as EmpName,c.C01 as WhName from ((" & Ft_TableTemp(DB.PubDBType, "prnItemList") & " a "
            strSQl &= " left join TBA007 b on a.Emp=b.A01)"
            strSQl &= " left join TBA106 c on a.WhID=c.A01)"
            strSQl &= " order by a.days,a.createDay,a.sno,a.SN"
            refdtDtill = DB.GetDataTable(DB, strSQl, errMessage)
            If errMessage <> "" Then
                Err.Description = errMessage
                Err.Raise(1)
            End If

            sql.Clear()
            sql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "prnItemList"))
            Exec_Sql(DB, sql, 0, False, "")
            Return True
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Like fun_QuestStockChangeList, but the caller's strEditType and False are passed to the A03
    ''' builder instead of an empty string and True.
    ''' </summary>
    Public Function fun_QuestStockList(ByRef DB As ClassDB, ByVal strUday As String, ByVal strBDay As String, ByVal strStoreP As String, ByVal strItemCode As String, ByVal strWH As String, ByVal strEditType As String, ByVal byLanguage As String, ByRef refdt As DataTable, ByRef errMessage As String) As Boolean
        Dim sql As New StringBuilder
        Try
            refdt.Clear()

            sql.Clear()
            sql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "prnItemList"))
            Exec_Sql(DB, sql, 0, False, "")

            ' Only these builder arguments differ from fun_QuestStockChangeList; the select, the
            ' unit lookup and the running balance below are the same.
            If pri_Data_StockChangeList_A03(DB, strUday, strBDay, strStoreP, strItemCode, strWH, strEditType, byLanguage, False, errMessage) = False Then
                Err.Description = errMessage
                Err.Raise(1)
            End If


            sql.Clear()
            sql.AppendLine(" select a.Days as 日期,a.SN as 單據編號,c.C01 as 據點,a.Type as 異動別,a.Qty as 異動量")
            sql.AppendLine(",a.Qty as 異動量CMD")
            sql.AppendLine("," & Ft_Cdbl(DB.PubDBType, "0") & " as 異動後庫存,'' as 單位,")
            sql.AppendLine(Ft_IIF_Isnull(DB.PubDBType, "b.C02", "a.emp") & " as 人員 ")
            sql.AppendLine(",a.SNA03")
            sql.AppendLine(" from ((" & Ft_Tb(DB.PubDBType, "prnItemList") & " a ")
            sql.AppendLine(" left join TBA007 b on a.Emp=b.A01)")
            sql.AppendLine(" left join TBA106 c on a.WhID=c.A01)")
            sql.AppendLine(String.Format(" where a.Item={0}", DB.sqlstr(strItemCode, False)))
            sql.AppendLine(" order by a.days,a.createDay,a.sno,a.SN")

            DB.objCmd.CommandText = sql.ToString
            DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(refdt)

            Dim strUnit As String = DB.GetData(DB, "select b.C01 from TBA011 a left join TBA105 b on a.C07=b.A01 where a.A01=" & DB.sqlstr(strItemCode, False), False)

            Dim intStocks As Double = 0

            For i As Integer = 0 To refdt.Rows.Count - 1
                refdt.Rows(i).Item("單位") = strUnit
                refdt.Rows(i).Item("異動後庫存") = intStocks + CDBL_X(refdt.Rows(i).Item("異動量"))
                intStocks += refdt.Rows(i).Item("異動量")
            Next

            sql.Clear()
            sql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "prnItemList"))
            Exec_Sql(DB, sql, 0, False, "")
            Return True
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The report counterpart of fun_QuestStockList: it passes strEditType and False to the non-A03
    ''' builder, then splits the result into master and detail tables as fun_prnStockChangeList
    ''' does.
    ''' </summary>
    Public Function fun_prnStockList(ByRef DB As ClassDB, ByVal strUday As String, ByVal strBDay As String, ByVal strStoreP As String, ByVal strItemCode As String, ByVal strWH As String, ByVal strEditType As String, ByVal byLanguage As String, ByRef refdtMaster As DataTable, ByRef refdtDtill As DataTable, ByRef errMessage As String) As Boolean
        Dim strSQl As String

        Dim sql As New StringBuilder

        Try
            refdtMaster.Clear()
            refdtDtill.Clear()

            sql.Clear()
            sql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "prnItemList"))
            Exec_Sql(DB, sql, 0, False, "")

            If pri_Data_StockChangeList(DB, strUday, strBDay, strStoreP, strItemCode, strWH, strEditType, byLanguage, False, errMessage) = False Then
                Err.Description = errMessage
                Err.Raise(1)
            End If


            strSQl = " select distinct(a.item),b.C01 as itemName," & Ft_IIF_Isnull(DB.PubDBType, "c.C01", "''") & " as 單位 "
            strSQl &= " from ((" & Ft_TableTemp(DB.PubDBType, "prnItemList") & " a "
            strSQl &= " left join TBA011 b on a.Item=b.A01 ) "
            strSQl &= " left join TBA105 c on b.C07=c.A01) order by a.item "
            ' If this call fails, refdtMaster may already have been replaced, and refdtDtill still
            ' holds the empty table cleared at the start.
            refdtMaster = DB.GetDataTable(DB, strSQl, errMessage)
            If errMessage <> "" Then
                Err.Description = errMessage
                Err.Raise(1)
            End If

            strSQl = " select a.*,b.C02 as EmpName,c.C01 as WhName from ((" & Ft_TableTemp(DB.PubDBType, "prnItemList") & " a "
            strSQl &= " left join TBA007 b on a.Emp=b.A01)"
            strSQl &= " left join TBA106 c on a.WhID=c.A01)"
            strSQl &= " order by a.days,a.createDay,a.sno,a.SN"
            refdtDtill = DB.GetDataTable(DB, strSQl, errMessage)
            If errMessage <> "" Then
                Err.Description = errMessage
                Err.Raise(1)
            End If

            ' The work table is dropped only after both tables have been read from it.
            sql.Clear()
            sql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "prnItemList"))
            Exec_Sql(DB, sql, 0, False, "")
            Return True

        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
    End Function


End Class
