' Computes bundle campaigns in two stages, using a ClassDB connection and in-memory DataTables.
' The first function builds one SQL batch that picks the campaigns whose date, site and
' customer-identity conditions match. The same batch totals the purchased quantities on each
' campaign's A and B sides and derives how many complete sets each campaign yields, then the
' results are read back into the ByRef tables. The second function works on DataTables only: for
' each campaign it takes the smallest number of sets the item lines can fill, and for the
' special-price method it reprices that many units, splitting lines that hold more than needed.
' Item lines marked DisType "G" are left out of later counting and repricing in the second
' function.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Math
Imports DrareLix.Fun_App1
Imports DrareLix.fun_TQL
Imports System.Text.RegularExpressions

Partial Public Class Bfun

    '配組活動_任意配與計算
    Private Function fun_配組活動_任意配計算_商品分類(ByRef DB As ClassDB, ByVal refsbTest As System.Text.StringBuilder, ByVal by日期 As String, ByVal by據點代號 As String, ByVal by顧客身份 As String, ByRef refdtCost As System.Data.DataTable, ByRef refdtItemGroup As System.Data.DataTable, ByVal byLang As String, ByRef errMessage As String) As Boolean
        Dim Sql As String
        Dim sbSQL As New System.Text.StringBuilder
        ' Every statement below writes or reads this table name through Ft_Tb, so the whole batch
        ' shares one candidate list of campaign A01/C12 pairs.
        Dim TempTable As String


        'Item_2529 ‘商品庫依活動資格條件篩選後,可用之商品庫
        TempTable = "TBA160_Temp模式_200627"

        ' Nothing reaches the database until Exec_Sql further down; the statements are only
        ' collected in sbSQL, ordered so each table is created by its SELECT INTO before later
        ' statements insert into, update or read it.
        Try

            sbSQL.Clear()

            'buy1date
            Sql = " Select a.A01,a.C12,'ONE' as strType into " & Ft_Tb(DB.PubDBType, TempTable) & " from ((((" & Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528") & " a "
            Sql += " inner join TBA164 b on a.A01=b.A01)"
            Sql += " left join TBA161 c on b.A01=c.A01)"
            Sql += " left join TBA162 d on b.A01=d.A01)"
            Sql += " left join TBA163 e on b.A01=e.A01)"
            Sql += " where c.A01 is null and d.A01 is null and e.A01 is null"
            Sql += " and a.C14='E'"
            ' The joins can repeat a campaign row, and GROUP BY folds those copies into one row
            ' per A01/C12 pair.
            Sql += " group by a.A01,a.C12"
            sbSQL.AppendLine(Sql)

            'buy2+據點代號
            Sql = "insert into " & Ft_Tb(DB.PubDBType, TempTable)
            ' Date condition only: a TBA161 row must equal by日期, and no site or customer rows may
            ' exist. A campaign whose date rows name other days drops out entirely.
            Sql += " Select a.A01,a.C12,'ONE' as strType from ((((" & Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528") & " a "
            Sql += " inner join TBA164 b on a.A01=b.A01)"
            Sql += " inner join TBA161 c on b.A01=c.A01)"
            Sql += " left join TBA162 d on b.A01=d.A01)"
            Sql += " left join TBA163 e on b.A01=e.A01)"
            Sql += " where c.C01=" & DB.sqlstr(by日期, False)
            Sql += " and d.A01 is null and e.A01 is null"
            Sql += " and a.C14='E'"
            Sql += " group by a.A01,a.C12"
            sbSQL.AppendLine(Sql)

            'buy2+營業區
            Sql = "insert into " & Ft_Tb(DB.PubDBType, TempTable)
            ' Date and site rows both present and both matching, with no customer rows.
            Sql += " Select a.A01,a.C12,'ONE' as strType from ((((" & Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528") & " a "
            Sql += " inner join TBA164 b on a.A01=b.A01)"
            Sql += " inner join TBA161 c on b.A01=c.A01)"
            Sql += " inner join TBA162 d on b.A01=d.A01)"
            Sql += " left join TBA163 e on b.A01=e.A01)"
            Sql += " where c.C01=" & DB.sqlstr(by日期, False)
            Sql += " and d.C01=" & DB.sqlstr(by據點代號, False)
            Sql += " and e.A01 is null"
            Sql += " and a.C14='E'"
            Sql += " group by a.A01,a.C12"
            sbSQL.AppendLine(Sql)

            '顧客身份
            If by顧客身份.Trim <> "" Then
                ' buy2+營業區+顧客身份
                Sql = "insert into " & Ft_Tb(DB.PubDBType, TempTable)
                ' Built only when a customer identity is given; with a blank by顧客身份, campaigns
                ' carrying any TBA163 row never enter the candidate list. This pattern needs date,
                ' site and customer all matching.
                Sql += " Select a.A01,a.C12,'ONE' as strType from ((((" & Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528") & " a "
                Sql += " inner join TBA164 b on a.A01=b.A01)"
                Sql += " inner join TBA161 c on b.A01=c.A01)"
                Sql += " inner join TBA162 d on b.A01=d.A01)"
                Sql += " inner join TBA163 e on b.A01=e.A01)"
                Sql += " where c.C01=" & DB.sqlstr(by日期, False)
                Sql += " and d.C01=" & DB.sqlstr(by據點代號, False)
                Sql += " and e.C01=" & DB.sqlstr(by顧客身份, False)
                Sql += " and a.C14='E'"
                Sql += " group by a.A01,a.C12"
                sbSQL.AppendLine(Sql)

                'buy2+顧客身份
                Sql = "insert into " & Ft_Tb(DB.PubDBType, TempTable)
                ' Date and customer matching, with no site rows.
                Sql += " Select a.A01,a.C12,'ONE' as strType from ((((" & Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528") & " a "
                Sql += " inner join TBA164 b on a.A01=b.A01)"
                Sql += " inner join TBA161 c on b.A01=c.A01)"
                Sql += " left join TBA162 d on b.A01=d.A01)"
                Sql += " inner join TBA163 e on b.A01=e.A01)"
                Sql += " where c.C01=" & DB.sqlstr(by日期, False)
                Sql += " and d.A01 is null"
                Sql += " and e.C01=" & DB.sqlstr(by顧客身份, False)
                Sql += " and a.C14='E'"
                Sql += " group by a.A01,a.C12"
                sbSQL.AppendLine(Sql)
            End If

            'buy3+營服區
            Sql = "insert into " & Ft_Tb(DB.PubDBType, TempTable)
            ' Site condition alone: the TBA162 row must equal by據點代號, and no date or customer rows
            ' may exist.
            Sql += " Select a.A01,a.C12,'ONE' as strType from ((((" & Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528") & " a "
            Sql += " inner join TBA164 b on a.A01=b.A01)"
            Sql += " left join TBA161 c on b.A01=c.A01)"
            Sql += " inner join TBA162 d on b.A01=d.A01)"
            Sql += " left join TBA163 e on b.A01=e.A01)"
            Sql += " where d.C01=" & DB.sqlstr(by據點代號, False)
            Sql += " and c.A01 is null and e.A01 is null"
            Sql += " and a.C14='E'"
            Sql += " group by a.A01,a.C12"
            sbSQL.AppendLine(Sql)

            ' Site and customer matching with no date rows; like the other customer patterns, it
            ' is skipped for a blank identity.
            If by顧客身份.Trim <> "" Then
                'buy3+營服區+顧客身份
                Sql = "insert into " & Ft_Tb(DB.PubDBType, TempTable)
                Sql += " Select a.A01,a.C12,'ONE' as strType from ((((" & Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528") & " a "
                Sql += " inner join TBA164 b on a.A01=b.A01)"
                Sql += " left join TBA161 c on b.A01=c.A01)"
                Sql += " inner join TBA162 d on b.A01=d.A01)"
                Sql += " inner join TBA163 e on b.A01=e.A01)"
                Sql += " where d.C01=" & DB.sqlstr(by據點代號, False)
                Sql += " and e.C01=" & DB.sqlstr(by顧客身份, False)
                Sql += " and c.A01 is null"
                Sql += " and a.C14='E'"
                Sql += " group by a.A01,a.C12"
                sbSQL.AppendLine(Sql)
            End If

            '全部商品
            If by顧客身份.Trim <> "" Then
                ' Customer condition alone, again only when a customer identity is given.
                Sql = "insert into " & Ft_Tb(DB.PubDBType, TempTable)
                Sql += " Select a.A01,a.C12,'ONE' as strType from ((((" & Ft_Tb(DB.PubDBType, "TBA160_整理可用_200528") & " a "
                Sql += " inner join TBA164 b on a.A01=b.A01)"
                Sql += " left join TBA161 c on b.A01=c.A01)"
                Sql += " left join TBA162 d on b.A01=d.A01)"
                Sql += " inner join TBA163 e on b.A01=e.A01)"
                Sql += " where e.C01=" & DB.sqlstr(by顧客身份, False)
                Sql += " and c.A01 is null and d.A01 is null"
                Sql += " and a.C14='E'"
                Sql += " group by a.A01,a.C12"
                sbSQL.AppendLine(Sql)
            End If

            ' Builds the working table TBA165OK_528 from every TBA165 row of a candidate campaign
            ' plus its TBA164 category fields. 標示種類 becomes '' when c.C05 is null, so later tests
            ' can use <>''. SELECT INTO creates the four counter columns from a.C14, and the next
            ' statement sets them to 0.
            Sql = "Select b.C12 as strOrderBy,b.strType"
            Sql += " ,c.C01 as 類別,c.C02 as 類別品代碼"
            Sql += "," & Ft_IIF_Isnull(DB.PubDBType, "c.C05", "''") & " as 標示種類"
            Sql += " ,a.C14 as sumQty"
            Sql += " ,a.C14 as A_sumQty"
            Sql += " ,a.C14 as B_sumQty"
            Sql += " ,a.C14 as 組數"
            Sql += " ,a.* "
            Sql += " into " & Ft_Tb(DB.PubDBType, "TBA165OK_528") & " from ((TBA165 a inner join " & Ft_Tb(DB.PubDBType, TempTable) & " b on a.A01=b.A01)"
            Sql += " inner join TBA164 c on a.A01=c.A01)"
            Sql += " where strType='ONE'"
            sbSQL.AppendLine(Sql)

            ' Zeroing must come before the joined updates: rows with no match in the quantity
            ' tables keep 0, and the A2/B2 updates add onto whatever A1/B1 left.
            Sql = "update " & Ft_Tb(DB.PubDBType, "TBA165OK_528") & " set sumQty=0,A_sumQty=0,B_sumQty=0,組數=0 "
            sbSQL.AppendLine(Sql)

            'A-1
            Sql = " select b.A01 as 折扣單號,sum(a.C02) as qty into "
            ' Four quantity totals per campaign are built from Item_2529, keyed by TBA164.A01.
            ' When b.C01 is 'A' an item matches by its A01, and when it is 'B' by its C01; b.C05
            ' picks side A or B. This total is side A matched by item A01.
            Sql += Ft_Tb(DB.PubDBType, "up_A1_240328") & " from " & Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.A01=b.C02"
            Sql += " where b.C01='A' and b.C05='A' group by b.A01"
            sbSQL.AppendLine(Sql)

            'A-2
            Sql = " select b.A01 as 折扣單號,sum(a.C02) as qty into "
            ' Side A matched through the item's C01 instead of its A01.
            Sql += Ft_Tb(DB.PubDBType, "up_A2_240328") & " from " & Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.C01=b.C02"
            Sql += " where b.C01='B' and b.C05='A' group by b.A01"
            sbSQL.AppendLine(Sql)

            'B-1
            Sql = " select b.A01 as 折扣單號,sum(a.C02) as qty into "
            ' Side B matched by item A01.
            Sql += Ft_Tb(DB.PubDBType, "up_B1_240328") & " from " & Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.A01=b.C02"
            Sql += " where b.C01='A' and b.C05='B' group by b.A01"
            sbSQL.AppendLine(Sql)

            'B-2
            Sql = " select b.A01 as 折扣單號,sum(a.C02) as qty into "
            ' Side B matched by item C01.
            Sql += Ft_Tb(DB.PubDBType, "up_B2_240328") & " from " & Ft_Tb(DB.PubDBType, "Item_2529") & " a inner join TBA164 b on a.C01=b.C02"
            Sql += " where b.C01='B' and b.C05='B'group by b.A01"
            sbSQL.AppendLine(Sql)

            '更新銷售數
            Sql = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"), Ft_Tb(DB.PubDBType, "up_A1_240328"), "a.A_sumQty=b.qty", "a.A01=b.折扣單號", "strType='ONE' and 標示種類<>''")
            ' Only marked rows (標示種類<>'') take part. A_sumQty becomes A1 plus A2, and B_sumQty
            ' becomes B1 plus B2. For example, 4 units matched by item and 3 by category give
            ' A_sumQty 7.
            sbSQL.AppendLine(Sql)
            Sql = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"), Ft_Tb(DB.PubDBType, "up_A2_240328"), "a.A_sumQty=a.A_sumQty+b.qty", "a.A01=b.折扣單號", "strType='ONE' and 標示種類<>''")
            sbSQL.AppendLine(Sql)
            Sql = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"), Ft_Tb(DB.PubDBType, "up_B1_240328"), "a.B_sumQty = b.qty", "a.A01=b.折扣單號", "strType='ONE' and 標示種類<>''")
            sbSQL.AppendLine(Sql)
            Sql = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"), Ft_Tb(DB.PubDBType, "up_B2_240328"), "a.B_sumQty=a.B_sumQty+b.qty", "a.A01=b.折扣單號", "strType='ONE' and 標示種類<>''")
            sbSQL.AppendLine(Sql)

            '任意件數
            Sql = " Select A01,max(C01) as C01,類別,類別品代碼 into " & Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP") & " from " & Ft_Tb(DB.PubDBType, "TBA165OK_528") & " "
            ' Unmarked rows compare sumQty with C01, and sumQty is still 0 at this point, so only
            ' rows with C01 of 0 or less pass. max(C01) keeps one threshold per campaign and
            ' category.
            Sql += " where sumQty>=C01 and 標示種類=''"
            Sql += " group by A01,類別,類別品代碼"
            sbSQL.AppendLine(Sql)

            Sql = "insert into " & Ft_Tb(DB.PubDBType, "TBA165_data_528_TEMP") & " (A01,C01,類別,類別品代碼)"
            Sql += " Select A01,max(C01) as C01,類別,類別品代碼 from " & Ft_Tb(DB.PubDBType, "TBA165OK_528") & " "
            ' Marked rows qualify when both sides reach their required counts: C19 for side A and
            ' C20 for side B.
            Sql += " where  標示種類<>'' and A_sumQty>=C19 and B_sumQty>=C20 "
            Sql += " group by A01,類別,類別品代碼"
            sbSQL.AppendLine(Sql)

            ' Sets per side-A row are the integer part of A_sumQty/C19, formed by Ft_Int for the
            ' database type; C19>0 keeps division by zero out. For example, A_sumQty 7 with C19 3
            ' gives 2.
            Sql = " select A01," & Ft_Int(DB.PubDBType, "A_sumQty/C19") & " as 組數 into "
            Sql += Ft_Tb(DB.PubDBType, "TB_組數單號") & " from " & Ft_Tb(DB.PubDBType, "TBA165OK_528")
            Sql += " where 標示種類='A' and C19>0"
            sbSQL.AppendLine(Sql)

            ' Side-B rows add their own count from B_sumQty/C20, guarded the same way.
            Sql = " insert into " & Ft_Tb(DB.PubDBType, "TB_組數單號")
            Sql += " select A01," & Ft_Int(DB.PubDBType, "B_sumQty/C20") & " as 組數 from "
            Sql += Ft_Tb(DB.PubDBType, "TBA165OK_528") & " where 標示種類='B' and C20>0"
            sbSQL.AppendLine(Sql)

            ' The per-campaign minimum is the number of sets both sides can fill; side A giving 2
            ' and side B giving 1 yields 1.
            Sql = " select A01,min(組數) as 組數 into "
            Sql += Ft_Tb(DB.PubDBType, "Up_組數單號") & " from " & Ft_Tb(DB.PubDBType, "TB_組數單號") & " group by A01"
            sbSQL.AppendLine(Sql)

            ' Writes that count back to every marked row of the campaign; unmarked rows keep 組數 0.
            Sql = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBA165OK_528"), Ft_Tb(DB.PubDBType, "Up_組數單號"), "a.組數 = b.組數", "a.A01=b.A01", "strType='ONE' and 標示種類<>''")
            sbSQL.AppendLine(Sql)

            ' Runs the whole collected batch in a single call.
            Call Exec_Sql(DB, sbSQL, 0, True, "")

            ' The ByRef tables are replaced below. Clear and Reset first empty the old objects of
            ' rows and schema, so other references to them no longer show stale data.
            refdtCost.Clear()
            refdtCost.Reset()
            refdtItemGroup.Clear()
            refdtItemGroup.Reset()

            Sql = "select * from " & Ft_Tb(DB.PubDBType, "TBA165OK_528")
            refdtItemGroup = DB.GetDataTable(DB, Sql, errMessage)

            ' Returns one row per campaign with the smallest set count and the smallest A and B
            ' quantities those sets use. An unmarked row holds 組數 0, so any campaign that has one
            ' gets 0 here. For a campaign whose rows all have 組數 2, C19 3 and C20 1, A_sumQtygp is
            ' 6 and B_sumQtygp is 2.
            Sql = "select A01,min(組數) as 組數,min(組數*C19) as A_sumQtygp,min(組數*C20) as B_sumQtygp from " & Ft_Tb(DB.PubDBType, "TBA165OK_528") & " group by A01 order by A01 "
            refdtCost = DB.GetDataTable(DB, Sql, errMessage)


            Return True
        Catch ex As Exception
            ' Inside a VB Catch block, Err carries the caught exception, so its Description is the
            ' message returned to the caller.
            errMessage = Err.Description
            Return False
        End Try
    End Function

    '配組活動處理
    Private Function fun_配組活動_處理(ByRef DB As ClassDB, ByVal refdtCost As System.Data.DataTable, ByVal refdtItem折扣方式 As System.Data.DataTable, ByRef refdtItem As System.Data.DataTable, ByRef refdt贈品 As System.Data.DataTable, ByVal byLang As String, ByRef errMessage As String) As Boolean

        Try
            Dim dtTemp As New System.Data.DataTable
            Dim strC01Name As String = ""
            Dim strMsg As String = ""
            Dim dtItemTemp As New System.Data.DataTable

            '同一商品在不同筆資料,
            dtItemTemp = refdtItem.Clone()
            ' Groups the cost rows by campaign A01. Each group lists the required item keys (C02),
            ' how items are matched (C01) and the units needed per set (C03).
            Dim MyKeyLists = refdtCost.AsEnumerable.GroupBy(Function(myRow) myRow.Item("A01"))

            If CDBL_X(MyKeyLists.Count) > 0 Then
                For Each MyRows In MyKeyLists

                    Dim S01 As String = MyRows.Key.ToString.Trim
                    Dim MaxTime As Integer = -1
                    Dim tmpTime As Integer                       '最高組數

                    dtTemp.Clear()
                    ' The RowFilter is set and cleared around ToTable, so the shared view of
                    ' refdtCost is left unfiltered for the next campaign and for callers.
                    refdtCost.DefaultView.RowFilter = " A01='" & Trim(S01) & "'"
                    dtTemp = refdtCost.DefaultView.ToTable
                    refdtCost.DefaultView.RowFilter = ""

                    '計算最高組數
                    For ii As Integer = 0 To dtTemp.Rows.Count - 1

                        ' strType is the key an item must carry: its kindid when the requirement's
                        ' C01 is "B", otherwise its C01.
                        Dim strType As String = Trim(dtTemp.Rows(ii).Item("C02"))
                        Dim BuyQty As Double

                        '取得使用次數
                        '2021.05.10 修正使用商品件數算法。
                        BuyQty = refdtItem.AsEnumerable.Where(Function(row) Trim(row.Item("DisType")) <> "G").Where(Function(row) Trim(row.Item(If(Trim(dtTemp.Rows(ii).Item("C01")) = "B", "kindid", "C01"))) = strType).Sum(Function(row) CDBL_X(row.Item("C02")))

                        '從最少的組數為組數
                        '計算商品可折組數
                        If MaxTime < 0 Then
                            ' Each requirement gives bought units divided by units per set,
                            ' floored, and MaxTime keeps the smallest of these. For example, 5
                            ' units at 2 per set and 7 units at 3 per set both floor to 2, so
                            ' MaxTime is 2. BuyQty counts lines with any DisType except "G", so
                            ' lines already consumed by an earlier campaign in this call are not
                            ' counted again.
                            MaxTime = Floor(BuyQty / dtTemp.Rows(ii).Item("C03"))
                        Else
                            tmpTime = Floor(BuyQty / dtTemp.Rows(ii).Item("C03"))
                            If MaxTime > tmpTime Then
                                MaxTime = tmpTime
                            End If
                        End If
                        ' Once any requirement yields zero sets the campaign cannot apply, so the
                        ' remaining requirements are skipped. MaxTime stays -1 for an empty group.
                        If MaxTime <= 0 Then
                            Exit For
                        End If
                    Next

                    ' Only campaigns with at least one full set change the item lines.
                    If MaxTime >= 1 Then
                        Dim MyKeyList As New System.Data.DataTable
                        MyKeyList.Clear()
                        refdtItem折扣方式.DefaultView.RowFilter = " A01='" & Trim(S01) & "'"
                        MyKeyList = refdtItem折扣方式.DefaultView.ToTable
                        refdtItem折扣方式.DefaultView.RowFilter = ""
                        ' A qualifying campaign without a discount-method row is treated as bad
                        ' data. Err.Raise jumps to the Catch, which returns False, and changes
                        ' already made to refdtItem stay in place.
                        If MyKeyList.Rows.Count <= 0 Then
                            Err.Description = "資料異常!!"
                            Err.Raise(1)
                        End If

                        ' Only the first discount-method row is read: C04 is the special unit
                        ' price, C03 the method, and C02 the item category that selects the branch
                        ' below.
                        Dim Type11 As String = CDBL_X(MyKeyList.Rows(0).Item("C04") & "")    '特價
                        Dim abHeadNo As String = S01                                       '活動單號
                        Dim C03tmp As String = Fun_Days.Trim(MyKeyList.Rows(0).Item("C03") & "") '特價方式
                        Dim ItemC01 As String = Trim(MyKeyList.Rows(0).Item("C02") & "")   '商品類別

                        For ij As Integer = 0 To dtTemp.Rows.Count - 1

                            '折數計算
                            Dim sumQty As Double
                            Dim strType As String
                            Dim Type12 As Double
                            Dim str贈送數量 As String

                            Select Case C03tmp
                                Case "A" '特殊價

                                    ' The units to reprice for a requirement are sets times units
                                    ' per set; MaxTime 2 and C03 3 give 6.
                                    sumQty = MaxTime * CDBL_X(dtTemp.Rows(ij).Item("C03"))
                                    strType = Trim(dtTemp.Rows(ij).Item("C02"))
                                    str贈送數量 = Fun_Days.RoundS(Type11, DB.intRound)     '贈送數量
                                    Type12 = 0
                                    '只計算A
                                    Select Case ItemC01.Trim
                                        Case "A"
                                            ' Walks the item lines in table order and takes only
                                            ' blank-DisType lines whose key matches, until sumQty
                                            ' units are repriced.
                                            For i As Integer = 0 To refdtItem.Rows.Count - 1
                                                strC01Name = Trim(refdtItem.Rows(i).Item("C01Name") & "")
                                                strMsg = "【配組活動:單價】" & strC01Name & " 原單價:" & Fun_Days.FormatRound(DB, refdtItem.Rows(i).Item("DefAmt"), False, False)
                                                If Fun_Days.Trim(refdtItem.Rows(i).Item("DisType")) = "" Then
                                                    If Fun_Days.Trim(refdtItem.Rows(i).Item(If(Trim(dtTemp.Rows(ij).Item("C01")) = "B", "kindid", "C01"))) = strType.Trim Then
                                                        ' Example with sumQty 6 and matching lines of 4 and
                                                        ' 5 units: the 4-unit line is repriced whole and
                                                        ' sumQty drops to 2. The 5-unit line is then split
                                                        ' into 2 repriced units and a 3-unit remainder.
                                                        If CDBL_X(refdtItem.Rows(i).Item("C02")) > sumQty Then
                                                            '有剩餘
                                                            Type12 = CDBL_X(refdtItem.Rows(i).Item("C02")) - sumQty

                                                            '2020.04.10 修正，改寫
                                                            Dim drRest As System.Data.DataRow = dtItemTemp.NewRow()
                                                            ' The remainder copies every field of the original
                                                            ' line, keeps its unit price C03 and recomputes the
                                                            ' total C04 for the leftover quantity. It waits in
                                                            ' dtItemTemp, so later campaigns in this call
                                                            ' neither count nor reprice it. InsertAt(0) puts
                                                            ' each new remainder ahead of earlier ones.
                                                            drRest.ItemArray = refdtItem.Rows(i).ItemArray
                                                            drRest.Item("C02") = Type12
                                                            drRest.Item("C04") = Fun_Days.RoundS((CDBL_X(drRest.Item("C03")) * Type12), DB.intRound)
                                                            dtItemTemp.Rows.InsertAt(drRest, 0)

                                                            ' The repriced part is marked "G" so later counting
                                                            ' and repricing skip it. It takes the special unit
                                                            ' price and the matching total, C06 "100", and a C11
                                                            ' note naming the original price, the special price
                                                            ' and the campaign.
                                                            refdtItem.Rows(i).Item("DisType") = "G"
                                                            refdtItem.Rows(i).Item("C02") = sumQty
                                                            refdtItem.Rows(i).Item("C03") = str贈送數量
                                                            refdtItem.Rows(i).Item("C04") = Fun_Days.RoundS(CDBL_X(str贈送數量) * sumQty, DB.intRound)
                                                            refdtItem.Rows(i).Item("C06") = "100"

                                                            refdtItem.Rows(i).Item("C11") = strMsg & " 特價:" & str贈送數量 & " 折扣編號:" & abHeadNo

                                                            ' A split line always uses up what is left, so
                                                            ' sumQty becomes 0 and the loop below ends.
                                                            sumQty = 0
                                                        Else
                                                            '沒了
                                                            refdtItem.Rows(i).Item("DisType") = "G"    '贈送改變
                                                            refdtItem.Rows(i).Item("C03") = str贈送數量
                                                            refdtItem.Rows(i).Item("C04") = Fun_Days.RoundS(CDBL_X(str贈送數量) * CDBL_X(refdtItem.Rows(i).Item("C02")), DB.intRound)
                                                            refdtItem.Rows(i).Item("C06") = "100"
                                                            refdtItem.Rows(i).Item("C11") = strMsg & " 特價:" & str贈送數量 & " 折扣編號:" & abHeadNo
                                                            ' A line repriced whole takes its full quantity off
                                                            ' sumQty.
                                                            sumQty = sumQty - CDBL_X(refdtItem.Rows(i).Item("C02"))
                                                        End If
                                                        ' The loop stops early only when sumQty reaches
                                                        ' exactly 0. If the matching lines run out first,
                                                        ' the rest of sumQty is not applied.
                                                        If sumQty = 0 Then Exit For
                                                    End If
                                                End If
                                            Next
                                        Case "B"
                                            ' This Continue For belongs to the requirement loop,
                                            ' so category "B" moves to the next requirement
                                            ' without changes. Category "C" and methods other than
                                            ' "A" also leave the lines as they are.
                                            Continue For
                                        Case "C"

                                    End Select

                            End Select

                        Next

                    End If

                Next


            End If

            '兩層for數回
            For ii As Integer = 0 To dtItemTemp.Rows.Count - 1

                ' Remainder lines join refdtItem only after every campaign has been processed;
                ' ImportRow copies each row with its values.
                Dim dr As System.Data.DataRow = dtItemTemp.Rows(ii)
                refdtItem.ImportRow(dr)

            Next

            Return True
        Catch ex As Exception
            ' Failures report through Err.Description, the same way as in the first function.
            errMessage = Err.Description
            Return False
        End Try
    End Function

End Class
