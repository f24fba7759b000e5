' Builds and runs one SQL batch that fills a work table with a stock-movement list for one store,
' an inclusive date range and optional warehouse and item filters. The first statement creates the
' work table empty, and each later statement appends rows from one pair of header and detail
' tables. Every row has the same ten columns, a sign on Qty (negative for one direction, positive
' for the other) and a numeric Sno code that tags its source. strEditType picks which groups of
' sources are included; a blank value includes all of them. An optional opening-balance row comes
' from fun_stockBeginning, and the whole batch runs in a single call at the end.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class Bislogic

    ''' <summary>
    ''' Returns True once the batch has run and False on any exception, with the text in errMessage.
    ''' Dates are compared as strings through DB.sqlstr, and a row is included when its C01 lies
    ''' between strUday and strBDay, both ends included. by期初計算 adds an opening row dated strUday.
    ''' </summary>
    Private Function pri_Data_StockChangeList(ByRef DB As ClassDB, strUday As String, strBDay As String, strStoreP As String, strItemCode As String, strWH As String, ByVal strEditType As String,
                                              ByVal byLanguage As String, ByVal by期初計算 As Boolean, ByRef errMessage As String) As Boolean
        Dim SqlStr As String
        Dim SqlStr1 As String
        Dim SqlStr4 As String
        Dim rc As Boolean
        ' Holds the opening quantity from fun_stockBeginning. It stays 0 when by期初計算 is False, and
        ' it is only written to the work table when by期初計算 is True.
        Dim dblTotalQty As Double
        ' Every statement is appended as its own line, so the work table is created and filled by
        ' one batch sent to fun_TQL.Exec_SqlMSAC.
        Dim my_StrSql As New System.Text.StringBuilder
        Try
            dblTotalQty = 0
            '-- 入庫單/採購
            If by期初計算 = True Then
                ' Runs before any SQL is built, so that a failure here raises into the Catch block
                ' and stops the run before the work table is created.
                rc = fun_stockBeginning(DB, strWH, strUday, strItemCode, dblTotalQty, errMessage)
                If rc = False Then
                    ' Err.Raise uses the Err object's current Description, and the Catch block
                    ' later reads Err.Description back into errMessage, so the message from
                    ' fun_stockBeginning is what the caller gets.
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If
            ' SELECT ... INTO with "Where 1=0" copies no rows and only defines the work table.
            ' Each column takes its type from the source column or expression it is selected from.
            SqlStr = " select a.C01 as Days,"
            SqlStr = SqlStr & "a.A01 as SN, "
            ' A literal of 250 spaces makes the Type column wide enough for the labels inserted
            ' later, because the column is sized from this placeholder.
            SqlStr = SqlStr & String.Format("'{0}' as Type,", Space(250))
            SqlStr = SqlStr & "b.C04 as Qty,"
            ' The 255 appended spaces widen Emp in the same way. Later sources put their own
            ' columns into Emp, and those columns need this width.
            SqlStr = SqlStr & "a.C11+'" & Space(255) & "' as Emp,"
            SqlStr = SqlStr & "b.C01 as Item,"
            SqlStr = SqlStr & "a.C18 as WhID,"
            ' Sno is typed from b.C04 here. Later statements store the decimal codes 2.1, 1.1,
            ' 3.8, 3.9 and the whole numbers 3 to 7 in this column.
            SqlStr = SqlStr & "b.C04 as Sno,"
            SqlStr = SqlStr & "a.C26 as createDay,"
            SqlStr = SqlStr & "a.C27 as editDay"
            SqlStr = SqlStr & " into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " from TBB014 a "
            SqlStr = SqlStr & " inner join TBB015 b on a.a01=b.a01 and a.a02=b.a02"
            ' Because the table comes from SELECT INTO, its column order is the order above, and
            ' the positional Values insert for the opening row depends on that order.
            SqlStr = SqlStr & " Where 1=0"
            my_StrSql.AppendLine(SqlStr)
            ' Group B1 has three statements. Two read TBB014/TBB015 and differ only in the C31
            ' test, and the third reads TBB016/TBB017.
            If strEditType.Trim = "" Or strEditType.Trim = "B1" Then
                SqlStr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (Days,SN,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay)"
                SqlStr = SqlStr & " select a.C01 as Days,"
                SqlStr = SqlStr & "a.A01 as SN, "
                SqlStr = SqlStr & String.Format("{0} as Type,", DB.sqlstr(Fun_Days.fw("", byLanguage), False))
                SqlStr = SqlStr & "b.C04 as Qty,"
                SqlStr = SqlStr & "a.C11+'" & Space(255) & "' as Emp,"
                SqlStr = SqlStr & "b.C01 as Item,"
                SqlStr = SqlStr & "a.C18 as WhID,"
                SqlStr = SqlStr & "2.1 as Sno," 'WMS入庫單=2.1
                SqlStr = SqlStr & "a.C26 as createDay,"
                SqlStr = SqlStr & "a.C27 as editDay"
                SqlStr = SqlStr & " from TBB014 a "
                SqlStr = SqlStr & " inner join TBB015 b on a.a01=b.a01 and a.a02=b.a02"
                ' The store code is put in quotes with each single quote doubled. The dates go
                ' through DB.sqlstr instead.
                SqlStr = SqlStr & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & Replace(strStoreP, "'", "''") & "'"
                ' Rows whose C31 is 'TBB163' are left out here and taken by the next statement, so
                ' each TBB014 row is inserted once under Sno 2.1.
                SqlStr = SqlStr & " and a.C31<>'TBB163'"
                ' The warehouse filter is added only when strWH is non-blank after Fun_Days.Trim.
                ' A blank value means every warehouse.
                If Fun_Days.Trim(strWH) <> "" Then
                    SqlStr = SqlStr & String.Format(" and a.C18={0} ", DB.sqlstr(strWH, False))
                End If
                ' A blank item code likewise leaves the item filter off, so every item in range is
                ' listed.
                If Fun_Days.Trim(strItemCode) <> "" Then
                    SqlStr = SqlStr & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                my_StrSql.AppendLine(SqlStr)

                SqlStr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (Days,SN,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay)"
                SqlStr = SqlStr & " select a.C01 as Days,"
                SqlStr = SqlStr & "a.A01 as SN, "
                SqlStr = SqlStr & String.Format("{0} as Type,", DB.sqlstr(Fun_Days.fw("", byLanguage), False))
                SqlStr = SqlStr & "b.C04 as Qty,"
                SqlStr = SqlStr & "a.C11+'" & Space(255) & "' as Emp,"
                SqlStr = SqlStr & "b.C01 as Item,"
                SqlStr = SqlStr & "a.C18 as WhID,"
                SqlStr = SqlStr & "2.1 as Sno," 'WMS委邀入庫單=2.1
                SqlStr = SqlStr & "a.C26 as createDay,"
                SqlStr = SqlStr & "a.C27 as editDay"
                SqlStr = SqlStr & " from TBB014 a "
                SqlStr = SqlStr & " inner join TBB015 b on a.a01=b.a01 and a.a02=b.a02"
                SqlStr = SqlStr & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & Replace(strStoreP, "'", "''") & "'"
                SqlStr = SqlStr & " and a.C31='TBB163'"
                If Fun_Days.Trim(strWH) <> "" Then
                    SqlStr = SqlStr & String.Format(" and a.C18={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    SqlStr = SqlStr & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                my_StrSql.AppendLine(SqlStr)

                SqlStr1 = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (Days,SN,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay)"
                ' TBB016/TBB017 rows enter with the quantity negated (-b.C03) and Sno 3. The
                ' warehouse is a.C13, and the other columns come from C10, C16 and C17.
                SqlStr1 = SqlStr1 & String.Format(" Select a.C01,a.A01,{0},-b.C03,a.C10,b.C01,a.C13,3,a.C16,a.C17", DB.sqlstr(Fun_Days.fw("", byLanguage), False))
                SqlStr1 = SqlStr1 & " from TBB016 a "
                SqlStr1 = SqlStr1 & " inner join TBB017 b on a.a01=b.a01 and a.a02=b.a02"
                SqlStr1 = SqlStr1 & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & Replace(strStoreP, "'", "''") & "'"
                If Fun_Days.Trim(strWH) <> "" Then
                    SqlStr1 = SqlStr1 & String.Format(" and a.C13={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    SqlStr1 = SqlStr1 & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                my_StrSql.AppendLine(SqlStr1)
            End If

            If by期初計算 = True Then
                ' Values lists no column names, so the ten values must follow the work table's
                ' column order: Days, SN, Type, Qty, Emp, Item, WhID, Sno, createDay, editDay.
                SqlStr4 = " Insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " Values("
                SqlStr4 = SqlStr4 & DB.sqlstr(strUday, False) & ","
                SqlStr4 = SqlStr4 & DB.sqlstr("", False) & ","
                SqlStr4 = SqlStr4 & DB.sqlstr(Fun_Days.fw("", byLanguage), False) & ","
                ' The opening quantity is passed with DB.sqlstr's second argument True, as are the
                ' other numeric values here. Text values pass False.
                SqlStr4 = SqlStr4 & DB.sqlstr(dblTotalQty, True) & ","
                SqlStr4 = SqlStr4 & DB.sqlstr("", False) & ","
                ' Item is strItemCode as given, so when it is blank the opening row carries a
                ' blank item. WhID, Emp and both dates are blank.
                SqlStr4 = SqlStr4 & DB.sqlstr(strItemCode, False) & ","
                SqlStr4 = SqlStr4 & DB.sqlstr("", False) & ","
                SqlStr4 = SqlStr4 & DB.sqlstr("1.1", True) & ","
                SqlStr4 = SqlStr4 & String.Format("{0},", DB.sqlstr("", False))
                SqlStr4 = SqlStr4 & String.Format("{0})", DB.sqlstr("", False))
                my_StrSql.AppendLine(SqlStr4)
            End If

            ' Group E1 is handled in two places, here and again further down. Together they add
            ' four statements over TBB107/TBB108, which join on a01 only and have no store filter.
            If strEditType.Trim = "" Or strEditType.Trim = "E1" Then
                '--領料作業不用了(改BOM)
                SqlStr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (Days,SN,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay)"
                ' Documents with C07 = 'B' are added as positive quantities at warehouse a.C03
                ' with Sno 3.9. For these rows the Ft_IIF test is always true, so Emp is a.C05.
                SqlStr = SqlStr & String.Format(" select a.C01,a.A01,{0},b.C02," & fun_TQL.Ft_IIF(DB.PubDBType, "a.C07='B'", "a.C05", "a.C04") & ",b.C01,a.C03,3.9,a.C08,a.C09", DB.sqlstr(Fun_Days.fw("", byLanguage), False))
                SqlStr = SqlStr & " from TBB107 a inner join TBB108 b on a.a01=b.a01 "
                SqlStr = SqlStr & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.C07='B'"
                If Fun_Days.Trim(strWH) <> "" Then
                    SqlStr = SqlStr & String.Format(" and a.C03={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    SqlStr = SqlStr & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                my_StrSql.AppendLine(SqlStr)
                SqlStr1 = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (Days,SN,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay)"
                ' This repeats the 'B' statement for C07 = 'C'. Its Ft_IIF compares against 'C',
                ' which is always true here, so Emp is again a.C05.
                SqlStr1 = SqlStr1 & String.Format(" select a.C01,a.A01,{0},b.C02," & fun_TQL.Ft_IIF(DB.PubDBType, "a.C07='C'", "a.C05", "a.C04") & ",b.C01,a.C03,3.9,a.C08,a.C09", DB.sqlstr(Fun_Days.fw("", byLanguage), False))
                SqlStr1 = SqlStr1 & " from TBB107 a inner join TBB108 b on a.a01=b.a01 "
                SqlStr1 = SqlStr1 & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.C07='C'"
                If Fun_Days.Trim(strWH) <> "" Then
                    SqlStr1 = SqlStr1 & String.Format(" and a.C03={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    SqlStr1 = SqlStr1 & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                my_StrSql.AppendLine(SqlStr1)
            End If

            'Rpe 調整
            If strEditType.Trim = "" Or strEditType.Trim = "A1" Then
                ' Group A1 has three statements. The first two read TBB009/TBB011, negate b.C02
                ' and differ only in the sign test at the end. The third reads TBB009R/TBB011R
                ' without negating.
                SqlStr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (Days,SN,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay)"
                SqlStr = SqlStr & String.Format(" Select a.C01,a.A01,{0},-b.C02,b.C05,b.C01,a.C43,4,a.C56,a.C57", DB.sqlstr(Fun_Days.fw("", byLanguage), False))
                SqlStr = SqlStr & " from TBB009 a  inner join TBB011 b on a.a01=b.a01 and a.a02=b.a02"
                SqlStr = SqlStr & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & Replace(strStoreP, "'", "''") & "'"
                If Fun_Days.Trim(strWH) <> "" Then
                    SqlStr = SqlStr & String.Format(" and a.C43={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    SqlStr = SqlStr & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                ' Only rows with b.C02 of zero or more are taken here. The next statement takes
                ' the rows below zero, so each detail row appears once, always with its sign
                ' flipped.
                SqlStr = SqlStr & " AND b.C02>=0"
                my_StrSql.AppendLine(SqlStr)

                SqlStr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (Days,SN,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay)"
                SqlStr = SqlStr & String.Format(" Select a.C01,a.A01,{0},-b.C02,b.C05,b.C01,a.C43,4,a.C56,a.C57", DB.sqlstr(Fun_Days.fw("", byLanguage), False))
                SqlStr = SqlStr & " from TBB009 a  inner join TBB011 b on a.a01=b.a01 and a.a02=b.a02"
                SqlStr = SqlStr & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & Replace(strStoreP, "'", "''") & "'"
                If Fun_Days.Trim(strWH) <> "" Then
                    SqlStr = SqlStr & String.Format(" and a.C43={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    SqlStr = SqlStr & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                ' Negative b.C02 rows are negated too, so they become positive entries in the
                ' list.
                SqlStr = SqlStr & " AND b.C02<0"
                my_StrSql.AppendLine(SqlStr)

                SqlStr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (Days,SN,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay)"
                ' The R tables keep b.C02 as stored. Emp is b.C05 and the warehouse is a.C43, the
                ' same as the two statements above, all with Sno 4.
                SqlStr = SqlStr & String.Format(" Select a.C01,a.A01,{0},b.C02,b.C05,b.C01,a.C43,4,a.C56,a.C57", DB.sqlstr(Fun_Days.fw("", byLanguage), False))
                SqlStr = SqlStr & " from TBB009R a  inner join TBB011R b on a.a01=b.a01 and a.a02=b.a02"
                SqlStr = SqlStr & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & Replace(strStoreP, "'", "''") & "'"
                If Fun_Days.Trim(strWH) <> "" Then
                    SqlStr = SqlStr & String.Format(" and a.C43={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    SqlStr = SqlStr & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                my_StrSql.AppendLine(SqlStr)
            End If

            ' Group C1 reads TBB018/TBB019 as outgoing rows (Sno 5, quantity negated) and
            ' TBB020/TBB021 as incoming rows (Sno 6). In both the item is b.C02, not b.C01.
            If strEditType.Trim = "" Or strEditType.Trim = "C1" Then
                SqlStr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (Days,SN,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay)"
                'a.C08改(1:租賃入庫 2:借用還回 3.內借 4.內還 5.訂貨入庫 6.客退入庫 7.訂貨銷貨 8.客戶租賃單 9.轉撥單 A.轉入 B.借出 C.還入 D.借入 E.借出 F.還入)
                SqlStr = SqlStr & " select a.C01,a.A01,"
                ' The labels get the DB.PuC719, PuC720 and PuC721 texts only when all three are
                ' set. If any of them is empty, every branch uses the plain Fun_Days.fw label.
                If DB.PuC719 = "" Or DB.PuC720 = "" Or DB.PuC721 = "" Then
                    SqlStr = SqlStr & fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='A'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='B'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False))))))) & " as C08,"
                Else
                    ' Nested Ft_IIF calls form one conditional expression on a.C08, tested in the
                    ' order '1', '2', 'A', 'B', 'C' and otherwise. The suffixed labels add the PuC
                    ' text and a closing parenthesis.
                    SqlStr = SqlStr & fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage) & DB.PuC719 & ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage) & DB.PuC720 & ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='A'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='B'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage) & DB.PuC721 & ")", False))))))) & " as C08,"
                End If
                ' The quantity is negated, and the values after it fill Emp, Item, WhID, Sno,
                ' createDay and editDay in that order.
                SqlStr = SqlStr & " -b.C04,"
                ' Emp is b.C08, or the header's a.C02 when b.C08 is an empty string.
                SqlStr = SqlStr & fun_TQL.Ft_IIF(DB.PubDBType, "b.C08=''", "a.C02", "b.C08") & ","
                SqlStr = SqlStr & "b.C02,a.C11,5,a.C12,a.C13"
                SqlStr = SqlStr & " from TBB018 a  inner join TBB019 b on a.a01=b.a01 and a.a02=b.a02"
                SqlStr = SqlStr & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & Replace(strStoreP, "'", "''") & "'"
                If Fun_Days.Trim(strWH) <> "" Then
                    SqlStr = SqlStr & String.Format(" and a.C11={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    ' The item filter here tests b.C02, because b.C02 is the column these
                    ' statements put into Item.
                    SqlStr = SqlStr & " and b.C02 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                my_StrSql.AppendLine(SqlStr)
                'DB2款式和配貨出庫單用同樣的檔     
                SqlStr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (Days,SN,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay)"
                SqlStr = SqlStr & " select a.C01,a.A01,"
                ' This check works the same way with PuC722, PuC723 and PuC724, but the expression
                ' only separates '1', '2', 'C' and otherwise.
                If DB.PuC722 = "" Or DB.PuC723 = "" Or DB.PuC724 = "" Then
                    SqlStr = SqlStr & fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False))))) & " as C08,"
                Else
                    SqlStr = SqlStr & fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage) & DB.PuC722 & ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage) & DB.PuC723 & ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage) & DB.PuC724 & ")", False))))) & " as C08,"
                End If
                ' TBB020 quantities stay positive, with a.C10 as the warehouse and a.C11/a.C12 as
                ' the two dates.
                SqlStr = SqlStr & " b.C04,"
                SqlStr = SqlStr & fun_TQL.Ft_IIF(DB.PubDBType, "b.C08=''", "a.C02", "b.C08") & ","
                SqlStr = SqlStr & " b.C02,a.C10,6,a.C11,a.C12"
                SqlStr = SqlStr & " from TBB020 a  inner join TBB021 b on a.a01=b.a01 and a.a02=b.a02"
                SqlStr = SqlStr & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & Replace(strStoreP, "'", "''") & "'"
                If Fun_Days.Trim(strWH) <> "" Then
                    SqlStr = SqlStr & String.Format(" and a.C10={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    SqlStr = SqlStr & " and b.C02 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                my_StrSql.AppendLine(SqlStr)
                '--配貨出庫單 已出於DB2款式和配貨出庫單用同樣的檔
            End If

            If strEditType.Trim = "" Or strEditType.Trim = "D1" Then
                SqlStr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (Days,SN,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay)"
                ' Group D1 reads TBB006/TBB007 as positive quantities with Sno 7 and warehouse
                ' a.C13. The Type label switches on whether a.C03 is '001'.
                SqlStr = SqlStr & " select a.C01,a.A01," & fun_TQL.Ft_IIF(DB.PubDBType, "a.C03='001'", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False))) & ",b.C02,a.C09,b.C01,a.C13,7,a.C17,a.C18"
                SqlStr = SqlStr & " from TBB006 a inner join TBB007 b on a.a01=b.a01 and a.a02=b.a02"
                SqlStr = SqlStr & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & Replace(strStoreP, "'", "''") & "'"
                If Fun_Days.Trim(strWH) <> "" Then
                    SqlStr = SqlStr & String.Format(" and a.C13={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    SqlStr = SqlStr & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                my_StrSql.AppendLine(SqlStr)
            End If

            '--配貨入庫單入庫
            '--見Days的單 轉撥入庫 (C13_WhID,C15_TMenu)
            If strEditType.Trim = "" Or strEditType.Trim = "E1" Then
                SqlStr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (Days,SN,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay)"
                ' Every TBB107 row, whatever its C07, is added here negated at warehouse a.C02
                ' with Sno 3.8. With the positive rows at a.C03 this gives two rows per movement.
                ' Emp is a.C05 only for C07 = 'B'.
                SqlStr = SqlStr & " select a.C01,a.A01," & fun_TQL.Ft_IIF(DB.PubDBType, "(a.C07='B' or a.C07='C')", String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(Fun_Days.fw("", byLanguage), False))) & ",-b.C02," & fun_TQL.Ft_IIF(DB.PubDBType, "a.C07='B'", "a.C05", "a.C04") & ",b.C01,a.C02,3.8,a.C08,a.C09"
                SqlStr = SqlStr & " from TBB107 a inner join TBB108 b on a.a01=b.a01 "
                ' Unlike most statements, this one and the next have no store filter, so
                ' warehouse, item and date are their only limits.
                SqlStr = SqlStr & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    SqlStr = SqlStr & String.Format(" and a.C02={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    SqlStr = SqlStr & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                my_StrSql.AppendLine(SqlStr)
                '--見Days的單 其它入庫(除轉撥)
                SqlStr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (Days,SN,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay)"
                ' The positive side at a.C03 is added here for C07 values other than 'B' and 'C',
                ' which were handled above, with Emp always a.C04.
                SqlStr = SqlStr & String.Format(" select a.C01,a.A01,{0},b.C02,a.C04,b.C01,a.C03,3.9,a.C08,a.C09", DB.sqlstr(Fun_Days.fw("", byLanguage), False))
                SqlStr = SqlStr & " from TBB107 a  inner join TBB108 b on a.a01=b.a01 "
                SqlStr = SqlStr & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                SqlStr = SqlStr & " and a.C07 not in ('B','C')"
                If Fun_Days.Trim(strWH) <> "" Then
                    SqlStr = SqlStr & String.Format(" and a.C03={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    SqlStr = SqlStr & " and b.C01 = '" & Replace(strItemCode, "'", "''") & "'"
                End If
                my_StrSql.AppendLine(SqlStr)
            End If
            ' The full batch runs only after every statement has been appended. Nothing is sent to
            ' the database before this call, and the function returns True once the call finishes
            ' without an exception.
            fun_TQL.Exec_SqlMSAC(DB, my_StrSql, False, Nothing)
            Return True

        Catch ex As Exception
            ' errMessage is set from Err.Description. After Err.Raise this is the
            ' fun_stockBeginning message, and for any other exception it is whatever description
            ' the Err object then holds.
            errMessage = Err.Description
            Return False
        Finally
        End Try
    End Function

End Class
