' Applies one whole-order discount rule, read from the first row of refdtCost, to the item rows in
' refdtItem whose DisType is still blank, and then adds up to three gift entries to refdt贈品.
' Column C02 of the rule picks the mode. A spreads a computed reduction across rows, B spreads the
' fixed amount in C04, and C scales each row to C04 percent of its list value. Each touched row
' gets DisType "E", a new C04 amount, a C06 percentage and a C11 description, all written into the
' caller's tables. Any error ends in a False result with errMessasge set.
Partial Public Class Bfun


    ''' <summary>
    ''' Returns True on success. An item's list value is DefAmt times C02, and its current value is
    ''' C04. The lowest-price outputs are written only when ref_int最低價品項 is zero or negative and the
    ''' rule's C17 is "Y", so a positive value from an earlier call is kept.
    ''' </summary>
    Private Function fun_折扣活動_全部_總價(ByRef DB As ClassDB,
                                      ByRef refdtCost As DataTable,
                                      ByRef refdtItem As DataTable,
                                      ByRef refdt贈品 As DataTable,
                                      ByRef ref_int最低價品項 As Integer,
                                      ByRef ref_s最低價活動單號 As String,
                                      ByRef errMessasge As String) As Boolean

        Dim db_減化金額 As Double = 0
        Dim s減原因 As String = ""
        Dim s減化項目 As String = ""
        Dim dbgift As Double, dbgift2 As Double, dbgift3 As Double
        Dim i As Integer

        Dim s折扣方式 As String
        Dim s金額 As String
        Dim db折數 As Double
        Dim str折扣原因 As String
        Dim s数量金额 As String
        Dim strC04 As String
        Dim str金額_before As String, str金額_after As String
        Dim db折扣後金額 As Double
        Dim db項目_折扣後金額 As Double
        Dim str金額_total As String = ""
        Dim db項目數量金額 As Double
        Dim ss As String
        ' These rule columns are read before the Try, so an empty refdtCost throws to the caller
        ' instead of returning False. C05/C07/C09 go to the gift step together with the quantities
        ' in C06/C08/C10.
        Dim str折扣條件 As String = Fun_Days.Trim(refdtCost.Rows(0).Item("C05") & "")
        Dim str折扣條件2 As String = Fun_Days.Trim(refdtCost.Rows(0).Item("C07") & "")
        Dim str折扣條件3 As String = Fun_Days.Trim(refdtCost.Rows(0).Item("C09") & "")
        dbgift = fun_App1.CDBL_X(refdtCost.Rows(0).Item("C06") & "")
        dbgift2 = fun_App1.CDBL_X(refdtCost.Rows(0).Item("C08") & "")
        dbgift3 = fun_App1.CDBL_X(refdtCost.Rows(0).Item("C10") & "")
        Try
            s数量金额 = "數量"
            ' Only the label text depends on PuC957: "B" gives 數量 and anything else gives 金額. The
            ' arithmetic is the same either way.
            If DB.PuC957 = "B" Then
                s数量金额 = "數量"
            Else
                s数量金额 = "金額"
            End If
            '----------最低價格項目紀錄------------
            If ref_int最低價品項 <= 0 Then
                If Fun_Days.Trim(refdtCost.Rows(0).Item("C17") & "") = "Y" Then
                    ref_int最低價品項 = fun_App1.CINT_X(refdtCost.Rows(0).Item("C18") & "")
                    ref_s最低價活動單號 = refdtCost.Rows(0).Item("A01") & ""
                End If
            End If
            '----------------------------------------------------
            s折扣方式 = refdtCost.Rows(0).Item("C03") & ""
            s金額 = refdtCost.Rows(0).Item("C02") & ""
            ' C04 is the total shown in the A description, the amount to spread in B and a
            ' percentage in C. C01 is used only by A.
            db_減化金額 = fun_App1.CDBL_X(refdtCost.Rows(0).Item("C04") & "")
            str折扣原因 = refdtCost.Rows(0).Item("A01") & ""
            s減化項目 = refdtCost.Rows(0).Item("C01") & ""
            ' A mode other than A, B or C leaves every item untouched, but the gifts are still
            ' added.
            Select Case s金額
                Case "A"
                    db項目數量金額 = refdtItem.AsEnumerable.Where(Function(c) Fun_Days.Trim(c.Item("DisType") & "") = "").Sum(Function(d) fun_App1.CDBL_X(d.Item("DefAmt")) * fun_App1.CDBL_X(d.Item("C02")))
                    db項目_折扣後金額 = refdtItem.AsEnumerable.Where(Function(c) Fun_Days.Trim(c.Item("DisType") & "") = "").Sum(Function(d) fun_App1.CDBL_X(d.Item("C04")))
                    ' This is the ratio of list value to current value for the lines not yet
                    ' discounted. For example, 300 / 250 gives 1.2.
                    db折數 = fun_App1.CDBL_X(db項目數量金額) / fun_App1.CDBL_X(db項目_折扣後金額)
                    ' The pool is C01 times the ratio, minus C04, rounded to intRound. With C01
                    ' 250, C04 200 and ratio 1.2 this is 300 - 200 = 100. A negative result
                    ' becomes 0, which leaves row amounts unchanged but still marks each row.
                    db折扣後金額 = Fun_Days.RoundS(s減化項目 * db折數 - db_減化金額, DB.intRound)
                    If db折扣後金額 < 0 Then db折扣後金額 = 0

                    ' Spreads the pool over the blank-DisType rows in table order. Each row drops
                    ' by what is left of the pool, down to zero, and the remainder carries on. A
                    ' pool of 100 over rows at 60 and 190 gives 0 (leaving 40), then 150.
                    For i = 0 To refdtItem.Rows.Count - 1
                        If refdtItem.Rows(i).Item("DisType") = "" Then

                            str金額_after = ""
                            s減原因 = Fun_Days.Trim(refdtItem.Rows(i).Item("C01Name") & "")
                            str金額_before = Fun_Days.RoundS(fun_App1.CDBL_X(refdtItem.Rows(i).Item("DefAmt")) * fun_App1.CDBL_X(refdtItem.Rows(i).Item("C02")), DB.intRound).ToString
                            str金額_total = String.Format("【" & s数量金额 & "折扣:總價 {0} " & s数量金额 & " {1}】", db_減化金額.ToString, Fun_Days.FormatRound(DB, s減化項目, False, False))
                            str金額_total = str金額_total & s減原因 & " 原金額:" & Fun_Days.FormatRound(DB, str金額_before, False, False)

                            If db折扣後金額 > 0 Then
                                If fun_App1.CDBL_X(refdtItem.Rows(i).Item("C04")) - db折扣後金額 > 0 Then
                                    str金額_after = db折扣後金額.ToString
                                    strC04 = fun_App1.CDBL_X(refdtItem.Rows(i).Item("C04")) - db折扣後金額
                                    db折扣後金額 = 0
                                Else
                                    strC04 = "0"
                                    db折扣後金額 = db折扣後金額 - fun_App1.CDBL_X(refdtItem.Rows(i).Item("C04"))
                                    str金額_after = refdtItem.Rows(i).Item("C04")
                                End If
                            Else
                                ' Once the pool is spent, later rows keep their C04 but are still
                                ' marked and described.
                                strC04 = fun_App1.CDBL_X(refdtItem.Rows(i).Item("C04"))
                                str金額_after = "0"
                            End If
                            '更新資料
                            refdtItem.Rows(i).Item("DisType") = "E"
                            refdtItem.Rows(i).Item("C04") = strC04 '折扣金額
                            If fun_App1.CDBL_X(str金額_before) = 0 Then
                                refdtItem.Rows(i).Item("C06") = "100"
                            Else
                                ' C06 is the new amount as a whole percentage of the list value,
                                ' rounded to two decimals before scaling. For example, 150 of 180
                                ' gives 0.83, so 83. A zero list value stores 100 instead of
                                ' dividing.
                                refdtItem.Rows(i).Item("C06") = Fun_Days.RoundS(fun_App1.CDBL_X(strC04) / fun_App1.CDBL_X(str金額_before), 2) * 100 '折扣%
                            End If
                            ' In A the text records the new amount (特價), not the amount removed.
                            refdtItem.Rows(i).Item("C11") = str金額_total & " 特價:" & strC04 & " 折扣編號:" & str折扣原因
                        End If
                    Next

                ' B uses the fixed C04 amount directly as the pool, with the same row-order
                ' spreading as A.
                Case "B"
                    For i = 0 To refdtItem.Rows.Count - 1
                        If refdtItem.Rows(i).Item("DisType") = "" Then

                            str金額_after = ""
                            s減原因 = Fun_Days.Trim(refdtItem.Rows(i).Item("C01Name") & "")
                            str金額_before = Fun_Days.RoundS(fun_App1.CDBL_X(refdtItem.Rows(i).Item("DefAmt")) * fun_App1.CDBL_X(refdtItem.Rows(i).Item("C02")), DB.intRound).ToString
                            str金額_total = "【" & s数量金额 & "折扣:折價】" & s減原因 & " 原金額:" & Fun_Days.FormatRound(DB, str金額_before, False, False)

                            If db_減化金額 > 0 Then
                                If fun_App1.CDBL_X(refdtItem.Rows(i).Item("C04")) - db_減化金額 > 0 Then
                                    ' The remaining pool fits inside this row, so all of it is
                                    ' taken here and nothing carries on.
                                    str金額_after = db_減化金額.ToString
                                    strC04 = fun_App1.CDBL_X(refdtItem.Rows(i).Item("C04")) - db_減化金額
                                    db_減化金額 = 0
                                Else
                                    strC04 = "0"
                                    db_減化金額 = db_減化金額 - fun_App1.CDBL_X(refdtItem.Rows(i).Item("C04"))
                                    str金額_after = refdtItem.Rows(i).Item("C04")
                                End If
                            Else
                                strC04 = fun_App1.CDBL_X(refdtItem.Rows(i).Item("C04"))
                                str金額_after = "0"
                            End If
                            '更新資料
                            refdtItem.Rows(i).Item("DisType") = "E"
                            refdtItem.Rows(i).Item("C04") = strC04 '折扣金額
                            If fun_App1.CDBL_X(str金額_before) = 0 Then
                                refdtItem.Rows(i).Item("C06") = "100"
                            Else
                                refdtItem.Rows(i).Item("C06") = Fun_Days.RoundS(fun_App1.CDBL_X(strC04) / fun_App1.CDBL_X(str金額_before), 2) * 100 '折扣%
                            End If
                            ' str金額_after holds the amount taken from this row, or "0" once the
                            ' pool is spent, and the B text records it as 折價.
                            refdtItem.Rows(i).Item("C11") = str金額_total & " 折價:" & str金額_after & " 折扣編號:" & str折扣原因

                        End If
                    Next
                Case "C"
                    For i = 0 To refdtItem.Rows.Count - 1
                        If refdtItem.Rows(i).Item("DisType") = "" Then

                            s減原因 = Fun_Days.Trim(refdtItem.Rows(i).Item("C01Name") & "")
                            str金額_before = Fun_Days.RoundS(fun_App1.CDBL_X(refdtItem.Rows(i).Item("DefAmt")) * fun_App1.CDBL_X(refdtItem.Rows(i).Item("C02")), DB.intRound).ToString
                            str金額_total = "【" & s数量金额 & "折扣:折數】" & s減原因 & " 原金額:" & Fun_Days.FormatRound(DB, str金額_before, False, False)
                            ' C ignores the row's current C04 and sets it to C04 percent of the
                            ' list value, rounded with intRound_金額 rather than intRound. A list
                            ' value of 200 with C04 80 gives 160.
                            strC04 = Fun_Days.RoundS(fun_App1.CDBL_X(str金額_before) * (fun_App1.CDBL_X(db_減化金額) / 100), DB.intRound_金額)

                            '更新資料
                            refdtItem.Rows(i).Item("DisType") = "E"
                            refdtItem.Rows(i).Item("C04") = strC04 '折扣金額
                            If fun_App1.CDBL_X(str金額_before) = 0 Then
                                refdtItem.Rows(i).Item("C06") = "100"
                            Else
                                refdtItem.Rows(i).Item("C06") = Fun_Days.RoundS(fun_App1.CDBL_X(strC04) / fun_App1.CDBL_X(str金額_before), 2) * 100 '折扣%
                            End If
                            refdtItem.Rows(i).Item("C11") = str金額_total & " 折數:" & db_減化金額 & "% 折扣編號:" & str折扣原因

                        End If
                    Next
            End Select

            '折扣後 贈送數量贈品
            ss = "【" & s数量金额 & "折扣】(贈品) 折扣編號:" & str折扣原因

            ' Each gift call may set errMessasge. A non-blank message is raised at once, so the
            ' remaining gift calls are skipped and the Catch returns False.
            pri_InsertAt_dt_贈品(refdt贈品, str折扣條件, dbgift, ss, errMessasge)
            If errMessasge.Trim <> "" Then Err.Description = errMessasge : Err.Raise(1)
            pri_InsertAt_dt_贈品(refdt贈品, str折扣條件2, dbgift2, ss, errMessasge)
            If errMessasge.Trim <> "" Then Err.Description = errMessasge : Err.Raise(1)
            pri_InsertAt_dt_贈品(refdt贈品, str折扣條件3, dbgift3, ss, errMessasge)
            If errMessasge.Trim <> "" Then Err.Description = errMessasge : Err.Raise(1)

        Catch ex As Exception
            ' Err.Description holds the gift message that was raised or, for any other exception,
            ' that exception's text. Item rows already changed above stay changed.
            errMessasge = Err.Description
            Return False
        End Try
        Return True
    End Function


End Class
