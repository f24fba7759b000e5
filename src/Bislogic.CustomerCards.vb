' Keeps customer-card figures and member totals in step with the card tables TBB009, TBB009R,
' TBB010, TBB012 and TBB013. Each routine builds SQL text and runs it through DB.objCmd or the
' fun_TQL executors, usually staging rows in a table named through fun_TQL.Ft_Tb or Ft_TableTemp.
' That table is created with select ... into and then read, joined or handed to a fun_App1
' routine. Errors that DB.GetDataTable reports as text are turned into raised errors. The Boolean
' functions catch them and pass the message back through their ByRef message parameter, while
' CardCustorEditMaxDay and fun_tbb012UpSum let the error reach the caller.
Imports System.Text

Partial Public Class Bislogic

    ''' <summary>
    ''' Recomputes TBB147.C06 for the member (the card's C04) over the C15/C17 pairs found on this
    ''' card's TBB010 lines. C06 becomes the highest C01 among the member's TBB009 cards that carry
    ''' that pair, and C07 gets a timestamp. With leAddEidt False, this card is left out of the
    ''' maximum and the matching TBB147 rows are blanked first.
    ''' </summary>
    Public Sub CardCustorEditMaxDay(ByRef DB As ClassDB, leAddEidt As Boolean,
                                    cA01 As String, cA02 As String)

        ' A blank card number does nothing; a card that is missing or has an empty C04 is likewise
        ' skipped further down.
        If cA01.Trim = "" Then
            Exit Sub
        End If

        Dim sSQL01 As String
        Dim Error01 As String
        Dim dt2_A01 As New DataTable
        sSQL01 = ""

        Dim f05 As String
        f05 = "" : Error01 = ""
        Dim A01 As String = ""
        sSQL01 = " select C01,C04 from TBB009 where A01=" & DB.sqlstr(cA01, False)
        dt2_A01 = DB.GetDataTable(DB, sSQL01, Error01)
        ' Err.Raise(1) takes the description set just before it, so the caller sees the database
        ' error text.
        If Error01.Trim <> "" Then
            Err.Description = Error01
            Err.Raise(1)
        End If

        If dt2_A01.Rows.Count > 0 Then
            A01 = Fun_Days.Trim(dt2_A01.Rows(0)("C01"))
            f05 = Fun_Days.Trim(dt2_A01.Rows(0)("C04"))
        End If
        dt2_A01.Clear() : dt2_A01.Reset()

        If f05.Trim <> "" Then

            If leAddEidt Then

                ' The staging row is keyed like TBB147: the card's C04 as A01 and the line's
                ' C15/C17 as A02/A03. Lines with any of these blank are left out, and duplicate
                ' pairs are kept.
                sSQL01 = " select a.C04 as A01,b.C15 as A02,b.C17 as A03"
                sSQL01 += String.Format(" into {0} from TBB009 a ", fun_TQL.Ft_Tb(DB.PubDBType, "B147_Code_211007"))
                sSQL01 += " inner join TBB010 b on a.A01=b.A01 and a.A02=b.A02"
                sSQL01 += String.Format(" where a.A01={0}", DB.sqlstr(cA01, False))
                sSQL01 += " and a.C04<>'' and b.C15<>'' and b.C17<>''"
                DB.objCmd.CommandText = sSQL01
                DB.objCmd.ExecuteNonQuery()

                ' Per pair, this takes max(C01) over every TBB009 card with this C04 that has a
                ' matching TBB010 line. Example: cards with C01 '0105' and '0120' share C04 'M1'
                ' and both have pair (P,Q), giving one row M1/P/Q/maxday '0120'. Duplicate staging
                ' rows repeat join rows but cannot change a max.
                sSQL01 = " select a.C04 as A01,b.C15 as A02,b.C17 as A03,max(a.C01) as maxday "
                sSQL01 += " from ((TBB009 a "
                sSQL01 += " inner join TBB010 b on a.A01=b.A01 and a.A02=b.A02)"
                sSQL01 += " inner join " + fun_TQL.Ft_Tb(DB.PubDBType, "B147_Code_211007") + " c on b.C15=c.A02 and b.C17=c.A03)"
                sSQL01 += String.Format(" where a.C04={0}", DB.sqlstr(f05, False))
                sSQL01 += " group by a.C04,b.C15,b.C17"
                dt2_A01 = DB.GetDataTable(DB, sSQL01, Error01)
                ' The staging table is dropped before raising, so the next select into can create
                ' it again.
                If Error01.Trim <> "" Then
                    DB.objCmd.CommandText = " Drop Table " + fun_TQL.Ft_Tb(DB.PubDBType, "B147_Code_211007")
                    DB.objCmd.ExecuteNonQuery()
                    Err.Description = Error01
                    Err.Raise(1)
                End If

                sSQL01 = " Drop Table " + fun_TQL.Ft_Tb(DB.PubDBType, "B147_Code_211007")
                DB.objCmd.CommandText = sSQL01
                DB.objCmd.ExecuteNonQuery()
            Else
                sSQL01 = " select a.C04 as A01,b.C15 as A02,b.C17 as A03"
                sSQL01 += String.Format(" into {0} from TBB009 a ", fun_TQL.Ft_Tb(DB.PubDBType, "B147_Code_211007"))
                sSQL01 += " inner join TBB010 b on a.A01=b.A01 and a.A02=b.A02"
                sSQL01 += String.Format(" where a.A01={0}", DB.sqlstr(cA01, False))
                sSQL01 += " and a.C04<>'' and b.C15<>'' and b.C17<>''"
                DB.objCmd.CommandText = sSQL01
                DB.objCmd.ExecuteNonQuery()

                ' Blanking C06 first matters because the loop below only rewrites pairs that
                ' another card still has. A pair used by no other card of the member is therefore
                ' left blank rather than keeping this card's value.
                sSQL01 = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB147",
                                                  fun_TQL.Ft_Tb(DB.PubDBType, "B147_Code_211007"),
                                                  "a.C06=''", "a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03")
                DB.objCmd.CommandText = sSQL01
                DB.objCmd.ExecuteNonQuery()

                sSQL01 = " select a.C04 as A01,b.C15 as A02,b.C17 as A03,max(a.C01) as maxday "
                sSQL01 += " from ((TBB009 a "
                sSQL01 += " inner join TBB010 b on a.A01=b.A01 and a.A02=b.A02)"
                sSQL01 += " inner join " + fun_TQL.Ft_Tb(DB.PubDBType, "B147_Code_211007") + " c on b.C15=c.A02 and b.C17=c.A03)"
                sSQL01 += String.Format(" where a.C04={0}", DB.sqlstr(f05, False))
                ' Excluding the card itself makes the maximum come only from the member's
                ' remaining cards.
                sSQL01 += String.Format(" and a.A01<>{0}", DB.sqlstr(cA01, False))
                sSQL01 += " group by a.C04,b.C15,b.C17"
                dt2_A01 = DB.GetDataTable(DB, sSQL01, Error01)
                If Error01.Trim <> "" Then
                    DB.objCmd.CommandText = " Drop Table " + fun_TQL.Ft_Tb(DB.PubDBType, "B147_Code_211007")
                    DB.objCmd.ExecuteNonQuery()
                    Err.Description = Error01
                    Err.Raise(1)
                End If

                sSQL01 = " Drop Table " + fun_TQL.Ft_Tb(DB.PubDBType, "B147_Code_211007")
                DB.objCmd.CommandText = sSQL01
                DB.objCmd.ExecuteNonQuery()

            End If

            ' Each grouped row updates the TBB147 row with the same member, C15 and C17, and the &
            ' "" turns a DBNull into an empty string. An empty result updates nothing.
            For t1 As Integer = 0 To dt2_A01.Rows.Count - 1
                sSQL01 = " update TBB147 set "
                sSQL01 += String.Format(" C06={0}", DB.sqlstr(dt2_A01.Rows(t1)("maxday") & "", False))
                sSQL01 += String.Format(",C07={0}", DB.sqlstr(Fun_Days.ctime5(), False))
                sSQL01 += String.Format(" where A01={0}", DB.sqlstr(dt2_A01.Rows(t1)("A01") & "", False))
                sSQL01 += String.Format(" and A02={0}", DB.sqlstr(dt2_A01.Rows(t1)("A02") & "", False))
                sSQL01 += String.Format(" and A03={0}", DB.sqlstr(dt2_A01.Rows(t1)("A03") & "", False))
                DB.objCmd.CommandText = sSQL01
                DB.objCmd.ExecuteNonQuery()
            Next

        End If

    End Sub

    ''' <summary>
    ''' Stages signed cash rows per C24/A02 for one card in funCashCash and then calls
    ''' fun_App1.funCardCash. For TBB009, two rows are staged: intpn*C25 and -intpn*(C26+C47+C49).
    ''' Example: intpn 1, C25 100 and the three others summing to 30 give rows 100 and -30; intpn -1
    ''' reverses both. TBB009R stages only the C25 row.
    ''' </summary>
    Public Function fun_customerCardChange(ByRef DB As ClassDB,
                                           byTable As String, byNumber As String,
                                           byStore As String, intpn As Integer,
                                           byleBalance As Boolean, ByRef byBalance As Decimal,
                                           ByRef ErrMessage As String) As Boolean
        Dim sSQL01 As String
        Dim msSQL As New System.Text.StringBuilder
        Try
            msSQL.Clear()

            ' The table name is matched case-insensitively; any other name raises and the function
            ' returns False with the fixed message.
            Select Case byTable.ToUpper
                Case "TBB009".ToUpper
                    sSQL01 = " select a.C24 as A01,a.A02," & intpn & "*a.C25 as CardCash "
                    sSQL01 = sSQL01 + " into " + fun_TQL.Ft_Tb(DB.PubDBType, "funCashCash") + " from TBB009 a"
                    sSQL01 = sSQL01 + String.Format(" where a.A01={0}", DB.sqlstr(byNumber, False))
                    msSQL.AppendLine(sSQL01)

                    ' Negating the local copy flips the sign of the second staged row only; the
                    ' caller's value is passed by value and unchanged.
                    intpn = intpn * -1
                    sSQL01 = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "funCashCash")
                    sSQL01 = sSQL01 & " select a.C24 as A01,a.A02," & intpn & "*(a.C26+a.C47+a.C49) as CardCash "
                    sSQL01 += " from TBB009 a"
                    sSQL01 = sSQL01 + String.Format(" where a.A01={0}", DB.sqlstr(byNumber, False))
                    msSQL.AppendLine(sSQL01)

                Case "TBB009R".ToUpper
                    sSQL01 = " select a.C24 as A01,a.A02," & intpn & "*a.C25 as CardCash "
                    sSQL01 = sSQL01 + " into " + fun_TQL.Ft_TableTemp(DB.PubDBType, "funCashCash") + " from TBB009R a "
                    sSQL01 = sSQL01 + String.Format(" where a.A01={0}", DB.sqlstr(byNumber, False))
                    msSQL.AppendLine(sSQL01)

                Case Else
                    Err.Description = "設計師注意!!參數異常"
                    Err.Raise(1)
            End Select

            ' Both staged statements run as one batch before funCardCash is called.
            fun_TQL.Exec_SqlMSAC(DB, msSQL, False, Nothing)
            fun_App1.funCardCash(DB)

            ' byBalance changes only when requested. It comes from TBB144.C02, joined on the
            ' card's C24 and store, and is converted by DEC_X. byTable can only be TBB009 or
            ' TBB009R here, because other names raised above.
            If byleBalance Then
                Dim str金額 As String = ""
                sSQL01 = " select b.C02 from " + byTable + " a "
                sSQL01 += " inner join TBB144 b on a.C24=b.A01 and a.A02=b.A02"
                sSQL01 = sSQL01 + String.Format(" where a.A01={0}", DB.sqlstr(byNumber, False))
                str金額 = DB.GetData(DB, sSQL01, False)
                byBalance = fun_App1.DEC_X(str金額)
            End If

            fun_customerCardChange = True
        Catch ex As Exception
            ' Inside the Catch, Err.Description carries the exception's message, including the one
            ' raised by Case Else.
            ErrMessage = Err.Description
            fun_customerCardChange = False
        End Try
    End Function

    ''' <summary>
    ''' Stages one VipAmtEdit row for the card's member, with the date from Cdays and a signed
    ''' amount C35, and then calls fun_App1.VipAmtEdit. Example for TBB009 with intpn 1: C11 200,
    ''' C10 0, C26 30, C14 10, C25 20 gives 200+0+30-10-20 = 200. Cards with blank C04 stage
    ''' nothing.
    ''' </summary>
    Public Function fun_customerConsumption(ByRef DB As ClassDB,
                                           byTable As String, byNumber As String,
                                           byStore As String, intpn As Integer,
                                           ByRef ErrMessage As String) As Boolean
        Dim sSQL01 As String
        Dim msSQL As New System.Text.StringBuilder


        Try
            msSQL.Clear()

            Select Case byTable.ToUpper
                Case "TBB009".ToUpper
                    sSQL01 = " select C04 as A01,C05 as C24,'" + Fun_Days.Cdays() + "' as C33,"
                    sSQL01 = sSQL01 & intpn & "*(C11+C10+C26-C14-C25) as C35 "
                    sSQL01 = sSQL01 + " into " + fun_TQL.Ft_TableTemp(DB.PubDBType, "VipAmtEdit")
                    sSQL01 = sSQL01 + " from " + byTable + " where C04<>''"
                    sSQL01 = sSQL01 + String.Format(" and A01={0}", DB.sqlstr(byNumber, False))
                    msSQL.AppendLine(sSQL01)

                    ' For TBB009 only, the member's TBA037.C49 moves by intpn. This keeps it equal
                    ' to the per-member TBB009 row count that fun_Rest_CustSaleQty rebuilds.
                    sSQL01 = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBA037", "TBB009",
                                                     String.Format("a.C49=a.C49 + ({0})", DB.sqlstr(intpn, True)),
                                                     "a.A01=b.C04", String.Format("b.A01={0}", DB.sqlstr(byNumber, False)))
                    msSQL.AppendLine(sSQL01)

                Case "TBB009R".ToUpper
                    sSQL01 = " select C04 as A01,C05 as C24,'" + Fun_Days.Cdays() + "' as C33,"
                    ' TBB009R amounts use only C11+C10 and leave C49 alone, matching how the
                    ' rebuild counts and sums them.
                    sSQL01 = sSQL01 & intpn & "*(C11+C10) as C35 "
                    sSQL01 = sSQL01 + " into " + fun_TQL.Ft_TableTemp(DB.PubDBType, "VipAmtEdit")
                    sSQL01 = sSQL01 + " from " + byTable + " where C04<>''"
                    sSQL01 = sSQL01 + String.Format(" and A01={0}", DB.sqlstr(byNumber, False))
                    msSQL.AppendLine(sSQL01)
                Case Else
                    Err.Description = "設計師注意!!參數異常"
                    Err.Raise(1)
            End Select

            fun_TQL.Exec_SqlMSAC(DB, msSQL, False, Nothing)
            fun_App1.VipAmtEdit(DB)

            fun_customerConsumption = True
        Catch ex As Exception
            ErrMessage = Err.Description
            fun_customerConsumption = False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds TBA037.C49 as the number of TBB009 rows per C04. It rebuilds TBA037.C35 as the
    ''' TBB009 amount sum minus the TBB009R C11+C10 sum, using the same formulas as
    ''' fun_customerConsumption. Example: two TBB009 rows with amounts 200 and 50, plus one TBB009R
    ''' row of 40, give C49 2 and C35 210.
    ''' </summary>
    Public Function fun_Rest_CustSaleQty(ByRef DB As ClassDB, ByRef referrmsg As String) As Boolean
        '2024/02/29
        Dim sSQL01 As String
        Dim Error01 As String
        Dim rowc As Integer
        Error01 = ""
        sSQL01 = ""

        Try
            Dim msSql As New System.Text.StringBuilder
            msSql.Clear()
            ' Dropping first means a table left by an earlier run does not block the select into
            ' below.
            msSql.AppendLine(" drop table " + fun_TQL.Ft_Tb(DB.PubDBType, "TBA037_SQty_221016"))
            fun_TQL.Exec_Sql(DB, msSql, 0, False, "")

            sSQL01 = "select C04 as A01,Count(*) as 次數 "
            sSQL01 += String.Format(" into {0} from TBB009 where C04<>'' group by C04",
                                    fun_TQL.Ft_Tb(DB.PubDBType, "TBA037_SQty_221016"))
            DB.objCmd.CommandText = sSQL01
            DB.objCmd.ExecuteNonQuery()

            ' Only members whose stored C49 differs are written; members with no TBB009 row are
            ' not matched and keep their C49.
            sSQL01 = fun_TQL.Ft_Update_Join(DB.PubDBType,
                                            "TBA037", fun_TQL.Ft_Tb(DB.PubDBType, "TBA037_SQty_221016"),
                                            "a.C49=b.次數", "a.A01=b.A01", "a.C49<>b.次數")
            DB.objCmd.CommandText = sSQL01
            rowc = DB.objCmd.ExecuteNonQuery()

            msSql.Clear()
            msSql.AppendLine(" drop table " + fun_TQL.Ft_Tb(DB.PubDBType, "TBA037_SQty_221016"))
            fun_TQL.Exec_Sql(DB, msSql, 0, False, "")

            msSql.Clear()
            msSql.AppendLine(" drop table " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB009_cust_240229"))
            msSql.AppendLine(" drop table " + fun_TQL.Ft_Tb(DB.PubDBType, "TBA037_C35_240229"))
            fun_TQL.Exec_Sql(DB, msSql, 0, False, "")

            sSQL01 = " select C04,sum(C11+C10+C26-C14-C25) as amt into " +
                     fun_TQL.Ft_Tb(DB.PubDBType, "TBB009_cust_240229") + " from TBB009 "
            sSQL01 += " where C04<>'' group by C04"
            DB.objCmd.CommandText = sSQL01
            rowc = DB.objCmd.ExecuteNonQuery()

            ' Return amounts go into the same staging table negated, so the grouping below nets
            ' them against sales.
            sSQL01 = " insert into " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB009_cust_240229")
            sSQL01 += " select C04,-sum(C11+C10) as amt from TBB009R"
            sSQL01 += " where C04<>'' group by C04"
            DB.objCmd.CommandText = sSQL01
            rowc = DB.objCmd.ExecuteNonQuery()

            ' Grouping again gives one net row per member, even when the member appears in both
            ' TBB009 and TBB009R.
            sSQL01 = " select C04 as A01,sum(amt) as C35 into " + fun_TQL.Ft_Tb(DB.PubDBType, "TBA037_C35_240229") +
                     " from " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB009_cust_240229") + " group by C04"
            DB.objCmd.CommandText = sSQL01
            rowc = DB.objCmd.ExecuteNonQuery()

            Dim dt0_C35 As New DataTable
            sSQL01 = " Select * from " + fun_TQL.Ft_Tb(DB.PubDBType, "TBA037_C35_240229")
            dt0_C35 = DB.GetDataTable(DB, sSQL01, Error01)
            If Error01.Trim <> "" Then
                Err.Description = Error01
                Err.Raise(1)
            End If
            For t1 As Integer = 0 To dt0_C35.Rows.Count - 1
                sSQL01 = String.Format(" update TBA037 set C35={0}", DB.sqlstr(dt0_C35.Rows(t1)("C35"), True))
                sSQL01 += String.Format(" where A01={0}", DB.sqlstr(dt0_C35.Rows(t1)("A01"), False))
                ' A null C35 is compared as 0, so a null is rewritten only when the new total is
                ' nonzero.
                sSQL01 += " and " + fun_TQL.Ft_IIF_Isnull(DB.PubDBType, "C35", "0") +
                          String.Format("<>{0}", DB.sqlstr(dt0_C35.Rows(t1)("C35"), True))
                DB.objCmd.CommandText = sSQL01
                rowc = DB.objCmd.ExecuteNonQuery()
            Next

            msSql.Clear()
            msSql.AppendLine(" drop table " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB009_cust_240229"))
            msSql.AppendLine(" drop table " + fun_TQL.Ft_Tb(DB.PubDBType, "TBA037_C35_240229"))
            fun_TQL.Exec_Sql(DB, msSql, 0, False, "")

            fun_Rest_CustSaleQty = True

        Catch ex As Exception
            referrmsg = Err.Description
            fun_Rest_CustSaleQty = False
        End Try

    End Function

    ''' <summary>
    ''' Finds the TBB012 headers for a type, number and store (C10, C11, A02). It deletes each
    ''' header and its TBB013 lines for that store in one batch. With no match, an empty batch is
    ''' sent and True is returned.
    ''' </summary>
    Public Function fun_tbb012DEL(ByRef DB As ClassDB, by類型 As String, by單號 As String, by店號 As String,
                                   ByRef ErrMessage As String) As Boolean
        Dim sSQL01 As String
        Dim msSQL As New System.Text.StringBuilder
        Dim dt2 As New DataTable
        Dim i As Integer
        fun_tbb012DEL = False
        ErrMessage = ""
        Try

            sSQL01 = " Select A01 From TBB012 Where C10={0} and C11={1} and A02={2}"
            sSQL01 = String.Format(sSQL01, DB.sqlstr(by類型, False), DB.sqlstr(by單號, False), DB.sqlstr(by店號, False))
            DB.objCmd.CommandText = sSQL01
            DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(dt2)

            msSQL.Length = 0
            For i = 0 To dt2.Rows.Count - 1
                sSQL01 = " Delete From TBB012 Where A01={0} and A02={1}"
                sSQL01 = String.Format(sSQL01, DB.sqlstr(dt2.Rows(i)("A01"), False), DB.sqlstr(by店號, False))
                msSQL.AppendLine(sSQL01)

                sSQL01 = " Delete From TBB013 Where A01={0} and A02={1}"
                sSQL01 = String.Format(sSQL01, DB.sqlstr(dt2.Rows(i)("A01"), False), DB.sqlstr(by店號, False))
                msSQL.AppendLine(sSQL01)
            Next

            dt2.Clear()
            fun_TQL.Exec_SqlMSAC(DB, msSQL, False, Nothing)
            fun_tbb012DEL = True
        Catch ex As Exception
            ErrMessage = Err.Description
            fun_tbb012DEL = False
        Finally
            ' The table is disposed on both paths, after its rows were cleared on success.
            dt2.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets TBB012.C04 to the sum of all TBB013.C03 for the header and C03 to the sum over lines
    ''' with C05='Y', always under A02 'A'. No lines give 0 through the null-to-zero wrapping.
    ''' </summary>
    Public Function fun_tbb012UpSum(ByRef DB As ClassDB, byTB12_A01 As String,
                                    ByRef ErrMessage As String) As Boolean
        Dim sSQL01 As String
        Dim str應收, str已收, sSQL03, SQL02 As String
        Try
            ' MSSQL does it in one update with subqueries. Other databases read both sums first
            ' and splice the returned text into the update.
            If DB.PubDBType = "MSSQL" Then
                SQL02 = " select isnull(sum(C03),0) from TBB013 where A01={0} and A02={1}"
                SQL02 = String.Format(SQL02, DB.sqlstr(byTB12_A01, False), DB.sqlstr("A", False))
                '已收總金額(不包含預留金)
                sSQL03 = " select isnull(sum(C03),0) from TBB013 where A01={0} and A02={1} and C05='Y'"
                sSQL03 = String.Format(sSQL03, DB.sqlstr(byTB12_A01, False), DB.sqlstr("A", False))

                sSQL01 = " Update TBB012 set "
                sSQL01 += String.Format("C03=({0}),", sSQL03)
                sSQL01 += String.Format("C04=({0})", SQL02)
                sSQL01 += String.Format(" where A01={0} and A02={1}", DB.sqlstr(byTB12_A01, False), DB.sqlstr("A", False))
                DB.objCmd.CommandText = sSQL01
                DB.objCmd.ExecuteNonQuery()
            Else
                sSQL01 = " select " + fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "C03") + " from TBB013 where A01={0} and A02={1}"
                sSQL01 = String.Format(sSQL01, DB.sqlstr(byTB12_A01, False), DB.sqlstr("A", False))
                '應收總金額
                str應收 = DB.GetData(DB, sSQL01, False)
                '已收總金額(不包含預留金)
                sSQL01 = " select " + fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "C03") + " from TBB013 where A01={0} and A02={1} and C05='Y'"
                sSQL01 = String.Format(sSQL01, DB.sqlstr(byTB12_A01, False), DB.sqlstr("A", False))
                str已收 = DB.GetData(DB, sSQL01, False)

                sSQL01 = String.Format(" Update TBB012 Set C03={0},C04={1} ", str已收, str應收)
                sSQL01 += String.Format(" where A01={0} and A02={1}", DB.sqlstr(byTB12_A01, False), DB.sqlstr("A", False))
                DB.objCmd.CommandText = sSQL01
                DB.objCmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            ' The message is copied out and the error is raised again, so a failure reaches the
            ' caller as an exception.
            ErrMessage = Err.Description
            Err.Raise(1)
            Return False
        End Try
        Return True
    End Function

End Class
