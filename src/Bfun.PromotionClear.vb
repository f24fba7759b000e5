' Runs the two inventory and order-quantity recalculations, each in its own transaction, and
' builds SQL scripts that create the Item_2529 work table and insert one row per eligible item.
' Both script builders clear the shared StringBuilder and write the same table layout, with one
' statement per line. They also return, through ByRef parameters, the running total in decQty and
' whether any row was written in leItem. fun_折扣活動_clearAll first rewrites discount fields on the
' item rows. fun_折扣活動_clear_One only reads rows that already have no discount type.
Imports System.Data.SqlClient
Partial Public Class Bfun
    ''' <summary>
    ''' The two recalculations are independent: a failure in the first is rolled back and recorded,
    ''' but the second still runs. The result is True only when both commit.
    ''' </summary>
    Public Function CheckDataAI_S1(ByRef DB As ClassDB) As Boolean
        Dim errMessage As String = ""
        Dim result As Boolean = True
        Try
            Try
                ' The transaction is stored on DB.objCmd, so the Commit and Rollback below both
                ' act on that command's Transaction property.
                DB.objCmd.Transaction = DB.Cn.BeginTransaction()
                If fun_App7.fun_InvRecalculateUp(DB, "") Then
                Else
                    ' Err.Raise turns a False return into an exception, so control reaches the
                    ' Catch and the transaction is rolled back instead of committed.
                    Err.Raise(1)
                End If
                DB.objCmd.Transaction.Commit()
            Catch ex As Exception
                result = False
                DB.objCmd.Transaction.Rollback()
            End Try
            ' Work already committed by the first block stays committed even if this block fails.
            Try
                DB.objCmd.Transaction = DB.Cn.BeginTransaction()
                If fun_App7.fun_OrderQtyRecalculateUp(DB) Then
                Else
                    Err.Raise(1)
                End If
                DB.objCmd.Transaction.Commit()
            Catch ex As Exception
                result = False
                DB.objCmd.Transaction.Rollback()
            End Try
            ' If a Rollback itself throws, the outer Catch still returns result, which is already
            ' False at that point.
            Return result
        Catch ex As Exception
            Return result
        End Try
    End Function
