Imports System.Text

Partial Public Class Bislogic


    ''' <summary>
    ''' Builds one SQL batch that creates prnItemList and fills it with the stock movements of one
    ''' lot (str批號) and one expiry (str有效日), dated from strUday through strBDay, then runs the batch
    ''' in a single call. strEditType chooses the document families: a blank value takes all of
    ''' them, and "B1", "E1", "A1", "C1" or "D1" takes one family. Returns True on success. On any
    ''' exception it returns False with the message in errMessage.
    ''' </summary>
    Private Function pri_Data_StockChangeList_A03_GS(ByRef DB As ClassDB, ByVal strUday As String, ByVal strBDay As String, ByVal strStoreP As String, ByVal strItemCode As String, ByVal strWH As String, ByVal str批號 As String, ByVal str有效日 As String, ByVal strEditType As String, ByVal byLanguage As String, ByVal by期初計算 As Boolean, ByRef errMessage As String) As Boolean
        Try

            Dim strSQL As String
            ' Filled ByRef by fun_stockBeginning_GS with the opening quantity. It stays 0 when
            ' by期初計算 is False, and then no opening row is written.
            Dim intlastQty As Double = 0
            Dim strfield As String
            Dim sbSql As New StringBuilder()

            ' Single quotes are doubled because strStoreP is pasted straight into quoted a.a02
            ' literals further down, not passed through DB.sqlstr.
            If strStoreP IsNot Nothing Then strStoreP = strStoreP.Replace("'", "''")

            If by期初計算 Then
                ' The opening balance is computed before any SQL is built. On failure, Err.Raise
                ' jumps to Catch, which copies Err.Description back into errMessage, so the caller
                ' sees the message from fun_stockBeginning_GS.
                If fun_stockBeginning_GS(DB, strWH, strUday, strItemCode, str批號, str有效日, intlastQty, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If

            '欄位
            strSQL = " select a.C01 as Days,"
            strSQL = strSQL + "a.A01 as SN, "
            strSQL = strSQL + "b.A03 as SNA03, "
            ' Space(250) pads the Type literal, and Space(255) does the same for Emp. SELECT INTO
            ' sizes a new column from its expression, so the padding gives both columns room for
            ' the longer values that the later inserts put there.
            strSQL = strSQL + String.Format("'" + Space(250) + "' as Type,")
            strSQL = strSQL + "b.C07 as Qty,"
            strSQL = strSQL + "a.C11+'" + Space(255) + "' as Emp,"
            strSQL = strSQL + "b.C01 as Item,"
            strSQL = strSQL + "a.C18 as WhID,"
            strSQL = strSQL + "b.C04 as Sno,"
            strSQL = strSQL + "a.C26 as createDay,"
            strSQL = strSQL + "a.C27 as editDay"


            ' SELECT INTO with Where 1=0 copies only the column shapes of TBB014 and TBB015GS,
            ' which creates prnItemList empty. Every later statement inserts into it, so this
            ' statement must stay first in sbSql. Ft_Tb maps the table name for DB.PubDBType.
            strSQL = strSQL + " into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") + " from TBB014 a "
            strSQL = strSQL + " inner join TBB015GS b on a.a01=b.a01"
            strSQL = strSQL + " Where 1=0"
            sbSql.AppendLine(strSQL)

            ' This is the target column list for every INSERT ... SELECT below. Those select lists
            ' are positional, so each one must yield its values in exactly this order.
            strfield = "Days,SN,SNA03,Type,Qty,Emp,Item,WhID,Sno,createDay,editDay"

            '先放入本日數為0, 有殘留數, 放入本月1號的期初量, 2010/9/9 MARK
            If by期初計算 Then
                ' The opening row has no column list, so its eleven values follow the column order
                ' created above: Days strUday, SN blank, SNA03 0, Type from fw, Qty intlastQty,
                ' Emp blank, Item strItemCode, WhID blank, Sno 1.1, and blank create and edit
                ' days. Numeric values are passed to DB.sqlstr with True.
                strSQL = " Insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") + " Values("
                strSQL = strSQL & DB.sqlstr(strUday, False) & ","
                strSQL = strSQL & DB.sqlstr("", False) & ","
                strSQL = strSQL & DB.sqlstr("0", True) & ","
                strSQL = strSQL & DB.sqlstr(fw("", byLanguage), False) & ","
                strSQL = strSQL & DB.sqlstr(intlastQty, True) & ","
                strSQL = strSQL & DB.sqlstr("", False) & ","
                strSQL = strSQL & DB.sqlstr(strItemCode, False) & ","
                strSQL = strSQL & DB.sqlstr("", False) & ","
                strSQL = strSQL & DB.sqlstr("1.1", True) & ","
                strSQL = strSQL + String.Format("{0},", DB.sqlstr("", False))
                strSQL = strSQL + String.Format("{0})", DB.sqlstr("", False))
                sbSql.AppendLine(strSQL)
            End If

            ' In the B1 family, TBB014/TBB015GS rows are split into two inserts on C31, and
            ' TBB016/TBB017GS rows are added with their sign flipped.
            If strEditType.Trim = "" Or strEditType.Trim = "B1" Then
                '複合單(營業)
                strSQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strfield & ")" 'Insert into prnItemList
                '數'量
                strSQL = strSQL + " select a.C01 as Days,"
                ' Apart from the Type text and the constant Sno of 2.1, every column comes
                ' straight from the header (a) or the line (b).
                strSQL = strSQL + "a.A01 as SN,"
                strSQL = strSQL + "b.A03 as SNA03,"
                strSQL = strSQL + String.Format("{0} as Type,", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL + "b.C07 as Qty,"
                strSQL = strSQL + "a.C11+'" + Space(255) + "' as Emp,"
                strSQL = strSQL + "b.C01 as Item,"
                strSQL = strSQL + "a.C18 as WhID,"
                strSQL = strSQL + "2.1 as Sno,"
                strSQL = strSQL + "a.C26 as createDay,"
                strSQL = strSQL + "a.C27 as editDay"
                strSQL = strSQL + " from TBB014 a "
                ' The join also matches a02, the column that is later filtered against strStoreP,
                ' so the header and its lines agree on it.
                strSQL = strSQL + " inner join TBB015GS b on a.a01=b.a01 and a.a02=b.a02"
                ' BETWEEN includes both ends, so documents dated on strUday or on strBDay are both
                ' counted.
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & strStoreP & "'"
                ' a.C31<>'TBB163' here and a.C31='TBB163' in the next insert divide TBB014 into
                ' two disjoint sets, so no row is inserted twice. A row whose C31 is NULL meets
                ' neither condition and is left out.
                strSQL = strSQL + " and a.C31<>'TBB163'"
                ' The lot and expiry filters are always applied, unlike the warehouse and item
                ' filters, which are optional.
                strSQL = strSQL + String.Format(" and b.C03={0}", DB.sqlstr(str批號, False))
                strSQL = strSQL + String.Format(" and b.C04={0}", DB.sqlstr(str有效日, False))
                ' The warehouse filter is added only when strWH is not blank after trimming. The
                ' warehouse column differs by source: C18 here, C13 for TBB016 and TBB006, C03 or
                ' C02 for TBB107, C43 for purchases, C11 for TBB018 and C10 for TBB020.
                If Trim(strWH) <> "" Then
                    strSQL = strSQL + String.Format(" and a.C18={0} ", DB.sqlstr(strWH, False))
                End If
                ' The item code has its quotes doubled inline instead of going through DB.sqlstr.
                ' The filter is skipped when the code is blank.
                If Trim(strItemCode) <> "" Then
                    strSQL = strSQL + " and b.C01 = '" + strItemCode.Replace("'", "''") + "'"
                End If
                sbSql.AppendLine(strSQL)

                ' 雜項庫存(前進/前退)
                strSQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strfield & ")" 'Insert into prnItemList
                '數'量
                strSQL = strSQL + " select a.C01 as Days,"
                strSQL = strSQL + "a.A01 as SN, "
                strSQL = strSQL + "b.A03 as SNA03,"
                strSQL = strSQL + String.Format("{0} as Type,", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL + "b.C07 as Qty,"
                strSQL = strSQL + "a.C11+'" + Space(255) + "' as Emp,"
                strSQL = strSQL + "b.C01 as Item,"
                strSQL = strSQL + "a.C18 as WhID,"
                strSQL = strSQL + "2.1 as Sno,"
                strSQL = strSQL + "a.C26 as createDay,"
                strSQL = strSQL + "a.C27 as editDay"
                strSQL = strSQL + " from TBB014 a "
                strSQL = strSQL + " inner join TBB015GS b on a.a01=b.a01 and a.a02=b.a02"
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & strStoreP & "'"
                ' This insert is identical to the one above except for the C31 condition.
                strSQL = strSQL + " and a.C31='TBB163'"
                strSQL = strSQL + String.Format(" and b.C03={0}", DB.sqlstr(str批號, False))
                strSQL = strSQL + String.Format(" and b.C04={0}", DB.sqlstr(str有效日, False))
                If Trim(strWH) <> "" Then
                    strSQL = strSQL + String.Format(" and a.C18={0} ", DB.sqlstr(strWH, False))
                End If
                If Trim(strItemCode) <> "" Then
                    strSQL = strSQL + " and b.C01 = '" + strItemCode.Replace("'", "''") + "'"
                End If
                sbSql.AppendLine(strSQL)

                ' 部門調撥-出庫單
                strSQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strfield & ")" 'Insert into prnItemList
                '數'量
                strSQL = strSQL + String.Format(" Select a.C01,a.A01,b.A03,{0},-b.C07,a.C10,b.C01,a.C13,3,a.C16,a.C17", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL + " from TBB016 a "
                strSQL = strSQL + " inner join TBB017GS b on a.a01=b.a01 and a.a02=b.a02"
                ' The TBB016 filters mirror those of TBB014, but the warehouse is read from a.C13.
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & strStoreP & "'"
                strSQL = strSQL + String.Format(" and b.C03={0}", DB.sqlstr(str批號, False))
                strSQL = strSQL + String.Format(" and b.C04={0}", DB.sqlstr(str有效日, False))
                If Trim(strWH) <> "" Then
                    strSQL = strSQL + String.Format(" and a.C13={0} ", DB.sqlstr(strWH, False))
                End If
                If Trim(strItemCode) <> "" Then
                    strSQL = strSQL + " and b.C01 = '" + strItemCode.Replace("'", "''") + "'"
                End If
                sbSql.AppendLine(strSQL)

            End If

            ' E1 covers TBB107 in two places. With a blank strEditType, both E1 blocks run, and
            ' between them each TBB107 line yields one outgoing row and one incoming row.
            If strEditType.Trim = "" Or strEditType.Trim = "E1" Then
                ' 庫存轉換單(營業別)
                strSQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strfield & ")" 'Insert into prnItemList
                '數'量
                strSQL = strSQL + String.Format(" select a.C01,a.A01,b.A02,{0},b.C07," + fun_TQL.Ft_IIF(DB.PubDBType, "a.C07='B'", "a.C05", "a.C04") + ",b.C01,a.C03,3.9,a.C08,a.C09", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL + " from TBB107 a inner join TBB108GS b on a.a01=b.a01 "
                ' TBB107 is joined on a01 alone and has no a02 filter, so these rows are not
                ' limited by strStoreP.
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                strSQL = strSQL + "  and a.C07='B'"
                strSQL = strSQL + String.Format(" and b.C03={0}", DB.sqlstr(str批號, False))
                strSQL = strSQL + String.Format(" and b.C04={0}", DB.sqlstr(str有效日, False))
                If Trim(strWH) <> "" Then
                    strSQL = strSQL + String.Format(" and a.C03={0} ", DB.sqlstr(strWH, False))
                End If
                If Trim(strItemCode) <> "" Then
                    strSQL = strSQL + " and b.C01 = '" + strItemCode.Replace("'", "''") + "'"
                End If
                sbSql.AppendLine(strSQL)

                ' This is the same incoming insert for a.C07='C'. Its Ft_IIF condition matches
                ' every row here, so Emp is always a.C05.
                strSQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strfield & ")" 'Insert into prnItemList
                '數'量
                strSQL = strSQL + String.Format(" select a.C01,a.A01,b.A02,{0},b.C07," + fun_TQL.Ft_IIF(DB.PubDBType, "a.C07='C'", "a.C05", "a.C04") + ",b.C01,a.C03,3.9,a.C08,a.C09", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL + " from TBB107 a inner join TBB108GS b on a.a01=b.a01 "
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                strSQL = strSQL + "  and a.C07='C'"
                strSQL = strSQL + String.Format(" and b.C03={0}", DB.sqlstr(str批號, False))
                strSQL = strSQL + String.Format(" and b.C04={0}", DB.sqlstr(str有效日, False))
                If Trim(strWH) <> "" Then
                    strSQL = strSQL + String.Format(" and a.C03={0} ", DB.sqlstr(strWH, False))
                End If
                If Trim(strItemCode) <> "" Then
                    strSQL = strSQL + " and b.C01 = '" + strItemCode.Replace("'", "''") + "'"
                End If
                sbSql.AppendLine(strSQL)

            End If
            '採購入庫
            If strEditType.Trim = "" Or strEditType.Trim = "A1" Then
                ' In the A1 family, TBB009/TBB011GS lines are split by the sign of b.C07, and
                ' returns in TBB009R/TBB011RGS are added unchanged.
                strSQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strfield & ")" 'Insert into prnItemList
                '數'量
                strSQL = strSQL + String.Format(" Select a.C01,a.A01,b.A03,{0},-b.C07,b.C05,b.C01,a.C43,4,a.C56,a.C57", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL + " from TBB009 a  inner join TBB011GS b on a.a01=b.a01 and a.a02=b.a02"
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & strStoreP & "'"
                strSQL = strSQL + String.Format(" and b.C03={0}", DB.sqlstr(str批號, False))
                strSQL = strSQL + String.Format(" and b.C04={0}", DB.sqlstr(str有效日, False))
                If Trim(strWH) <> "" Then
                    strSQL = strSQL + String.Format(" and a.C43={0} ", DB.sqlstr(strWH, False))
                End If
                If Trim(strItemCode) <> "" Then
                    strSQL = strSQL + " and b.C01 = '" + strItemCode.Replace("'", "''") + "'"
                End If
                ' b.C07>=0 here and b.C07<0 in the next insert divide the lines with no overlap.
                ' Both negate Qty the same way, so together they match one unsplit insert. Lines
                ' with a NULL C07 match neither.
                strSQL = strSQL + " AND b.C07>=0"
                sbSql.AppendLine(strSQL)

                '採購入庫--負數
                strSQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strfield & ")" 'Insert into prnItemList
                '數'量
                strSQL = strSQL + String.Format(" Select a.C01,a.A01,b.A03,{0},-b.C07,b.C05,b.C01,a.C43,4,a.C56,a.C57", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL + " from TBB009 a  inner join TBB011GS b on a.a01=b.a01 and a.a02=b.a02"
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & strStoreP & "'"
                strSQL = strSQL + String.Format(" and b.C03={0}", DB.sqlstr(str批號, False))
                strSQL = strSQL + String.Format(" and b.C04={0}", DB.sqlstr(str有效日, False))
                If Trim(strWH) <> "" Then
                    strSQL = strSQL + String.Format(" and a.C43={0} ", DB.sqlstr(strWH, False))
                End If
                If Trim(strItemCode) <> "" Then
                    strSQL = strSQL + " and b.C01 = '" + strItemCode.Replace("'", "''") + "'"
                End If
                ' Every other clause is identical to the insert above, so any filter change must
                ' be made in both.
                strSQL = strSQL + " AND b.C07<0"
                sbSql.AppendLine(strSQL)

                '採購入庫 - 正負數
                strSQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strfield & ")" 'Insert into prnItemList
                '數'量
                strSQL = strSQL + String.Format(" Select a.C01,a.A01,b.A03,{0},b.C07,b.C05,b.C01,a.C43,4,a.C56,a.C57", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL + " from TBB009R a  inner join TBB011RGS b on a.a01=b.a01 and a.a02=b.a02"
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & strStoreP & "'"
                strSQL = strSQL + String.Format(" and b.C03={0}", DB.sqlstr(str批號, False))
                strSQL = strSQL + String.Format(" and b.C04={0}", DB.sqlstr(str有效日, False))
                If Trim(strWH) <> "" Then
                    strSQL = strSQL + String.Format(" and a.C43={0} ", DB.sqlstr(strWH, False))
                End If
                If Trim(strItemCode) <> "" Then
                    strSQL = strSQL + " and b.C01 = '" + strItemCode.Replace("'", "''") + "'"
                End If
                sbSql.AppendLine(strSQL)

            End If
            ' 庫存調整單
            If strEditType.Trim = "" Or strEditType.Trim = "C1" Then
                ' 庫存調整單
                strSQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strfield & ")" 'Insert into prnItemList
                '數'量
                strSQL = strSQL + " select a.C01,a.A01,b.A03,"
                ' If any of PuC719, PuC720 or PuC721 is empty, every branch uses the fw text
                ' alone. Otherwise the nested Ft_IIF calls test a.C08 against '1', '2', 'A', 'B'
                ' and 'C' in turn. For example, C08='2' gives the fw text followed by PuC720 and
                ' ")", and any unlisted code falls through to the PuC721 label.
                If DB.PuC719 = "" Or DB.PuC720 = "" Or DB.PuC721 = "" Then
                    strSQL = strSQL + fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='A'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='B'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage), False))))))) + " as C08,"
                Else
                    strSQL = strSQL + fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(fw("", byLanguage) + DB.PuC719 + ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(fw("", byLanguage) + DB.PuC720 + ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='A'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='B'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage) + DB.PuC721 + ")", False))))))) + " as C08,"
                End If
                ' TBB018 rows reduce stock (Qty is -b.C07, Sno 5), while TBB020 rows below add to
                ' it (b.C07, Sno 6).
                strSQL = strSQL + " -b.C07,"
                ' Both branches of this Ft_IIF are a.C02, so Emp is a.C02 whatever its value.
                strSQL = strSQL + fun_TQL.Ft_IIF(DB.PubDBType, "a.C02=''", "a.C02", "a.C02") + ","
                ' WhID is a.C11, and the create and edit days are a.C12 and a.C13.
                strSQL = strSQL + "b.C01,a.C11,5,a.C12,a.C13"
                strSQL = strSQL + " from TBB018 a  inner join TBB019GS b on a.a01=b.a01 and a.a02=b.a02"
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & strStoreP & "'"
                strSQL = strSQL + String.Format(" and b.C03={0}", DB.sqlstr(str批號, False))
                strSQL = strSQL + String.Format(" and b.C04={0}", DB.sqlstr(str有效日, False))
                If Trim(strWH) <> "" Then
                    strSQL = strSQL + String.Format(" and a.C11={0} ", DB.sqlstr(strWH, False))
                End If
                If Trim(strItemCode) <> "" Then
                    strSQL = strSQL + " and b.C01 = '" + strItemCode.Replace("'", "''") + "'"
                End If
                sbSql.AppendLine(strSQL)

                strSQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strfield & ")" 'Insert into prnItemList
                '數'量
                strSQL = strSQL + " select a.C01,a.A01,b.A03,"
                ' For TBB020, the chain tests only '1', '2' and 'C'. The custom suffixes come from
                ' PuC722 for '1' and PuC723 for '2', with PuC724 on the fallback, and they apply
                ' only when all three are non-empty.
                If DB.PuC722 = "" Or DB.PuC723 = "" Or DB.PuC724 = "" Then
                    strSQL = strSQL + fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage), False))))) + " as C08,"
                Else
                    strSQL = strSQL + fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='1'", String.Format("{0}", DB.sqlstr(fw("", byLanguage) + DB.PuC722 + ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='2'", String.Format("{0}", DB.sqlstr(fw("", byLanguage) + DB.PuC723 + ")", False)), fun_TQL.Ft_IIF(DB.PubDBType, "a.C08='C'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage) + DB.PuC724 + ")", False))))) + " as C08,"
                End If
                strSQL = strSQL + " b.C07,"
                strSQL = strSQL + fun_TQL.Ft_IIF(DB.PubDBType, "a.C02=''", "a.C02", "a.C02") + ","
                ' In TBB020 the columns shift by one: WhID is a.C10, and the create and edit days
                ' are a.C11 and a.C12.
                strSQL = strSQL + " b.C01,a.C10,6,a.C11,a.C12"
                strSQL = strSQL + " from TBB020 a  inner join TBB021GS b on a.a01=b.a01 and a.a02=b.a02"
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & strStoreP & "'"
                strSQL = strSQL + String.Format(" and b.C03={0}", DB.sqlstr(str批號, False))
                strSQL = strSQL + String.Format(" and b.C04={0}", DB.sqlstr(str有效日, False))
                If Trim(strWH) <> "" Then
                    strSQL = strSQL + String.Format(" and a.C10={0} ", DB.sqlstr(strWH, False))
                End If
                If Trim(strItemCode) <> "" Then
                    strSQL = strSQL + " and b.C01 = '" + strItemCode.Replace("'", "''") + "'"
                End If
                sbSql.AppendLine(strSQL)

            End If


            '2010/10/04 ADD
            If strEditType.Trim = "" Or strEditType.Trim = "D1" Then '採購調整
                ' The D1 family takes TBB006/TBB007GS lines with their quantity kept positive. Emp
                ' comes from a.C09, WhID from a.C13, and Sno is 7.
                strSQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strfield & ")" 'Insert into prnItemList
                '數'量
                strSQL = strSQL + " select a.C01,a.A01,b.A03," + fun_TQL.Ft_IIF(DB.PubDBType, "a.C03='001'", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage), False))) + ",b.C07,a.C09,b.C01,a.C13,7,a.C17,a.C18"
                strSQL = strSQL + " from TBB006 a inner join TBB007GS b on a.a01=b.a01 and a.a02=b.a02"
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False) & "  and a.a02='" & strStoreP & "'"
                strSQL = strSQL + String.Format(" and b.C03={0}", DB.sqlstr(str批號, False))
                strSQL = strSQL + String.Format(" and b.C04={0}", DB.sqlstr(str有效日, False))
                If Trim(strWH) <> "" Then
                    strSQL = strSQL + String.Format(" and a.C13={0} ", DB.sqlstr(strWH, False))
                End If
                If Trim(strItemCode) <> "" Then
                    strSQL = strSQL + " and b.C01 = '" + strItemCode.Replace("'", "''") + "'"
                End If
                sbSql.AppendLine(strSQL)
            End If

            If strEditType.Trim = "" Or strEditType.Trim = "E1" Then
                ' 庫存轉換單
                strSQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strfield & ")" 'Insert into prnItemList
                '數'量
                strSQL = strSQL + " select a.C01,a.A01,b.A02," + fun_TQL.Ft_IIF(DB.PubDBType, "(a.C07='B' or a.C07='C')", String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)), String.Format("{0}", DB.sqlstr(fw("", byLanguage), False)))
                strSQL = strSQL + ",-b.C07," + fun_TQL.Ft_IIF(DB.PubDBType, "a.C07='B'", "a.C05", "a.C04") + ",b.C01,a.C02,3.8,a.C08,a.C09"
                strSQL = strSQL + " from TBB107 a inner join TBB108GS b on a.a01=b.a01 "
                ' No C07 filter applies here, so every TBB107 line in the date range gets an
                ' outgoing row.
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)

                strSQL = strSQL + String.Format(" and b.C03={0}", DB.sqlstr(str批號, False))
                strSQL = strSQL + String.Format(" and b.C04={0}", DB.sqlstr(str有效日, False))
                If Trim(strWH) <> "" Then
                    ' The outgoing side is filtered on a.C02, while the incoming inserts filter on
                    ' a.C03. With strWH set, only the movements that touch that warehouse on each
                    ' side are kept.
                    strSQL = strSQL + String.Format(" and a.C02={0} ", DB.sqlstr(strWH, False))
                End If
                If Trim(strItemCode) <> "" Then
                    strSQL = strSQL + " and b.C01 = '" + strItemCode.Replace("'", "''") + "'"
                End If
                sbSql.AppendLine(strSQL)

                strSQL = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemList") & " (" & strfield & ")" 'Insert into prnItemList
                '數'量
                strSQL = strSQL + String.Format(" select a.C01,a.A01,b.A02,{0},b.C07,a.C04,b.C01,a.C03,3.9,a.C08,a.C09", DB.sqlstr(fw("", byLanguage), False))
                strSQL = strSQL + " from TBB107 a  inner join TBB108GS b on a.a01=b.a01 "
                strSQL = strSQL & " Where a.C01 between " & DB.sqlstr(strUday, False) & " and " & DB.sqlstr(strBDay, False)
                ' NOT IN also leaves out rows whose C07 is NULL, so those lines get an outgoing
                ' row but no incoming row.
                strSQL = strSQL + " and a.C07 not in ('B','C')"
                strSQL = strSQL + String.Format(" and b.C03={0}", DB.sqlstr(str批號, False))
                strSQL = strSQL + String.Format(" and b.C04={0}", DB.sqlstr(str有效日, False))
                If Trim(strWH) <> "" Then
                    strSQL = strSQL + String.Format(" and a.C03={0} ", DB.sqlstr(strWH, False))
                End If
                If Trim(strItemCode) <> "" Then
                    strSQL = strSQL + " and b.C01 = '" + strItemCode.Replace("'", "''") + "'"
                End If
                sbSql.AppendLine(strSQL)

            End If
            ' The whole batch runs in one call, so the order of appends is the order of execution,
            ' starting with the table creation.
            Call fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)

            pri_Data_StockChangeList_A03_GS = True
        Catch ex As Exception
            ' In this Catch, Err.Description carries the caught exception's message, or the text
            ' from fun_stockBeginning_GS when Err.Raise was the cause.
            errMessage = Err.Description
            Return False
        Finally

        End Try
    End Function


End Class
