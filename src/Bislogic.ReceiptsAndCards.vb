' Posts and reverses receipt payments against the documents they settle, and keeps prepaid card
' quantities and validity dates in step with sales lines. fun_RP_paydel undoes a receipt in one
' SQL batch: it subtracts the receipt's lines from each target table's paid column, then deletes
' the receipt's rows. fun_RP_ReceiptUp is its additive counterpart for one line type.
' CardCustorEDIT and CardCustorAdd fill a CardCustorAdd temp table with signed card quantities and
' then call fun_App1.funCardQty; CardCustorDays recomputes card dates in TBB147 or TBA037. Every
' method runs its SQL through the shared DB.objCmd, with the dialect chosen by DB.PubDBType
' through fun_TQL helpers.
Partial Public Class Bislogic
   
    ''' <summary>
    ''' Appends each statement to sbSql and runs them all in one Exec_SqlMSAC call. The subtractions
    ''' must come before the deletes because they join to TBB101, TBB102DEPT, TBB106 and TBB188 rows
    ''' of this receipt. Any exception returns False and fills ErrMessage.
    ''' </summary>
    Public Function fun_RP_paydel(ByRef DB As ClassDB, strA01 As String, ByRef ErrMessage As String) As Boolean
        Dim tSql As String
        Dim sbSql As New System.Text.StringBuilder

        Try
            ' Joins TBB101 line by line, not through the summed table, and also requires
            ' a.A03=b.C06. Only type 'A' lines count.
            tSql = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB009AR", "TBB101", "a.C02=a.C02-b.C03", "a.A01=b.C01 and b.C04='A' and a.A03=b.C06", String.Format("b.A01={0}", DB.sqlstr(strA01, False)))
            sbSql.AppendLine(tSql)
            ' Groups by C01 and C04 so each target document has one row per type. Two lines of 300
            ' and 200 against one document become a single row of 500, so each target row meets
            ' exactly one source row.
            tSql = String.Format(" select C01,sum(C03) as C03,C04 into {0} ", fun_TQL.Ft_Tb(DB.PubDBType, "TBB101SumTemp"))
            tSql += " from TBB101"
            tSql += String.Format(" where A01={0}", DB.sqlstr(strA01, False))

            tSql += " Group by C01,C04"
            sbSql.AppendLine(tSql)

            ' The types route to different tables: 'A' to TBB009.C38, 'B' to TBB016.C12, 'C' to
            ' TBB009L.C92 and 'D' to TBB171.C09.
            tSql = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB009", fun_TQL.Ft_Tb(DB.PubDBType, "TBB101SumTemp"), "a.C38=a.C38-b.C03", "a.A01=b.C01 and b.C04='A'")
            sbSql.AppendLine(tSql)

            ' Department split rows subtract their C01 from TBB009.C61, matching the document on
            ' b.C04 and only where b.C03='A'.
            tSql = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB009", "TBB102DEPT", "a.C61=a.C61-b.C01", "a.A01=b.C04 and b.C03='A'", String.Format("b.A01={0}", DB.sqlstr(strA01, False)))
            sbSql.AppendLine(tSql)
            tSql = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB016", fun_TQL.Ft_Tb(DB.PubDBType, "TBB101SumTemp"), "a.C12=a.C12-b.C03", "a.A01=b.C01 and b.C04='B'")
            sbSql.AppendLine(tSql)
            tSql = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB009L", fun_TQL.Ft_Tb(DB.PubDBType, "TBB101SumTemp"), "a.C92=a.C92-b.C03", "a.A01=b.C01 and b.C04='C'")
            sbSql.AppendLine(tSql)
            tSql = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB171", fun_TQL.Ft_Tb(DB.PubDBType, "TBB101SumTemp"), "a.C09=a.C09-b.C03", "a.A01=b.C01 and b.C04='D'")
            sbSql.AppendLine(tSql)
            ' Dropped after its last use so that the next SELECT INTO, here or in
            ' fun_RP_ReceiptUp, can create it again.
            tSql = String.Format(" Drop Table {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBB101SumTemp"))
            sbSql.AppendLine(tSql)
            ' TBB106 lines are reversed against TBB009R.C38 straight from their own table, without
            ' summing.
            tSql = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB009R", "TBB106", "a.C38=a.C38-b.C03", "a.A01=b.C01 and b.C04='A'", String.Format("b.A01={0}", DB.sqlstr(strA01, False)))
            sbSql.AppendLine(tSql)

            '更新優惠券張數
            tSql = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB187", "TBB188", "a.C09=a.C09-b.C02", "a.A01=b.A02", String.Format("b.A01={0}", DB.sqlstr(strA01, False)))
            sbSql.AppendLine(tSql)

            ' The deletes run last, after every join above has read these rows.
            tSql = " Delete From TBB100 Where A01=" & DB.sqlstr(strA01, False)
            sbSql.AppendLine(tSql)
            tSql = " Delete From TBB101 Where A01=" & DB.sqlstr(strA01, False)
            sbSql.AppendLine(tSql)
            tSql = " Delete From TBB102 Where A01=" & DB.sqlstr(strA01, False)
            sbSql.AppendLine(tSql)
            tSql = " Delete From TBB102Un Where A01=" & DB.sqlstr(strA01, False)
            sbSql.AppendLine(tSql)
            tSql = " Delete From TBB103 Where A01=" & DB.sqlstr(strA01, False)
            sbSql.AppendLine(tSql)
            tSql = " Delete From TBB102DEPT Where A01=" & DB.sqlstr(strA01, False)
            sbSql.AppendLine(tSql)

            tSql = " Delete From TBB106 Where A01=" & DB.sqlstr(strA01, False)
            sbSql.AppendLine(tSql)
            tSql = " Delete From TBB188 Where A01=" & DB.sqlstr(strA01, False)
            sbSql.AppendLine(tSql)
            fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)

            Return True
        Catch ex As Exception
            ' The VB runtime sets Err.Description from the caught exception, so it holds that
            ' exception's message.
            ErrMessage = Err.Description
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Forward twin of fun_RP_paydel: adds the lines of type strType of receipt strA01 to what the
    ''' documents they pay have received ('A' TBB009.C38, 'B' TBB016.C12, 'C' TBB009L.C92, 'D'
    ''' TBB171.C09). With strA01 blank the lines are those of the receipt just written, still in
    ''' #TBB101Temp. strARA17 is taken as the caller passes it. Any exception returns False with
    ''' the message in ErrMessage.
    ''' </summary>
    Public Function fun_RP_ReceiptUp(ByRef DB As ClassDB, strType As String, strA01 As String, strARA17 As String, ByRef ErrMessage As String) As Boolean
        Dim tSql As String
        Dim sbSql As New System.Text.StringBuilder

        Try
            ' Groups only by C01 because the WHERE clause already fixes the type. The temp table
            ' is the same one fun_RP_paydel uses.
            tSql = String.Format(" select C01,sum(C03) as C03 into {0} ", fun_TQL.Ft_Tb(DB.PubDBType, "TBB101SumTemp"))
            tSql += " from " & IIf(strA01 = "", fun_TQL.Ft_Tb(DB.PubDBType, "TBB101Temp"), "TBB101")
            ' The ? markers are positional, so parameters must be added in marker order: C04
            ' first, then A01 only when a receipt number is given.
            tSql += " where C04=?" & IIf(strA01 = "", "", " and A01=?")
            tSql += " Group by C01"
            DB.objCmd.CommandText = tSql
            DB.objCmd.Parameters.AddWithValue("C04", strType)
            If strA01 <> "" Then DB.objCmd.Parameters.AddWithValue("A01", strA01)
            Try
                DB.objCmd.ExecuteNonQuery()
            Finally
                DB.objCmd.Parameters.Clear()
            End Try

            Select Case strType
                Case "A"
                    ' isnull turns an empty paid total into 0, so a first payment of 500 stores
                    ' 500 rather than null.
                    tSql = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB009", fun_TQL.Ft_Tb(DB.PubDBType, "TBB101SumTemp"), "a.C38=isnull(a.C38,0)+b.C03", "a.A01=b.C01")
                Case "B"
                    tSql = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB016", fun_TQL.Ft_Tb(DB.PubDBType, "TBB101SumTemp"), "a.C12=isnull(a.C12,0)+b.C03", "a.A01=b.C01")
                Case "C"
                    tSql = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB009L", fun_TQL.Ft_Tb(DB.PubDBType, "TBB101SumTemp"), "a.C92=isnull(a.C92,0)+b.C03", "a.A01=b.C01")
                Case "D"
                    tSql = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB171", fun_TQL.Ft_Tb(DB.PubDBType, "TBB101SumTemp"), "a.C09=isnull(a.C09,0)+b.C03", "a.A01=b.C01")
                Case Else
                    ' An unknown type leaves a blank line in the batch, but the temp table is
                    ' still dropped.
                    tSql = ""
            End Select
            sbSql.AppendLine(tSql)
            tSql = String.Format(" Drop Table {0}", fun_TQL.Ft_Tb(DB.PubDBType, "TBB101SumTemp"))
            sbSql.AppendLine(tSql)
            fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)

            Return True
        Catch ex As Exception
            ErrMessage = Err.Description
            Return False
        End Try
    End Function
    ''' <summary>
    ''' With leAddEidt True, the TBB010 deductions become negative quantities and are checked
    ''' against the TBB147 balances before funCardQty runs. With False, they are stored as positive
    ''' quantities with no check. There is no Try block, so errors reach the caller.
    ''' </summary>
    Public Sub CardCustorEDIT(ByRef DB As ClassDB, leAddEidt As Boolean, cA01 As String, cA02 As String)
        Dim tSql, tDBC As String
        If leAddEidt = True Then
            tSql = " select b.C04 as A01,a.C15 as A02,a.C17 as A03,"
            tSql += " b.A02 as A04,' ' as C01,' ' as C02,"
            ' The amount is negated because the sale uses up the card; the other branch gives it
            ' back.
            tSql += " -sum(a.C22) as C03,"
            tSql += " 0 as C04,' ' as C05"
            tSql += " into " & fun_TQL.Ft_TableTemp(DB.PubDBType, "CardCustorAdd") & " from TBB010 a "
            tSql += " inner join TBB009 b on a.A01=b.A01 and a.A02=b.A02 "
            ' Only lines with both C15 and C17 filled touch a card.
            tSql += " where a.C15<>'' and a.C17<>''"
            tSql &= " and a.A01=" & DB.sqlstr(cA01, False) & ""
            tSql &= " and a.A02=" & DB.sqlstr(cA02, False) & ""
            tSql += " Group by b.C04,a.C15,a.C17,b.A02"

            DB.objCmd.CommandText = tSql
            DB.objCmd.ExecuteNonQuery()

            ' Left joins let a card with no TBB147 row count as a zero balance. TBA015.C01
            ' supplies the text shown in the error.
            tSql = " select c.C01 from ((" & fun_TQL.Ft_TableTemp(DB.PubDBType, "CardCustorAdd") & " a "
            tSql += " left join TBB147 b on a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03)"
            tSql += " left join TBA015 c on a.A03=c.A01)"
            ' Selects the cards that would go negative. A balance of 3 with a deduction of -5
            ' gives -2 < 0, so that card is returned.
            tSql = tSql & " where " & fun_TQL.Ft_IIF_Isnull(DB.PubDBType, "b.C03", "0") & "+" & fun_TQL.Ft_IIF_Isnull(DB.PubDBType, "a.C03", "0") & "< 0"
            tDBC = DB.GetData(DB, tSql, False)
            If tDBC.Trim <> "" Then
                Err.Description = "錯誤!!回數券 抵扣「次數/金額」不足。" + tDBC
                ' Raising the error stops the method here, so funCardQty is not called for a
                ' deduction that fails the check.
                Err.Raise(1)
            End If
            ' Runs after the temp table is filled, in both branches.
            fun_App1.funCardQty(DB, True)
        Else
            tSql = " select b.C04 as A01,a.C15 as A02,a.C17 as A03,b.A02 as A04,' ' as C01,' ' as C02,"
            tSql += " sum(a.C22) as C03,"
            tSql += " 0 as C04,' ' as C05"
            tSql += " into " & fun_TQL.Ft_TableTemp(DB.PubDBType, "CardCustorAdd") & " from TBB010 a "
            tSql += " inner join TBB009 b on a.A01=b.A01 and a.A02=b.A02 "
            tSql += "  where a.C15<>'' and a.C17<>''"
            tSql &= " and a.A01=" & DB.sqlstr(cA01, False) & ""
            tSql &= " and a.A02=" & DB.sqlstr(cA02, False) & ""
            tSql += " Group by b.C04,a.C15,a.C17,b.A02"

            DB.objCmd.CommandText = tSql
            DB.objCmd.ExecuteNonQuery()
            fun_App1.funCardQty(DB, True)
        End If
    End Sub
    ''' <summary>
    ''' Each TBB011 line with a card code in C10 contributes a.C02 times TBA153.C02. For example, 2
    ''' units of a card whose C02 is 10 give 20. The sign is positive when leAddEidt is True and
    ''' negative when False. The temp table columns match those built by CardCustorEDIT.
    ''' </summary>
    Public Sub CardCustorAdd(ByRef DB As ClassDB, leAddEidt As Boolean, cA01 As String, cA02 As String)
        Dim tSql As String
        If leAddEidt = True Then

            tSql = " select b.C04 as A01,a.C10 as A02,c.A02 as A03,b.A02 as A04,' ' as C01,' ' as C02,"
            tSql += " sum(a.C02*c.C02) as C03,0 as C04,' ' as C05"
            tSql += " into " & fun_TQL.Ft_TableTemp(DB.PubDBType, "CardCustorAdd") & " from ((TBB011 a "
            tSql += " inner join TBB009 b on a.A01=b.A01 and a.A02=b.A02) "
            tSql += " inner join TBA153 c on a.C10=c.A01) "
            tSql += " where a.C10<>''"
            tSql &= " and a.A01=" & DB.sqlstr(cA01, False) & ""
            tSql &= " and a.A02=" & DB.sqlstr(cA02, False) & ""
            tSql += " Group by b.C04,a.C10,c.A02,b.A02"

            DB.objCmd.CommandText = tSql
            DB.objCmd.ExecuteNonQuery()
            fun_App1.funCardQty(DB, True)
        Else
            tSql = " select b.C04 as A01,a.C10 as A02,c.A02 as A03,b.A02 as A04,' ' as C01,' ' as C02,"
            tSql += " sum(-a.C02*c.C02) as C03,0 as C04,' ' as C05"
            tSql += " into " & fun_TQL.Ft_TableTemp(DB.PubDBType, "CardCustorAdd") & " from ((TBB011 a "
            tSql += " inner join TBB009 b on a.A01=b.A01 and a.A02=b.A02) "
            tSql += " inner join TBA153 c on a.C10=c.A01) "
            tSql += " where a.C10<>''"
            tSql &= " and a.A01=" & DB.sqlstr(cA01, False) & ""
            tSql &= " and a.A02=" & DB.sqlstr(cA02, False) & ""
            tSql += " Group by b.C04,a.C10,c.A02,b.A02"

            DB.objCmd.CommandText = tSql
            DB.objCmd.ExecuteNonQuery()
            fun_App1.funCardQty(DB, True)
        End If
    End Sub
    ''' <summary>
    ''' For each card line of document cA01/cA02, finds the latest C01 among that customer's
    ''' documents carrying the same card and the same A02. It adds TBA151.C02 days to that value and
    ''' writes the result where the card's code says. Nothing happens when the document has no
    ''' customer in C04.
    ''' </summary>
    Public Sub CardCustorDays(ByRef DB As ClassDB, leGroup As Boolean, cA01 As String, cA02 As String)
        Dim tSql, tDays, tCu As String
        Dim RD1 As New DataTable
        Dim RD2 As New DataTable

        tSql = " select C04 from TBB009 where A01=" & DB.sqlstr(cA01, False) & " and A02=" & DB.sqlstr(cA02, False) & ""
        tCu = DB.GetData(DB, tSql, False)
        If tCu.Trim <> "" Then
            ' Selects the customer as a constant column so that each row carries it into the
            ' per-card query.
            tSql = " select " & DB.sqlstr(tCu, False) & " as Cu,C10,C08"
            tSql &= " from TBB011 where A01=" & DB.sqlstr(cA01, False) & ""
            tSql &= " and A02=" & DB.sqlstr(cA02, False) & " and C10<>'' "
            DB.objCmd.CommandText = tSql
            DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(RD1)
            For i = 0 To RD1.Rows.Count - 1
                ' Days comes from fun_TQL.Ft_IIF_ISnull_MAX over a.C01 with '' as the fallback
                ' argument. Grouping by c.C02 and c.C05 gives one row per card rule, and only
                ' Rows(0) is read.
                tSql = "select " & fun_TQL.Ft_IIF_ISnull_MAX(DB.PubDBType, "a.C01", "''") & " as Days,c.C02 as intDay,c.C05 as Code"
                tSql += " from ((TBB009 a inner join TBB011 b on a.A01=b.A01 and a.A02=b.A02) "
                tSql += " inner join TBA151 c on b.C10=c.A01)"
                tSql &= " where a.C04=" & DB.sqlstr(RD1.Rows(i)("Cu").ToString(), False) & " and b.C10=" & DB.sqlstr(RD1.Rows(i)("C10").ToString(), False) & ""
                If leGroup = False Then
                    ' With leGroup False, the current document is left out, so only the customer's
                    ' other documents set the date.
                    tSql &= " and a.A01<>" & DB.sqlstr(cA01, False)
                End If
                tSql &= " and a.A02=" & DB.sqlstr(cA02, False) & ""
                tSql += " Group by c.C02,c.C05"
                DB.objCmd.CommandText = tSql
                DB.objAdapt.SelectCommand = DB.objCmd
                ' Fill appends to RD2, which is why RD2 is cleared at the end of each pass.
                DB.objAdapt.Fill(RD2)
                If RD2.Rows.Count > 0 Then
                    Select Case RD2.Rows(0)("Code")
                        Case "A", "B", "F"
                            ' Codes A, B and F write the start date and the end date into the
                            ' customer's TBB147 row for that card. For example, a start of day d
                            ' with intDay 30 gives d+30 in yyyy/MM/dd form.
                            tDays = Fun_Days.FormatDay(DateAdd(DateInterval.Day, CDbl(RD2.Rows(0)("intDay")), CDate(RD2.Rows(0)("Days"))), "yyyy/MM/dd")
                            tSql = " Update TBB147 set C01=" & DB.sqlstr(RD2.Rows(0)("Days").ToString(), False) & ",C02=" & DB.sqlstr(tDays, False) & ""
                            tSql &= " where A01=" & DB.sqlstr(RD1.Rows(i)("Cu").ToString(), False) & " and A02=" & DB.sqlstr(RD1.Rows(i)("C10").ToString(), False) & ""
                            tSql &= " and A04=" & DB.sqlstr(cA02, False) & ""
                            DB.objCmd.CommandText = tSql
                            DB.objCmd.ExecuteNonQuery()
                        Case "C"
                            tDays = Fun_Days.FormatDay(DateAdd(DateInterval.Day, CDbl(RD2.Rows(0)("intDay")), CDate(RD2.Rows(0)("Days"))), "yyyy/MM/dd")
                            ' Code C stores only the end date, in TBA037.C39 of the customer. Code
                            ' D below uses C38.
                            tSql = " Update TBA037 set C39=" & DB.sqlstr(tDays, False) & " where A01=" & DB.sqlstr(RD1.Rows(i)("Cu").ToString(), False) & ""
                            DB.objCmd.CommandText = tSql
                            DB.objCmd.ExecuteNonQuery()
                        Case "D"
                            tDays = Fun_Days.FormatDay(DateAdd(DateInterval.Day, CDbl(RD2.Rows(0)("intDay")), CDate(RD2.Rows(0)("Days"))), "yyyy/MM/dd")
                            tSql = " Update TBA037 set C38=" & DB.sqlstr(tDays, False) & " where A01=" & DB.sqlstr(RD1.Rows(i)("Cu").ToString(), False) & ""
                            DB.objCmd.CommandText = tSql
                            DB.objCmd.ExecuteNonQuery()
                    End Select
                Else
                    ' When no other document holds the card, the line's own C08 picks the action.
                    ' C and D blank the customer's date, while A, B and F leave TBB147 unchanged.
                    Select Case RD1.Rows(i)("C08")
                        Case "A", "B", "F"
                        Case "C"
                            tSql = " Update TBA037 set C39='' where A01=" & DB.sqlstr(tCu, False) & ""
                            DB.objCmd.CommandText = tSql
                            DB.objCmd.ExecuteNonQuery()
                        Case "D"
                            tSql = " Update TBA037 set C38='' where A01=" & DB.sqlstr(tCu, False) & ""
                            DB.objCmd.CommandText = tSql
                            DB.objCmd.ExecuteNonQuery()
                    End Select
                End If
                ' Emptied so that the next card does not read the previous card's row.
                RD2.Clear()
            Next
            RD1.Clear()
        End If
        RD1.Dispose()
        RD2.Dispose()
    End Sub

End Class