#Region "舊"
    ''' <summary>
    ''' Mutates refdtItem in place and appends the script to sb. It returns True on success, or
    ''' False with errMessage set. On failure, rows changed so far stay changed, and sb holds a
    ''' partial script.
    ''' </summary>
    Private Function fun_折扣活動_clearAll(ByRef DB As ClassDB, ByRef sb As System.Text.StringBuilder,
                                       ByRef refdtItem As DataTable, ByRef leItem As Boolean, ByRef decQty As Double, byLang As String, by_s_數量or金額 As String, ByRef errMessage As String) As Object
        Dim strSQL As String = "" : leItem = False
        Try
            sb.Clear()
            ' The CREATE TABLE line comes first, so the INSERT lines appended later always follow
            ' it in sb.
            strSQL = String.Format(" Create Table {0}", fun_TQL.Ft_Tb(DB.PubDBType, "Item_2529"))
            strSQL += " (A01 char (26),"
            strSQL += " C01 char (9) null,"
            strSQL += " C02 decimal (16,4) null,"
            strSQL += " DefAmt decimal (16,4) null,"
            strSQL += " C02gp decimal (16,4) null"
            strSQL += ")"

            sb.AppendLine(strSQL)
            decQty = 0
            Dim i As Integer
            Dim dblC02 As Double
            ' The loop walks backward so that RemoveAt(i) never shifts a row that has not been
            ' visited yet.
            For i = refdtItem.Rows.Count - 1 To 0 Step -1
                If Fun_Days.Trim(refdtItem.Rows(i)("C01")) <> "" Then
                    ' A leftover "Z" mark is cleared so the row is judged again below.
                    If Fun_Days.Trim(refdtItem.Rows(i)("DisType")) = "Z" Then
                        refdtItem.Rows(i)("DisType") = ""
                        refdtItem.Rows(i)("DisCode") = ""
                        refdtItem.Rows(i)("DisDelID") = ""
                    End If
                    ' Rows with discount type "F" are removed from the table entirely and produce
                    ' no insert.
                    If Fun_Days.Trim(refdtItem.Rows(i)("DisType") & "") = "F" Then
                        refdtItem.Rows.RemoveAt(i)
                    Else
                        If Fun_Days.Trim(refdtItem.Rows(i)("C07") & "") = "" Then
                            ' Rows with a C17 value, or whose C11 contains Fun_Days.pub_加購品,
                            ' pub_贈品 or pub_手動折扣, are marked "Z" and excluded from the insert.
                            ' Rows with a non-empty C07 get the same mark further down.
                            If Fun_Days.Trim(refdtItem.Rows(i)("C17") & "") <> "" Or
                               Fun_Days.InStr_fw(refdtItem.Rows(i)("C11").ToString.Trim, Fun_Days.pub_加購品, byLang) <> 0 Or
                               Fun_Days.InStr_fw(refdtItem.Rows(i)("C11").ToString.Trim, Fun_Days.pub_贈品, byLang) <> 0 Or
                               Fun_Days.InStr_fw(refdtItem.Rows(i)("C11").ToString.Trim, Fun_Days.pub_手動折扣, byLang) <> 0 Then
                                refdtItem.Rows(i)("DisType") = "Z"
                            Else
                                If Fun_Days.Trim(refdtItem.Rows(i)("DisType")) <> "" Then
                                    Select Case Fun_Days.Trim(refdtItem.Rows(i)("DisType"))
                                        ' These discount types are undone: C03 goes back to
                                        ' DefAmt, and C04 is recomputed as DefAmt × C02. For
                                        ' example, with DefAmt 50 and C02 3, C04 becomes 150 and
                                        ' C06 becomes 100. C06 is "0" when DefAmt is 0.
                                        Case "E", "F", "G"
                                            refdtItem.Rows(i)("DisType") = ""
                                            refdtItem.Rows(i)("DisCode") = ""
                                            refdtItem.Rows(i)("DisDelID") = ""
                                            refdtItem.Rows(i)("C11") = ""
                                            refdtItem.Rows(i)("C03") = Fun_Days.RoundS(refdtItem.Rows(i)("DefAmt"), DB.intRound)
                                            refdtItem.Rows(i)("C04") = Fun_Days.RoundS(fun_App1.CDBL_X(refdtItem.Rows(i)("DefAmt")) * fun_App1.CDBL_X(refdtItem.Rows(i)("C02")), DB.intRound_金額)
                                            If fun_App1.CDBL_X(refdtItem.Rows(i)("DefAmt")) = 0 Then refdtItem.Rows(i)("C06") = "0" Else refdtItem.Rows(i)("C06") = 100
                                    End Select
                                End If
                                ' Only rows whose DisType is empty after the reset are inserted;
                                ' any other discount type is left untouched.
                                If Fun_Days.Trim(refdtItem.Rows(i)("DisType")) = "" Then
                                    dblC02 = 0
                                    ' In mode "A" the inserted C02 is an amount rounded to whole
                                    ' units, for example 3 × 12.4 = 37.2 becomes 37. In any other
                                    ' mode it is the quantity passed through CINT_X.
                                    If by_s_數量or金額 = "A" Then
                                        dblC02 = Fun_Days.RoundS(fun_App1.CDBL_X(refdtItem.Rows(i)("C02")) * fun_App1.CDBL_X(refdtItem.Rows(i)("DefAmt")), 0)
                                    Else
                                        dblC02 = fun_App1.CINT_X(refdtItem.Rows(i)("C02"))
                                    End If
                                    strSQL = String.Format(" insert into {0} (A01,C01,C02,DefAmt,C02gp) values (", fun_TQL.Ft_Tb(DB.PubDBType, "Item_2529"))
                                    strSQL += String.Format("{0}", DB.sqlstr(refdtItem.Rows(i)("C01"), False))
                                    strSQL += String.Format(",{0}", DB.sqlstr(refdtItem.Rows(i)("kindid"), False))
                                    strSQL += String.Format(",{0}", DB.sqlstr(dblC02.ToString, True))
                                    strSQL += String.Format(",{0}", DB.sqlstr(refdtItem.Rows(i)("DefAmt"), True))
                                    ' C02gp keeps the row's raw C02, while the C02 column holds
                                    ' the mode-dependent value.
                                    strSQL += String.Format(",{0})", DB.sqlstr(refdtItem.Rows(i)("C02"), True))

                                    sb.AppendLine(strSQL)
                                    ' decQty sums the same value that was written to the C02
                                    ' column.
                                    decQty += dblC02 : leItem = True
                                End If
                            End If
                        Else
                            refdtItem.Rows(i)("DisType") = "Z"
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            errMessage = Err.Description : Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Leaves refdtItem unchanged and only scripts rows that already carry no discount type, so it
    ''' does none of the clearAll resets or "Z" marking.
    ''' </summary>
    Private Function fun_折扣活動_clear_One(ByRef DB As ClassDB, ByRef sb As System.Text.StringBuilder,
                                       ByRef refdtItem As DataTable, ByRef leItem As Boolean, ByRef decQty As Double, byLang As String, by_s_數量or金額 As String, ByRef errMessage As String) As Object
        Dim strSQL As String = "" : leItem = False
        Try
            sb.Clear()
            strSQL = String.Format(" Create Table {0}", fun_TQL.Ft_Tb(DB.PubDBType, "Item_2529"))
            strSQL += " (A01 char (26),"
            strSQL += " C01 char (9) null,"
            strSQL += " C02 decimal (16,4) null,"
            strSQL += " DefAmt decimal (16,4) null,"
            strSQL += " C02gp decimal (16,4) null"
            strSQL += ")"

            sb.AppendLine(strSQL)
            decQty = 0
            Dim dblC02 As Double
            Dim dr As DataRow
            ' The filter compares the raw values, without the Trim used in clearAll. Rows come out
            ' in Select order, whereas clearAll inserts them last row first.
            Dim datarow() As DataRow = refdtItem.Select("C01<>'' and DisType=''", "")
            For Each dr In datarow
                dblC02 = 0
                If by_s_數量or金額 = "A" Then
                    dblC02 = Fun_Days.RoundS(fun_App1.CDBL_X(dr("C02")) * fun_App1.CDBL_X(dr("DefAmt")), 0)
                Else
                    dblC02 = fun_App1.CINT_X(dr("C02"))
                End If
                strSQL = String.Format(" insert into {0} (A01,C01,C02,DefAmt,C02gp) values (", fun_TQL.Ft_Tb(DB.PubDBType, "Item_2529"))
                strSQL += String.Format("{0}", DB.sqlstr(dr("C01"), False))
                strSQL += String.Format(",{0}", DB.sqlstr(dr("kindid"), False))
                strSQL += String.Format(",{0}", DB.sqlstr(dblC02.ToString, True))
                strSQL += String.Format(",{0}", DB.sqlstr(dr("DefAmt"), True))
                strSQL += String.Format(",{0})", DB.sqlstr(dr("C02"), True))

                sb.AppendLine(strSQL)
                decQty += dblC02 : leItem = True
            Next
        Catch ex As Exception
            ' sb keeps the statements appended before the failure.
            errMessage = Err.Description : Return False
        End Try
        Return True
    End Function

#End Region
End Class
