' Recomputes item average costs and writes them back. fun_Cost_Reset rebuilds every eligible
' item's average unit cost from purchase lines within a date window. fun_Cost_MobileWeighted
' blends one purchase document into the running weighted average of its items. fun_up_Sales_cost
' copies logged costs onto the lines of one sales document. The first two queue SQL in a
' StringBuilder: SELECT INTO work tables, updates on them, one TBBCostAvg log row per item,
' TBA011.C34 shifted into C32 with the new cost stored in C34, then the work tables are dropped,
' all sent in one Exec_SqlMSAC call; the third reads the TBBCostAvg rows they write.
Imports System.Text
''' <summary>
''' Holds no fields; every method receives its connection as DB and shapes its SQL text by
''' DB.PubDBType.
''' </summary>
Public Class BCostlogic
    ''' <summary>
    ''' Returns True after queuing and executing the whole batch, or False with ErrMessage set from
    ''' Err.Description when a check raises or any call throws.
    ''' </summary>
    Public Function fun_Cost_Reset(ByRef DB As ClassDB,
                                   ByVal byClearZero As Boolean,
                                   ByVal by進貨起始日 As String,
                                   ByVal by進貨終止日 As String,
                                   ByRef ErrMessage As String,
                                   ByVal byLg As String) As Boolean
        Dim strSql As String
        Dim sbSql As New StringBuilder
        Dim DT As DataTable
        Dim s_C17 As String
        Dim s_C51 As String

        s_C51 = ""
        s_C17 = ""

        DT = New DataTable

        sbSql.Clear()

        Try
            ' The certification check runs before any query; on failure its message becomes the
            ' raised error, so nothing is read or written.
            If fun_App7.pub_chack_Certification(ErrMessage) = False Then
                Err.Description = ErrMessage
                Err.Raise(1)
            End If

            '-----------------------------------------
            strSql = "Select C116,C745 from TBA001"
            ' Only the first row of TBA001 is used: C116 chooses how the window is built and C745
            ' holds the number of months for the rolling window.
            DT = DB.GetDataTable(DB, strSql, ErrMessage)
            If ErrMessage.Trim <> "" Then
                Err.Description = ErrMessage
                Err.Raise(1)
            End If
            ' An empty TBA001 aborts the reset before any SQL is queued.
            If DT.Rows.Count <= 0 Then
                Err.Description = "資料異常,請重新登入!!"
                Err.Raise(1)
            Else
                s_C17 = CStr(DT.Rows(0).Item("C116"))
                s_C51 = CStr(DT.Rows(0).Item("C745"))

                '  s_C17 =  "C"  表區間
            End If
            ' A non-numeric month count falls back to "0", which selects each item's own C35 as
            ' the window start below.
            If IsNumeric(s_C51) = False Then
                s_C51 = "0"
            End If
            '-----------------------------------------
            'C745  幾個月

            If s_C17 <> "C" Then
                ' For the rolling window DayL is Cdays minus C745 months; for example, 3 months
                ' back from 2020/05/15 gives '2020/02/15', written as a literal so every item
                ' shares it. DayR is Cdays in both non-"C" branches.
                If CDBL_X(s_C51) <> 0 Then
                    Dim ss As String
                    ss = CStr(Format(DateAdd(DateInterval.Month, -s_C51, CDate(Cdays)), "yyyy/MM/dd"))
                    strSql = String.Format("select A01,'{0}' as DayL,", ss)
                Else
                    strSql = "select A01,C35 as DayL,"
                End If
                strSql &= String.Format(" {0} as DayR ", DB.sqlstr(Cdays))
            Else
                ' When C116 is "C" the caller's purchase start and end dates become DayL and DayR
                ' for every item.
                strSql = " select A01,"
                strSql &= String.Format(" {0} as DayL,", DB.sqlstr(by進貨起始日))
                strSql &= String.Format(" {0} as DayR ", DB.sqlstr(by進貨終止日))
            End If
            '-----------------------------------------
            strSql &= String.Format(" into {0} from TBA011 ", fun_TQL.Ft_Tb(DB.PubDBType, "TBA011Temp20160910"))
            ' Only TBA011 items whose C17 and C51 are empty get a work row, so the cost query
            ' below ignores all other items through the inner join.
            strSql &= " where C17='' and C51=''"

            sbSql.AppendLine(strSql)
            '------------------------------------------
            strSql = " select b.C01 as A01,sum(b.C04) as C04,sum(b.C05) as C05,"

            ' Cost is the quantity-weighted price plus the summed C12 amount, spread over total
            ' quantity; for rows (C04 10, C05 5, C12 2) and (C04 30, C05 7, C12 0) it is
            ' (50+2+210)/40 = 6.55.
            strSql &= " (sum((b.C05*b.C04)+b.C12)/sum(b.C04)) as Cost,"
            strSql &= "sum(b.C12) as ShareCost,"

            ' Seeds a text Flag column in the SELECT INTO so the following update has a column to
            ' write the window description into.
            strSql = strSql & fun_TQL.Ft_Cast_nvarchar(DB.PubDBType, CStr(100)) & " as Flag"
            '---------------------
            strSql &= String.Format(" into {0} from ((TBB014 a ", fun_TQL.Ft_Tb(DB.PubDBType, "CostTemp20160910"))
            strSql &= " inner join TBB015 b on a.A01=b.A01 and a.A02=b.A02)"
            '-----------------------------
            strSql &= String.Format(" inner join {0} c on b.C01=c.A01)", fun_TQL.Ft_Tb(DB.PubDBType, "TBA011Temp20160910"))
            ' Each purchase line is counted only when its header date C01 falls inside that item's
            ' own DayL..DayR window.
            strSql &= " where a.C01 between c.DayL and c.DayR "
            ' Requiring C04 > 0 keeps zero or negative quantities out of the divisor sum(b.C04),
            ' so each group divides by a positive number.
            strSql &= " and b.C04>0"
            'byClearZero 庫存數量等於0是否計算
            If byClearZero = True Then
                strSql &= " and b.C07>0"
            End If
            ' One work row per item; items with no qualifying purchase lines get no row and are
            ' left untouched by the insert and update below.
            strSql &= " Group by b.C01"
            sbSql.AppendLine(strSql)
            '-----------------------------------
            strSql = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "CostTemp20160910"),
                                    Ft_Tb(DB.PubDBType, "TBA011Temp20160910"),
                                    "a.Flag=" & Ft_IIF(DB.PubDBType, "b.DayL='2000/01/01'", "''", String.Format("{0}+b.DayL", DB.sqlstr(Fw("", byLg)))) &
                                    String.Format(" +{0}+b.DayL+'~'+b.DayR", DB.sqlstr(Fw("", byLg))),
                                    "a.A01=b.A01")
            sbSql.AppendLine(strSql)
            '------------------------------------
            strSql = " insert into TBBCostAvg ("
            strSql &= "C01,C02,C03,C04,C05,C06,C07,C08,C09,C10,C11,C12,C13,C14,C15,C16,C17)"
            strSql &= " select "
            strSql &= String.Format("{0},", DB.sqlstr(Cdays))
            strSql &= "a.A01,"
            strSql &= "'9',"
            strSql &= String.Format("{0},", DB.sqlstr(Fw("", byLg)))
            strSql &= "0,"
            strSql &= "0,"
            ' This insert must precede the TBA011 update below; afterwards b.C34 would already
            ' hold the new cost and C07 would lose the previous value.
            strSql &= "b.C34,"
            strSql &= "a.Cost,"
            strSql &= "0,"
            strSql &= "'E',"
            strSql &= String.Format("{0},", DB.sqlstr(Format(TimeOfDay, "HH:mm:ss")))
            strSql &= String.Format("{0},", DB.sqlstr(Cdays))
            strSql &= "'',"
            strSql &= "'',"
            strSql &= "a.Flag,"
            strSql &= "a.ShareCost,"   'C16
            strSql &= "0"
            strSql &= String.Format(" from {0} a ", fun_TQL.Ft_Tb(DB.PubDBType, "CostTemp20160910"))
            strSql &= " inner join TBA011 b on a.A01 =b.A01"
            sbSql.AppendLine(strSql)

            'Update TBA011 Set C32=CC_33_史期平均成本單價,
            'C34=CC_34_現行平均成本單價

            strSql = Ft_Update_Join(DB.PubDBType, "TBA011", fun_TQL.Ft_Tb(DB.PubDBType, "CostTemp20160910"), "a.C32=a.C34,a.C34=b.Cost", "a.A01=b.A01")
            sbSql.AppendLine(strSql)

            '刪除臨時檔
            strSql = " Drop Table " & fun_TQL.Ft_Tb(DB.PubDBType, "CostTemp20160910")
            sbSql.AppendLine(strSql)

            strSql = " Drop Table " & fun_TQL.Ft_Tb(DB.PubDBType, "TBA011Temp20160910")
            sbSql.AppendLine(strSql)

            ' Nothing above touches the database until this single call runs the accumulated
            ' statements in order.
            fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)
            sbSql.Clear()

        Catch ex As Exception
            ErrMessage = Err.Description
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Applies purchase document byPurchaseNo to the moving weighted average of each of its items,
    ''' where byExeID is one of "A", "E", "D" or "R" and any other value raises. Returns False with
    ''' ErrMessage set on failure; when tbb014del is True the document is handed to TBB014_DEL_PRO
    ''' after the costs are written.
    ''' </summary>
    Public Function fun_Cost_MobileWeighted(ByRef DB As ClassDB,
                                            ByVal byPurchaseNo As String,
                                            ByVal byExeID As String,
                                            ByVal tbb014del As Boolean,
                                            ByVal byLg As String,
                                            ByRef ErrMessage As String) As Boolean
        Dim strSql As String
        Dim sbSql As StringBuilder
        Dim e_num As String
        Dim s_PurchaseID As String
        Dim s_usrcost As String

        '-----------------------------------------
        Try
            sbSql = New StringBuilder

            s_PurchaseID = ""
            strSql = String.Format(" select C31 from TBB014 where A01={0}", DB.sqlstr(byPurchaseNo))

            ' This lookup runs immediately rather than in the batch; a C31 equal to "TBB163" marks
            ' the log rows with "A" in C14, anything else leaves C14 empty.
            If DB.GetData(DB, strSql, False).Trim = "TBB163".Trim Then
                s_PurchaseID = "A"
            Else
                s_PurchaseID = ""
            End If
            sbSql.Length = 0

            ' Builds one work row per header date, C18 and item of the document. B14_Qty,
            ' B14_sumAmt and B14_C12 are totals of C04, C07 and C12; the other numeric columns are
            ' seeded with sum(b.C07) only to create them and are zeroed below, except
            ' B14_sumAmtDiff, which keeps the C07 total.
            strSql = " select a.C01 as cDay,a.C18 as PwID,b.C01 as Item,"
            strSql &= " sum(b.C04) as B14_Qty,"
            strSql &= " sum(b.C07) as B14_sumAmt,"
            strSql &= " sum(b.C12) as B14_C12,"
            strSql &= " sum(b.C07) as B14_C05,"
            strSql &= " sum(b.C07) as B14_C34,"
            strSql &= " sum(b.C07) as B5_Qty,"
            strSql &= " sum(b.C07) as B5_sumAmt,"
            strSql &= " sum(b.C07) as A11_C34,"
            strSql &= " sum(b.C07) as A11_C34New,"
            strSql &= " sum(b.C07) as A11_C10,"
            strSql &= fun_TQL.Ft_Cast_nvarchar(DB.PubDBType, CStr(250)) & " as Flag,"
            strSql &= " sum(b.C07) as B14_sumAmtDiff"
            strSql &= String.Format(" into {0} from ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
            strSql &= " (TBB014 a inner join TBB015 b on a.A01=b.A01 and a.A02=b.A02)"
            strSql &= String.Format(" where a.A01={0}", DB.sqlstr(byPurchaseNo))
            strSql &= " Group by a.C01,a.C18,b.C01"
            sbSql.AppendLine(strSql)

            ' Stamps TBB005.C02 with the current timestamp for every item on the document, before
            ' and again after the cost update.
            strSql = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB005",
                                            fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"),
                                            "a.C02='" & getDayyyyyMMddHHmmssfff() & "'",
                                            "a.A01=b.Item")
            sbSql.AppendLine(strSql)

            ' Clears the seeded columns so items without TBB005 rows, which the inner joins below
            ' skip, keep zero stock, zero amount and zero current cost.
            strSql = String.Format(" Update {0} set A11_C34=0,A11_C34New=0,B5_Qty=0,B5_sumAmt=0,B14_C05=0,B14_C34=0,A11_C10=0",
                                   fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
            sbSql.AppendLine(strSql)

            ' Per item, B5_Qty is the total of all TBB005.C01 rows, A11_C34 the current TBA011.C34
            ' and B5_sumAmt their product; for example 100 units at cost 5 give 500.
            strSql = " select a.Item,c.C01 as B5_Qty,b.C34 as A11_C34,c.C01*b.C34 as B5_sumAmt,b.C10 as A11_C10 "

            strSql &= String.Format(" into {0} ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0050161122"))
            strSql &= String.Format(" from ({0} a inner join TBA011 b on a.Item=b.A01) ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
            strSql &= " inner join (select A01,Sum(C01) as C01 from TBB005 Group by A01) c on a.Item=c.A01"

            sbSql.AppendLine(strSql)

            strSql = fun_TQL.Ft_Update_Join(DB.PubDBType, fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"),
                                            fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0050161122"),
                                            "a.B5_Qty=b.B5_Qty,a.B5_sumAmt=b.B5_sumAmt,a.A11_C34 = b.A11_C34, a.A11_C10=b.A11_C10",
                                            "a.Item=b.Item")
            sbSql.AppendLine(strSql)

            s_usrcost = ""
            Select Case byExeID
                Case "A"
                    ' For "A", B5_Qty drops by the document quantity and B5_sumAmt is recomputed
                    ' at the current cost; with 100 in stock, 20 on the document and cost 5, that
                    ' gives 80 and 400.
                    strSql = String.Format(" Update {0} set B5_Qty=B5_Qty-B14_Qty", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                    sbSql.AppendLine(strSql)
                    strSql = String.Format(" Update {0} set B5_sumAmt=B5_Qty *A11_C34", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                    sbSql.AppendLine(strSql)
                    s_usrcost = "＋"
                Case "E"
                    ' For "E", "D" and "R", a zero amount total is first replaced by quantity
                    ' times current cost, so a document without amounts is valued at the existing
                    ' average.
                    strSql = String.Format(" Update {0} set B14_sumAmt=(B14_Qty*A11_C34) where B14_sumAmt=0", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                    sbSql.AppendLine(strSql)
                    strSql = String.Format(" Update {0} set B5_Qty=B5_Qty-B14_Qty", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                    sbSql.AppendLine(strSql)

                    strSql = String.Format(" Update {0} set B5_sumAmt=B5_Qty *A11_C34", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                    sbSql.AppendLine(strSql)

                    s_usrcost = "＋"

                Case "D"
                    strSql = String.Format(" Update {0} set B14_sumAmt=(B14_Qty*A11_C34) where B14_sumAmt=0", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                    sbSql.AppendLine(strSql)

                    ' "D" and "R" add the document quantity to the stock instead of subtracting
                    ' it, and set the sign "－" that prefixes two of the Flag separators.
                    strSql = String.Format(" Update {0} set B5_Qty=B5_Qty+B14_Qty", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                    sbSql.AppendLine(strSql)

                    strSql = String.Format(" Update {0} set B5_sumAmt=B5_Qty *A11_C34", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                    sbSql.AppendLine(strSql)

                    s_usrcost = "－"

                Case "R"
                    strSql = String.Format(" Update {0} set B14_sumAmt=(B14_Qty*A11_C34) where B14_sumAmt=0", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                    sbSql.AppendLine(strSql)
                    strSql = String.Format(" Update {0} set B5_Qty=B5_Qty+B14_Qty", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                    sbSql.AppendLine(strSql)

                    strSql = String.Format(" Update {0} set B5_sumAmt=B5_Qty *A11_C34", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                    sbSql.AppendLine(strSql)

                    s_usrcost = "－"

                ' An unknown operation code raises before anything is executed; only the C31 read
                ' above has reached the database.
                Case Else
                    Err.Description = "操作代碼!!資料異常。"
                    Err.Raise(1)
            End Select

            ' Flag is built as text: Fw text, B5_sumAmt, sign plus Fw text, B14_sumAmt, Fw text,
            ' B14_C12, Fw text, B5_Qty, sign plus Fw text, B14_Qty and ')'. ACCESS converts with
            ' cstr, other databases with cast(... as varchar(100)).
            Select Case DB.PubDBType
                Case "ACCESS"
                    Select Case byExeID
                        Case "R"
                            ' For "R" and the default branch, two statements write the same
                            ' expression and differ only in the B14_sumAmtDiff filter; "A" uses
                            ' one statement without a filter.
                            strSql = String.Format(" Update {0} set ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                            strSql &= String.Format("Flag={0} +cstr(B5_sumAmt) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0} +cstr(B14_sumAmt) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format(" {0} +cstr(B14_C12) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format("{0} +cstr(B5_Qty)+", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0}+cstr(B14_Qty) +')'", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= " where B14_sumAmtDiff<>0"
                            sbSql.AppendLine(strSql)

                            strSql = String.Format(" Update {0} set ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                            strSql &= String.Format("Flag={0} +cstr(B5_sumAmt) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0} +cstr(B14_sumAmt) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format(" {0} +cstr(B14_C12) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format("{0} +cstr(B5_Qty)+", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0}+cstr(B14_Qty) +')'", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= " where B14_sumAmtDiff=0"
                            sbSql.AppendLine(strSql)
                        Case "A"
                            strSql = String.Format(" Update {0} set ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                            strSql &= String.Format("Flag={0} +cstr(B5_sumAmt) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0} +cstr(B14_sumAmt) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format(" {0} +cstr(B14_C12) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format("{0} +cstr(B5_Qty)+", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0}+cstr(B14_Qty) +')'", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            sbSql.AppendLine(strSql)
                        Case Else
                            strSql = String.Format(" Update {0} set ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                            strSql &= String.Format("Flag={0} +cstr(B5_sumAmt) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0} +cstr(B14_sumAmt) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format(" {0} +cstr(B14_C12) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format("{0} +cstr(B5_Qty)+", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0}+cstr(B14_Qty) +')'", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= " where B14_sumAmtDiff<>0"
                            sbSql.AppendLine(strSql)

                            strSql = String.Format(" Update {0} set ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                            strSql &= String.Format("Flag={0} +cstr(B5_sumAmt) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0} +cstr(B14_sumAmt) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format(" {0} +cstr(B14_C12) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format("{0} +cstr(B5_Qty)+", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0}+cstr(B14_Qty) +')'", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= " where B14_sumAmtDiff=0"
                            sbSql.AppendLine(strSql)

                    End Select
                Case Else
                    Select Case byExeID
                        Case "R"
                            ' Outside ACCESS the separator before B14_C12 also carries the sign,
                            ' unlike the ACCESS text above.
                            strSql = String.Format(" Update {0} set ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                            strSql &= String.Format("Flag={0} +cast(B5_sumAmt as varchar(100)) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0} +cast(B14_sumAmt as varchar(100)) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format(" {0} +cast(B14_C12 as varchar(100)) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format("{0} +cast(B5_Qty as varchar(100)) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0}+cast(B14_Qty as varchar(100)) +')'", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= " where B14_sumAmtDiff<>0"
                            sbSql.AppendLine(strSql)

                            strSql = String.Format(" Update {0} set ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                            strSql &= String.Format("Flag={0} +cast(B5_sumAmt as varchar(100)) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0} +cast(B14_sumAmt as varchar(100)) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format(" {0} +cast(B14_C12 as varchar(100)) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format("{0} +cast(B5_Qty as varchar(100)) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0}+cast(B14_Qty as varchar(100)) +')'", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= " where B14_sumAmtDiff=0"
                            sbSql.AppendLine(strSql)

                        Case "A"
                            strSql = String.Format(" Update {0} set ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                            strSql &= String.Format("Flag={0} +cast(B5_sumAmt as varchar(100)) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0} +cast(B14_sumAmt as varchar(100)) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format(" {0} +cast(B14_C12 as varchar(100)) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format("{0} +cast(B5_Qty as varchar(100)) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0}+cast(B14_Qty as varchar(100)) +')'", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            sbSql.AppendLine(strSql)

                        Case Else
                            strSql = String.Format(" Update {0} set ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                            strSql &= String.Format("Flag={0} +cast(B5_sumAmt as varchar(100)) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0} +cast(B14_sumAmt as varchar(100)) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format(" {0} +cast(B14_C12 as varchar(100)) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format("{0} +cast(B5_Qty as varchar(100)) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0}+cast(B14_Qty as varchar(100)) +')'", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= " where B14_sumAmtDiff<>0"
                            sbSql.AppendLine(strSql)

                            strSql = String.Format(" Update {0} set ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                            strSql &= String.Format("Flag={0} +cast(B5_sumAmt as varchar(100)) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0} +cast(B14_sumAmt as varchar(100)) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format(" {0} +cast(B14_C12 as varchar(100)) +", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= String.Format("{0} +cast(B5_Qty as varchar(100)) +", DB.sqlstr(Fw("", byLg)))
                            strSql &= String.Format(" {0}+cast(B14_Qty as varchar(100)) +')'", DB.sqlstr(s_usrcost & Fw("", byLg)))
                            strSql &= " where B14_sumAmtDiff=0"
                            sbSql.AppendLine(strSql)
                    End Select
            End Select

            strSql = String.Format(" Update {0} ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
            ' Unit costs of the document lines with and without C12; with amount 220, C12 10 and
            ' quantity 20 they are 11.5 and 11. Rows with zero quantity are skipped and keep 0.
            strSql &= " set B14_C34=abs((B14_sumAmt+B14_C12)/B14_Qty),"
            strSql &= " B14_C05=abs(B14_sumAmt/B14_Qty)"
            strSql &= " where B14_Qty <>0"
            sbSql.AppendLine(strSql)

            Select Case byExeID
                Case "A", "E"  'update  
                    ' For "A" and "E" the new average folds the document into the adjusted stock;
                    ' continuing 80 units worth 400 with 220 plus 10, it is (400+220+10)/(80+20) =
                    ' 6.3.
                    strSql = String.Format(" Update {0} ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                    strSql &= " set A11_C34New=abs((B5_SumAmt+B14_sumAmt+B14_C12)/(B5_Qty+B14_Qty)) where (B14_Qty+B5_Qty) <> 0"
                    sbSql.AppendLine(strSql)
                Case "R", "D"
                    ' For "R" and "D" the document is taken back out; with 120 units worth 600
                    ' after the addition above, it is (600-230)/(120-20) = 3.7. This runs only
                    ' where B14_Qty and B5_Qty differ.
                    strSql = String.Format(" Update {0} ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
                    strSql &= " set A11_C34New=abs((B5_SumAmt-(B14_sumAmt+B14_C12))/(B5_Qty-B14_Qty)) where (B14_Qty-B5_Qty) <> 0"
                    sbSql.AppendLine(strSql)
                Case Else
                    Err.Description = "操作代碼!!資料異常。。"
                    Err.Raise(1)
            End Select

            ' This note must be appended before the next statement, which changes A11_C34New so
            ' that this filter would no longer select the same rows.
            strSql = String.Format(" Update {0} ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
            strSql &= String.Format(" set Flag=Flag+{0} ", DB.sqlstr(Fw("", byLg)))
            strSql &= " where A11_C34New =0 and B14_C34<>0 "
            sbSql.AppendLine(strSql)

            ' When the blended average came out 0 while the document itself has a unit cost, the
            ' document's B14_C34 becomes the new average.
            strSql = String.Format(" Update {0} ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
            strSql &= " set A11_C34New=B14_C34 where A11_C34New =0 and B14_C34<>0"
            sbSql.AppendLine(strSql)

            strSql = String.Format(" Update {0} ", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
            strSql &= " set A11_C34New=B14_C34 where A11_C34New < 0 and B14_C34<>0"
            sbSql.AppendLine(strSql)

            'C32 => TBA011V.CC_33_史期平均成本單價
            'C34 => TBA011_CC_34_現行平均成本單價
            'C10 => A11_C10 現有庫存!

            strSql = Ft_Update_Join(DB.PubDBType, "TBA011",
                                    fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"),
                                    "a.C32=a.C34,a.C34=b.A11_C34New",
                                    "a.A01=b.Item and b.A11_C34New >=0")
            sbSql.AppendLine(strSql)

            ' Logs one TBBCostAvg row per work row with C03 '1', the document number in C04, old
            ' cost in C07, new cost in C08, stock C10 in C09, the operation code in C10 and the
            ' document date in C12.
            strSql = "insert into TBBCostAvg (C01,C02,C03,C04,C05,C06,C07,C08,C09,C10,C11,C12,C13,C14,C15,C16,C17)"
            strSql &= " select "
            strSql &= String.Format(" {0} as C01,", DB.sqlstr(Cdays))
            strSql &= " a.Item as C02,"
            strSql &= " '1' as C03,"
            strSql &= String.Format(" {0} as C04,", DB.sqlstr(byPurchaseNo))
            strSql &= " a.B14_Qty as C05,"
            strSql &= " a.B14_C05 as C06,"
            strSql &= " a.A11_C34 as C07,"
            strSql &= " a.A11_C34New as C08,"
            strSql &= " a.A11_C10 as C09,"
            strSql &= String.Format(" {0} as C10,", DB.sqlstr(byExeID))
            strSql &= String.Format(" {0} as C11,", DB.sqlstr(Ctime))

            strSql &= " a.cDay as C12,"
            strSql &= " '' as C13,"
            strSql &= " '" & s_PurchaseID & "' as C14,"
            strSql &= " a.Flag as C15,"
            strSql &= " '' as C16,"

            ' byExeID was already validated above, so one of these branches always completes the
            ' column list; C17 is the stock after the document, B5_Qty plus or minus B14_Qty.
            Select Case byExeID
                Case "A", "E"  'update  C17
                    strSql &= " (a.B5_Qty+a.B14_Qty) as C17"
                Case "R", "D"
                    strSql &= " (a.B5_Qty-a.B14_Qty) as C17"
            End Select
            strSql &= String.Format(" from {0} a", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
            sbSql.AppendLine(strSql)

            strSql = Ft_Update_Join(DB.PubDBType, "TBB005",
                                    Ft_TableTemp(DB.PubDBType, "TBB0140161122"),
                                    "a.C02='" & getDayyyyyMMddHHmmssfff() & "'",
                                    "a.A01=b.Item")
            sbSql.AppendLine(strSql)

            '刪除臨時檔
            strSql = String.Format(" Drop Table {0}", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0140161122"))
            sbSql.AppendLine(strSql)

            strSql = String.Format(" Drop Table {0}", fun_TQL.Ft_TableTemp(DB.PubDBType, "TBB0050161122"))
            sbSql.AppendLine(strSql)
            ' All statements from the first work table to the drops run here in order as one
            ' batch.
            fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)

            If tbb014del = True Then
                e_num = ""
                ' The deletion runs only after the batch succeeded; its e_num output is not
                ' examined.
                fun_App1.TBB014_DEL_PRO(DB, byPurchaseNo, e_num)
            End If

        Catch ex As Exception
            ErrMessage = Err.Description
            Return False
        End Try
        Return True
    End Function

#Region "fun_up_Sales_Cost"
    '依銷售日期來回寫成本(MobileWeighted)
    Public Function fun_up_Sales_cost(ByRef DB As ClassDB, ByVal by_銷售單號 As String, ByVal by_銷售日期 As String, ByRef referrmsg As String) As Boolean
        referrmsg = ""
        If DB.PuC883 = "B" Then
            Return True
        End If

        Try
            Dim strSQL As String = ""
            Dim final_str As String = ""
            Dim sbSql As New StringBuilder

            Dim dtM As DataTable
            Dim dtD As DataTable
            Select Case DB.PuC883
                Case "A"
                    'A.依單頭日期在TBBCostavg(成本資料異動檔)找到該品項日期前或等於的資料,取「明細項次」最後一筆成本,回寫到TBB011的C27.
                    sbSql.Clear()
                    ' Drops any leftover work table so the SELECT INTO below can create it afresh.
                    sbSql.AppendLine("Drop table " & fun_TQL.Ft_Tb(DB.PubDBType, "TBCtAg_220804") & "")
                    fun_TQL.Exec_Sql(DB, sbSql, 0, False, "")

                    ' For each item on the sale, picks the TBBCostAvg row with the largest A01
                    ' among rows dated on or before the sale date; this executes at once through
                    ' objCmd, not in a batch.
                    strSQL = " select max(a.A01) as A01,a.C02 into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBCtAg_220804") & " from TBBCostAvg a "
                    strSQL &= " inner join TBB011 b on a.C02=b.C01"
                    strSQL &= " where a.C01<=" & DB.sqlstr(by_銷售日期)
                    strSQL &= " and b.A01=" & DB.sqlstr(by_銷售單號) & " "
                    strSQL &= " group by a.C02"
                    DB.objCmd.CommandText = strSQL
                    DB.objCmd.ExecuteNonQuery()

                    Dim i As Int32 = 0

                    dtM = New DataTable
                    strSQL = "select a.C02 as itemcode,a.C08 as cost from TBBCostAvg a"
                    strSQL &= " inner join " & fun_TQL.Ft_Tb(DB.PubDBType, "TBCtAg_220804") & " b on a.A01=b.A01 and a.C02=b.C02"


                    dtM = DB.GetDataTable(DB, strSQL, final_str)
                    sbSql.Clear()
                    ' One update per found item sets TBB011.C27 to that row's C08; items with no
                    ' qualifying log row keep their C27.
                    For i = 0 To dtM.Rows.Count - 1
                        strSQL = String.Format(" update TBB011 set C27={0}", DB.sqlstr(dtM.Rows(i).Item("cost"), True))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(by_銷售單號))
                        strSQL &= String.Format(" and C01={0}", DB.sqlstr(dtM.Rows(i).Item("itemcode")))
                        sbSql.AppendLine(strSQL)
                    Next
                    dtM.Clear() : dtM.Reset()
                    fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)
                    sbSql.Clear()
                    sbSql.AppendLine("Drop table " & fun_TQL.Ft_Tb(DB.PubDBType, "TBCtAg_220804") & "")
                    fun_TQL.Exec_Sql(DB, sbSql, 0, False, "")

                    Dim strJOIN As String = ""
                    ' Components (TBA153.C04) of every assembled item on the sale, meaning TBA151
                    ' rows with C09 'T' whose C03 matches a sale line.
                    strJOIN = " (Select y.C04 As min_itemid from ((TBA151 x"
                    strJOIN &= " inner Join TBA153 y on x.A01=y.A01)"
                    strJOIN &= " inner Join TBB011 z on x.C03=z.C01)"
                    strJOIN &= " where x.C09 ='T' and z.A01=" & DB.sqlstr(by_銷售單號) & ")"

                    ' Same latest-row selection as above, now keyed on the component items.
                    strSQL = " Select max(a.A01) As A01,a.C02 into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBCtAg_220804") & " from (TBBCostAvg a "
                    strSQL &= " inner join " & strJOIN & " b On a.C02=b.min_itemid)"
                    strSQL &= " where a.C01<=" & DB.sqlstr(by_銷售日期)
                    strSQL &= " group by a.C02"
                    DB.objCmd.CommandText = strSQL
                    DB.objCmd.ExecuteNonQuery()

                    '取得進銷售(銷貨退回)品項成本! 逐筆處理
                    strJOIN = "(select x.C02 as itemcode,x.C08 as C34 from (TBBCostAvg x"
                    strJOIN &= " inner join " & fun_TQL.Ft_Tb(DB.PubDBType, "TBCtAg_220804") & " y on x.A01=y.A01 and x.C02=y.C02))"
                    ' Parent cost is the sum of component quantity times latest component cost;
                    ' components 2 at 3 and 1 at 4 give 10. Components without a log row drop out
                    ' of the join and add nothing.
                    strSQL = " Select a.C03 As itemcode,sum(b.C02*d.C34) As cost from (((TBA151 a"
                    strSQL &= " inner Join TBA153 b on a.A01=b.A01)"
                    strSQL &= " inner Join TBB011 c on a.C03=c.C01)"
                    strSQL &= " inner join " & strJOIN & " d on b.C04=d.itemcode)"
                    strSQL &= " where a.C09 ='T'"
                    strSQL &= " and c.A01 =" & DB.sqlstr(by_銷售單號)
                    strSQL &= " group by a.C03"
                    dtM = DB.GetDataTable(DB, strSQL, final_str)
                    If final_str.Trim <> "" Then
                        Err.Description = final_str
                        Err.Raise(1)
                    End If
                    sbSql.Clear()
                    ' These updates run after the first set, so an assembled item's C27 ends with
                    ' the component-based sum.
                    For i = 0 To dtM.Rows.Count - 1
                        strSQL = String.Format(" update TBB011 set C27={0}", DB.sqlstr(dtM.Rows(i).Item("cost"), True))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(by_銷售單號))
                        strSQL &= String.Format(" and C01={0}", DB.sqlstr(dtM.Rows(i).Item("itemcode")))
                        sbSql.AppendLine(strSQL)
                    Next
                    fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)
                    sbSql.Clear()
                    sbSql.AppendLine("Drop table " & fun_TQL.Ft_Tb(DB.PubDBType, "TBCtAg_220804") & "")
                    fun_TQL.Exec_Sql(DB, sbSql, 0, False, "")
                    '-------------------------------------
                Case "C"
                    'C.依單頭日期,選出銷售(銷貨退回)的品項,逐筆(品項)處理: 
                    '指定單頭日期,在TBA011(品項基本資料檔)找出該品項「最近的一筆」更新(資料處理時間最大)「最近一筆」成本,回寫到TBB011的C27。
                    dtM = New DataTable
                    ' Distinct items on the sale, each handled by its own lookup.
                    strSQL = " select C01 from TBB011 "
                    strSQL &= String.Format(" where A01={0}", DB.sqlstr(by_銷售單號))
                    strSQL &= " group by C01"
                    dtM = DB.GetDataTable(DB, strSQL, final_str)
                    Dim i As Int32 = 0
                    Dim s_Item As String
                    Dim dts As DataTable

                    sbSql.Clear()
                    For i = 0 To dtM.Rows.Count - 1
                        dts = New DataTable
                        s_Item = Trim(dtM.Rows(i).Item("C01"))
                        ' Latest log row per item by C12, falling back to C01 when C12 is null,
                        ' with ties broken by the newest C11 time; only dates up to the sale date
                        ' count.
                        strSQL = "select top 1 a.C02 as itemcode,a.C08 as cost from TBBCostAvg a"
                        strSQL &= String.Format(" where a.C02={0}", DB.sqlstr(s_Item))
                        strSQL &= " and " & Ft_IIF_Isnull(DB.PubDBType, "a.C12", "a.C01") & "<=" & DB.sqlstr(by_銷售日期)

                        strSQL &= " order by " & Ft_IIF_Isnull(DB.PubDBType, "a.C12", "a.C01") & " DESC,a.C11 DESC"
                        dts = DB.GetDataTable(DB, strSQL, final_str)
                        ' Items without any such row get no update, leaving their C27 as it was.
                        If dts.Rows.Count >= 1 Then
                            strSQL = String.Format(" update TBB011 set C27={0}", DB.sqlstr(dts.Rows(0).Item("cost"), True))
                            strSQL &= String.Format(" where A01={0}", DB.sqlstr(by_銷售單號))
                            strSQL &= String.Format(" and C01={0}", DB.sqlstr(dts.Rows(0).Item("itemcode")))
                            sbSql.AppendLine(strSQL)
                        End If
                        dts.Clear()
                    Next
                    dtM.Clear() : dtM.Reset()
                    fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)
                    '---------------------------------------------------    
                    'D.依單頭日期,選出銷售(銷貨退回)的品項,再進階取其下層品號:逐筆處理: 
                    '指定單頭日期,在TBA011(成本基本資料檔)找出該品項下層品號「最近的一筆」更新(資料處理時間最大)「最近一筆」成本;
                    '再把成本* 下層領用數量 加總,回寫到TBB011的C27.
                    strSQL = " select b.A01,b.C03 as Item from TBB011 a inner join TBA151 b on a.C01=b.C03"
                    strSQL &= String.Format(" where a.A01={0}", DB.sqlstr(by_銷售單號))
                    strSQL &= " and b.C09 ='T'"
                    strSQL &= " group by b.A01,b.C03"
                    dtM = DB.GetDataTable(DB, strSQL, final_str)
                    If final_str.Trim <> "" Then
                        Err.Description = final_str
                        Err.Raise(1)
                    End If
                    sbSql.Clear()

                    Dim cost_sum As Double
                    For Each rsM As DataRow In dtM.Rows
                        ' The sum restarts at zero for each parent record, so a parent whose
                        ' components have no cost rows is written with C27 = 0.
                        cost_sum = 0
                        dtD = New DataTable
                        strSQL = "select A01,C02,C04 as minitemid from TBA153 "
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(rsM.Item("A01").ToString))
                        dtD = DB.GetDataTable(DB, strSQL, final_str)
                        If final_str.Trim <> "" Then
                            Err.Description = final_str
                            Err.Raise(1)
                        End If
                        Dim s_itemid As String
                        For Each rsD As DataRow In dtD.Rows
                            dts = New DataTable
                            s_itemid = Trim(rsD.Item("minitemid").ToString)
                            strSQL = "select top 1 a.C02 as itemcode,a.C08 as cost from TBBCostAvg a"
                            strSQL &= String.Format(" where a.C02={0}", DB.sqlstr(s_itemid))
                            strSQL &= " and " & Ft_IIF_Isnull(DB.PubDBType, "a.C12", "a.C01") & "<=" & DB.sqlstr(by_銷售日期)

                            strSQL &= " order by " & Ft_IIF_Isnull(DB.PubDBType, "a.C12", "a.C01") & " DESC,a.C11 DESC"
                            dts = DB.GetDataTable(DB, strSQL, final_str)
                            If dts.Rows.Count >= 1 Then
                                ' Each component adds cost times its C02 quantity, rounded to
                                ' DB.intRound places per component before summing; quantity 2 at
                                ' 3.333 with two places adds 6.67.
                                cost_sum += RoundS(CDBL_X(dts.Rows(0).Item("cost")) * CDBL_X(Trim(rsD.Item("C02"))), DB.intRound)
                            End If
                        Next
                        ' When one parent item has several TBA151 records, each queues its own
                        ' update and the last one executed decides C27.
                        strSQL = String.Format(" update TBB011 set C27={0}", DB.sqlstr(cost_sum.ToString, True))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(by_銷售單號))
                        strSQL &= String.Format(" and C01={0}", DB.sqlstr(rsM.Item("item").ToString))
                        sbSql.AppendLine(strSQL)
                    Next
                    ' Unlike mode "A", mode "C" reads through GetDataTable and writes only in
                    ' these two batches, with no work tables.
                    fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)
            End Select

            Return True

        Catch ex As Exception
            referrmsg = Err.Description
            Return False
        End Try
    End Function

#End Region


End Class
