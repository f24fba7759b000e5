Imports System.Text
Imports System.Math
Imports System.Collections.Generic

Partial Public Class Bislogic

    ''' <summary>
    ''' Runs the whole reorder-point pipeline as a fixed sequence of SQL batches, each reading the
    ''' scratch tables the previous batch created. Returns True on success. On any exception it
    ''' returns False with errMessage set, and per_cent (1 to 4) shows the last stage that finished.
    ''' DtMaster and DtDetail are only filled when the caller passes non-Nothing tables. Passing
    ''' DtMaster also changes which counters get written back to TBA110.
    ''' </summary>
    Public Function pub_Up_Pr_ITEMC36C37(ByRef DB As ClassDB _
                                       , ByVal byTestMode As Boolean _
                                       , ByVal byLanguage As String _
                                       , ByVal by截止日 As String _
                                       , ByVal by倉庫代號 As String _
                                       , ByVal by商品分類 As String _
                                       , ByVal by商品like As String _
                                       , ByVal by廠商代號 As String _
                                       , ByVal leStock As Boolean _
                                       , ByVal leItemUp As Boolean _
                                       , ByVal by商品is As String _
                                       , ByVal by商品in As String _
                                       , ByRef errMessage As String _
                                       , ByRef refTBA110C08 As String _
                                       , ByRef refTBA110C09 As String _
                                       , Optional ByRef DtMaster As DataTable = Nothing _
                                       , Optional ByRef DtDetail As DataTable = Nothing _
                                       , Optional ByRef str計算日起 As String = "" _
                                       , Optional ByRef str計算日迄 As String = "" _
                                       , Optional ByRef per_cent As Integer = 0 _
                                       , Optional ByVal by計算方式 As String = "" _
                                       , Optional ByVal by計算區間 As String = "") As Boolean

        Dim strTop As String = ""
        Dim rDay, strDay, strDayOK As String
        Dim ReadDay As String = ""
        Dim strNextDay As String = ""
        Dim adpM As New DataTable
        Dim tempDay As String = by截止日
        Dim strDisW As String = "", strDisI As String = "", strDisw2 As String = ""
        errMessage = ""
        Try
            If byTestMode Then
                ' strTop is only spliced into the two final result selects (DtMaster and
                ' DtDetail), so test mode caps what is returned but not what is calculated or
                ' written to TBA011.
                strTop = " top 30 "
            End If

            ' Loads the Pri_TBA110Cxx settings that every later step reads, so it must run before
            ' the defaults on the following lines.
            pri_sub_load_TBA110(DB)
            If by計算方式.Trim = "" Then by計算方式 = Pri_TBA110C01
            ' strNextDay is how many of the 12 periods feed the calculation. A non-numeric or
            ' non-positive argument falls back to Pri_TBA110C02; for example, "6" keeps only the
            ' periods with cID 7 to 12.
            If IsNumeric(by計算區間) = False Then
                strNextDay = Pri_TBA110C02
            Else
                If by計算區間 <= 0 Then
                    strNextDay = Pri_TBA110C02
                Else
                    strNextDay = by計算區間
                End If
            End If
            ' Pri_TBA110C10 is the multiplier in the 補貨點 update below, so a negative setting is
            ' replaced by 1 before it reaches the SQL.
            If CDBL_X(Pri_TBA110C10) < 0 Then
                Pri_TBA110C10 = "1"
            End If

            ' Flags items with C48='D' by setting C27='Y' and appending the same quoted value to
            ' C38. The Ft_Instr test skips items whose C38 already contains it, so repeated runs
            ' do not append twice. Flagged items then drop out of the InvtryAutoQty selection,
            ' which requires C27<>'Y'.
            rDay = String.Format("update TBA011" &
                " set C27='Y',C38 =C38+{0} WHERE A01 IN", DB.sqlstr(fw("", byLanguage), False))
            rDay = rDay & " ("
            rDay = rDay & " Select a.A01"
            rDay = rDay & " FROM TBA011 a left join TBB005 b on a.A01=b.A01"
            rDay = rDay & " where a.C27 <> 'Y' and a.C48='D'"
            rDay = rDay & " and " & Ft_Instr(DB.PubDBType, "a.C38", DB.sqlstr(fw("", byLanguage), False)) & "=0"
            rDay = rDay & " group by a.A01"
            ' An item qualifies only when C01, C03 and C04 of its TBB005 rows all sum to zero;
            ' nulls from the left join are counted as 0.
            rDay = rDay & " having sum(" & Ft_IIF_Isnull(DB.PubDBType, "b.C01", "0") & ")=0" &
                " and sum(" & Ft_IIF_Isnull(DB.PubDBType, "b.C03", "0") & ")=0" &
                " and sum(" & Ft_IIF_Isnull(DB.PubDBType, "b.C04", "0") & ")=0"
            ' count(b.C01) ignores nulls, so an item with no TBB005 row at all gives 0 here and is
            ' not flagged.
            rDay = rDay & " and count(b.C01) <> 0"
            rDay = rDay & " )"
            DB.objCmd.CommandText = rDay
            DB.objCmd.ExecuteNonQuery()

            '計算截止日
            rDay = ""

            Dim sql As New StringBuilder
            '先砍掉
            sql.Length = 0
            ' The later steps create these scratch tables with select-into, which needs the names
            ' to be free. Dropping them first also clears tables left by a run that stopped before
            ' the closing drops.
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "ItemA_20160922")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "ItemB_20160922")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "TBB011_20160922")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "TBB009Day20160922")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "TBB011Temp_20160922")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160922")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160923")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "item_order_21727")))
            Exec_Sql(DB, sql, 0, False, "")

            ' strDisW filters TBB009 headers by warehouse column C43, and strDisI is the source
            ' joined as b for the stock columns. With a warehouse given, strDisI is a
            ' per-warehouse source; without one, it is a summed source.
            If by倉庫代號.Trim <> "" Then
                strDisW = String.Format(" AND a.C43={0}", DB.sqlstr(by倉庫代號, False))
                strDisI = Ft_TBB5_A01C01(DB.PubDBType, by倉庫代號, False)
            Else
                strDisW = ""
                strDisI = Ft_TBB5Sum(DB.PubDBType, False)
            End If
            ' strDisw2 collects every item filter as AND terms on TBA011 alias a, and each
            ' non-empty argument narrows the set further.
            If by商品分類.Trim <> "" Then
                strDisw2 = String.Format(" AND a.C04 in({0})", pri_SqlInList(by商品分類))
            End If
            If by廠商代號.Trim <> "" Then
                strDisw2 = strDisw2 & " AND a.A01 in (select x.A02 from TBA006Item x where x.A01=" & DB.sqlstr(by廠商代號, False) & ")"
            End If
            If by商品like.Trim <> "" Then
                strDisw2 = strDisw2 & " and (" &
                    Ft_Like(DB, "", "a.C01", by商品like) &
                    Ft_Like(DB, "or", "a.A01", by商品like) &
                    Ft_Like(DB, "or", "a.C30", by商品like) &
                    Ft_Like(DB, "or", "a.C38", by商品like) &
                    Ft_Like(DB, "or", "a.C39", by商品like) &
                    ")"
            End If
            If by商品is.Trim <> "" Then
                ' Doubling single quotes keeps an item code containing a quote inside the literal.
                strDisw2 = strDisw2 & " AND a.A01 = '" & Replace(by商品is.Trim, "'", "''") & "'"
            End If

            If by商品in.Trim <> "" Then
                strDisw2 = strDisw2 & " AND a.A01 in (" & pri_SqlInList(by商品in) & ")"
            End If

            sql.Length = 0

            ' The "where 1=0" select-into creates an empty period table with columns C01L, C01R
            ' and cID, taking its column types from TBB009.
            rDay = " Select C01 as C01L," &
                "C01 as C01R," &
                "C10 as cID " &
                String.Format(" into {0} from TBB009 ", Ft_Tb(DB.PubDBType, "TBB009Day20160922")) &
                " where 1=0"
            sql.AppendLine(rDay)

            ' "A" builds 12 weekly buckets and "B" builds 12 monthly ones. Any other value inserts
            ' no periods, so no sales are gathered.
            Select Case by計算方式
                Case "A"
                    ' With Pri_TBA110C12 = "B" the newest bucket ends yesterday. Otherwise the
                    ' loop walks back from the cutoff until it hits a Sunday; a Wednesday cutoff,
                    ' for example, stops at L=3.
                    If Pri_TBA110C12 = "B" Then
                        ReadDay = Date.Now.AddDays(-1).ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        For L As Integer = 0 To 7
                            ReadDay = FormatDay(DateAdd(DateInterval.Day, 0 - L, CDate(tempDay)), "yyyy/MM/dd")
                            '起始星期日
                            If Weekday(CDate(ReadDay), vbSunday) = 1 Then
                                Exit For
                            End If
                        Next
                    End If

                    ' Bucket L ends 7*L days before ReadDay and starts 6 days before its end, so
                    ' the buckets are contiguous. cID = 12-L makes the newest week 12 and the
                    ' oldest 1.
                    For L As Integer = 0 To 11
                        rDay = ""
                        strDayOK = DateAdd(DateInterval.Weekday, (0 - L) * 7, CDate(ReadDay)).ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
                        strDay = DateAdd(DateInterval.Day, -6, CDate(strDayOK)).ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)

                        rDay = String.Format(" Insert into {0} Values(", Ft_Tb(DB.PubDBType, "TBB009Day20160922"))
                        rDay += String.Format("{0},", (DB.sqlstr(strDay, False)))
                        rDay += String.Format("{0},", (DB.sqlstr(strDayOK, False)))
                        rDay += String.Format("{0})", (DB.sqlstr(12 - L, True)))
                        sql.AppendLine(rDay)

                        ' str計算日起 receives the end of the newest bucket and str計算日迄 the start of
                        ' the oldest; the block at 314 relies on exactly this assignment.
                        Select Case L
                            Case 0
                                str計算日起 = strDayOK
                            Case 11
                                str計算日迄 = strDay
                        End Select
                    Next
                Case "B"
                    ' ReadDay is the day before the first of the cutoff's month, i.e. the last day
                    ' of the previous month. This relies on by截止日 starting with a yyyy/MM prefix.
                    ReadDay = FormatDay(DateAdd(DateInterval.Day, -1, CDate(Left(tempDay, 7) & "/01")), "yyyy/MM/dd")
                    For L As Integer = 0 To 11
                        rDay = ""
                        ' Each month's end comes from DaysInMonth, and its start is the same
                        ' yyyy/MM with day 01. The row is stored as (first, last, 12-L), so the
                        ' month before the cutoff month gets cID 12.
                        strDayOK = FormatDay(DateAdd(DateInterval.Month, 0 - L, CDate(ReadDay)), "yyyy/MM/dd")
                        strDay = FormatDay(CDate(Left(strDayOK, 7) & "/" & AddZero(System.DateTime.DaysInMonth(DateAdd(DateInterval.Month, 0 - L, CDate(ReadDay)).Year, DateAdd(DateInterval.Month, 0 - L, CDate(ReadDay)).Month).ToString, 2)), "yyyy/MM/dd")
                        strDayOK = FormatDay(CDate(Left(strDayOK, 7) & "/01"), "yyyy/MM/dd")

                        rDay = String.Format(" Insert into {0} Values(", Ft_Tb(DB.PubDBType, "TBB009Day20160922"))
                        rDay += String.Format("{0},", (DB.sqlstr(strDayOK, False)))
                        rDay += String.Format("{0},", (DB.sqlstr(strDay, False)))
                        rDay += String.Format("{0})", (DB.sqlstr(12 - L, True)))
                        sql.AppendLine(rDay)

                        ' In monthly mode the same pair of outputs holds the last day of the
                        ' newest month and the first day of the oldest.
                        Select Case L
                            Case 0
                                str計算日起 = strDay
                            Case 11
                                str計算日迄 = strDayOK
                        End Select
                    Next
            End Select
            Exec_SqlMSAC(DB, sql, False, Nothing)

            per_cent = 1
            sql.Clear()
            ' Ordering by cID makes row 0 the oldest period, and row 0 is the one that creates the
            ' TBB011 scratch table.
            rDay = "Select * from " & Ft_Tb(DB.PubDBType, "TBB009Day20160922") & " order by cID"
            DB.objCmd.CommandText = rDay
            DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(adpM)

            For L As Integer = 0 To adpM.Rows.Count - 1
                ' Only the first period uses select-into to create the table; each later period
                ' appends with insert-into, so the table only exists once row 0 has run.
                If L = 0 Then
                    rDay = " Select a.C01 as Days,a.C43,b.C01,b.C02,"
                    rDay = rDay & DB.sqlstr(adpM.Rows(L)("cID"), True) & " as cID"
                    ' Each period contributes sale lines whose TBB011 C10 is empty and whose
                    ' TBB009 header date C01 falls inside the period (inclusive), tagged with that
                    ' period's cID.
                    rDay = rDay & String.Format("{0}", " into " & Ft_Tb(DB.PubDBType, "TBB011_20160922")) &
                        " from TBB009 a " &
                        " inner join TBB011 b on a.A01=b.A01 and a.A02=b.A02" &
                        " where b.C10=''" &
                        strDisW &
                        String.Format(" and a.C01 between {0} and {1}", DB.sqlstr(adpM.Rows(L)("C01L"), False), DB.sqlstr(adpM.Rows(L)("C01R"), False))
                Else
                    rDay = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, "TBB011_20160922"))
                    rDay = rDay & " Select a.C01 as Days,a.C43,b.C01,b.C02,"
                    rDay = rDay & DB.sqlstr(adpM.Rows(L)("cID"), True) & " as cID"
                    rDay = rDay & " from TBB009 a " &
                        " inner join TBB011 b on a.A01=b.A01 and a.A02=b.A02" &
                        " where b.C10=''" &
                        strDisW &
                        String.Format(" and a.C01 between {0} and {1}", DB.sqlstr(adpM.Rows(L)("C01L"), False), DB.sqlstr(adpM.Rows(L)("C01R"), False))
                End If
                sql.AppendLine(rDay)

            Next
            Exec_SqlMSAC(DB, sql, False, Nothing)

            per_cent = 2
            sql.Clear()
            ' leStock decides whether 庫存數, 訂單數 and 採購數 come from strDisI or are fixed at 0. 補貨點
            ' and 安全存量 start at the TBA110 defaults unless C56='Y', in which case the item's own
            ' C37 and C36 are kept.
            If leStock Then
                rDay = " Select a.A01,a.C01," &
                    Ft_IIF_Isnull(DB.PubDBType, "b.C01", "0") & " as 庫存數," &
                    Ft_IIF_Isnull(DB.PubDBType, "b.C03", "0") & " as 訂單數," &
                    Ft_IIF_Isnull(DB.PubDBType, "b.C04", "0") & " as 採購數," &
                    Ft_IIF(DB.PubDBType, "a.C56 <> 'Y'", Pri_TBA110C06, "a.C37") & " as 補貨點," &
                    Ft_IIF(DB.PubDBType, "a.C56 <> 'Y'", Pri_TBA110C05, "a.C36") & " as 安全存量," &
                    Ft_Cdbl(DB.PubDBType, "0") & " as 平均值," &
                    Ft_Cdbl(DB.PubDBType, "0") & " as 銷售總數," &
                    " a.C04 as 類別代碼,a.C56 as 手動計算,a.C48 as 採購設定"
                rDay = rDay & String.Format(" into {0} from ({1} a left join ", Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160922"), "TBA011") &
                    strDisI &
                    " b on a.A01=b.A01)"
                rDay = rDay & " where a.C27<>'Y'" &
                " and a.C17=''" &
                " and a.C51<>'Y'" &
                " and a.C48 in ('Y','D','E')" &
                strDisw2
                sql.AppendLine(rDay)
            Else
                rDay = " Select a.A01,a.C01," &
                   " 0 as 庫存數," &
                   " 0 as 訂單數," &
                   " 0 as 採購數," &
                   Ft_IIF(DB.PubDBType, "a.C56 <> 'Y'", Pri_TBA110C06, "a.C37") & " as 補貨點," &
                   Ft_IIF(DB.PubDBType, "a.C56 <> 'Y'", Pri_TBA110C05, "a.C36") & " as 安全存量," &
                   Ft_Cdbl(DB.PubDBType, "0") & " as 平均值," &
                   Ft_Cdbl(DB.PubDBType, "0") & " as 銷售總數," &
                   " a.C04 as 類別代碼,a.C56 as 手動計算,a.C48 as 採購設定"
                rDay = rDay & String.Format(" into {0} from {1} a ", Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160922"), "TBA011") &
                    " where a.C27<>'Y'" &
                    " and a.C17=''" &
                    " and a.C51<>'Y'" &
                    " and a.C48 in ('Y','D','E')" &
                    strDisw2
                sql.AppendLine(rDay)
            End If

            ' Sums C02 per item per period, keeping only periods with cID > 12 - strNextDay. With
            ' strNextDay 4, that leaves cIDs 9 to 12.
            rDay = " select C01,sum(C02) as Qty,cID "
            rDay = rDay & String.Format(" into {0}", Ft_Tb(DB.PubDBType, "TBB011Temp_20160922")) &
                        String.Format(" from {0} ", Ft_Tb(DB.PubDBType, "TBB011_20160922")) &
                        " where cID >(12-" & strNextDay & ") Group by C01,cID"
            sql.AppendLine(rDay)

            ' Pri_TBA110C03 picks how one per-item figure is formed from the period totals: A the
            ' largest, B the smallest, C the total divided by strNextDay. Periods without sales
            ' therefore count as zero in C: totals 10 and 30 with strNextDay 4 give 10.
            Select Case Pri_TBA110C03
                Case "A"
                    rDay = " select C01,max(Qty) as Qty  "
                    rDay = rDay & String.Format(" into {0} from {1} ", Ft_Tb(DB.PubDBType, "ItemA_20160922"), Ft_Tb(DB.PubDBType, "TBB011Temp_20160922")) &
                                    " Group by C01 order by 1 "
                    sql.AppendLine(rDay)
                Case "B"
                    rDay = " select C01,min(Qty) as Qty  "
                    rDay = rDay & String.Format(" into {0} from {1} ", Ft_Tb(DB.PubDBType, "ItemA_20160922"), Ft_Tb(DB.PubDBType, "TBB011Temp_20160922")) &
                                    " Group by C01 order by 1 "
                    sql.AppendLine(rDay)
                Case "C"
                    rDay = " select C01,round(sum(Qty)/" & strNextDay & ",0) as Qty"
                    rDay = rDay & String.Format(" into {0} from {1} ", Ft_Tb(DB.PubDBType, "ItemA_20160922"), Ft_Tb(DB.PubDBType, "TBB011Temp_20160922")) &
                                    " Group by C01 order by 1 "
                    sql.AppendLine(rDay)
            End Select
            ' ItemB holds each item's total over the whole window and feeds both the 安全存量 update
            ' and the 平均值/銷售總數 update.
            rDay = " select C01,sum(Qty) as Qty  "
            rDay = rDay & String.Format(" into {0} from {1}", Ft_Tb(DB.PubDBType, "ItemB_20160922"), Ft_Tb(DB.PubDBType, "TBB011Temp_20160922")) &
                            " Group by C01 "
            sql.AppendLine(rDay)

            ' 補貨點 becomes ItemA Qty * Pri_TBA110C10 + Pri_TBA110C06, for example 10 * 1.5 + 2 =
            ' 17. Items with no sales in the window, or with C56='Y', keep their starting value.
            rDay = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160922"), Ft_Tb(DB.PubDBType, "ItemA_20160922"), "a.補貨點=(b.Qty*" & Pri_TBA110C10 & ")+" & Pri_TBA110C06, "a.A01=b.C01", "a.手動計算 <> 'Y'")
            sql.AppendLine(rDay)
            ' 安全存量 becomes Round(total / strNextDay * Pri_TBA110C04) + Pri_TBA110C05, for example
            ' total 60, window 6, factor 2 and base 5 give 25.
            rDay = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160922"), Ft_Tb(DB.PubDBType, "ItemB_20160922"), "a.安全存量=" & String.Format("Round((b.Qty/{0})*{1},0)+" & Pri_TBA110C05, strNextDay, Pri_TBA110C04), "a.A01=b.C01", "a.手動計算 <> 'Y'")
            sql.AppendLine(rDay)
            ' This update has no C56 condition, so 平均值 and 銷售總數 are refreshed for manually set
            ' items too.
            rDay = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160922"), Ft_Tb(DB.PubDBType, "ItemB_20160922"), String.Format("a.平均值=b.Qty/{0}" & ",a.銷售總數=b.Qty", strNextDay), "a.A01=b.C01")
            sql.AppendLine(rDay)
            Exec_SqlMSAC(DB, sql, False, Nothing)

            per_cent = 3

            ' Without DtMaster, only the count of C48='Y' items whose 安全存量 exceeds 庫存數 + 採購數 is
            ' produced. An empty result is stored as "0", and the count is written to TBA110.C09
            ' only when leItemUp is set.
            If DtMaster Is Nothing Then
                Dim temp_except As String = ""
                rDay = "Select count(x.A01) as 數量"
                rDay = rDay & " from (" & Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160922") & " x" &
                            " inner join " & "TBA011" & " a" &
                            " on x.A01 = a.A01) "
                rDay = rDay & " where a.C51<>'Y' and a.C17='' and a.C48='Y' And (x.安全存量 - x.庫存數 - x.採購數) > 0"
                temp_except = DB.GetData(DB, rDay, False)
                If temp_except <> "" Then
                    Pri_TBA110C09 = temp_except.ToString()
                    refTBA110C09 = temp_except.ToString()
                Else
                    Pri_TBA110C09 = "0"
                    refTBA110C09 = "0"
                End If
            End If

            If DtMaster IsNot Nothing Then
                ' Day3 moves the start of the oldest bucket forward past the periods excluded from
                ' the window, and ADDDay counts the days from Day3 to the newest end inclusive.
                ' Weekly with strNextDay 4: Days = Day7 + 83 and Day3 = Day7 + 56, so ADDDay = 28.
                Dim Days As String = str計算日起, Day7 As String = str計算日迄, Day3 As String = ""
                Dim strTemp3 As String
                If by計算方式 = "B" Then
                    If strNextDay = "12" Then
                        Day3 = Day7
                    Else
                        Day3 = DateAdd(DateInterval.Month, 12 - CDBL_X(strNextDay), CDate(Day7)).ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
                    End If
                Else
                    If strNextDay = "12" Then
                        Day3 = Day7
                    Else
                        Day3 = DateAdd(DateInterval.Day, 84 - CDBL_X(strNextDay) * 7, CDate(Day7)).ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
                    End If
                End If
                Dim ADDDay As Integer = DateDiff(DateInterval.Day, CDate(Day3), CDate(Days), vbSunday, FirstWeekOfYear.Jan1) + 1

                ' 扣訂單 is 庫存數 - 訂單數 and 建議採購量 is 安全存量 - 庫存數 - 採購數, which may still be negative
                ' here. 供應商量 counts the item's TBA006Item rows.
                rDay = "Select 0 as CK," &
                Ft_ImageCol(DB.PubDBType) & " as G2Image,rtrim(x.A01) as A01,x.C01,x.安全存量,x.補貨點," &
                "x.庫存數,x.採購數,x.訂單數,x.庫存數-x.訂單數 as 扣訂單," &
                "a.C05 as 進貨價,x.安全存量-x.庫存數-x.採購數 as 建議採購量," &
                Ft_IIF_Isnull(DB.PubDBType, "e.C01", "''") & " as 單位," &
                " (select count(*) from TBA006Item y where y.A02 = x.A01) as 供應商量,"

                rDay = rDay & "0 as 庫存可用,x.平均值," &
                "x.銷售總數,"

                ' Access chooses the smallest vendor code, while other databases choose the vendor
                ' row with the smallest C01. The Access loop at 421 later re-selects by C01 for
                ' items with more than one vendor.
                If DB.PubDBType = "ACCESS" Then
                    rDay = rDay & "(select  min(y.A01) as A01 from TBA006Item y where y.A02 = x.A01) as 廠商代碼"
                Else
                    rDay = rDay & "(select top 1 y.A01 from TBA006Item y where y.A02 = x.A01 order by y.C01 ) as 廠商代碼"
                End If
                rDay = rDay & ",x.採購設定"

                rDay = rDay & " into " & Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160923") &
                    " from (((" & Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160922") & " x" &
                    " inner join " & "TBA011" & " a" &
                    " on x.A01 = a.A01) "
                rDay = rDay & " left join TBA013 d on a.C04=d.A01)"
                rDay = rDay & " left join TBA105 e on a.C07=e.A01)"
                rDay = rDay & " where a.C51<>'Y'" &
                " and a.C17=''"
                DB.objCmd.CommandText = rDay
                DB.objCmd.ExecuteNonQuery()

                ' item_order keeps, per item present in the second InvtryAutoQty table, the
                ' earliest and latest TBB009L date among headers with C45='1'. The warehouse
                ' filter here is on C63, not C43.
                rDay = " select b.C01 as ItemCode,min(a.C01) as minday,max(a.C01) as maxday "
                rDay = rDay & " into " & Ft_Tb(DB.PubDBType, "item_order_21727") & " from ((TBB009L a inner join TBB011L b on a.A01=b.A01 and a.A02=b.A02)"
                rDay = rDay & " inner join " & Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160923") & " c on c.A01=b.C01)"
                rDay = rDay & " where a.C45='1'"
                If by倉庫代號.Trim <> "" Then
                    rDay = rDay & String.Format(" and a.C63={0}", DB.sqlstr(by倉庫代號, False))
                End If
                rDay = rDay & " group by b.C01"
                DB.objCmd.CommandText = rDay
                DB.objCmd.ExecuteNonQuery()


                rDay = "Select " & strTop & " x.CK,x.G2Image,x.A01,x.C01,x.安全存量,x.補貨點,x.庫存數,"
                rDay = rDay & "x.採購數,x.訂單數,x.扣訂單," & Ft_IIF_Isnull(DB.PubDBType, "b.C02", "''") & " as 進貨廠商,x.進貨價,"
                ' Negative suggestions are clamped to 0 in SQL, and s1 to s12, 已缺貨天數 and KA01 are
                ' zero placeholders.
                rDay = rDay & Ft_IIF(DB.PubDBType, "x.建議採購量 > 0", "x.建議採購量", "0") & " as 建議採購量,"
                rDay = rDay & "x.單位,x.供應商量,x.庫存可用,x.平均值,"
                rDay = rDay & "x.銷售總數,"
                rDay = rDay & "0 as s1,0 as s2,0 as s3,0 as s4,0 as s5,0 as s6,0 as s7,0 as s8,0 as s9,0 as s10,0 as s11,0 as s12,"
                rDay = rDay & "x.廠商代碼,x.採購設定"
                rDay = rDay & ",c.minday as 最早缺貨日,c.maxday as 最近缺貨日"
                rDay = rDay & ",0 as 已缺貨天數"
                rDay = rDay & "," & Ft_Cdbl(DB.PubDBType, "0") & " as KA01"
                rDay = rDay &
                " from ((" & Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160923") & " x" &
                " left join TBA006 b on x.廠商代碼 = b.A01) "
                rDay = rDay & " left join " & Ft_Tb(DB.PubDBType, "item_order_21727") & " c on x.A01=c.ItemCode)" &
                ""
                DB.objCmd.CommandText = rDay
                DB.objAdapt.SelectCommand = DB.objCmd
                DB.objAdapt.Fill(DtMaster)

                For L As Integer = 0 To DtMaster.Rows.Count - 1
                    ' When stock is above 補貨點, the suggested quantity is forced to 0; at or below
                    ' it, the SQL value stays.
                    If ((CDBL_X(DtMaster.Rows(L)("庫存數"))) <= (CDBL_X(DtMaster.Rows(L)("補貨點")))) Then
                    Else
                        DtMaster.Rows(L)("建議採購量") = "0"
                    End If

                    ' Items with neither 補貨點 nor 安全存量 get a suggestion equal to any shortfall of
                    ' stock plus purchases against orders, overriding the line above. For example,
                    ' 2 + 1 - 5 = -2 gives 2.
                    If (CDBL_X(DtMaster.Rows(L)("補貨點")) = 0) And (CDBL_X(DtMaster.Rows(L)("安全存量")) = 0) Then
                        Dim a_tmp計算力 As Double
                        a_tmp計算力 = CDBL_X(DtMaster.Rows(L)("庫存數")) + CDBL_X(DtMaster.Rows(L)("採購數")) - CDBL_X(DtMaster.Rows(L)("訂單數"))
                        If a_tmp計算力 < 0 Then
                            DtMaster.Rows(L)("建議採購量") = Math.Abs(a_tmp計算力)
                        End If
                    End If

                    ' 庫存可用 divides 扣訂單 by the per-day sales rate over ADDDay days. For example, 30
                    ' / (60 / 28) = 14.00. Items with no sales keep 0.
                    If ADDDay > 0 Then
                        If DtMaster.Rows(L)("銷售總數") / ADDDay > 0 Then
                            DtMaster.Rows(L)("庫存可用") = RoundS(DtMaster.Rows(L)("扣訂單") / (DtMaster.Rows(L)("銷售總數") / ADDDay), 2)
                        End If
                    End If

                    ' A positive 扣訂單 clears both shortage dates, so the IsDate test below fails
                    ' and 已缺貨天數 stays 0.
                    If CDBL_X(DtMaster.Rows(L)("扣訂單")) > 0 Then
                        DtMaster.Rows(L)("最早缺貨日") = String.Empty
                        DtMaster.Rows(L)("最近缺貨日") = String.Empty
                    End If


                    If IsDate(DtMaster.Rows(L)("最早缺貨日")) And IsDate(DtMaster.Rows(L)("最近缺貨日")) Then
                        ' The count is inclusive: an earliest shortage date 3 days before the
                        ' Cdays date gives 4.
                        DtMaster.Rows(L)("已缺貨天數") = DateDiff(DateInterval.Day, CDate(DtMaster.Rows(L)("最早缺貨日")), CDate(Cdays()), vbSunday, FirstWeekOfYear.Jan1) + 1
                    End If
                Next

                If DB.PubDBType = "ACCESS" Then
                    Dim iAdd As Integer = 0 : strTemp3 = ""
                    Dim adp3 As New DataTable
                    ' For each multi-vendor item this runs one query, overwriting 進貨價, 進貨廠商 and
                    ' 廠商代碼 with the first TBA006Item row ordered by C01.
                    For iAdd = 0 To DtMaster.Rows.Count - 1
                        If CDBL_X(DtMaster.Rows(iAdd)("供應商量")) > 1 Then
                            strTemp3 = "select top 1 a.A01,a.C01,b.C02 from (TBA006Item a inner join TBA006 b on a.A01=b.A01)" &
                                       " where a.A02 = '" & Replace(DtMaster.Rows(iAdd)("A01").ToString.Trim, "'", "''") & "' order by a.C01"
                            adp3.Clear()
                            adp3 = DB.GetDataTable(DB, strTemp3, errMessage)
                            If errMessage.Trim <> "" Then
                                ' A query error is raised so that it reaches the Catch and the
                                ' function returns False.
                                Err.Description = errMessage : Err.Raise(1)
                            ElseIf adp3.Rows.Count > 0 Then
                                DtMaster.Rows(iAdd)("進貨價") = CDBL_X(adp3.Rows(0)("C01").ToString.Trim)
                                DtMaster.Rows(iAdd)("進貨廠商") = adp3.Rows(0)("C02").ToString.Trim
                                DtMaster.Rows(iAdd)("廠商代碼") = adp3.Rows(0)("A01").ToString.Trim
                            End If
                        End If
                    Next
                End If
            End If

            If DtDetail IsNot Nothing Then
                ' DtDetail receives the per-item, per-period sums for the windowed periods.
                rDay = "Select " & strTop & " * from " & Ft_Tb(DB.PubDBType, "TBB011Temp_20160922") & ""
                DB.objCmd.CommandText = rDay
                DB.objAdapt.SelectCommand = DB.objCmd
                DB.objAdapt.Fill(DtDetail)
            End If

            If leItemUp Then
                ' Writes the calculated values into TBA011 C36, C37, C49 and C50 for items without
                ' C56='Y'. Items without sales in the window receive their starting defaults.
                rDay = Ft_Update_Join(DB.PubDBType, "TBA011", Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160922"), "a.C36=b.安全存量,a.C37=b.補貨點,a.C49=b.平均值,a.C50=b.銷售總數", "a.A01=b.A01", "a.C56<>'Y'")
                DB.objCmd.CommandText = rDay
                DB.objCmd.ExecuteNonQuery()


                Dim strTemp2C08 = ctime5()

                ' C09 is written only when the count at 296 was computed, i.e. when no DtMaster
                ' was requested; C08 is stamped in both cases.
                If DtMaster Is Nothing Then
                    rDay = "update TBA110 set C08='" & strTemp2C08 & "',C09=" & Pri_TBA110C09
                Else
                    rDay = "update TBA110 set C08='" & strTemp2C08 & "'"
                End If
                Pri_TBA110C08 = strTemp2C08
                refTBA110C08 = strTemp2C08
                DB.objCmd.CommandText = rDay
                DB.objCmd.ExecuteNonQuery()
            End If

            '先砍掉
            sql.Length = 0
            ' These drops run only after a successful pass; after an exception the tables stay
            ' until the opening drops of the next run.
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "ItemA_20160922")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "ItemB_20160922")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "TBB011_20160922")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "TBB009Day20160922")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "TBB011Temp_20160922")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160922")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "InvtryAutoQty_20160923")))
            sql.AppendLine(String.Format("Drop Table {0} ", Ft_Tb(DB.PubDBType, "item_order_21727")))
            Exec_Sql(DB, sql, 0, False, "")

            per_cent = 4
        Catch ex As Exception
            ' The VB Err object carries the exception's message here, and per_cent still shows how
            ' far the run got.
            errMessage = Err.Description
            pub_Up_Pr_ITEMC36C37 = False : Exit Function
        End Try

        pub_Up_Pr_ITEMC36C37 = True
    End Function

    ''' <summary>
    ''' Turns a comma- or whitespace-separated list into SQL literals, for example "A1, 'B''2',
    ''' N'C'" becomes 'A1','B''2',N'C'. Quoted items use '' as an escaped quote, and an unterminated
    ''' quote takes the rest of the string. Bare items run to the next comma and are trimmed,
    ''' keeping inner spaces. Every output value has its quotes doubled again before being wrapped.
    ''' </summary>
    Private Function pri_SqlInList(ByVal byList As String) As String
        Dim items As New List(Of String)
        Dim s As String = byList.Trim
        Dim i As Integer = 0
        While i < s.Length
            Dim c As Char = s(i)
            If Char.IsWhiteSpace(c) OrElse c = ","c Then i += 1 : Continue While
            Dim prefix As String = ""
            ' N or n counts as a prefix only when a quote follows immediately, so a bare code such
            ' as N1 stays a plain value.
            If (c = "N"c OrElse c = "n"c) AndAlso i + 1 < s.Length AndAlso s(i + 1) = "'"c Then
                prefix = "N" : i += 1 : c = s(i)
            End If
            If c = "'"c Then
                Dim sb As New StringBuilder
                i += 1
                Do While i < s.Length
                    If s(i) = "'"c Then
                        ' A doubled quote inside a quoted item adds one quote and continues; a
                        ' single quote ends the item. Any text after it up to the next comma
                        ' becomes a separate bare item.
                        If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then sb.Append("'"c) : i += 2 : Continue Do
                        i += 1 : Exit Do
                    End If
                    sb.Append(s(i)) : i += 1
                Loop
                items.Add(prefix & "'" & sb.ToString.Replace("'", "''") & "'")
            Else
                Dim j As Integer = s.IndexOf(","c, i)
                If j < 0 Then j = s.Length
                items.Add("'" & s.Substring(i, j - i).Trim.Replace("'", "''") & "'")
                i = j
            End If
        End While
        Return String.Join(",", items.ToArray())
    End Function

End Class
