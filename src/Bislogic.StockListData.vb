' Builds a stock movement report by filling one work table named prnItemList through a batch of
' SQL statements that are collected first and run together at the end. The first statement creates
' the empty table's shape with SELECT INTO. An optional opening-balance row follows, then one
' INSERT…SELECT for each source document table picked by the edit-type filter. Every source block
' maps its own columns onto the same eleven report columns, adds the shared date, store, warehouse
' and item filters, and stamps a fixed Sno number. Quantities are negated for some sources and not
' for others.
Imports System.Text
Imports System.Math
Imports System.Data.SqlClient


Partial Public Class Bislogic

#Region "庫存異動明細表_資料抓取"
    ''' <summary>
    ''' Fills prnItemList for documents dated from strUday to strBDay (the BETWEEN bounds on each
    ''' a.C01). strStoreP must match a.a02 wherever that filter appears. An empty strEditType loads
    ''' every source; one of the listed codes loads only its blocks. Returns True after the batch
    ''' runs; on any failure it returns False and leaves the text in errMessage.
    ''' </summary>
    Private Function pri_Data_StockChangeList_A03(ByRef DB As ClassDB, _
                                             ByVal strUday As String, _
                                             ByVal strBDay As String, _
                                             ByVal strStoreP As String, _
                                             ByVal strItemCode As String, _
                                             ByVal strWH As String, _
                                             ByVal strEditType As String, _
                                             ByVal byLanguage As String, _
                                             ByVal by期初計算 As Boolean, _
                                             ByRef errMessage As String _
                                             ) As Boolean
        ' A failure anywhere, including in the opening-balance call or the final execution, ends
        ' up in the Catch below, so no partial batch is run after an error.
        Try
            'strEditType陣列
            'B1:調撥單_調入
            'E1:調整單_盤盈盤虧
            'A1:進貨單_進貨
            'C1:銷退單
            'D1:銷貨單_銷貨
        
            Dim myPrnSql As String
            Dim myCreaSql As String
            Dim myInst As String
            Dim strSelect1 As String
            ' Starts at 0 and is passed to fun_stockBeginning; the value it holds afterwards
            ' becomes the Qty of the opening row.
            Dim beginSubmit As Double = 0
            ' Every statement is appended here and nothing touches the database until Exec_SqlMSAC
            ' at the end, so the table-creation statement must stay first in the buffer.
            Dim sqlInsert As StringBuilder = New StringBuilder

            ' 期初計算
            If by期初計算 Then
                ' When the opening balance can't be computed, its message is copied into Err and
                ' raised, so the Catch can report it through errMessage like any other error.
                If Me.fun_stockBeginning(DB, strWH, strUday, strItemCode, beginSubmit, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If


            ' Defines the column names and types of prnItemList by selecting from a real join; the
            ' later INSERTs depend on these eleven columns and their order.
            myPrnSql = " select a.C01 as Days,"
            myPrnSql &= "a.A01 as SN, "
            myPrnSql &= "b.A03 as SNA03, "
            ' SELECT INTO takes the column width from this padded literal, so Type can later hold
            ' labels up to 250 characters.
            myPrnSql &= String.Format("'" & Space(250) & "' as Type,")
            myPrnSql &= "b.C04 as Qty,"
            ' Appending 255 spaces widens the Emp column that SELECT INTO creates beyond a.C11's
            ' own length, so longer employee values from other sources fit.
            myPrnSql &= "a.C11+'" & Space(255) & "' as Emp,"
            myPrnSql &= "b.C01 as Item,"
            myPrnSql &= "a.C18 as WhID,"
            ' Only the type of b.C04 matters here; the real Sno values are the constants written
            ' by each block below.
            myPrnSql &= "b.C04 as Sno,"
            myPrnSql &= "a.C26 as createDay,"
            myPrnSql &= "a.C27 as editDay"
            myPrnSql &= " into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " from TBB014 a "
            myPrnSql &= " inner join TBB015 b on a.a01=b.a01 and a.a02=b.a02"
            ' A condition that is never true copies no rows, so the statement only creates an
            ' empty table with the selected column shape.
            myPrnSql &= " Where 1=0"
            '執行建立資料表
            sqlInsert.AppendLine(myPrnSql)
            ' Column list shared by every INSERT…SELECT; each block's select list must follow this
            ' order: date, document number, line, type label, quantity, employee, item, warehouse,
            ' Sno, created, edited.
            strSelect1 = "Days,SN,SNA03,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay"

            ' 填入期初(庫存異動明細表)
            If by期初計算 Then
                ' The opening row lists no columns, so its eleven values must follow the SELECT
                ' INTO column order exactly; for example the fifth value is Qty and the ninth is
                ' Sno.
                myInst = " Insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " Values("
                myInst &= DB.sqlstr(strUday, False) & ","
                myInst &= DB.sqlstr("", False) & ","  ' 交易單號
                ' Placed in SNA03, where other rows carry a document line value.
                myInst &= DB.sqlstr("0", True) & ","
                myInst &= DB.sqlstr(fw("", byLanguage), False) & "," ' type 備註  
                myInst &= DB.sqlstr(beginSubmit, True) & ","
                myInst &= DB.sqlstr("", False) & "," '員工
                myInst &= DB.sqlstr(strItemCode, False) & "," ' 料號
                myInst &= DB.sqlstr("", False) & ","
                ' Sno 1.1 is lower than every constant used by the document blocks (2.1 up to 7),
                ' which keeps the opening row first when rows are ordered by Sno.
                myInst &= DB.sqlstr("1.1", True) & ","  'Sno
                myInst &= String.Format("{0},", DB.sqlstr("", False)) ' createDay
                myInst &= String.Format("{0})", DB.sqlstr("", False)) ' editDay
                '執行建立資料表
                sqlInsert.AppendLine(myInst)
            End If


            '調撥單_調入
            If strEditType.Trim() = "" Or strEditType.Trim() = "B1" Then
                '母
                myCreaSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strSelect1 & ")"
                ' First of two passes over the TBB014/TBB015 join; this pass takes headers whose
                ' a.C31 is not 'TBB163', and quantity b.C04 is kept positive.
                myCreaSql &= " select a.C01 as Days,"
                myCreaSql &= "a.A01 as SN,"
                myCreaSql &= "b.A03 as SNA03,"
                myCreaSql &= String.Format("{0} as Type,", DB.sqlstr(fw("", byLanguage), False))
                myCreaSql &= "b.C04 as Qty,"
                myCreaSql &= "a.C11+'" & Space(255) & "' as Emp,"
                myCreaSql &= "b.C01 as Item,"
                myCreaSql &= "a.C18 as WhID,"
                myCreaSql &= "2.1 as Sno,"
                myCreaSql &= "a.C26 as createDay,"
                myCreaSql &= "a.C27 as editDay"
                myCreaSql &= " from TBB014 a "
                myCreaSql &= " inner join TBB015 b on a.a01=b.a01 and a.a02=b.a02"
                myCreaSql &= " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02=" & DB.sqlstr(strStoreP, False)
                ' This filter and the one in the next statement split TBB014 rows by a.C31; the
                ' two statements otherwise produce identical rows with Sno 2.1.
                myCreaSql &= " and a.C31<>'TBB163'"
                ' Here the warehouse filter is applied to a.C18, the column copied into WhID; each
                ' source below filters on its own warehouse column.
                If Fun_Days.Trim(strWH) <> "" Then
                    myCreaSql &= String.Format(" and a.C18={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    myCreaSql &= " and b.C01 = " & DB.sqlstr(strItemCode, False)
                End If
                '執行建立資料表
                sqlInsert.AppendLine(myCreaSql)

                ' Second pass over the same join for headers whose a.C31 equals 'TBB163'.
                myCreaSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strSelect1 & ")"
                myCreaSql &= " select a.C01 as Days,"
                myCreaSql &= "a.A01 as SN, "
                myCreaSql &= "b.A03 as SNA03,"
                myCreaSql &= String.Format("{0} as Type,", DB.sqlstr(fw("", byLanguage), False))
                myCreaSql &= "b.C04 as Qty,"
                myCreaSql &= "a.C11+'" & Space(255) & "' as Emp,"
                myCreaSql &= "b.C01 as Item,"
                myCreaSql &= "a.C18 as WhID,"
                myCreaSql &= "2.1 as Sno,"
                myCreaSql &= "a.C26 as createDay,"
                myCreaSql &= "a.C27 as editDay"
                myCreaSql &= " from TBB014 a "
                myCreaSql &= " inner join TBB015 b on a.a01=b.a01 and a.a02=b.a02"
                myCreaSql &= " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02=" & DB.sqlstr(strStoreP, False)
                myCreaSql &= " and a.C31='TBB163'"
                If Fun_Days.Trim(strWH) <> "" Then
                    myCreaSql &= String.Format(" and a.C18={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    myCreaSql &= " and b.C01 = " & DB.sqlstr(strItemCode, False)
                End If
                '執行建立資料表
                sqlInsert.AppendLine(myCreaSql)


                ' TBB016/TBB017 rows go in with b.C03 negated and Sno 3; the warehouse column here
                ' is a.C13 and the employee is a.C10.
                myCreaSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strSelect1 & ")"
                myCreaSql &= String.Format(" Select a.C01,a.A01,b.A03,{0},-b.C03,a.C10,b.C01,a.C13,3,a.C16,a.C17", DB.sqlstr(fw("", byLanguage), False))
                myCreaSql &= " from TBB016 a "
                myCreaSql &= " inner join TBB017 b on a.a01=b.a01 and a.a02=b.a02"
                myCreaSql &= " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02=" & DB.sqlstr(strStoreP, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    myCreaSql &= String.Format(" and a.C13={0} ", DB.sqlstr(strWH, False))
                End If
                '限制查詢料號
                If Fun_Days.Trim(strItemCode) <> "" Then
                    myCreaSql &= " and b.C01 = " & DB.sqlstr(strItemCode, False)
                End If
                '執行建立資料表
                sqlInsert.AppendLine(myCreaSql)
            End If

            ' Only an empty filter or the "E1" code runs this block; "E1" also runs the second
            ' TBB107 block further down.
            If strEditType.Trim() = "" Or strEditType.Trim() = "E1" Then
                myCreaSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strSelect1 & ")"
                ' TBB107 has no line column in the join, so SNA03 comes from b.A02; the employee
                ' expression returned by fun_TQL.Ft_IIF picks a.C05 when a.C07 is 'B', else a.C04.
                ' The quantity b.C02 keeps its sign and Sno is 3.9.
                myCreaSql &= String.Format(" select a.C01,a.A01,b.A02,{0},b.C02," & fun_TQL.Ft_IIF(DB.PubDBType, "a.C07='B'", "a.C05", "a.C04") & ",b.C01,a.C03,3.9,a.C08,a.C09", DB.sqlstr(fw("", byLanguage), False))
                ' TBB107 and TBB108 are joined on a01 alone, and these statements carry no store
                ' filter on strStoreP.
                myCreaSql &= " from TBB107 a inner join TBB108 b on a.a01=b.a01 "
                myCreaSql &= " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                myCreaSql &= "  and a.C07='B'"
                If Fun_Days.Trim(strWH) <> "" Then
                    myCreaSql &= String.Format(" and a.C03={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    myCreaSql &= " and b.C01 = " & DB.sqlstr(strItemCode, False)
                End If
                '執行建立資料表
                sqlInsert.AppendLine(myCreaSql)

                ' Same mapping as the previous statement, limited to headers with a.C07 equal to
                ' 'C'.
                myCreaSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strSelect1 & ")"
                myCreaSql &= String.Format(" select a.C01,a.A01,b.A02,{0},b.C02," & fun_TQL.Ft_IIF(DB.PubDBType, "a.C07='C'", "a.C05", "a.C04") & ",b.C01,a.C03,3.9,a.C08,a.C09", DB.sqlstr(fw("", byLanguage), False))
                myCreaSql &= " from TBB107 a inner join TBB108 b on a.a01=b.a01 "
                myCreaSql &= " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                myCreaSql &= "  and a.C07='C'"
                If Fun_Days.Trim(strWH) <> "" Then
                    myCreaSql &= String.Format(" and a.C03={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    myCreaSql &= " and b.C01 = " & DB.sqlstr(strItemCode, False)
                End If
                '執行建立資料表
                sqlInsert.AppendLine(myCreaSql)
            End If


            '進貨單_進貨
            If strEditType.Trim() = "" Or strEditType.Trim() = "A1" Then
                ' Purchase rows from TBB009/TBB011 with b.C02 negated, Sno 4, employee b.C05 and
                ' warehouse a.C43. This statement keeps only lines with b.C02 at zero or above.
                myCreaSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strSelect1 & ")"
                myCreaSql &= String.Format(" Select a.C01,a.A01,b.A03,{0},-b.C02,b.C05,b.C01,a.C43,4,a.C56,a.C57", DB.sqlstr(fw("", byLanguage), False))
                myCreaSql &= " from TBB009 a "
                myCreaSql &= " inner join TBB011 b on a.a01=b.a01 and a.a02=b.a02"
                myCreaSql &= " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02=" & DB.sqlstr(strStoreP, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    myCreaSql &= String.Format(" and a.C43={0} ", DB.sqlstr(strWH, False))
                End If
                '限制查詢料號
                If Fun_Days.Trim(strItemCode) <> "" Then
                    myCreaSql &= " and b.C01 = " & DB.sqlstr(strItemCode, False)
                End If
                ' With the next statement's b.C02<0, every line with a non-null quantity is taken
                ' exactly once. For example, b.C02 = 5 is written as -5 here, and b.C02 = -2 is
                ' written as 2 by the next statement.
                myCreaSql &= " AND b.C02>=0"
                '執行建立資料表
                sqlInsert.AppendLine(myCreaSql)

                myCreaSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strSelect1 & ")"
                myCreaSql &= String.Format(" Select a.C01,a.A01,b.A03,{0},-b.C02,b.C05,b.C01,a.C43,4,a.C56,a.C57", DB.sqlstr(fw("", byLanguage), False))
                myCreaSql &= " from TBB009 a "
                myCreaSql &= " inner join TBB011 b on a.a01=b.a01 and a.a02=b.a02"
                myCreaSql &= " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02=" & DB.sqlstr(strStoreP, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    myCreaSql &= String.Format(" and a.C43={0} ", DB.sqlstr(strWH, False))
                End If
                '限制查詢料號
                If Fun_Days.Trim(strItemCode) <> "" Then
                    myCreaSql &= " and b.C01 = " & DB.sqlstr(strItemCode, False)
                End If
                ' Same select and filters as above, limited to lines with negative b.C02.
                myCreaSql &= " AND b.C02<0"
                '執行建立資料表
                sqlInsert.AppendLine(myCreaSql)

                ' TBB009R/TBB011R rows use the same column mapping as TBB009 but keep b.C02
                ' unnegated.
                myCreaSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strSelect1 & ")"
                myCreaSql &= String.Format(" Select a.C01,a.A01,b.A03,{0},b.C02,b.C05,b.C01,a.C43,4,a.C56,a.C57", DB.sqlstr(fw("", byLanguage), False))
                myCreaSql &= " from TBB009R a "
                myCreaSql &= " inner join TBB011R b on a.a01=b.a01 and a.a02=b.a02"
                myCreaSql &= " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02=" & DB.sqlstr(strStoreP, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    myCreaSql &= String.Format(" and a.C43={0} ", DB.sqlstr(strWH, False))
                End If
                '限制查詢料號
                If Fun_Days.Trim(strItemCode) <> "" Then
                    myCreaSql &= " and b.C01 = " & DB.sqlstr(strItemCode, False)
                End If
                '執行建立資料表
                sqlInsert.AppendLine(myCreaSql)
            End If

            '銷退單
            If strEditType.Trim() = "" Or strEditType.Trim() = "C1" Then
                ' Return documents from TBB018/TBB019. The Type label is a chain of nested Ft_IIF
                ' expressions keyed on a.C08 values '1', '2', 'A', 'B' and 'C', with a final
                ' default for any other value.
                myCreaSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strSelect1 & ")"
                myCreaSql &= " select a.C01,a.A01,b.A03,"
                ' If any one of PuC719, PuC720 or PuC721 is empty, plain labels are used.
                ' Otherwise the labels for a.C08 '1', '2' and the default get that setting plus a
                ' closing ")" appended.
                If DB.PuC719 = "" Or DB.PuC720 = "" Or DB.PuC721 = "" Then
                    myCreaSql &= fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='A'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='B'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage), False))))))) & " as C08,"
                Else
                    myCreaSql &= fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(fw("", byLanguage) & DB.PuC719 & ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(fw("", byLanguage) & DB.PuC720 & ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='A'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='B'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage) & DB.PuC721 & ")", False))))))) & " as C08,"
                End If
                ' The return quantity b.C04 is negated, while the TBB020 block below keeps its
                ' quantity positive.
                myCreaSql &= " -b.C04,"
                ' A line's own employee b.C08 is used unless it is an empty string, in which case
                ' the header's a.C02 is taken.
                myCreaSql &= fun_TQL.Ft_IIF(DB.PubDBType, "b.C08=''", "a.C02", "b.C08") & ","
                ' Here the item comes from b.C02, not b.C01, so the item filter below also tests
                ' b.C02. The warehouse is a.C11 and Sno is 5.
                myCreaSql &= "b.C02,a.C11,5,a.C12,a.C13"
                myCreaSql &= " from TBB018 a "
                myCreaSql &= " inner join TBB019 b on a.a01=b.a01 and a.a02=b.a02"
                myCreaSql &= " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02=" & DB.sqlstr(strStoreP, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    myCreaSql &= String.Format(" and a.C11={0} ", DB.sqlstr(strWH, False))
                End If
                If Fun_Days.Trim(strItemCode) <> "" Then
                    myCreaSql &= " and b.C02 = " & DB.sqlstr(strItemCode, False)
                End If
                '執行建立資料表
                sqlInsert.AppendLine(myCreaSql)

                ' TBB020/TBB021 rows use the same shape with Sno 6 and warehouse a.C10; their
                ' label chain tests only '1', '2' and 'C' before the default.
                myCreaSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strSelect1 & ")"
                myCreaSql &= " select a.C01,a.A01,b.A03,"
                ' Works like the TBB018 check, but uses PuC722, PuC723 and PuC724, with the suffix
                ' added for '1', '2' and the default label.
                If DB.PuC722 = "" Or DB.PuC723 = "" Or DB.PuC724 = "" Then
                    myCreaSql &= fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage), False))))) & " as C08,"
                Else
                    myCreaSql &= fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(fw("", byLanguage) & DB.PuC722 & ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(fw("", byLanguage) & DB.PuC723 & ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage) & DB.PuC724 & ")", False))))) & " as C08,"
                End If
                myCreaSql &= " b.C04,"
                myCreaSql &= fun_TQL.Ft_IIF(DB.PubDBType, "b.C08=''", "a.C02", "b.C08") & ","
                myCreaSql &= " b.C02,a.C10,6,a.C11,a.C12"
                myCreaSql &= " from TBB020 a "
                myCreaSql &= " inner join TBB021 b on a.a01=b.a01 and a.a02=b.a02"
                myCreaSql &= " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02=" & DB.sqlstr(strStoreP, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    myCreaSql &= String.Format(" and a.C10={0} ", DB.sqlstr(strWH, False))
                End If
                '限制查詢料號
                If Fun_Days.Trim(strItemCode) <> "" Then
                    myCreaSql &= " and b.C02 = " & DB.sqlstr(strItemCode, False)
                End If
                '執行建立資料表
                sqlInsert.AppendLine(myCreaSql)
            End If


            '銷貨單_銷貨
            If strEditType.Trim() = "" Or strEditType.Trim() = "D1" Then
                ' Sales documents from TBB006/TBB007 with Sno 7; the label depends on whether
                ' a.C03 is '001', and the quantity b.C02 is not negated.
                myCreaSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strSelect1 & ")"
                myCreaSql &= " select a.C01,a.A01,b.A03,"
                myCreaSql &= fun_TQL.Ft_IIF(DB.PubDBType, "a.C03='001'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage), False))) & ",b.C02,a.C09,b.C01,a.C13,7,a.C17,a.C18"
                myCreaSql &= " from TBB006 a inner join TBB007 b on a.a01=b.a01 and a.a02=b.a02"
                myCreaSql &= " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02=" & DB.sqlstr(strStoreP, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    myCreaSql &= String.Format(" and a.C13={0} ", DB.sqlstr(strWH, False))
                End If
                '限制查詢料號
                If Fun_Days.Trim(strItemCode) <> "" Then
                    myCreaSql &= " and b.C01 = " & DB.sqlstr(strItemCode, False)
                End If
                '執行建立資料表
                sqlInsert.AppendLine(myCreaSql)
            End If


            ' Second "E1" block, also run when the filter is empty. It reads TBB107/TBB108 again
            ' with a different warehouse column and sign.
            If strEditType.Trim() = "" Or strEditType.Trim() = "E1" Then
                '加工單_成品
                myCreaSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strSelect1 & ")"
                myCreaSql &= " select a.C01,a.A01,b.A02,"
                ' The label depends on a.C07 being 'B' or 'C'. No a.C07 filter is applied, so
                ' every TBB107 header in range is included here.
                myCreaSql &= fun_TQL.Ft_IIF(DB.PubDBType, "(a.C07='B' or a.C07='C')", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)))
                ' The quantity is negated and the warehouse comes from a.C02, whereas the 3.9 rows
                ' use a.C03 and keep b.C02 positive; this block's Sno of 3.8 sorts it just before
                ' them.
                myCreaSql &= ",-b.C02,"
                myCreaSql &= fun_TQL.Ft_IIF(DB.PubDBType, "a.C07='B'", "a.C05", "a.C04") & ","
                myCreaSql &= "b.C01,a.C02,3.8,a.C08,a.C09"
                myCreaSql &= " from TBB107 a inner join TBB108 b on a.a01=b.a01 "
                myCreaSql &= " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                If Fun_Days.Trim(strWH) <> "" Then
                    myCreaSql &= String.Format(" and a.C02={0} ", DB.sqlstr(strWH, False))
                End If
                '限制查詢料號
                If Fun_Days.Trim(strItemCode) <> "" Then
                    myCreaSql &= " and b.C01 = " & DB.sqlstr(strItemCode, False)
                End If
                '執行建立資料表
                sqlInsert.AppendLine(myCreaSql)

                ' Covers TBB107 headers whose a.C07 is neither 'B' nor 'C', the ones the earlier
                ' "E1" block skipped, with employee a.C04 and Sno 3.9.
                myCreaSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strSelect1 & ")"
                myCreaSql &= String.Format(" select a.C01,a.A01,b.A02,{0},b.C02,a.C04,b.C01,a.C03,3.9,a.C08,a.C09", DB.sqlstr(fw("", byLanguage), False))
                myCreaSql &= " from TBB107 a  inner join TBB108 b on a.a01=b.a01 "
                myCreaSql &= " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                myCreaSql &= " and a.C07 not in ('B','C')"
                If Fun_Days.Trim(strWH) <> "" Then
                    myCreaSql &= String.Format(" and a.C03={0} ", DB.sqlstr(strWH, False))
                End If
                '限制查詢料號
                If Fun_Days.Trim(strItemCode) <> "" Then
                    myCreaSql &= " and b.C01 = " & DB.sqlstr(strItemCode, False)
                End If
                '執行建立資料表
                sqlInsert.AppendLine(myCreaSql)

            End If
            ' Runs the whole buffer in one call: table creation, the optional opening row, then
            ' each selected source in the order appended.
            fun_TQL.Exec_SqlMSAC(DB, sqlInsert, False, Nothing)
            ' True only means the batch was built and run without an exception.
            Return True
        Catch ex As Exception
            ' Err.Description holds either the opening-balance message raised above or the text
            ' the VB runtime records for the caught exception.
            errMessage = Err.Description
            Return False
        Finally

        End Try
    End Function
#End Region

End Class
