''' <summary>
''' Holds database maintenance routines that build SQL by concatenation, quote values with
''' DB.sqlstr, and run it through DB.objCmd or fun_TQL.Exec_Sql. The recalculation functions rebuild
''' totals in TBB005 and TBB144 in four steps: drop scratch tables, fill them with SELECT INTO and
''' INSERT SELECT, write grouped differences back through Ft_Update_Join or UPDATE FROM, and drop
''' the scratch tables again. The TBB012 and TBB013 routines add a header row and sequenced detail
''' rows. The voucher and account-code functions check their input and then hand the work to BACC or
''' Bislogic. Most failures set Err.Description and call Err.Raise. Functions with a Catch copy that
''' text into their ByRef message and return False, while sub_OtherMatherUpSum lets the exception
''' reach its caller.
''' </summary>
Module fun_App7
    ''' <summary>
    ''' Returns True while a fixed end-day string is still greater than Cdays(), and False with
    ''' errMessage set otherwise. The two are compared as strings, so the outcome rests on Cdays()
    ''' returning text in the same layout.
    ''' </summary>
    Public Function pub_chack_Certification(ByRef errMessage As String) As Boolean
        ' Cleared first so a True result always leaves the caller an empty message.
        errMessage = ""
        Try
            Dim _End_Day = "2026/12/31"
            If _End_Day <= Cdays() Then
                ' Err.Raise(1) keeps the Description already on the Err object when none is
                ' passed, so the Catch reads back the fixed text set here.
                Err.Description = "046a484a529ecfc7693753ee65802b5cfcafd548252d0e5f1bca845ad2208b91"
                Err.Raise(1)
            End If
            Return True
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
    End Function
    '***********************************************************************************
    '***********************************************************************************
    Public Sub sub_OtherMather(ByRef DB As ClassDB, ByRef byA01 As String, _
                               byC01 As String, byC02 As String, byC03 As String, byC04 As String, _
                               byC08 As String, byC10 As String, byC11 As String, byC19 As String)

        '********************************************************
        If Not byA01.Trim() = "" Then Exit Sub
        '********************************************************
        If byA01.Trim() = "" Then
            ' Reached only when byA01 is blank, because a non-blank value exits earlier. NumberMY
            ' supplies the new key from TBB012.A01 and byC01, and because byA01 is ByRef the
            ' caller gets that number back to pass on as byACNo or byTB12_A01.
            byA01 = NumberMY(DB, "TBB012", "A01", byC01)
            ' The 25 column names must line up one for one with the 25 values appended below. A02
            ' is fixed to "A"; C05–C07, C09, C13–C16, C22 and C23 are empty strings; C17 and C18
            ' are zero.
            Dim ColFlds As String = " A01,A02,C01,C02,C03,C04,C05,C06,C07,C08,C09,C10,"
            ColFlds += "C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,C23"
            Dim SQL As String = " insert into TBB012 (" & ColFlds & ") values ("
            SQL += DB.sqlstr(byA01) & ","
            SQL += DB.sqlstr("A") & ","
            SQL += DB.sqlstr(byC01) & ","
            SQL += DB.sqlstr(byC02) & ","
            SQL += DB.sqlstr(byC03, True) & ","
            SQL += DB.sqlstr(byC04, True) & ","
            SQL += DB.sqlstr("") & ","
            SQL += DB.sqlstr("") & ","
            SQL += DB.sqlstr("") & ","
            SQL += DB.sqlstr(byC08) & ","
            SQL += DB.sqlstr("") & ","
            SQL += DB.sqlstr(byC10) & ","
            SQL += DB.sqlstr(byC11) & ","
            ' C12 takes Ctime(), while C20 and C21 each take their own call to ctime5().
            SQL += String.Format("{0},", DB.sqlstr(Ctime()))
            SQL += String.Format("{0},", DB.sqlstr("")) '建立時間
            SQL += String.Format("{0},", DB.sqlstr("")) '修改時間
            SQL += String.Format("{0},", DB.sqlstr("")) '建立人員
            SQL += String.Format("{0},", DB.sqlstr("")) '修改人員
            SQL += String.Format("{0},", DB.sqlstr("0", True))
            SQL += String.Format("{0},", DB.sqlstr("0", True))
            SQL += String.Format("{0},", DB.sqlstr(byC19))
            SQL += String.Format("{0},", DB.sqlstr(ctime5()))
            SQL += String.Format("{0},", DB.sqlstr(ctime5()))
            SQL += String.Format("{0},", DB.sqlstr("")) '已過帳累加金額
            SQL += String.Format("{0})", DB.sqlstr(""))
            ' There is no Try in this routine, so a failed insert reaches the caller as an
            ' exception.
            DB.objCmd.CommandText = SQL : DB.objCmd.ExecuteNonQuery()
        End If
    End Sub

    '******************************************************************
    '******************************************************************
    Public Sub sub_OtherInData(ByRef DB As ClassDB, byACNo As String, byACCode As String, byACMSG As String, byACAmt As String, Optional ByVal le現金 As Boolean = False)

        ' ByC03 is a String, so the Double computed below is turned into text before it is quoted.
        Dim SQL, ByC03 As String

        Dim TmpStr As String
        Dim FldsArr As String
        ' Finds the highest A03 already used for this A01 with A02 "A"; descending order with top
        ' 1 picks it.
        SQL = " select top 1 A03 from TBB013 where A01={0} and A02={1} order by A03 desc"
        SQL = String.Format(SQL, DB.sqlstr(byACNo), DB.sqlstr("A"))
        TmpStr = DB.GetData(DB, SQL).Trim()
        ' An empty or non-numeric result starts the sequence at 1. Otherwise the value is
        ' incremented, e.g. "7" becomes 8 and is stored as "8".
        If Not IsNumeric(TmpStr) Then
            ByC03 = "1"
        Else
            ByC03 = CDbl(TmpStr) + 1
        End If
        '****************************************************
        FldsArr = " A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C09"
        ' Twelve columns and twelve values: C01 is the code, C02 the message, C03 the amount, C05
        ' the Y/N flag from le現金, and the rest are empty.
        SQL = " insert into TBB013 (" & FldsArr & ") values ("
        SQL += DB.sqlstr(byACNo) & ","
        SQL += DB.sqlstr("A") & ","
        SQL += DB.sqlstr(ByC03, True) & ","
        SQL += DB.sqlstr(byACCode) & ","
        SQL += DB.sqlstr(byACMSG) & ","
        SQL += DB.sqlstr(byACAmt, True) & ","
        SQL += DB.sqlstr("") & ","
        ' le現金 defaults to False, so callers that omit it store "N", and passing True stores "Y".
        SQL += DB.sqlstr(If(Not le現金, "N", "Y")) & ","
        SQL += DB.sqlstr("") & ","
        SQL += DB.sqlstr("") & ","
        SQL += DB.sqlstr("") & ","
        SQL += DB.sqlstr("") & ")"
        DB.objCmd.CommandText = SQL : DB.objCmd.ExecuteNonQuery()
        '*******************************************************************
    End Sub

    ''' <summary>
    ''' Hands the TBB012 total update for byTB12_A01 to Bislogic.fun_tbb012UpSum. On failure,
    ''' Err.Raise throws to the caller with the text that function put in _Error.
    ''' </summary>
    Public Sub sub_OtherMatherUpSum(ByRef DB As ClassDB, byTB12_A01 As String)
        Dim _Error As String = ""
        Dim _DOC As New Bislogic
        If Not _DOC.fun_tbb012UpSum(DB, byTB12_A01, _Error) Then
            Err.Description = _Error
            Err.Raise(1)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds TBB005.C03 from TBB011L lines whose TBB009L header has C45 = '1'. It returns True
    ''' on success and False on any exception, with no message. It is declared without As, so the
    ''' Boolean comes back as Object.
    ''' </summary>
    Public Function fun_OrderQtyRecalculateUp(ByRef DB As ClassDB)
        Dim SQL As String
        ' TBname stays empty, so the concatenations that use it leave table names unprefixed.
        Dim TBname As String = ""
        Dim sbSql As New System.Text.StringBuilder
        SQL = ""
        Try
            sbSql.Clear()
            ' Removes any scratch table left from an earlier run, since the SELECT INTO below
            ' needs its target not to exist.
            SQL = " drop table " & Ft_Tb(DB.PubDBType, "TBB005Up_20180702")
            sbSql.AppendLine(SQL)
            fun_TQL.Exec_Sql(DB, sbSql, 0, False, "")
            '**************************
            sbSql.Clear()
            ' The scratch table takes TBB005's key shape: A01 comes from a.C01, A03 from b.C63,
            ' and C03 is the summed a.C02. The other columns are placeholders.
            SQL = " Select a.C01 as A01,a.A02,b.C63 as A03,0 as C01,"
            SQL += "' ' as C02,sum(a.C02) as C03,0 as C04,0 as C05 "
            SQL += String.Format(" into {0} from " & TBname & "TBB011L a", Ft_Tb(DB.PubDBType, "TBB005Up_20180702"))
            SQL += " inner join " & TBname & "TBB009L b on a.A01=b.A01 and a.A02=b.A02"
            SQL += " where b.C45='1'"
            SQL += " Group by a.C01,a.A02,b.C63"
            sbSql.AppendLine(SQL)
            ' Zeroing C03 in the same batch, ahead of the update below, makes a TBB005 row with no
            ' matching scratch row end at 0 instead of keeping an old total.
            SQL = " Update " & TBname & "TBB005 set C03=0"
            sbSql.AppendLine(SQL)
            fun_TQL.Exec_Sql(DB, sbSql, 0, True)
            '**************************
            sbSql.Clear()
            ' Builds the update with TBB005 as a and the scratch table as b. It sets a.C03 = b.C03
            ' on matching A01 and A03, touching only rows that differ. Example: three lines
            ' sharing a.C01, a.A02 and b.C63 with C02 of 4, 5 and 1 give 10, which replaces the
            ' zero just written.
            SQL = Ft_Update_Join(DB.PubDBType,
                                 "TBB005",
                                 Ft_Tb(DB.PubDBType, "TBB005Up_20180702"),
                                 "a.C03=b.C03",
                                 "a.A01 =b.A01 and a.A03 =b.A03",
                                 "a.C03 <> b.C03"
                                 )
            sbSql.AppendLine(SQL)
            ' Sent straight through DB.objCmd rather than fun_TQL.Exec_Sql.
            DB.objCmd.CommandText = sbSql.ToString() : DB.objCmd.ExecuteNonQuery()
            '**************************
            sbSql.Clear()
            ' Drops the scratch table once TBB005 holds the new totals.
            SQL = " drop table " & Ft_Tb(DB.PubDBType, "TBB005Up_20180702")
            sbSql.AppendLine(SQL)
            fun_TQL.Exec_Sql(DB, sbSql)
            '**************************
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same rebuild for TBB005.C04. For TBB022 headers whose C06 is not 'Y', it sums each TBB023
    ''' line's open quantity C03 − C06 per a.C01, a.A02 and b.C09, keeping only lines where that
    ''' difference is positive.
    ''' </summary>
    Public Function fun_PurchaseQtyRecalculateUp(ByRef DB As ClassDB)
        Dim SQL As String
        Dim TBname As String = ""
        Dim sbSql As New System.Text.StringBuilder
        SQL = ""
        Dim DataTbName As String = "TBB005Up_20191211"
        Try
            sbSql.Clear()
            SQL = " drop table " & Ft_Tb(DB.PubDBType, "TBB005Up_20191211")
            sbSql.AppendLine(SQL)
            fun_TQL.Exec_Sql(DB, sbSql, 0, False, "")
            '**************************
            sbSql.Clear()
            SQL = " Select a.C01 as A01,a.A02,b.C09 as A03,0 as C01,"
            ' Example: a line with C03 = 12 and C06 = 5 contributes 7, while a line with C06 = 12
            ' is dropped by the filter below.
            SQL += " ' ' as C02 ,0 as C03,sum(a.C03-a.C06) as C04,0 as C05"
            SQL += String.Format(" into {0} from TBB023 a ", Ft_Tb(DB.PubDBType, "TBB005Up_20191211"))
            SQL += " inner join TBB022 b on a.A01=b.A01 and a.A02=b.A02"
            SQL += " where a.C03-a.C06>0 "
            SQL += " and b.C06<>'Y'"
            SQL += " Group by a.C01,a.A02,b.C09"
            sbSql.AppendLine(SQL)
            ' Resets every C04 first so rows with no open quantity end at 0.
            SQL = " Update " & TBname & "TBB005 set C04=0"
            sbSql.AppendLine(SQL)
            fun_TQL.Exec_Sql(DB, sbSql, 0, True)
            '**************************
            sbSql.Clear()
            ' Copies the grouped sum into TBB005.C04 on matching A01 and A03, only where the value
            ' differs.
            SQL = Ft_Update_Join(DB.PubDBType,
                                 "TBB005",
                                 Ft_Tb(DB.PubDBType, "TBB005Up_20191211"),
                                 "a.C04=b.C04",
                                 "a.A01 =b.A01 and a.A03 =b.A03",
                                 "a.C04 <> b.C04"
                                 )
            sbSql.AppendLine(SQL)
            ' This function leaves its scratch table in place; the drop at the start of the next
            ' call removes it before SELECT INTO runs.
            DB.objCmd.CommandText = sbSql.ToString() : DB.objCmd.ExecuteNonQuery()
            '**************************
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    '*************************************************************************
    Public Function fun_CardBalanceRecalculateUp(ByRef DB As ClassDB)
        ' Recomputes each TBB144.C02 balance from movements recorded in TBB009, TBB009R and
        ' TBB146. It then turns every negative balance into a TBB146 row and zeroes that balance.
        Dim SQL As String
        Dim TBname As String = ""
        Dim sbSql As New System.Text.StringBuilder
        SQL = ""
        Dim DataTbName As String = "TBB146Up_2020105"
        Dim DataTbName2 As String = "TBB146OK_2020105"
        Dim A01 As String
        Dim myCount As Integer
        Try
            sbSql.Clear()
            SQL = " drop table " & Ft_Tb(DB.PubDBType, DataTbName)
            sbSql.AppendLine(SQL)
            SQL = " drop table " & Ft_Tb(DB.PubDBType, DataTbName2)
            sbSql.AppendLine(SQL)
            fun_TQL.Exec_Sql(DB, sbSql, 0, False, "")
            '**************************
            sbSql.Clear()
            ' All movements land in one scratch table with the same columns. Type tags the source,
            ' only C24 and Amt feed the later sum, and Days and Emp are carried along.
            SQL = " Select a.A01,a.C01+' '+a.C02 as Days,a.C24,a.C26 as Amt,b.C02 as Emp,'A' as Type "
            SQL += String.Format(" into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            SQL += " from " & TBname & "TBB009 a left join " & TBname & "TBA007 b on a.C05=b.A01 where a.C26<>0  "
            sbSql.AppendLine(SQL)
            SQL = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            SQL += " Select a.A01,a.C01+' '+a.C02 as Days,a.C24,a.C47 as Amt,b.C02 as Emp,'D' as Type "
            SQL += " from " & TBname & "TBB009 a left join " & TBname & "TBA007 b on a.C05=b.A01 where a.C47<>0  "
            sbSql.AppendLine(SQL)
            SQL = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            ' Type B subtracts TBB009.C25, whereas Type F below adds C25 from TBB009R, so the same
            ' column counts with opposite signs in the two tables.
            SQL += " Select a.A01,a.C01+' '+a.C02 as Days,a.C24,-a.C25 as Amt,b.C02 as Emp,'B' as Type "
            SQL += " from " & TBname & "TBB009 a left join " & TBname & "TBA007 b on a.C05=b.A01 where  a.C25<>0  "
            sbSql.AppendLine(SQL)
            SQL = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            ' TBB146 rows carry their key in C03 and contribute C05 − C04, e.g. C04 = 20 and C05 =
            ' 50 add 30.
            SQL += " Select a.A01,a.C01+' '+a.C02 as Days,a.C03 as C24,(a.C05-a.C04) as Amt,a.C06 as Emp,'C' as Type "
            SQL += " from " & TBname & "TBB146 a where a.C05<>a.C04  "
            sbSql.AppendLine(SQL)
            '**********************************************
            SQL = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            SQL += " Select a.A01,a.C01+' '+a.C02 as Days,a.C24,a.C49 as Amt,b.C02 as Emp,'E' as Type "
            SQL += " from " & TBname & "TBB009 a left join " & TBname & "TBA007 b on a.C05=b.A01 where  a.C49<>0  "
            sbSql.AppendLine(SQL)
            '**********************************************
            SQL = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            SQL += " Select a.A01,a.C01+' '+a.C02 as Days,a.C24,a.C25 as Amt,b.C02 as Emp,'F' as Type "
            SQL += " from " & TBname & "TBB009R a left join " & TBname & "TBA007 b on a.C05=b.A01 where  a.C25<>0  "
            sbSql.AppendLine(SQL)


            fun_TQL.Exec_Sql(DB, sbSql, 0, True)
            '**************************
            SQL = String.Format(" select C24 as A01,sum(Amt) as C02 into {0} from {1} group by C24", Ft_Tb(DB.PubDBType, DataTbName2), Ft_Tb(DB.PubDBType, DataTbName))
            DB.objCmd.CommandText = SQL : DB.objCmd.ExecuteNonQuery()
            '**********************************************************
            SQL = " update a set a.C02=b.C02 from " & TBname & "TBB144 a "
            SQL += String.Format(" inner join {0} b on a.A01=b.A01 ", Ft_Tb(DB.PubDBType, DataTbName2))
            SQL += " where a.C02 <> b.C02 "
            DB.objCmd.CommandText = SQL : DB.objCmd.ExecuteNonQuery()
            '**********************************************************
            Dim _dt As New DataTable
            ' Each negative balance is recorded in TBB146 with C03 as the TBB144 key, C04 as the
            ' balance and C05 as zero. On the next recalculation that row adds C05 − C04, e.g. 0 −
            ' (−50) = 50, which offsets a −50 balance to 0.
            SQL = " Select * from " & TBname & "TBB144 where C02<0"
            DB.objCmd.CommandText = SQL : DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(_dt)
            For myCount = 0 To _dt.Rows.Count - 1
                ' NumberMYD_New is called once per row for a fresh TBB146 key based on Cdays().
                A01 = NumberMYD_New(DB, TBname & "TBB146", "A01", Cdays())
                '******************************************
                SQL = " insert into " & TBname & "TBB146 (A01,A02,C01,C02,C03,C04,C05,C06,C07,C08,C09,C10) Values("
                SQL += DB.sqlstr(A01) & ","
                SQL += DB.sqlstr("A") & ","
                ' C01 and C02 take the current date and time, C06 is "SysTem", and C07 to C10 are
                ' empty literals.
                SQL += DB.sqlstr(getDay_yyyy_MM_dd()) & ","
                SQL += DB.sqlstr(getDay_HH_mm()) & ","
                SQL += String.Format("{0},", DB.sqlstr(_dt.Rows(myCount)("A01") & "")) '人員
                SQL += String.Format("{0},", DB.sqlstr(_dt.Rows(myCount)("C02") & "", True))

                SQL += DB.sqlstr("0", True) & ","
                SQL += DB.sqlstr("SysTem") & ","
                SQL += "'','','','')"
                DB.objCmd.CommandText = SQL : DB.objCmd.ExecuteNonQuery()
                '*********************************************************************************
                SQL = " Update " & TBname & "TBB144 set C02=0 "
                SQL += String.Format(" where A01={0}", DB.sqlstr((_dt.Rows(myCount)("A01")) & ""))
                DB.objCmd.CommandText = SQL : DB.objCmd.ExecuteNonQuery()
            Next
            '**************************
            sbSql.Clear()
            ' Drops both scratch tables on success; after an exception they stay until the next
            ' run drops them first.
            SQL = " drop table " & Ft_Tb(DB.PubDBType, DataTbName)
            sbSql.AppendLine(SQL)
            SQL = " drop table " & Ft_Tb(DB.PubDBType, DataTbName2)
            sbSql.AppendLine(SQL)
            fun_TQL.Exec_Sql(DB, sbSql)
            '**************************
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    '*****************************************************************
    Public Function fun_InvRecalculateUp(ByRef DB As ClassDB, byItemCode As String)
        ' Rebuilds TBB005.C01 stock per item (A01) and warehouse (A03) by summing signed
        ' quantities from nine document sources. A non-blank byItemCode limits every source, and
        ' so the update, to that item.
        Dim TBname As String = ""
        Dim sbSql As New System.Text.StringBuilder
        Dim SQL As String = ""
        ' Receives the number of TBB005 rows the final update changed.
        Dim userAddCnt As Integer = 0
        Dim DataTbName As String = "TBB005Up_2020105"
        Dim DataTbName2 As String = "TBB005OK_2020105"

        Try
            sbSql.Clear()
            ' Both scratch tables are dropped first so the SELECT INTO steps below can recreate
            ' them.
            SQL = " drop table " & Ft_Tb(DB.PubDBType, DataTbName)
            sbSql.AppendLine(SQL)
            SQL = " drop table " & Ft_Tb(DB.PubDBType, DataTbName2)
            sbSql.AppendLine(SQL)
            fun_TQL.Exec_Sql(DB, sbSql, 0, False, "")

            '****************調撥入
            sbSql.Clear()
            ' Each source yields WhID, ItemID and a signed Qty. Inbound documents pass the
            ' quantity as is and outbound ones prefix it with a minus sign, so the later plain SUM
            ' nets them.
            SQL = " select a.C18 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & " as Qty "
            SQL += String.Format(" into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            SQL += " from " & TBname & "TBB014 a  inner join " & TBname & "TBB015 b on a.A01=b.A01 and a.A02=b.A02  "
            ' The item filter is the only WHERE clause on each source. When it is set, TBB005 rows
            ' for other items are left untouched.
            If Not byItemCode.Trim = "" Then
                SQL += String.Format(" where b.C01={0}", DB.sqlstr(byItemCode))
            End If
            SQL += " Group by a.C18,b.C01"
            sbSql.AppendLine(SQL)
            '****************調撥出
            SQL = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            ' Transfers out take the warehouse from a.C13 and subtract C03.
            SQL += " select a.C13 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C03") & " as Qty "
            SQL += " from " & TBname & "TBB016 a inner join " & TBname & "TBB017 b on a.A01=b.A01 and a.A02=b.A02 "
            If Not byItemCode.Trim = "" Then
                SQL += String.Format(" where b.C01={0}", DB.sqlstr(byItemCode))
            End If
            SQL += " Group by a.C13,b.C01"
            sbSql.AppendLine(SQL)
            '****************入庫屬性 退貨
            SQL = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            ' TBB018/TBB019 subtract C04 at warehouse a.C11, while TBB020/TBB021 below add C04 at
            ' a.C10. Both read the item from b.C02 rather than b.C01.
            SQL += " select a.C11 as WhID,b.C02 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C04") & " as Qty "
            SQL += " from " & TBname & "TBB018 a inner join " & TBname & "TBB019 b on a.A01=b.A01 and a.A02=b.A02 "
            If Not byItemCode.Trim = "" Then
                SQL += String.Format(" where b.C02={0}", DB.sqlstr(byItemCode))
            End If
            SQL += " Group by a.C11,b.C02"
            sbSql.AppendLine(SQL)

            '****************入庫屬性 入庫
            SQL = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            SQL += " select a.C10 as WhID,b.C02 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & " as Qty "
            SQL += " from " & TBname & "TBB020 a inner join " & TBname & "TBB021 b on a.A01=b.A01 and a.A02=b.A02 "
            If Not byItemCode.Trim = "" Then
                SQL += String.Format(" where b.C02={0}", DB.sqlstr(byItemCode))
            End If
            SQL += " Group by a.C10,b.C02"
            sbSql.AppendLine(SQL)

            '****************銷貨單(備品)    銷貨單不會有空項出庫
            SQL = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            ' TBB009 subtracts and TBB009R adds C02, both at the warehouse in a.C43.
            SQL += " select a.C43 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C02") & " as Qty "
            SQL += " from " & TBname & "TBB009 a inner join " & TBname & "TBB011 b on a.A01=b.A01 and a.A02=b.A02 "
            If Not byItemCode.Trim = "" Then
                SQL += String.Format(" where b.C01={0}", DB.sqlstr(byItemCode))
            End If
            SQL += " Group by a.C43,b.C01"
            sbSql.AppendLine(SQL)


            '********銷退單
            SQL = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            SQL += " select a.C43 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as Qty "
            SQL += " from " & TBname & "TBB009R a inner join " & TBname & "TBB011R b on a.A01=b.A01 and a.A02=b.A02 "
            If Not byItemCode.Trim = "" Then
                SQL += String.Format(" where b.C01={0}", DB.sqlstr(byItemCode))
            End If
            SQL += " Group by a.C43,b.C01"
            sbSql.AppendLine(SQL)

            '***************工單入庫
            SQL = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            SQL += " select a.C13 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as Qty " ' 工單入庫數量不得為負值
            SQL += " from " & TBname & "TBB006 a inner join " & TBname & "TBB007 b on a.A01=b.A01 and a.A02=b.A02 "
            If Not byItemCode.Trim = "" Then
                SQL += String.Format(" where b.C01={0}", DB.sqlstr(byItemCode))
            End If
            SQL += " Group by a.C13,b.C01"
            sbSql.AppendLine(SQL)

            '***************零件出庫
            SQL = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            ' For TBB107, the same TBB108 quantity is subtracted at a.C02 and added at a.C03, with
            ' the tables joined on A01 alone.
            SQL += " select a.C02 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C02") & " as Qty "
            SQL += " from " & TBname & "TBB107 a inner join " & TBname & "TBB108 b on a.A01=b.A01  "
            If Not byItemCode.Trim = "" Then
                SQL += String.Format(" where b.C01={0}", DB.sqlstr(byItemCode))
            End If
            SQL += " Group by a.C02,b.C01"
            sbSql.AppendLine(SQL)

            '***************零件入庫
            SQL = String.Format(" insert into {0}", Ft_Tb(DB.PubDBType, DataTbName))
            SQL += " select a.C03 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as Qty "
            SQL += " from " & TBname & "TBB107 a inner join " & TBname & "TBB108 b on a.A01=b.A01 "
            If Not byItemCode.Trim = "" Then
                SQL += String.Format(" where b.C01={0}", DB.sqlstr(byItemCode))
            End If
            SQL += " Group by a.C03,b.C01"
            sbSql.AppendLine(SQL)

            fun_TQL.Exec_Sql(DB, sbSql, 0, False)
            '********************************************
            SQL = String.Format("select WhID,ItemID,SUM(Qty) as Qty into {0} from {1} ", Ft_Tb(DB.PubDBType, DataTbName2), Ft_Tb(DB.PubDBType, DataTbName))
            SQL += " Group by WhID,ItemID"
            DB.objCmd.CommandText = SQL : DB.objCmd.ExecuteNonQuery()
            '********************************************
            SQL = Ft_Update_Join(DB.PubDBType, "TBB005", Ft_Tb(DB.PubDBType, DataTbName2),
                                 "a.C01=b.Qty",
                                 "a.A01 =b.ItemID and a.A03 =b.WhID",
                                 "a.C01 <> b.Qty"
                                 )
            DB.objCmd.CommandText = SQL : userAddCnt = DB.objCmd.ExecuteNonQuery()
            '********************************************
            sbSql.Clear()
            ' Drops both scratch tables once the update has run.
            SQL = " drop table " & Ft_Tb(DB.PubDBType, DataTbName)
            sbSql.AppendLine(SQL)
            SQL = " drop table " & Ft_Tb(DB.PubDBType, DataTbName2)
            sbSql.AppendLine(SQL)
            fun_TQL.Exec_Sql(DB, sbSql)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    '**********************************************
    '************************************************************
    Public Function fun_收款方式_ACCODE_自動處理(ByRef DB As ClassDB, ByRef errmsg As String) As Boolean
        ' Fills the blank C06 of TBB009AC rows with an account code: A01 "00001" gets the cash
        ' code, and every other A01 except "00000" and "00004" gets the receivable code.
        Dim SQL As String = ""
        Dim _dt As New DataTable
        ' _AC_廠商 holds the cash code and _AC_客戶 the receivable code, both read from DB properties.
        Dim _AC_廠商 As String = DB.puAC_Ce_現金 ' 現金
        Dim _AC_客戶 As String = DB.puAC_Ce_應收帳款 ' 應收帳款
        Try
            SQL = " select A01,C01 from TBB009AC"
            ' The query already excludes 00000 and 00004, so the empty Case branches below never
            ' match. Only rows with C06 = '' are picked, so codes set earlier are not overwritten.
            SQL += " where A01 not in('00000','00004')"
            SQL += " and C06=''"
            _dt = DB.GetDataTable(DB, SQL, errmsg)
            ' GetDataTable reports problems through errmsg instead of throwing, so a non-blank
            ' errmsg is raised here.
            If Not errmsg.Trim = "" Then
                Err.Description = errmsg
                Err.Raise(1)
            End If
            ' Both account codes go through fun_AccCodeadd before any row refers to them, and only
            ' when at least one row needs filling. With no rows, nothing is written.
            If _dt.Rows.Count > 0 Then
                If Not fun_AccCodeadd(DB, _AC_廠商, "現金", False, errmsg) Then
                    Err.Description = errmsg
                    Err.Raise(1)
                End If
                '***************************************
                If Not fun_AccCodeadd(DB, _AC_客戶, "應收帳款", False, errmsg) Then
                    Err.Description = errmsg
                    Err.Raise(1)
                End If
            End If
            For i As Integer = 0 To _dt.Rows.Count - 1
                Select Case Trim(_dt.Rows(i)("A01"))
                    Case "00001"
                        SQL = String.Format(" update TBB009AC set C06={0}", DB.sqlstr(_AC_廠商))
                        ' The update matches on A01 as read, while the Select Case tests the
                        ' trimmed value.
                        SQL += String.Format(" where A01={0}", DB.sqlstr(_dt.Rows(i)("A01")))
                        DB.objCmd.CommandText = SQL : DB.objCmd.ExecuteNonQuery()
                    Case "00000"
                    Case "00004"
                    Case Else
                        SQL = String.Format(" update TBB009AC set C06={0}", DB.sqlstr(_AC_客戶))
                        SQL += String.Format(" where A01={0}", DB.sqlstr(_dt.Rows(i)("A01")))
                        DB.objCmd.CommandText = SQL : DB.objCmd.ExecuteNonQuery()
                End Select
            Next
            Return True
        Catch ex As Exception
            errmsg = Err.Description
            Return False
        End Try
    End Function
    '****************************************
    Public Function fun_AccCodeadd(ByRef DB As ClassDB,
                                ByVal strAc_Code As String,
                                ByVal strAc_Name As String, ByVal leupName As Boolean, ByRef errmsg As String) As Boolean
        ' Wraps BACC.fun_AccCodeadd, fixing its fifth argument to "B" and turning a failure into
        ' False with the message in errmsg.
        Try
            Dim DOC As New BACC
            If Not DOC.fun_AccCodeadd(DB, strAc_Code, strAc_Name, leupName, "B", errmsg) Then
                Err.Description = errmsg
                Err.Raise(1)
            End If
            Return True
        Catch ex As Exception
            errmsg = Err.Description
            Return False
        End Try
    End Function
    '**********************************************************************
    Public Function fun_傳票主檔_InUp(ByRef DB As ClassDB,
                                      ByVal by傳票日期 As String,
                                      ByVal byWhID As String,
                                      ByVal by來源單據 As String,
                                      ByVal by來源單號 As String,
                                      ByVal by摘要 As String,
                                      ByRef ref傳票號碼 As String,
                                        ByRef errMessage As String
                                      ) As Boolean
        ' Cleared first so a failed call never hands back a number from an earlier call.
        ref傳票號碼 = ""
        Try
            Dim DOC As New BACC
            ' A blank date is rejected before ChackDay runs, and any non-blank text ChackDay
            ' returns is treated as a failure.
            If by傳票日期.Trim = "" Then
                Err.Description = "傳票日期異常!!"
                Err.Raise(1)
            Else
                errMessage = ChackDay(by傳票日期, "傳票日期", True)
                If Not errMessage.Trim = "" Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If
            ' The latest closed period is the largest A01 in TBB158, read as trimmed text; the &
            ' "" turns a Nothing result into an empty string.
            Dim _maxYYYMM = Trim(DB.GetData(DB, " Select max(A01) from TBB158") & "")
            ' The first seven characters of the date are compared as text with that period, and
            ' anything equal or earlier is refused. Any non-empty prefix sorts after an empty
            ' string, so with no closed period nothing is refused.
            Dim yyyMM = Microsoft.VisualBasic.Left(by傳票日期, 7)
            If yyyMM <= _maxYYYMM Then
                Err.Description = "已過帳年月:" & _maxYYYMM & vbCrLf & vbCrLf _
                    & _maxYYYMM & "資料無法新增.修改.刪除,含之前資料" & vbCrLf & vbCrLf _
                    & "請先至【會計系統】【過帳月結】" & vbCrLf & vbCrLf & "刪除過帳資料."
                Err.Raise(1)
            End If
            ' Passed empty to fun_AccMaster_InUp.
            Dim 經管部門 As String = ""
            If Not DOC.fun_AccMaster_InUp(DB, by傳票日期, byWhID, by來源單據, by來源單號, by摘要, 經管部門, ref傳票號碼, errMessage) Then
                Err.Description = errMessage
                Err.Raise(1)
            Else
                ' A True result that comes back with a blank voucher number is still treated as a
                ' failure.
                If ref傳票號碼.Trim = "" Then
                    Err.Description = "傳票號碼取得失敗,請重新執行一次."
                    Err.Raise(1)
                End If
            End If
            Return True
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
    End Function

    '**********************************************************************
    Public Function fun_傳票明細_InUp(ByRef DB As ClassDB,
                                ByVal by傳票號碼 As String,
                                ByVal by傳票序號 As Integer,
                                ByVal bystr科目碼 As String,
                                ByVal by來源 As String,
                                ByVal by來源單號 As String,
                                ByVal by金額 As String,
                                ByVal by借貸 As String, ByVal by摘要 As String,
                                ByRef errMessage As String) As Boolean
        ' Checks only that the account code is not blank, then leaves the rest to
        ' BACC.fun_AccDetails_InUp. Any failure comes back as False with errMessage set.
        Dim SQL As String = ""
        Try
            If bystr科目碼.Trim = "" Then
                Err.Description = "錯誤!!科目碼,不得空白!!"
                Err.Raise(1)
            End If
            Dim DOC As New BACC
            If Not DOC.fun_AccDetails_InUp(DB, by傳票號碼, by傳票序號, bystr科目碼, by來源, by來源單號, by金額, by借貸, by摘要, errMessage) Then
                Err.Description = errMessage
                Err.Raise(1)
            End If
            Return True
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
    End Function
End Module
