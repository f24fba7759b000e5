' Runs one pass of the discount-activity engine over the items in refdtItem. It builds a chain of
' scratch tables in the database with SELECT ... INTO statements, reads back the activities whose
' quantity thresholds are met, and hands them to the processing routines that work on refdtItem
' and refdt贈品. The discount type letter picks the path: types A and B share a threshold pipeline
' in this method, while types C to F go to the 配組活動 calculators. A pass with by_int_first = 0
' rebuilds the list of activities valid for the date. Later passes reuse that table, which the
' Finally cleanup does not drop. Every SQL batch run here is also appended to sbSql_OK.
Imports System.Text

Partial Public Class Bfun
    ''' <summary>
    ''' Returns False only through the Catch, with errMessage filled in. leOK becomes False when the
    ''' pass ends without evaluating activities, either because none are available or because the
    ''' clear routine reports leb False. by_int_first chooses between the full first pass (0) and a
    ''' follow-up pass (any other value).
    ''' </summary>
    Function fun_CostDownActivity_All(ByRef DB As ClassDB, ByRef refdtItem As DataTable, ByRef refdt贈品 As DataTable, ByVal by日期 As String, ByVal by據點代號 As String, ByVal by顧客代號 As String, ByVal by紅藍配 As Boolean, ByRef refdtCost As DataTable, ByRef refdtItemGroup As DataTable, ByVal byLang As String, ByVal by_s_折扣類型 As String, ByVal by_int_first As Integer, ByRef leOK As Boolean, ByRef errMessage As String) As Boolean
        Dim strSQL As String
        Dim by顧客 As String = ""
        Dim dtItem2529 As New DataTable 'items商品
        Dim strI_int As String = ""
        Dim by日 As String = ""
        Dim sbSql As New StringBuilder
        Dim sbSql_OK As New StringBuilder
        Dim strWeek As String = ""
        Dim sumQty As Decimal = 0
        Dim leb As Boolean = False
        Dim sb7_1 As New StringBuilder
        Dim dt As New DataTable
        Dim dt2 As New DataTable
        ' leOK starts True, so the two early returns below (a C791 value other than C, or an empty
        ' item table) report success with leOK still True.
        errMessage = ""
        leOK = True
        Try

            Dim dt1 As New DataTable
            ' Only the first row of TBA001M is read. Its trimmed C791 and C957 are stored on the
            ' shared DB object, and C957 is not read again in this method.
            strSQL = " select C791,C957 from TBA001M"
            dt1 = DB.GetDataTable(DB, strSQL, errMessage)
            ' Errors use one pattern throughout: the message is copied into Err.Description and
            ' raised, so the Catch turns it back into errMessage and a False result.
            If errMessage.Trim <> "" Then
                Err.Description = errMessage
                Err.Raise(1)
            End If
            If dt1.Rows.Count >= 1 Then
                DB.PuC791 = Trim(dt1.Rows(0)("C791"))
                DB.PuC957 = Trim(dt1.Rows(0)("C957"))
            End If
        Catch ex As Exception
            errMessage = Err.Description
            fun_CostDownActivity_All = False : Exit Function
        End Try
        ' The engine runs only when C791 is exactly "C" after trimming; any other value returns
        ' True at once. These returns sit outside the main Try, so no scratch tables are created
        ' or dropped.
        If DB.PuC791 = "C" Then

        Else
            Return True
        End If

        ' An empty item list counts as success with nothing to discount.
        If refdtItem.Rows.Count <= 0 Then Return True

        Try
            Fun_Days.pub_ConvStr(byLang)
            Dim OnceOK As Boolean

            ' The clear routine fills sb7_1 with SQL to run later, sets leb and returns the item
            ' quantity total in sumQty. The all-items variant is used on the first pass and the
            ' single variant on follow-up passes.
            If by_int_first = 0 Then
                If Not fun_折扣活動_clearAll(DB, sb7_1, refdtItem, leb, sumQty, byLang, by_s_折扣類型, errMessage) Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            Else
                If Not fun_折扣活動_clear_One(DB, sb7_1, refdtItem, leb, sumQty, byLang, by_s_折扣類型, errMessage) Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If
            ' leb False means the clear routine found nothing to evaluate. Returning here from
            ' inside the Try still runs the Finally block.
            If leb = False Then
                leOK = False
                fun_CostDownActivity_All = True : Exit Function
            End If

            ' Scratch tables are dropped before being rebuilt because SELECT ... INTO fails when
            ' its target already exists. TBA160_整理可用_200528 is dropped only on the first pass,
            ' since follow-up passes read the copy built earlier.
            sbSql.Clear()
            If by_int_first = 0 Then
                sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            End If

            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "Item_2529"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_模式_200528"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_模式_200627"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA165OK_528"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA165_data_528"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "sumTypeQty_2529"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "sumQty_2529"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "sumQty_200627"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA164_OK"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA164_OKID"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_A1_240328"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_A2_240328"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_B1_240328"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_B2_240328"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TB_組數單號"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "Up_組數單號"))
            fun_TQL.Exec_Sql(DB, sbSql, 0, False, "")


            ' by顧客 holds the customer's C42 value from TBA037 and stays empty when no customer
            ' code is given. It, rather than the raw code, is what every calculator below
            ' receives.
            If by顧客代號.Trim <> "" Then
                strSQL = " select C42 from TBA037 "
                strSQL &= String.Format(" where A01={0}", DB.sqlstr(by顧客代號, False))
                by顧客 = Trim(DB.GetData(DB, strSQL, False))
                If errMessage.Trim <> "" Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If
            If by_int_first = 0 Then
                ' Weekday counts Sunday as day 1, so Sunday maps to C10 and Monday to C04, through
                ' Saturday to C09. A Wednesday gives 4 and the filter a.C06<>''.
                by日 = Weekday(by日期).ToString
                Select Case by日
                    Case "1"
                        strWeek = "a.C10<>''"
                    Case "2"
                        strWeek = "a.C04<>''"
                    Case "3"
                        strWeek = "a.C05<>''"
                    Case "4"
                        strWeek = "a.C06<>''"
                    Case "5"
                        strWeek = "a.C07<>''"
                    Case "6"
                        strWeek = "a.C08<>''"
                    Case "7"
                        strWeek = "a.C09<>''"
                End Select


                sbSql.Clear()

                ' TBA160_整理可用_200528 collects A01, C12 and C14 of activities with empty C11 that
                ' apply on by日期, from four groups. The groups are: no date range and no weekday
                ' flags; a range containing the date and no weekday flags; a range containing the
                ' date with today's flag set; no range with today's flag set. A row with only one
                ' of C02 and C03 filled matches none of them.
                strSQL = String.Format("select a.A01,a.C12,a.C14 into {0} from TBA160 a ", Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                strSQL &= " where a.C02='' and a.C03=''"
                strSQL &= " and a.C04='' and a.C05='' and a.C06='' and a.C07='' "
                strSQL &= " and a.C08='' and a.C09='' and a.C10=''"
                strSQL &= " and a.C11=''"
                sbSql.AppendLine(strSQL)
                strSQL = String.Format("insert into {0}", Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                strSQL &= " select a.A01,a.C12,a.C14 from TBA160 a "
                strSQL &= " where a.C02<>'' and a.C03<>''  "
                strSQL &= " and a.C04='' and a.C05='' and a.C06='' and a.C07='' "
                strSQL &= " and a.C08='' and a.C09='' and a.C10=''"
                strSQL &= " and a.C11=''"
                strSQL &= String.Format(" and {0} between a.C02 and a.C03", DB.sqlstr(by日期, False))
                sbSql.AppendLine(strSQL)

                strSQL = String.Format("insert into {0}", Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                strSQL &= " Select a.A01,a.C12,a.C14 from TBA160 a "
                strSQL &= " where a.C02<>'' and a.C03<>'' "
                strSQL &= " and " & strWeek
                strSQL &= " and a.C11=''"
                strSQL &= String.Format(" and {0} between a.C02 and a.C03", DB.sqlstr(by日期, False))

                sbSql.AppendLine(strSQL)

                strSQL = String.Format("insert into {0}", Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
                strSQL &= " Select a.A01,a.C12,a.C14 from TBA160 a "
                strSQL &= " where a.C02='' and a.C03=''  "
                strSQL &= " and " & strWeek
                strSQL &= " and a.C11=''"
                sbSql.AppendLine(strSQL)


                ' The batch text is copied into sbSql_OK before it runs, so sbSql_OK holds every
                ' script of the pass in order.
                sbSql_OK.Append(sbSql.ToString)
                fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)
                sbSql_OK.AppendLine("")
            End If

            ' Follow-up passes count the table kept from the first pass. Zero rows means no
            ' activity applies, so leOK becomes False and the pass ends successfully.
            strI_int = DB.GetData(DB, "select count(*) from " & Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"), False)

            If CDBL_X(strI_int) = 0 Then
                leOK = False
                fun_CostDownActivity_All = True : Exit Function
            End If
            If leb = False Then
                leOK = False
                fun_CostDownActivity_All = True : Exit Function
            End If
            ' The SQL prepared by the clear routine runs only after the activity list is known to
            ' be non-empty.
            sbSql_OK.Append(sb7_1.ToString)
            fun_TQL.Exec_SqlMSAC(DB, sb7_1, False, Nothing)
            sbSql_OK.AppendLine("")

            ' Types A and B differ only in the calculator called first: A uses fun_消費金額滿額折扣 and B
            ' uses fun_消費數量滿額折扣. The rest of the block is shared.
            If by_s_折扣類型 = "B" Or by_s_折扣類型 = "A" Then '消費函數先執行
                If by_s_折扣類型 = "A" Then
                    If fun_消費金額滿額折扣(DB, sbSql_OK, by日期, by據點代號, by顧客, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                Else
                    If fun_消費數量滿額折扣(DB, sbSql_OK, by日期, by據點代號, by顧客, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                End If


                sbSql.Clear()
                ' Grouping by A01, C12 and strType leaves one row per activity and mode, so the
                ' joins below add each TBA165 row once per mode.
                strSQL = " Select A01,C12,strType into " & Ft_Tb(DB.PubDBType, "TBA160_模式_200528")
                strSQL &= " from " & Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528")
                strSQL &= " group by A01,C12,strType"
                sbSql.AppendLine(strSQL)

                ' strType ONE rows join TBA165 with TBA164 to carry 類別, 類別品代碼 and 標示種類, with a
                ' null 標示種類 becoming empty. C12 becomes strOrderBy for sorting later. The three
                ' quantity columns take C14 here but are reset to zero right after.
                strSQL = "Select b.C12 as strOrderBy,b.strType"
                strSQL &= " ,c.C01 as 類別,c.C02 as 類別品代碼"
                strSQL &= "," & Ft_IIF_Isnull(DB.PubDBType, "c.C05", "''") & " as 標示種類"
                strSQL &= " ,a.C14 as sumQty"
                strSQL &= " ,a.C14 as A_sumQty"
                strSQL &= " ,a.C14 as B_sumQty"
                strSQL &= " ,a.* "
                strSQL &= String.Format(" into {0} from ((TBA165 a inner join {1} b on a.A01=b.A01)", Ft_Tb(DB.PubDBType, "TBA165OK_528"), Ft_Tb(DB.PubDBType, "TBA160_模式_200528"))
                strSQL &= " inner join TBA164 c on a.A01=c.A01)"
                strSQL &= " where strType='ONE'"
                sbSql.AppendLine(strSQL)

                ' strType ALL rows get blank category fields and zero quantities, so the
                ' category-based updates below never touch them.
                strSQL = " insert into " & Ft_Tb(DB.PubDBType, "TBA165OK_528")
                strSQL &= " Select b.C12 as strOrderBy,b.strType"
                strSQL &= " ,'' as 類別,'' as 類別品代碼"
                strSQL &= ",'' as 標示種類"
                strSQL &= " ,0 as sumQty"
                strSQL &= " ,0 as A_sumQty"
                strSQL &= " ,0 as B_sumQty"
                strSQL &= " ,a.* "
                strSQL &= String.Format(" from TBA165 a inner join {0} b on a.A01=b.A01", Ft_Tb(DB.PubDBType, "TBA160_模式_200528"))
                strSQL &= " where strType='ALL'"
                sbSql.AppendLine(strSQL)

                ' Every quantity is reset to zero before the updates. Rows with no matching item
                ' therefore keep 0 and fail every threshold, and the additive red-blue updates
                ' start from zero.
                strSQL = String.Format("update {0} set sumQty=0,A_sumQty=0,B_sumQty=0 ", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                sbSql.AppendLine(strSQL)

                ' Whole-order (ALL) rows are compared against sumQty, the total returned by the
                ' clear routine.
                strSQL = String.Format("update {0} set sumQty={1} where strType='ALL'", Ft_Tb(DB.PubDBType, "TBA165OK_528"), DB.sqlstr(sumQty.ToString, True))
                sbSql.AppendLine(strSQL)

                ' Item_2529 quantities C02 are summed per C01 and written to ONE rows of 類別 B with
                ' empty 標示種類, matching 類別品代碼 to C01. For items (A01=P1, C01=G1, C02=2) and (P2,
                ' G1, 3), a 類別 B row for G1 gets 5.
                strSQL = String.Format(" select C01,sum(C02) as sumTypeQty into {0} from {1} group by C01", Ft_Tb(DB.PubDBType, "sumTypeQty_2529"), Ft_Tb(DB.PubDBType, "Item_2529"))
                sbSql.AppendLine(strSQL)

                strSQL = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"), Ft_Tb(DB.PubDBType, "sumTypeQty_2529"), "a.sumQty=b.sumTypeQty", "a.類別品代碼=b.C01", "a.類別='B' and strType='ONE' and 標示種類=''")
                sbSql.AppendLine(strSQL)


                ' 類別 A rows get per-item totals in the same way, matched on item A01. With the
                ' items above, a row for P1 gets 2 and one for P2 gets 3.
                strSQL = String.Format(" select A01,sum(C02) as sumQty into {0} from {1} group by A01", Ft_Tb(DB.PubDBType, "sumQty_2529"), Ft_Tb(DB.PubDBType, "Item_2529"))
                sbSql.AppendLine(strSQL)

                strSQL = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"), Ft_Tb(DB.PubDBType, "sumQty_2529"), "a.sumQty=b.sumQty", "a.類別品代碼=b.A01", "a.類別='A' and strType='ONE' and 標示種類=''")
                sbSql.AppendLine(strSQL)

                ' With by紅藍配 set, rows with a non-empty 標示種類 get two separate sums: A_sumQty from
                ' TBA164 lines with C05 'A', and B_sumQty from lines with C05 'B'. Each side adds
                ' item-level matches (類別 A, on item A01) and category-level matches (類別 B, on item
                ' C01), grouped per discount A01.
                If by紅藍配 Then
                    strSQL = " select b.A01 as 折扣單號,sum(a.C02) as qty into " & Ft_Tb(DB.PubDBType, "up_A1_240328") & " from " & Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.A01=b.C02"
                    strSQL &= " where b.C01='A' and b.C05='A' group by b.A01"
                    sbSql.AppendLine(strSQL)

                    strSQL = " select b.A01 as 折扣單號,sum(a.C02) as qty into " & Ft_Tb(DB.PubDBType, "up_A2_240328") & " from " & Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.C01=b.C02"
                    strSQL &= " where b.C01='B' and b.C05='A' group by b.A01"
                    sbSql.AppendLine(strSQL)

                    strSQL = " select b.A01 as 折扣單號,sum(a.C02) as qty into " & Ft_Tb(DB.PubDBType, "up_B1_240328") & " from " & Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.A01=b.C02"
                    strSQL &= " where b.C01='A' and b.C05='B' group by b.A01"
                    sbSql.AppendLine(strSQL)

                    strSQL = " select b.A01 as 折扣單號,sum(a.C02) as qty into " & Ft_Tb(DB.PubDBType, "up_B2_240328") & " from " & Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.C01=b.C02"
                    strSQL &= " where b.C01='B' and b.C05='B'group by b.A01"
                    sbSql.AppendLine(strSQL)


                    ' On each side the first update assigns and the second adds. A discount
                    ' matching 2 items by code and 3 by category ends with A_sumQty 5. One with
                    ' only category matches still adds onto the 0 left by the reset.
                    strSQL = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"), Ft_Tb(DB.PubDBType, "up_A1_240328"), "a.A_sumQty=b.qty", "a.A01=b.折扣單號", "strType='ONE' and 標示種類<>''")
                    sbSql.AppendLine(strSQL)

                    strSQL = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"), Ft_Tb(DB.PubDBType, "up_A2_240328"), "a.A_sumQty=a.A_sumQty+b.qty", "a.A01=b.折扣單號", "strType='ONE' and 標示種類<>''")
                    sbSql.AppendLine(strSQL)

                    strSQL = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"), Ft_Tb(DB.PubDBType, "up_B1_240328"), "a.B_sumQty = b.qty", "a.A01=b.折扣單號", "strType='ONE' and 標示種類<>''")
                    sbSql.AppendLine(strSQL)
                    strSQL = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"), Ft_Tb(DB.PubDBType, "up_B2_240328"), "a.B_sumQty=a.B_sumQty+b.qty", "a.A01=b.折扣單號", "strType='ONE' and 標示種類<>''")
                    sbSql.AppendLine(strSQL)

                End If


                ' Plain rows qualify when sumQty reaches C01, and the highest qualifying C01 is
                ' kept per A01, 類別 and 類別品代碼. With tiers C01 = 3 and 5 and sumQty 4, only 3
                ' qualifies and is kept.
                strSQL = String.Format(" Select A01,max(C01) as C01,類別,類別品代碼 into {0} from {1} ", Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP"), Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                strSQL &= " where sumQty>=C01 and 標示種類=''"
                strSQL &= " group by A01,類別,類別品代碼"
                sbSql.AppendLine(strSQL)


                ' Red-blue rows must pass three tests: A_sumQty at least C19, B_sumQty at least
                ' C20, and their total at least C01. With A_sumQty 2, B_sumQty 3, C19 1, C20 2 and
                ' tiers 3 and 5, both tiers pass and 5 is kept.
                strSQL = "insert into " & Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP") & " (A01,C01,類別,類別品代碼)"
                strSQL &= String.Format(" Select A01,max(C01) as C01,類別,類別品代碼 from {0} ", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                strSQL &= " where  標示種類<>'' and A_sumQty>=C19 and B_sumQty>=C20 and (A_sumQty+B_sumQty)>=C01"
                strSQL &= " group by A01,類別,類別品代碼"
                sbSql.AppendLine(strSQL)

                ' Regrouping keeps one maximum C01 per key even when both inserts produced a row
                ' for it.
                strSQL = String.Format(" Select A01,max(C01) as C01,類別,類別品代碼 into {0} from {1} ", Ft_Tb(DB.PubDBType, "TBA165_data_528"), Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP"))
                strSQL &= " group by A01,類別,類別品代碼"
                sbSql.AppendLine(strSQL)

                sbSql_OK.Append(sbSql.ToString)
                fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)
                sbSql_OK.AppendLine("")

                refdtCost.Clear()
                refdtCost.Reset()


                ' Whole-order activities are tried first, sorted by strOrderBy and then by higher
                ' A01 first. If any reached its tier, OnceOK marks the pass as whole-order and
                ' per-item rows are not read.
                OnceOK = False
                strSQL = String.Format(" Select b.* from {0} a ", Ft_Tb(DB.PubDBType, "TBA165_data_528"))
                strSQL &= String.Format(" inner join {0} b on a.A01=b.A01 and a.C01=b.C01", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                strSQL &= " where strType='ALL' "
                strSQL &= " order by b.strOrderBy,b.A01 desc"
                refdtCost = DB.GetDataTable(DB, strSQL, errMessage)
                If errMessage.Trim <> "" Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
                ' Otherwise the plain per-item activities are read. The join uses all four key
                ' columns so only the reached tier's row returns, with 類別 B rows sorted before 類別
                ' A rows.
                If refdtCost.Rows.Count <= 0 Then
                    refdtCost.Clear()

                    strSQL = String.Format(" Select b.* from {0} a ", Ft_Tb(DB.PubDBType, "TBA165_data_528"))
                    strSQL &= String.Format(" inner join {0} b on a.A01=b.A01 and a.C01=b.C01 and a.類別=b.類別 and a.類別品代碼=b.類別品代碼", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                    strSQL &= " where strType='ONE' "
                    strSQL &= " and b.標示種類=''"
                    strSQL &= " order by b.類別 desc,b.strOrderBy,b.A01 desc"
                    refdtCost = DB.GetDataTable(DB, strSQL, errMessage)
                    If errMessage.Trim <> "" Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                Else
                    OnceOK = True
                End If


                ' With no cost rows, only the red-blue handling can still apply. OnceOK is always
                ' False on this path because it is set only when rows were found.
                If refdtCost.Rows.Count <= 0 Then
                    refdt贈品.Clear()
                    If OnceOK = False And by紅藍配 Then
                        Dim dtHuang_01 As New DataTable
                        Dim dtLan_01 As New DataTable
                        ' dtHuang_01 lists each qualifying red-blue discount A01 once, highest
                        ' first. dtLan_01 holds their reached-tier rows in the per-item ordering.
                        strSQL = String.Format(" Select b.A01 from {0} a ", Ft_Tb(DB.PubDBType, "TBA165_data_528"))
                        strSQL &= String.Format(" inner join {0} b on a.A01=b.A01 ", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                        strSQL &= " where b.strType='ONE' "
                        strSQL &= " and b.標示種類<>'' "
                        strSQL &= " group by b.A01"
                        strSQL &= " order by b.A01 desc"
                        dtHuang_01 = DB.GetDataTable(DB, strSQL, errMessage)
                        If errMessage.Trim <> "" Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If

                        strSQL = String.Format(" Select b.* from {0} a ", Ft_Tb(DB.PubDBType, "TBA165_data_528"))
                        strSQL &= String.Format(" inner join {0} b on a.A01=b.A01 and a.C01=b.C01 and a.類別=b.類別 and a.類別品代碼=b.類別品代碼", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                        strSQL &= " where strType='ONE' "
                        strSQL &= " and b.標示種類<>''"
                        strSQL &= " order by b.類別 desc,b.strOrderBy,b.A01 desc"
                        dtLan_01 = DB.GetDataTable(DB, strSQL, errMessage)
                        If errMessage.Trim <> "" Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If
                        ' fun_折扣紅藍配_處理 runs only when at least one red-blue discount qualified.
                        If dtHuang_01.Rows.Count >= 1 Then
                            If fun_折扣紅藍配_處理(DB, dtHuang_01, dtLan_01, refdtItem, refdt贈品, byLang, errMessage) = False Then
                                Err.Description = errMessage
                                Err.Raise(1)
                            End If
                        End If
                    End If

                Else
                    ' When cost rows exist, refdt贈品 is cleared first. Red-blue handling then runs
                    ' for per-item passes, and fun_折扣活動_處理 applies refdtCost, receiving OnceOK
                    ' alongside it.
                    refdt贈品.Clear()
                    If OnceOK = False And by紅藍配 Then
                        Dim dtHuang_01 As New DataTable
                        Dim dtLan_01 As New DataTable
                        strSQL = String.Format(" Select b.A01 from {0} a ", Ft_Tb(DB.PubDBType, "TBA165_data_528"))
                        strSQL &= String.Format(" inner join {0} b on a.A01=b.A01 ", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                        strSQL &= " where b.strType='ONE' "
                        strSQL &= " and b.標示種類<>'' "
                        strSQL &= " group by b.A01"
                        strSQL &= " order by b.A01 desc"
                        dtHuang_01 = DB.GetDataTable(DB, strSQL, errMessage)
                        If errMessage.Trim <> "" Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If

                        strSQL = String.Format(" Select b.* from {0} a ", Ft_Tb(DB.PubDBType, "TBA165_data_528"))
                        strSQL &= String.Format(" inner join {0} b on a.A01=b.A01 and a.C01=b.C01 and a.類別=b.類別 and a.類別品代碼=b.類別品代碼", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                        strSQL &= " where strType='ONE' "
                        strSQL &= " and b.標示種類<>'' "
                        strSQL &= " order by b.類別 desc,b.strOrderBy,b.A01 desc"
                        dtLan_01 = DB.GetDataTable(DB, strSQL, errMessage)
                        If errMessage.Trim <> "" Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If
                        If dtHuang_01.Rows.Count >= 1 Then
                            If fun_折扣紅藍配_處理(DB, dtHuang_01, dtLan_01, refdtItem, refdt贈品, byLang, errMessage) = False Then
                                Err.Description = errMessage
                                Err.Raise(1)
                            End If
                        End If
                    End If
                    If fun_折扣活動_處理(DB, OnceOK, refdtCost, refdtItem, refdt贈品, byLang, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                    ' After a whole-order discount refdtCost is emptied before returning. A
                    ' per-item pass instead leaves its rows in refdtCost for the caller.
                    If OnceOK = True Then
                        refdtCost.Clear()
                        fun_CostDownActivity_All = True : Exit Function
                    End If

                End If

            End If



            ' Types C to F skip the threshold pipeline and hand the date, site and by顧客 to a 配組活動
            ' calculator that fills refdtCost and refdtItemGroup. refdtCost is cleared first so
            ' rows from an earlier pass are not reused.
            If by_s_折扣類型 = "C" Then '消費函數先執行
                refdtCost.Clear()
                If fun_配組活動_計算(DB, sbSql_OK, by日期, by據點代號, by顧客, refdtCost, refdtItemGroup, byLang, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                Else
                    ' fun_配組活動_處理 is called only when the calculator returned rows. An empty
                    ' result is success with nothing applied.
                    If refdtCost.Rows.Count <= 0 Then
                    ElseIf fun_配組活動_處理(DB, refdtCost, refdtItemGroup, refdtItem, refdt贈品, byLang, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                End If

            End If
            If by_s_折扣類型 = "D" Then '消費函數先執行
                refdtCost.Clear()
                ' Type D follows the C path with the 商品分類 calculator and the same processing step.
                If fun_配組活動_計算_商品分類(DB, sbSql_OK, by日期, by據點代號, by顧客, refdtCost, refdtItemGroup, byLang, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                Else
                    If refdtCost.Rows.Count <= 0 Then
                    ElseIf fun_配組活動_處理(DB, refdtCost, refdtItemGroup, refdtItem, refdt贈品, byLang, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                End If

            End If
            If by_s_折扣類型 = "E" Then '消費函數先執行
                refdtCost.Clear()
                ' Types E and F only run their calculator, and no processing routine is called.
                ' Whatever they place in refdtCost and refdtItemGroup is what the caller receives.
                If fun_配組活動_任意配計算_商品(DB, sbSql_OK, by日期, by據點代號, by顧客, refdtCost, refdtItemGroup, byLang, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If

            End If
            If by_s_折扣類型 = "F" Then '消費函數先執行
                refdtCost.Clear()
                If fun_配組活動_任意配計算_商品分類(DB, sbSql_OK, by日期, by據點代號, by顧客, refdtCost, refdtItemGroup, byLang, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If

            End If
            ' Reaching here returns True with leOK still True, and the Finally block then drops
            ' the scratch tables.
            fun_CostDownActivity_All = True : Exit Function


        Catch ex As Exception
            ' Any failure, whether raised here or inside a called routine, returns False with
            ' errMessage taken from Err.Description.
            errMessage = Err.Description
            fun_CostDownActivity_All = False : Exit Function
        Finally
            ' Cleanup runs after every exit from the Try, including the early returns. It drops
            ' the same scratch tables as the start of the pass except TBA160_整理可用_200528, which
            ' follow-up passes with by_int_first other than 0 still read.
            sbSql.Clear()
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "Item_2529"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_模式_200528"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_模式_200627"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA165OK_528"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA165_data_528"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "sumTypeQty_2529"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "sumQty_2529"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "sumQty_200627"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA164_OK"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA164_OKID"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_A1_240328"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_A2_240328"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_B1_240328"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_B2_240328"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP"))

            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TB_組數單號"))
            sbSql.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "Up_組數單號"))
            fun_TQL.Exec_Sql(DB, sbSql, 0, False, "")
        End Try

    End Function
End Class
