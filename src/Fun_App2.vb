Imports System.Management
Module fun_App2

#Region "Subroutine"

    ''' <summary>
    ''' Splits an order's amount (C15 of its TBB009L row, with non-numeric values counted as 0) into
    ''' a pre-tax part and a tax part, and writes them to C31 and C32. PuC19, PuC21 and PuC20 decide
    ''' how the split is made.
    ''' </summary>
    Sub Order單號重計稅額(ByVal DB As ClassDB, ByVal ByOrderNo As String)
        Dim SQL As String
        Dim strGETC15 As String
        Dim merinE As String = "0", aboVAT1 As String = "0", payaboVAT1 As String = "0" '訂單加稅金額,訂單加稅金額稅
        SQL = String.Format("select C15 from TBB009L where A01={0}", DB.sqlstr(ByOrderNo, False))
        strGETC15 = DB.GetData(DB, SQL, False)
        If IsNumeric(strGETC15) = False Then
            strGETC15 = "0"
        End If
        If DB.PuC19 = "A" Then
            If DB.PuC21 = "A" Then '內含
                ' Tax-inclusive case: with whole amounts, a C15 of 105 and a PuC20 of 0.05 give
                ' merinE 105 / 1.05 = 100, aboVAT1 105 - 100 = 5, and payaboVAT1 105.
                merinE = Fun_Days.RoundS(strGETC15, DB.intRound) / (1 + CDbl(DB.PuC20))
                aboVAT1 = Fun_Days.RoundS(strGETC15, DB.intRound) - Fun_Days.RoundS(merinE, DB.intRound)
                payaboVAT1 = Fun_Days.RoundS(aboVAT1, DB.intRound) + Fun_Days.RoundS(merinE, DB.intRound)    '計價金額 = 對象稅額+對象非稅額
            Else
                ' Tax-exclusive case: C15 is the pre-tax amount, so 100 at a rate of 0.05 gives
                ' payaboVAT1 105, merinE 100 and aboVAT1 5.
                payaboVAT1 = Fun_Days.RoundS(strGETC15, DB.intRound) * (1 + CDbl(DB.PuC20))
                merinE = Fun_Days.RoundS(strGETC15, DB.intRound)
                aboVAT1 = Fun_Days.RoundS(payaboVAT1, DB.intRound) - Fun_Days.RoundS(merinE, DB.intRound)
            End If
        Else
            merinE = Fun_Days.RoundS(strGETC15, DB.intRound)
            aboVAT1 = "0"
            payaboVAT1 = Fun_Days.RoundS(strGETC15, DB.intRound)
        End If
        ' When PuC762 is "A", a total or tax that has a fraction goes through RoundS with 0
        ' digits. The pre-tax part is then recomputed as their difference, so C31 plus C32 still
        ' equals the rounded total.
        If DB.PuC762 = "A" Then     '原幣金額要小數 PuC762
            '計價金額
            If CDBL_X(payaboVAT1) <> CDBL_X(Fun_Days.RoundS(payaboVAT1, 0)) Then payaboVAT1 = Fun_Days.RoundS(payaboVAT1, 0).ToString
            If CDBL_X(aboVAT1) <> CDBL_X(Fun_Days.RoundS(aboVAT1, 0)) Then aboVAT1 = Fun_Days.RoundS(aboVAT1, 0).ToString
            merinE = Fun_Days.RoundS(CDBL_X(payaboVAT1) - CDBL_X(aboVAT1), DB.intRound)
        End If

        SQL = " Update TBB009L Set C31={0},C32={1} where A01={2}"
        SQL = String.Format(SQL, DB.sqlstr(merinE, True), DB.sqlstr(aboVAT1, True), DB.sqlstr(ByOrderNo, False))
        DB.objCmd.CommandText = SQL
        DB.objCmd.ExecuteNonQuery()
    End Sub

    Sub UPCUSPS(ByVal DB As ClassDB, ByRef txtPS As String, ByRef txtPS1 As String, ByRef TxtC04 As String, ByRef referrmsg As String)
        Dim SQL1 As String
        Try
            ' If this fails, only referrmsg is set, so callers must check it rather than expect an
            ' exception.
            SQL1 = " update TBA037 set C20 =" & DB.sqlstr(txtPS, False) & ",C40 =" & DB.sqlstr(txtPS1, False) & " Where A01=" & (DB.sqlstr(TxtC04, False))
            DB.objCmd.CommandText = SQL1
            DB.objCmd.ExecuteNonQuery()

        Catch ex As Exception
            referrmsg = Err.Description
        End Try
    End Sub

#End Region

End Module
