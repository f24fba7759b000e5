' Builds one batch of SQL that fills a report work table with stock movements for a date range and
' then runs it in a single call. The first statement creates the table empty, by running SELECT
' INTO with a WHERE 1=0 filter, so that its column types are fixed before any data arrives. Each
' later statement is an INSERT that maps its select list by position onto the shared column list
' strF2. strEditType chooses which groups of source tables are copied, and an empty value copies
' them all. An optional opening-balance row, computed before the batch is built, is added
' alongside the movements.
Imports System.Data.SqlClient



Partial Public Class Bislogic


#Region "pri_Data_StockChangeList_GS 出入庫異動多單位印表"
    ''' <summary>
    ''' Returns True once the whole batch has been handed to fun_TQL.Exec_SqlMSAC. Returns False,
    ''' with errMessage set, when the opening-balance call reports failure or anything throws.
    ''' strUday and strBDay bound every date filter inclusively through BETWEEN. strWH and
    ''' strItemCode are optional filters that are skipped when they trim to empty. The batch is only
    ''' assembled in selcStr and sent at the end, so nothing reaches the database if an exception
    ''' occurs while the text is being built.
    ''' </summary>
    Private Function pri_Data_StockChangeList_GS(ByRef DB As ClassDB, strUday As String, strBDay As String, strStoreP As String, _
                  strItemCode As String, str批號 As String, str有效日 As String, strWH As String, strEditType As String, _
                  byLanguage As String, _
                  by期初計算 As Boolean, by計算_批日 As Boolean, by期初計算_批 As Boolean, _
                  ByRef errMessage As String) As Boolean
        Dim strSQL As String
        Dim dc0 As Double
        Dim strF2 As String
        Dim selcStr As System.Text.StringBuilder
        Try
            ' dc0 starts at zero so the opening-balance row has a defined quantity, and the value
            ' left after fun_stockBeginning_GS is the one written into that row.
            dc0 = 0
            selcStr = New System.Text.StringBuilder
            strF2 = ""
            If by期初計算 Then
                ' Runs only when by期初計算 is set, before any SQL is built. A False result is turned
                ' into an exception so control jumps straight to the Catch block, and the message
                ' placed in Err.Description comes back out through errMessage there.
                If fun_stockBeginning_GS(DB, strWH, strUday,
                                      strItemCode, str批號, str有效日,
                                      dc0, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If

            '新建報表暫存表

            strSQL = " select a.C01 as Days,"
            strSQL = strSQL & "a.A01 as SN, "
            ' The 250-space literal makes the Type column a character column wide enough for the
            ' labels written by later inserts. Without it, the column would take the width of an
            ' empty literal and longer labels would not fit.
            strSQL = strSQL & String.Format("'" & Space(250) & "' as Type,")
            strSQL = strSQL & "b.C07 as Qty,"
            ' Appending 255 spaces widens Emp past the width of a.C11, because later inserts put
            ' other columns, such as a.C10, a.C02 and b.C05, into this slot.
            strSQL = strSQL & "a.C11+'" & Space(255) & "' as Emp,"
            strSQL = strSQL & "b.C01 as Item,"
            strSQL = strSQL & "a.C18 as WhID,"
            strSQL = strSQL & "b.C03 as 批號,"
            strSQL = strSQL & "b.C04 as 有效日,"
            ' Sno takes the type of b.C07 here, so it is numeric and can hold the literal tags
            ' 1.1, 2.1, 3, 3.8, 3.9, 4, 5, 6 and 7 inserted later.
            strSQL = strSQL & "b.C07 as Sno,"
            strSQL = strSQL & "a.C26 as createDay,"
            strSQL = strSQL & "a.C27 as editDay"
            ' fun_TQL.Ft_Tb receives the database type and the base name, and every statement in
            ' this batch uses the same call, so all of them refer to the same table.
            strSQL = strSQL & " into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " from TBB014 a "
            strSQL = strSQL & " inner join TBB015GS b on a.A01=b.A01 "
            strSQL = strSQL & " Where 1=0"

            selcStr.AppendLine(strSQL)

            'SQL執行
            strF2 = "Days,SN,Type,Qty,Emp,Item,WhID,批號,有效日,Sno,createDay,editDay"
            ' An empty edit type selects every block, and "B1" selects only this one. The same
            ' pattern, with "E1", "A1", "C1" and "D1", guards the other blocks.
            If strEditType.Trim = "" Or strEditType.Trim = "B1" Then
                '進貨單
                strSQL = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ")"
                strSQL = strSQL & " select a.C01 as Days,"
                strSQL = strSQL & "a.A01 as SN, "
                strSQL = strSQL & String.Format("{0} as Type,", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL & "b.C07 as Qty,"
                strSQL = strSQL & "a.C11+'" & Space(255) & "' as Emp,"
                strSQL = strSQL & "b.C01 as Item,"
                strSQL = strSQL & "a.C18 as WhID,"
                strSQL = strSQL & "b.C03 as 批號,"
                strSQL = strSQL & "b.C04 as 有效日,"
                strSQL = strSQL & "2.1 as Sno,"
                strSQL = strSQL & "a.C26 as createDay,"
                strSQL = strSQL & "a.C27 as editDay"
                strSQL = strSQL & " from TBB014 a "
                strSQL = strSQL & " inner join TBB015GS b on a.a01=b.a01 "
                ' Every date filter compares the header column C01 with BETWEEN, so both strUday
                ' and strBDay are included in the range.
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                ' This statement and the next differ only in the a.C31 test, '<>' here and '='
                ' there, and both tag rows with Sno 2.1. Under SQL comparison rules a row whose
                ' a.C31 is NULL passes neither test.
                strSQL = strSQL & " and a.C31<>'TBB163'"
                ' Fun_Days.Trim decides emptiness, so a warehouse code of only spaces adds no
                ' warehouse filter.
                If Fun_Days.Trim(strWH) <> "" Then
                    strSQL = strSQL & String.Format(" and a.C18={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    ' The item code is written into the SQL text as a literal, and each single
                    ' quote is doubled so the value stays inside its quotes. For example, ab'c
                    ' becomes 'ab''c'.
                    strSQL = strSQL & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If

                selcStr.AppendLine(strSQL)

                strSQL = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ")"
                strSQL = strSQL & " select a.C01 as Days,"
                strSQL = strSQL & "a.A01 as SN, "
                strSQL = strSQL & String.Format("{0} as Type,", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL & "b.C07 as Qty,"
                strSQL = strSQL & "a.C11+'" & Space(255) & "' as Emp,"
                strSQL = strSQL & "b.C01 as Item,"
                strSQL = strSQL & "a.C18 as WhID,"
                strSQL = strSQL & "b.C03 as 批號,"
                strSQL = strSQL & "b.C04 as 有效日,"
                strSQL = strSQL & "2.1 as Sno,"
                strSQL = strSQL & "a.C26 as createDay,"
                strSQL = strSQL & "a.C27 as editDay"
                strSQL = strSQL & " from TBB014 a "
                strSQL = strSQL & " inner join TBB015GS b on a.a01=b.a01"
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                strSQL = strSQL & " and a.C31='TBB163'"
                If Fun_Days.Trim(strWH) <> "" Then
                    strSQL = strSQL & String.Format(" and a.C18={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    strSQL = strSQL & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If

                selcStr.AppendLine(strSQL)

                '寄庫銷貨單
                strSQL = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ")"
                ' This group takes date, number, label, negated quantity and a.C10 by position,
                ' and it reads its warehouse from a.C13 rather than a.C18. The negation stores
                ' b.C07 = 5 as -5.
                strSQL = strSQL & String.Format(" Select a.C01,a.A01,{0},", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL & "-b.C07,a.C10,"
                strSQL = strSQL & "b.C01 as Item,"
                strSQL = strSQL & "a.C13 as WhID,"
                strSQL = strSQL & "b.C03 as 批號,"
                strSQL = strSQL & "b.C04 as 有效日,"
                ' The literal 3 fills Sno, and a.C16 and a.C17 fill createDay and editDay,
                ' following the position order of strF2.
                strSQL = strSQL & "3,a.C16,a.C17"
                strSQL = strSQL & " from TBB016 a "
                strSQL = strSQL & " inner join TBB017GS b on a.a01=b.a01 "
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    strSQL = strSQL & String.Format(" and a.C13={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    strSQL = strSQL & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                selcStr.AppendLine(strSQL)
            End If

            ' The opening-balance row is added whenever by期初計算 is set, whatever strEditType holds.
            ' It is dated strUday, its quantity is dc0, and its item is strItemCode. Sno 1.1 is
            ' lower than every tag given to a movement row.
            If by期初計算 Then
                strSQL = " Insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ") Values("
                strSQL = strSQL & DB.sqlstr(strUday, False) & ","
                strSQL = strSQL & DB.sqlstr("", False) & ","
                strSQL = strSQL & DB.sqlstr(fw("", byLanguage), False) & ","
                ' dc0 and the literal "1.1" are the two values passed with True, and every text
                ' value is passed with False.
                strSQL = strSQL & DB.sqlstr(dc0, True) & ","
                strSQL = strSQL & DB.sqlstr("", False) & ","
                strSQL = strSQL & DB.sqlstr(strItemCode, False) & ","
                strSQL = strSQL & DB.sqlstr("", False) & ","
                strSQL = strSQL & DB.sqlstr("", False) & ","
                strSQL = strSQL & DB.sqlstr("", False) & ","
                strSQL = strSQL & DB.sqlstr("1.1", True) & ","
                ' createDay and editDay receive the same value as the other text columns of this
                ' row, so the row has no document dates.
                strSQL = strSQL & String.Format("{0},", DB.sqlstr("", False))
                strSQL = strSQL & String.Format("{0})", DB.sqlstr("", False))
                selcStr.AppendLine(strSQL)
            End If
            If strEditType.Trim = "" Or strEditType.Trim = "E1" Then
                '換貨單
                strSQL = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ")"
                ' Rows where a.C07='B' get a positive quantity in warehouse a.C03. The Emp slot is
                ' chosen by the condition passed to Ft_IIF: a.C05 when a.C07='B' and a.C04
                ' otherwise, and since this statement already filters on 'B', a.C05 is always
                ' taken here.
                strSQL = strSQL & String.Format(" select a.C01,a.A01,{0},b.C07," & fun_TQL.Ft_IIF(DB.PubDBType, "a.C07='B'", "a.C05", "a.C04") & ",", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL & "b.C01,"
                strSQL = strSQL & "a.C03,"
                strSQL = strSQL & "b.C03 as 批號,"
                strSQL = strSQL & "b.C04 as 有效日,"
                strSQL = strSQL & "3.9,a.C08,a.C09"
                strSQL = strSQL & " from TBB107 a inner join TBB108GS b on a.a01=b.a01 "
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                strSQL = strSQL & "  and a.C07='B'"

                If Fun_Days.Trim(strWH) <> "" Then
                    strSQL = strSQL & String.Format(" and a.C03={0} ", DB.sqlstr(strWH, False))
                End If

                If Fun_Days.Trim(strItemCode) <> "" Then
                    strSQL = strSQL & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If

                selcStr.AppendLine(strSQL)

                strSQL = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ")"
                ' Same as the statement above for a.C07='C'. Here the Ft_IIF test matches the
                ' filter, so the Emp slot takes a.C05.
                strSQL = strSQL & String.Format(" select a.C01,a.A01,{0},b.C07," & fun_TQL.Ft_IIF(DB.PubDBType, "a.C07='C'", "a.C05", "a.C04") & ",", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL & "b.C01,a.C03,"
                strSQL = strSQL & "b.C03 as 批號,"
                strSQL = strSQL & "b.C04 as 有效日,"
                strSQL = strSQL & "3.9,a.C08,a.C09"
                strSQL = strSQL & " from TBB107 a inner join TBB108GS b on a.a01=b.a01 "
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                strSQL = strSQL & "  and a.C07='C'"

                If Fun_Days.Trim(strWH) <> "" Then
                    strSQL = strSQL & String.Format(" and a.C03={0} ", DB.sqlstr(strWH, False))
                End If

                If Fun_Days.Trim(strItemCode) <> "" Then
                    strSQL = strSQL & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If

                selcStr.AppendLine(strSQL)

            End If

            If strEditType.Trim = "" Or strEditType.Trim = "A1" Then
                '進貨銷退單
                strSQL = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ")"
                ' The first of three statements for "A1". It negates b.C07, takes b.C05 from the
                ' detail line into the Emp slot, uses warehouse a.C43, and keeps only lines with
                ' b.C02>=0.
                strSQL = strSQL & String.Format(" Select a.C01,a.A01,{0},-b.C07,b.C05,", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL & "b.C01,a.C43,"
                strSQL = strSQL & "b.C03 as 批號,"
                strSQL = strSQL & "b.C04 as 有效日,"
                strSQL = strSQL & "4,a.C56,a.C57"
                strSQL = strSQL & " from TBB009 a " & " inner join TBB011GS b on a.a01=b.a01 "
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    strSQL = strSQL & String.Format(" and a.C43={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    strSQL = strSQL & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                strSQL = strSQL & " AND b.C02>=0"

                selcStr.AppendLine(strSQL)

                strSQL = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ")"
                ' Identical to the statement above except for the final filter, which keeps detail
                ' lines whose b.C07 is below zero. Negating them turns a quantity of -3 into +3.
                strSQL = strSQL & String.Format(" Select a.C01,a.A01,{0},-b.C07,b.C05,", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL & "b.C01,a.C43,"
                strSQL = strSQL & "b.C03 as 批號,"
                strSQL = strSQL & "b.C04 as 有效日,"
                strSQL = strSQL & "4,a.C56,a.C57"
                strSQL = strSQL & " from TBB009 a " & " inner join TBB011GS b on a.a01=b.a01 "
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    strSQL = strSQL & String.Format(" and a.C43={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    strSQL = strSQL & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                strSQL = strSQL & " AND b.C07<0"

                selcStr.AppendLine(strSQL)

                strSQL = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ")"
                ' Reads the R tables, joined on both a01 and a02, and keeps only rows whose a.a02
                ' equals strStoreP with quotes doubled. The quantity is inserted unnegated and
                ' still tagged 4.
                strSQL = strSQL & String.Format(" Select a.C01,a.A01,{0},b.C07,b.C05,", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL & "b.C01,a.C43,"
                strSQL = strSQL & "b.C03 as 批號,"
                strSQL = strSQL & "b.C04 as 有效日,"
                strSQL = strSQL & "4,a.C56,a.C57"
                strSQL = strSQL & " from TBB009R a " & " inner join TBB011RGS b on a.a01=b.a01 and a.a02=b.a02"
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & Replace(strStoreP, "'", "''") & "'"

                If Fun_Days.Trim(strWH) <> "" Then
                    strSQL = strSQL & String.Format(" and a.C43={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    strSQL = strSQL & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If

                selcStr.AppendLine(strSQL)

            End If

            If strEditType.Trim = "" Or strEditType.Trim = "C1" Then
                '銷貨單
                strSQL = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ")"
                strSQL = strSQL & " select a.C01,a.A01,"
                ' The labels get a suffix only when DB.PuC719, PuC720 and PuC721 are all
                ' non-empty. If any one is empty, every branch of the nested expression uses the
                ' plain label.
                If DB.PuC719 = "" Or DB.PuC720 = "" Or DB.PuC721 = "" Then
                    ' Nested Ft_IIF calls form a chain that tests a.C08 against '1', '2', 'A', 'B'
                    ' and 'C' in turn, with a final fallback for any other value. Each test
                    ' supplies the Type column.
                    strSQL = strSQL & fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='A'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='B'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage), False))))))) & " as C08,"
                Else
                    ' In this branch the '1', '2' and fallback labels have the matching DB.PuC
                    ' value and a closing parenthesis appended before quoting. The 'A', 'B' and
                    ' 'C' labels stay plain.
                    strSQL = strSQL & fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(fw("", byLanguage) & DB.PuC719 & ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(fw("", byLanguage) & DB.PuC720 & ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='A'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='B'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage) & DB.PuC721 & ")", False))))))) & " as C08,"
                End If
                strSQL = strSQL & " -b.C07,"
                ' The second "as C08" alias is ignored by the insert, because position puts a.C02
                ' into the Emp column.
                strSQL = strSQL & "a.C02 as C08,"
                strSQL = strSQL & "b.C01,a.C11,"
                strSQL = strSQL & "b.C03 as 批號,"
                strSQL = strSQL & "b.C04 as 有效日,"
                ' The literal 5 fills Sno, and a.C12 and a.C13 fill createDay and editDay. This
                ' statement negates b.C07 and filters on warehouse a.C11.
                strSQL = strSQL & "5,a.C12,a.C13"
                strSQL = strSQL & " from TBB018 a " & " inner join TBB019GS b on a.a01=b.a01 "
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    strSQL = strSQL & String.Format(" and a.C11={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    strSQL = strSQL & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If

                selcStr.AppendLine(strSQL)

                strSQL = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ")"
                strSQL = strSQL & " select a.C01,a.A01,"
                ' Same scheme as above with DB.PuC722 to PuC724, but the a.C08 chain only tests
                ' '1', '2' and 'C' before the fallback.
                If DB.PuC722 = "" Or DB.PuC723 = "" Or DB.PuC724 = "" Then
                    strSQL = strSQL & fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage), False))))) & " as C08,"
                Else
                    strSQL = strSQL & fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(fw("", byLanguage) & DB.PuC722 & ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(fw("", byLanguage) & DB.PuC723 & ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage) & DB.PuC724 & ")", False))))) & " as C08,"
                End If
                ' Unlike the TBB018 statement, this one keeps b.C07 positive and tags rows with
                ' Sno 6. Its warehouse is a.C10.
                strSQL = strSQL & " b.C07,"
                strSQL = strSQL & " a.C02 as C08,"
                strSQL = strSQL & " b.C01,a.C10,"
                strSQL = strSQL & "b.C03 as 批號,"
                strSQL = strSQL & "b.C04 as 有效日,"
                strSQL = strSQL & "6,a.C11,a.C12"
                strSQL = strSQL & " from TBB020 a " & " inner join TBB021GS b on a.a01=b.a01 "
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    strSQL = strSQL & String.Format(" and a.C10={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    strSQL = strSQL & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                selcStr.AppendLine(strSQL)

            End If

            If strEditType.Trim = "" Or strEditType.Trim = "D1" Then
                '盤點異動單
                strSQL = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ")"
                ' The header is joined to its detail on both a01 and a02. The Type label is chosen
                ' by whether a.C03 is '001', a.C09 goes into the Emp slot, and the warehouse is
                ' a.C13.
                strSQL = strSQL & " select a.C01,a.A01," & fun_TQL.Ft_IIF(DB.PubDBType, "a.C03='001'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage), False))) & ",b.C07,a.C09,"
                strSQL = strSQL & "b.C01,a.C13,"
                strSQL = strSQL & "b.C03 as 批號,"
                strSQL = strSQL & "b.C04 as 有效日,"
                strSQL = strSQL & "7,a.C17,a.C18"
                strSQL = strSQL & " from TBB006 a inner join TBB007GS b on a.a01=b.a01 and a.a02=b.a02 "
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    strSQL = strSQL & String.Format(" and a.C13={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    strSQL = strSQL & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If

                selcStr.AppendLine(strSQL)


            End If

            ' A second "E1" block. Together with the earlier one it gives one outgoing row for
            ' every TBB107 detail line, plus incoming rows split by a.C07.
            If strEditType.Trim = "" Or strEditType.Trim = "E1" Then
                '換貨後單
                strSQL = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ")"
                strSQL = strSQL & " select a.C01,a.A01,"
                ' Each row gets a negated quantity and warehouse a.C02, and is tagged Sno 3.8 so
                ' it can be told apart from the 3.9 rows that carry the matching incoming side.
                strSQL = strSQL & fun_TQL.Ft_IIF(DB.PubDBType, "(a.C07='B' or a.C07='C')", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)))
                strSQL = strSQL & ",-b.C07,"
                strSQL = strSQL & fun_TQL.Ft_IIF(DB.PubDBType, "a.C07='B'", "a.C05", "a.C04")
                strSQL = strSQL & ","
                strSQL = strSQL & "b.C01,a.C02,"
                strSQL = strSQL & "b.C03 as 批號,"
                strSQL = strSQL & "b.C04 as 有效日,"
                strSQL = strSQL & "3.8,a.C08,a.C09"
                strSQL = strSQL & " from TBB107 a inner join TBB108GS b on a.a01=b.a01 "
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    strSQL = strSQL & String.Format(" and a.C02={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    strSQL = strSQL & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If

                selcStr.AppendLine(strSQL)

                strSQL = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strF2 & ")"
                ' The incoming side for documents whose a.C07 is neither 'B' nor 'C'. It takes a
                ' positive quantity, a.C04 as Emp and warehouse a.C03, while 'B' and 'C' were
                ' already covered by the first "E1" block.
                strSQL = strSQL & String.Format(" select a.C01,a.A01,{0},b.C07,a.C04,", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL & "b.C01,a.C03,"
                strSQL = strSQL & "b.C03 as 批號,"
                strSQL = strSQL & "b.C04 as 有效日,"
                strSQL = strSQL & "3.9,a.C08,a.C09"
                strSQL = strSQL & " from TBB107 a  inner join TBB108GS b on a.a01=b.a01 "
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                strSQL = strSQL & " and a.C07 not in ('B','C')"
                If Fun_Days.Trim(strWH) <> "" Then
                    strSQL = strSQL & String.Format(" and a.C03={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    strSQL = strSQL & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If

                selcStr.AppendLine(strSQL)

            End If

            ' The whole batch, including the table-creating statement, runs in one call, so the
            ' creation must stay first in selcStr or the INSERTs have no table to write into.
            fun_TQL.Exec_SqlMSAC(DB, selcStr, False, Nothing)

            Return True
        Catch ex As Exception
            ' Inside a VB Catch, Err describes the exception that was caught, so errMessage
            ' receives either the text set before Err.Raise or the message of any other exception.
            errMessage = Err.Description
            Return False
        Finally
        End Try

    End Function


#End Region


End Class
