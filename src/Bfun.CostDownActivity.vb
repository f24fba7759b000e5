' Recomputes discount activities for one purchase: it reads two mode flags from TBA001M, clears
' earlier results through fun_折扣活動_清除還原, collects the TBA160 activities valid for the given date
' and weekday into a scratch table, and then branches on DB.PuC957. For "A" or "B" it scores
' threshold tiers through a chain of temporary tables and applies the winners to refdtItem and
' refdt贈品. For "C" to "F" it hands off to the group-activity routines, which fill refdtCost and
' refdtItemGroup. The same list of scratch tables is dropped before any work and again in Finally,
' so the SELECT ... INTO statements never meet a leftover table from an earlier run. Failures
' raise through Err and end as a False return with errMessage filled.
Imports System.Text
Imports DrareLix.comm_UserFun
Imports DrareLix.fun_Web_services
Imports DrareLix.fun_Send_Email
Imports DrareLix.fun_TQL
Imports System.Text.RegularExpressions


Partial Public Class Bfun


    ''' <summary>
    ''' Returns True when the work succeeds and also when there is nothing to do: flag C791 is not
    ''' "A", the item table is empty, okGO comes back False, or no activity is valid. It returns
    ''' False only after an error, with the reason in errMessage. The ByRef tables are the outputs;
    ''' SQL text collected in sqlAll is passed on to the helper routines.
    ''' </summary>
    Function fun_CostDownActivity(ByRef DB As ClassDB, ByRef refdtItem As DataTable, ByRef refdt贈品 As DataTable,
                                  ByVal by日期 As String, ByVal by據點代號 As String, ByVal by顧客代號 As String,
                       ByVal by紅藍配 As Boolean,
                       ByRef refdtCost As DataTable,
                       ByRef refdtItemGroup As DataTable,
                       ByVal byLang As String, ByRef errMessage As String) As Boolean
        Dim strSQL As String
        ' Filled ByRef by fun_折扣活動_清除還原 and later written as sumQty on every strType 'ALL' row, so
        ' it is the total that whole-purchase tiers are compared against.
        Dim sumAmt As Decimal
        Dim t_CostDataADD As DataTable, t_Cost As DataTable
        ' Set ByRef by the clearing routine; False means no activity can apply, and the function
        ' stops before building any scratch tables.
        Dim okGO As Boolean
        Dim dt As DataTable, Qty As String, strWeekT As String
        Dim strFrom As String = ""

        dt = New DataTable
        Qty = ""
        strWeekT = ""
        Dim s1 As New StringBuilder
        ' Collects the SQL batches run in this function and is handed to the helper routines, so
        ' it holds text only and has no effect on execution.
        Dim sqlAll As New StringBuilder
        Dim strWhere01 As String = ""
        sumAmt = 0
        okGO = False
        ' Filled by the clearing routine but executed only after the valid-activity table exists.
        Dim sqlB As New StringBuilder
        t_Cost = New DataTable
        t_CostDataADD = New DataTable


        errMessage = ""

        Try

            Dim t_TBA001M As New DataTable
            ' Only the first row is read; if TBA001M is empty, DB.PuC791 and DB.PuC957 keep
            ' whatever values they held before.
            strSQL = " select C791,C957 from TBA001M"
            t_TBA001M = DB.GetDataTable(DB, strSQL, errMessage)
            If errMessage.Trim <> "" Then
                ' Err.Raise jumps to the Catch, which copies Err.Description back into errMessage
                ' and returns False.
                Err.Description = errMessage
                Err.Raise(1)
            End If

            If t_TBA001M.Rows.Count >= 1 Then
                DB.PuC791 = Trim(t_TBA001M.Rows(0).Item("C791"))
                DB.PuC957 = Trim(t_TBA001M.Rows(0).Item("C957"))
            End If

        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try

        ' Any value other than "A" leaves the items untouched and still reports success.
        If DB.PuC791 <> "A" Then
            Return True '使用舊結構不重新計算
        End If

        ' With no purchase lines there is nothing to score, so the clearing step and the scratch
        ' tables are skipped.
        If refdtItem.Rows.Count <= 0 Then Return True


        Try

            '刪除快取資料
            pub_ConvStr(byLang)
            ' Builds sqlB and sets okGO and sumAmt through its ByRef arguments; all three are read
            ' further down.
            If Not fun_折扣活動_清除還原(DB, sqlB, refdtItem, okGO, sumAmt, byLang, errMessage) Then
                Err.Description = errMessage
                Err.Raise(1)
            End If
            If Not okGO Then Return True

            s1.Clear()
            ' Drops every scratch table first, because the later SELECT ... INTO statements create
            ' these tables and would clash with a leftover copy. The whole list runs as one batch.
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "Item_2529"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_模式_200528"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_模式_200627"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA165OK_528"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA165_data_528"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "sumTypeQty_2529"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "sumQty_2529"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "sumQty_200627"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA164_OK"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA164_OKID"))

            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_A1_240328"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_A2_240328"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_B1_240328"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_B2_240328"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP"))
            '組數
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TB_組數單號"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "Up_組數單號"))
            Call Exec_Sql(DB, s1, 0, False, "")


            ' Weekday with Sunday as the first day returns 1 for Sunday through 7 for Saturday.
            ' Sunday maps to column C10 and Monday to Saturday map to C04 to C09. For example, a
            ' Wednesday date gives "4", so only activities with C06 filled count as
            ' weekday-restricted matches.
            strWeekT = Weekday(by日期, FirstDayOfWeek.Sunday).ToString
            Select Case strWeekT
                Case "1"
                    strWhere01 = "a.C10<>''"
                Case "2"
                    strWhere01 = "a.C04<>''"
                Case "3"
                    strWhere01 = "a.C05<>''"
                Case "4"
                    strWhere01 = "a.C06<>''"
                Case "5"
                    strWhere01 = "a.C07<>''"
                Case "6"
                    strWhere01 = "a.C08<>''"
                Case "7"
                    strWhere01 = "a.C09<>''"
            End Select


            ' strFrom stays "" when no customer code is given; it is passed to every threshold and
            ' group routine below.
            If Trim(by顧客代號) <> "" Then
                strSQL = " select C42 from TBA037 "
                strSQL = strSQL & String.Format(" where A01={0}", DB.sqlstr(by顧客代號, False))
                strFrom = Trim(DB.GetData(DB, strSQL, False))
                If errMessage.Trim <> "" Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If


            '先找出有效且符合日期區間內的折扣活動資料.              
            s1.Clear()
            ' Four statements fill the valid-activity table from TBA160 rows whose C11 is blank.
            ' The first creates the table and the other three append to it. The cases are: no date
            ' range and no weekday columns; a date range containing by日期 with no weekday columns;
            ' a date range plus today's weekday column; and no date range plus today's weekday
            ' column.
            strSQL = String.Format("select a.A01,a.C12,a.C14 into {0} from TBA160 a ", Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            strSQL = strSQL & " where a.C02='' and a.C03=''"
            strSQL = strSQL & " and a.C04='' and a.C05='' and a.C06='' and a.C07='' "
            strSQL = strSQL & " and a.C08='' and a.C09='' and a.C10=''"
            strSQL = strSQL & " and a.C11=''"
            s1.AppendLine(strSQL)

            strSQL = String.Format("insert into {0}", Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            strSQL = strSQL & " select a.A01,a.C12,a.C14 from TBA160 a "
            strSQL = strSQL & " where a.C02<>'' and a.C03<>''  "
            strSQL = strSQL & " and a.C04='' and a.C05='' and a.C06='' and a.C07='' "
            strSQL = strSQL & " and a.C08='' and a.C09='' and a.C10=''"
            strSQL = strSQL & " and a.C11=''"
            ' The range test compares strings, so by日期 must use the same text format as C02 and
            ' C03, with string order matching date order.
            strSQL = strSQL & String.Format(" and {0} between a.C02 and a.C03", DB.sqlstr(by日期, False))
            s1.AppendLine(strSQL)

            strSQL = String.Format("insert into {0}", Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            strSQL = strSQL & " Select a.A01,a.C12,a.C14 from TBA160 a "
            strSQL = strSQL & " where a.C02<>'' and a.C03<>'' "
            ' strWhere01 always gets a value here, because Weekday only returns 1 to 7.
            strSQL = strSQL & " and " & strWhere01
            strSQL = strSQL & " and a.C11=''"
            strSQL = strSQL & String.Format(" and {0} between a.C02 and a.C03", DB.sqlstr(by日期, False))
            s1.AppendLine(strSQL)

            strSQL = String.Format("insert into {0}", Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            strSQL = strSQL & " Select a.A01,a.C12,a.C14 from TBA160 a "
            strSQL = strSQL & " where a.C02='' and a.C03=''  "
            strSQL = strSQL & " and " & strWhere01
            strSQL = strSQL & " and a.C11=''"
            s1.AppendLine(strSQL)

            sqlAll.Append(s1.ToString)

            Call Exec_SqlMSAC(DB, s1, False, Nothing)

            sqlAll.AppendLine("")

            ' If no activity is valid, the function returns success, and the Finally block still
            ' drops the tables created so far.
            Qty = DB.GetData(DB, "select count(*) from " & Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"), False)
            If CDBL_X(Qty) = 0 Then
                Return True
            End If

            '先判斷是否有符合該次購物的[折扣活動]
            If okGO = False Then
                Return True
            End If


            sqlAll.Append(sqlB.ToString)

            ' sqlB from the clearing routine runs only now, after the valid-activity table has
            ' been built.
            Call Exec_SqlMSAC(DB, sqlB, False, Nothing)
            sqlAll.AppendLine("")


            '開始折扣活動處裡=====================begin
            If DB.PuC957 = "B" Or DB.PuC957 = "A" Then
                '計算服務,各項單品符合的費用

                If DB.PuC957 = "A" Then '判斷是否啟用舊的消費金額滿額折扣
                    ' C957 "A" runs the amount-threshold routine and "B" the quantity-threshold
                    ' routine. The statements after this read TBA160_Temp模式_200528, which this
                    ' function itself only drops, so this call has to come first.
                    If fun_消費金額滿額折扣(DB, sqlAll, by日期, by據點代號, strFrom, errMessage) <> True Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                Else
                    If fun_消費數量滿額折扣(DB, sqlAll, by日期, by據點代號, strFrom, errMessage) <> True Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                End If
                '=============================end


                s1.Clear()

                ' Reduces the temp mode table to one row per A01, C12 and strType, so the joins
                ' below do not repeat TBA165 rows.
                strSQL = " Select A01,C12,strType into " & Ft_Tb(DB.PubDBType, "TBA160_模式_200528")
                strSQL = strSQL & " from " & Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528")
                strSQL = strSQL & " group by A01,C12,strType"
                s1.AppendLine(strSQL)

                ' Builds TBA165OK_528 from TBA165 tier rows. 'ONE' rows join TBA164 and carry 類別,
                ' 類別品代碼 and 標示種類, with a null 標示種類 turned into ''. The join repeats each tier row
                ' once per matching TBA164 row. The three counter columns are taken from C14 here
                ' and reset to zero just below.
                strSQL = "Select b.C12 as strOrderBy,b.strType"
                strSQL = strSQL & " ,c.C01 as 類別,c.C02 as 類別品代碼"
                strSQL = strSQL & "," & Ft_IIF_Isnull(DB.PubDBType, "c.C05", "''") & " as 標示種類"
                strSQL = strSQL & " ,a.C14 as sumQty"
                strSQL = strSQL & " ,a.C14 as A_sumQty"
                strSQL = strSQL & " ,a.C14 as B_sumQty"
                strSQL = strSQL & " ,a.* "
                strSQL = strSQL & String.Format(" into {0} from ((TBA165 a inner join {1} b on a.A01=b.A01)", Ft_Tb(DB.PubDBType, "TBA165OK_528"), Ft_Tb(DB.PubDBType, "TBA160_模式_200528"))
                strSQL = strSQL & " inner join TBA164 c on a.A01=c.A01)"
                strSQL = strSQL & " where strType='ONE'"
                s1.AppendLine(strSQL)

                ' 'ALL' rows have no category, so the category fields are blank and the counters
                ' start at 0; C12 becomes strOrderBy for sorting later.
                strSQL = " insert into " & Ft_Tb(DB.PubDBType, "TBA165OK_528")
                strSQL = strSQL & " Select b.C12 as strOrderBy,b.strType"
                strSQL = strSQL & " ,'' as 類別,'' as 類別品代碼"
                strSQL = strSQL & ",'' as 標示種類"
                strSQL = strSQL & " ,0 as sumQty"
                strSQL = strSQL & " ,0 as A_sumQty"
                strSQL = strSQL & " ,0 as B_sumQty"
                strSQL = strSQL & " ,a.* "
                strSQL = strSQL & String.Format(" from TBA165 a inner join {0} b on a.A01=b.A01", Ft_Tb(DB.PubDBType, "TBA160_模式_200528"))
                strSQL = strSQL & " where strType='ALL'"
                s1.AppendLine(strSQL)
                '20200816  條碼算量與金額

                strSQL = String.Format("update {0} set sumQty=0,A_sumQty=0,B_sumQty=0 ", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                s1.AppendLine(strSQL)

                ' Every 'ALL' row gets the same total; for example, sumAmt 1250 gives sumQty 1250
                ' on each of them, to be compared with C01.
                strSQL = String.Format("update {0} set sumQty={1} where strType='ALL'", Ft_Tb(DB.PubDBType, "TBA165OK_528"), DB.sqlstr(sumAmt.ToString, True))
                s1.AppendLine(strSQL)


                ' Quantity per Item_2529 C01 value goes to 'ONE' rows whose 類別 is 'B' and whose
                ' 標示種類 is blank. For example, items (A01 P1, C01 G1, C02 2) and (P2, G1, 3) give a
                ' 'B' row coded G1 a sumQty of 5.
                strSQL = String.Format(" select C01,sum(C02) as sumTypeQty into {0} from {1} group by C01",
                                       Ft_Tb(DB.PubDBType, "sumTypeQty_2529"), Ft_Tb(DB.PubDBType, "Item_2529"))
                s1.AppendLine(strSQL)

                strSQL = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"),
                                        Ft_Tb(DB.PubDBType, "sumTypeQty_2529"),
                                        "a.sumQty=b.sumTypeQty", "a.類別品代碼=b.C01", "a.類別='B' and strType='ONE' and 標示種類=''")
                s1.AppendLine(strSQL)


                ' Quantity per item A01 goes to 類別 'A' rows; in the same example, an 'A' row coded
                ' P1 gets 2.
                strSQL = String.Format(" select A01,sum(C02) as sumQty into {0} from {1} group by A01",
                                       Ft_Tb(DB.PubDBType, "sumQty_2529"), Ft_Tb(DB.PubDBType, "Item_2529"))
                s1.AppendLine(strSQL)

                strSQL = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"),
                                        Ft_Tb(DB.PubDBType, "sumQty_2529"),
                                        "a.sumQty=b.sumQty", "a.類別品代碼=b.A01", "a.類別='A' and strType='ONE' and 標示種類=''")
                s1.AppendLine(strSQL)


                ' Only when 紅藍配 is on: for 'ONE' rows with 標示種類 filled, quantities are split by
                ' TBA164 C05 into an A side and a B side. Each side matches items by A01 when
                ' TBA164 C01 is 'A' and by item C01 when it is 'B'.
                If by紅藍配 = True Then
                    strSQL = " select b.A01 as 折扣單號,sum(a.C02) as qty into " & Ft_Tb(DB.PubDBType, "up_A1_240328") &
                             " from " & Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.A01=b.C02"
                    strSQL = strSQL & " where b.C01='A' and b.C05='A' group by b.A01"
                    s1.AppendLine(strSQL)

                    strSQL = " select b.A01 as 折扣單號,sum(a.C02) as qty into " & Ft_Tb(DB.PubDBType, "up_A2_240328") &
                             " from " & Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.C01=b.C02"
                    strSQL = strSQL & " where b.C01='B' and b.C05='A' group by b.A01"
                    s1.AppendLine(strSQL)

                    strSQL = " select b.A01 as 折扣單號,sum(a.C02) as qty into " & Ft_Tb(DB.PubDBType, "up_B1_240328") &
                             " from " & Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.A01=b.C02"
                    strSQL = strSQL & " where b.C01='A' and b.C05='B' group by b.A01"
                    s1.AppendLine(strSQL)


                    strSQL = " select b.A01 as 折扣單號,sum(a.C02) as qty into " & Ft_Tb(DB.PubDBType, "up_B2_240328") &
                             " from " & Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.C01=b.C02"
                    strSQL = strSQL & " where b.C01='B' and b.C05='B'group by b.A01"
                    s1.AppendLine(strSQL)

                    ' The first update for each side assigns and the second adds, so this order
                    ' must be kept; swapping them would let the assignment erase the added
                    ' quantity. For example, 4 units matched by code plus 1 matched by category
                    ' give A_sumQty 5.
                    strSQL = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"),
                                            Ft_Tb(DB.PubDBType, "up_A1_240328"),
                                            "a.A_sumQty=b.qty", "a.A01=b.折扣單號", "strType='ONE' and 標示種類<>''")
                    s1.AppendLine(strSQL)


                    strSQL = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"),
                                            Ft_Tb(DB.PubDBType, "up_A2_240328"),
                                            "a.A_sumQty=a.A_sumQty+b.qty", "a.A01=b.折扣單號", "strType='ONE' and 標示種類<>''")
                    s1.AppendLine(strSQL)


                    strSQL = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"),
                                            Ft_Tb(DB.PubDBType, "up_B1_240328"),
                                            "a.B_sumQty = b.qty", "a.A01=b.折扣單號", "strType='ONE' and 標示種類<>''")
                    s1.AppendLine(strSQL)


                    strSQL = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"),
                                            Ft_Tb(DB.PubDBType, "up_B2_240328"),
                                            "a.B_sumQty=a.B_sumQty+b.qty", "a.A01=b.折扣單號", "strType='ONE' and 標示種類<>''")
                    s1.AppendLine(strSQL)

                End If


                '先把折扣活動(指定品號),每一項目符合的計算==========================================================


                strSQL = String.Format(" Select A01,max(C01) as C01,類別,類別品代碼 into {0} from {1} ",
                                       Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP"), Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                ' Rows without 標示種類 qualify when sumQty reaches the tier C01, and only the highest
                ' tier reached is kept for each activity and category key. With tiers 3, 5 and 10
                ' and a sumQty of 6, C01 5 is kept.
                strSQL = strSQL & " where sumQty>=C01 and 標示種類=''"
                strSQL = strSQL & " group by A01,類別,類別品代碼"
                s1.AppendLine(strSQL)


                strSQL = "insert into " & Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP") & " (A01,C01,類別,類別品代碼)"
                strSQL = strSQL & String.Format(" Select A01,max(C01) as C01,類別,類別品代碼 from {0} ", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                ' Rows with 標示種類 need each side to reach its own minimum and the two sides
                ' together to reach C01. With C19 2, C20 1 and C01 4, A 3 plus B 1 qualifies,
                ' while A 4 plus B 0 fails C20.
                strSQL = strSQL & " where " & " 標示種類<>'' and A_sumQty>=C19 and B_sumQty>=C20 and (A_sumQty+B_sumQty)>=C01"
                strSQL = strSQL & " group by A01,類別,類別品代碼"
                s1.AppendLine(strSQL)

                ' Groups the combined temp rows again, so a key filled by both inserts ends up as
                ' one row holding the larger C01.
                strSQL = String.Format(" Select A01,max(C01) as C01,類別,類別品代碼 into {0} from {1} ",
                                       Ft_Tb(DB.PubDBType, "TBA165_data_528"), Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP"))
                strSQL = strSQL & " group by A01,類別,類別品代碼"
                s1.AppendLine(strSQL)

                sqlAll.Append(s1.ToString)

                Call Exec_SqlMSAC(DB, s1, False, Nothing)
                sqlAll.AppendLine("")

                ' Empties the table object the caller passed in before refdtCost is pointed at a
                ' new query result.
                refdtCost.Clear()
                refdtCost.Reset()

                Dim b_suceess優惠品 As Boolean
                b_suceess優惠品 = False
                ' Whole-purchase ('ALL') tiers are tried first; joining on A01 and C01 picks the
                ' TBA165OK_528 row of the tier reached. Rows are ordered by strOrderBy, then by
                ' A01 descending. If any row is found, the per-item tiers are never queried.
                strSQL = String.Format(" Select b.* from {0} a ", Ft_Tb(DB.PubDBType, "TBA165_data_528"))
                strSQL = strSQL & String.Format(" inner join {0} b on a.A01=b.A01 and a.C01=b.C01", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                strSQL = strSQL & " where strType='ALL' "
                strSQL = strSQL & " order by b.strOrderBy,b.A01 desc"
                refdtCost = DB.GetDataTable(DB, strSQL, errMessage)
                If errMessage.Trim <> "" Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
                If refdtCost.Rows.Count <= 0 Then
                    refdtCost.Clear()
                    ' Fallback to per-item tiers without 標示種類, matched on tier and category key.
                    ' Rows are ordered by 類別 descending, so 'B' rows come before 'A'.
                    strSQL = String.Format(" Select b.* from {0} a ", Ft_Tb(DB.PubDBType, "TBA165_data_528"))
                    strSQL = strSQL & String.Format(" inner join {0} b on a.A01=b.A01 and a.C01=b.C01 and a.類別=b.類別 and a.類別品代碼=b.類別品代碼", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                    strSQL = strSQL & " where strType='ONE' "
                    strSQL = strSQL & " and b.標示種類=''"
                    strSQL = strSQL & " order by b.類別 desc,b.strOrderBy,b.A01 desc"
                    refdtCost = DB.GetDataTable(DB, strSQL, errMessage)
                    If errMessage.Trim <> "" Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                Else
                    b_suceess優惠品 = True
                End If


                ' With no tier reached, gifts are cleared, and the only remaining path is the 紅藍配
                ' pass.
                If refdtCost.Rows.Count <= 0 Then
                    refdt贈品.Clear()
                    '全折 指定品號 沒找到

                    If b_suceess優惠品 = False And by紅藍配 = True Then
                        '===============先找到資料==================
                        Dim t_A_bac_Temp As New DataTable
                        Dim t_B_bac_Temp As New DataTable

                        ' The first query lists distinct activity numbers that have 標示種類 rows,
                        ' joined to qualifying keys by A01 only. The second query returns the full
                        ' tier rows for those keys, so the handler gets both the activity list and
                        ' its detail rows.
                        strSQL = String.Format(" Select b.A01 from {0} a ", Ft_Tb(DB.PubDBType, "TBA165_data_528"))
                        strSQL = strSQL & String.Format(" inner join {0} b on a.A01=b.A01 ", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                        strSQL = strSQL & " where b.strType='ONE' "
                        strSQL = strSQL & " and b.標示種類<>'' "
                        strSQL = strSQL & " group by b.A01"
                        strSQL = strSQL & " order by b.A01 desc"
                        t_A_bac_Temp = DB.GetDataTable(DB, strSQL, errMessage)
                        If errMessage.Trim <> "" Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If

                        strSQL = String.Format(" Select b.* from {0} a ", Ft_Tb(DB.PubDBType, "TBA165_data_528"))
                        strSQL = strSQL & String.Format(" inner join {0} b on a.A01=b.A01 and a.C01=b.C01 and a.類別=b.類別 and a.類別品代碼=b.類別品代碼", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                        strSQL = strSQL & " where strType='ONE' "
                        strSQL = strSQL & " and b.標示種類<>''"
                        strSQL = strSQL & " order by b.類別 desc,b.strOrderBy,b.A01 desc"
                        t_B_bac_Temp = DB.GetDataTable(DB, strSQL, errMessage)
                        If errMessage.Trim <> "" Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If

                        ' The 紅藍配 handler runs only when at least one activity number was found;
                        ' it writes into refdtItem and refdt贈品.
                        If t_A_bac_Temp.Rows.Count >= 1 Then
                            '到 refdtItem          refdt贈品
                            If fun_折扣紅藍配_處理(DB, t_A_bac_Temp, t_B_bac_Temp, refdtItem, refdt贈品, byLang, errMessage) <> True Then
                                Err.Description = errMessage
                                Err.Raise(1)
                            End If
                        End If
                    End If


                Else

                    ' A tier was reached. The 紅藍配 pass runs here only when the match came from
                    ' per-item rows, because whole-purchase success sets b_suceess優惠品.
                    refdt贈品.Clear()
                    If b_suceess優惠品 = False And by紅藍配 = True Then
                        '===============先找到資料==================
                        Dim t_A_bac_Temp As New DataTable
                        Dim t_B_bac_Temp As New DataTable

                        strSQL = String.Format(" Select b.A01 from {0} a ", Ft_Tb(DB.PubDBType, "TBA165_data_528"))
                        strSQL = strSQL & String.Format(" inner join {0} b on a.A01=b.A01 ", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                        strSQL = strSQL & " where b.strType='ONE' "
                        strSQL = strSQL & " and b.標示種類<>'' "
                        strSQL = strSQL & " group by b.A01"
                        strSQL = strSQL & " order by b.A01 desc"
                        t_A_bac_Temp = DB.GetDataTable(DB, strSQL, errMessage)
                        If errMessage.Trim <> "" Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If

                        strSQL = String.Format(" Select b.* from {0} a ", Ft_Tb(DB.PubDBType, "TBA165_data_528"))
                        strSQL = strSQL & String.Format(" inner join {0} b on a.A01=b.A01 and a.C01=b.C01 and a.類別=b.類別 and a.類別品代碼=b.類別品代碼", Ft_Tb(DB.PubDBType, "TBA165OK_528"))
                        strSQL = strSQL & " where strType='ONE' "
                        strSQL = strSQL & " and b.標示種類<>'' "
                        strSQL = strSQL & " order by b.類別 desc,b.strOrderBy,b.A01 desc"
                        t_B_bac_Temp = DB.GetDataTable(DB, strSQL, errMessage)
                        If errMessage.Trim <> "" Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If

                        If t_A_bac_Temp.Rows.Count >= 1 Then
                            '到 refdtItem   refdt贈品
                            If fun_折扣紅藍配_處理(DB, t_A_bac_Temp, t_B_bac_Temp, refdtItem, refdt贈品, byLang, errMessage) <> True Then
                                Err.Description = errMessage
                                Err.Raise(1)
                            End If
                        End If
                    End If

                    '到 refdtItem   refdt贈品
                    If fun_折扣活動_處理(DB, b_suceess優惠品, refdtCost, refdtItem, refdt贈品, byLang, errMessage) <> True Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                    ' After a whole-purchase tier has been applied, the caller receives an empty
                    ' refdtCost.
                    If b_suceess優惠品 Then
                        refdtCost.Clear()
                        Return True
                    End If

                End If


                '=============================end
            End If

            ' The C to F blocks are exclusive because DB.PuC957 holds one value, and none of them
            ' can run after the A/B block. For "C", refdtCost is cleared, the calculation routine
            ' fills it and refdtItemGroup, and the items are updated only when at least one row
            ' came back.
            If DB.PuC957 = "C" Then
                '計算.配組活動,並將資訊寫入refdtCost
                refdtCost.Clear()
                If fun_配組活動_計算(DB, sqlAll, by日期, by據點代號, strFrom, refdtCost, refdtItemGroup, byLang, errMessage) <> True Then
                    Err.Description = errMessage
                    Err.Raise(1)
                Else
                    If refdtCost.Rows.Count <= 0 Then
                        '沒有計算套數
                    ElseIf fun_配組活動_處理(DB, refdtCost, refdtItemGroup, refdtItem, refdt贈品, byLang, errMessage) <> True Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                End If
            End If

            ' Same flow as "C", but using the 商品分類 calculation routine; the same processing
            ' routine applies the result.
            If DB.PuC957 = "D" Then
                '計算.配組活動-商品分類,並將資訊寫入refdtCost
                refdtCost.Clear()
                If fun_配組活動_計算_商品分類(DB, sqlAll, by日期, by據點代號, strFrom, refdtCost, refdtItemGroup, byLang, errMessage) <> True Then
                    Err.Description = errMessage
                    Err.Raise(1)
                Else
                    If refdtCost.Rows.Count <= 0 Then
                        '沒有計算套數
                    ElseIf fun_配組活動_處理(DB, refdtCost, refdtItemGroup, refdtItem, refdt贈品, byLang, errMessage) <> True Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                End If
            End If

            ' "E" only calculates; no processing routine is called, so the results stay in
            ' refdtCost and refdtItemGroup for the caller.
            If DB.PuC957 = "E" Then
                '計算.任意配組-商品,並將資訊寫入refdtCost
                refdtCost.Clear()
                If fun_配組活動_任意配計算_商品(DB, sqlAll, by日期, by據點代號, strFrom, refdtCost, refdtItemGroup, byLang, errMessage) <> True Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If

            ' "F" follows "E" with the 商品分類 variant and likewise leaves applying the results to
            ' the caller.
            If DB.PuC957 = "F" Then
                '計算.任意配組-商品分類,並將資訊寫入refdtCost
                refdtCost.Clear()
                If fun_配組活動_任意配計算_商品分類(DB, sqlAll, by日期, by據點代號, strFrom, refdtCost, refdtItemGroup, byLang, errMessage) <> True Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If

            Return True

        Catch ex As Exception
            ' Every Err.Raise above ends here; errMessage carries the description that was set
            ' just before the raise.
            errMessage = Err.Description
            Return False
        Finally
            ' Finally runs on every exit, including the early Return True paths after the clearing
            ' step, so the scratch tables never outlive the call. The list matches the one dropped
            ' at the start.
            s1.Clear()
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "Item_2529"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200528"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_Temp模式_200627"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_模式_200528"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA160_模式_200627"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA165OK_528"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA165_data_528"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "sumTypeQty_2529"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "sumQty_2529"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "sumQty_200627"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA164_OK"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA164_OKID"))

            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_A1_240328"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_A2_240328"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_B1_240328"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "up_B2_240328"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP"))
            '組數
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "TB_組數單號"))
            s1.AppendLine("Drop table " & Ft_Tb(DB.PubDBType, "Up_組數單號"))
            Call Exec_Sql(DB, s1, 0, False, "")
        End Try

    End Function

End Class
