' Applies one total-price promotion, set by the first row of refdtCost, to the sale lines in
' refdtItem that have no discount yet, then adds up to three gift entries to refdt贈品. The
' promotion kind, read from column C02, picks the arithmetic. Kind A spreads the gap between c01
' units at average list price and the special price over the matching lines. Kind B spreads a
' fixed amount over them, and kind C applies a percentage to each matching line. Lines match by
' item code C01 when 類別 is "A" and by kindid otherwise, and each matched line is marked DisType
' "E". The row filters used by kind A read the field s類別品代碼, so that field must be set before they
' run.
Imports System.Data.SqlClient

Partial Public Class Bfun

    ''' <summary>
    ''' 【類別】單品總價折扣
    ''' </summary>
    Private Function fun_折扣活動_單品_總價(ByRef DB As ClassDB,
                                            ByRef refdtCost As DataTable,
                                            ByRef refdtItem As DataTable,
                                            ByRef refdt贈品 As DataTable,
                                            ByRef ref_int最低價品項 As Integer,
                                            ByRef ref_s最低價活動單號 As String,
                                            ByRef errMessasge As String) As Boolean
        Dim s1 As String = "", s2 As String = ""
        ' Kind A subtracts D2 as the special price, kind B spends it down as the amount still to
        ' take off, and kind C uses it as a percentage of the list amount.
        Dim D2 As Double = 0   '門檻金額
        Dim C00 As String = "", C02 As String, c01 As String
        ' xn1 is C04 as text and is used only in the line labels.
        Dim xn1 As String '門檻數量或金額
        Dim D折扣後 As Double

        Dim C05 As String = "", C07 As String = "", C09 As String = ""
        Dim D06 As Double = 0, D08 As Double = 0, D10 As Double = 0

        Dim sToC04 As String

        '折扣的參加品項份數
        Dim Da1 As Double
        ' Db1 is the matched quantity and divides Da1 to give the average list unit price.
        Dim Db1 As Double
        Dim D折扣單價 As Double
        ' ss折扣前 is the line's list amount, and ss折扣後 is the value written back into C04.
        Dim ss折扣後 As String, ss折扣前 As String

        Dim a1 As String

        Dim ia As Integer

        Dim sCurName部門名 As String = ""
        Dim sTmpS01 As String = ""
        Dim sCur單號 As String
        Dim sCur商品品名 As String = ""


        Try

            a1 = "數量"
            ' The first assignment is always overwritten: PuC957 "B" labels the texts by quantity
            ' and any other value labels them by amount.
            If DB.PuC957 = "B" Then
                a1 = "數量"
            Else
                a1 = "金額"
            End If

            '--------------------------------------------------------------------
            '取最低價品項
            If ref_int最低價品項 <= 0 AndAlso Fun_Days.Trim(refdtCost.Rows(0)("C17") & "") = "Y" Then

                ' This runs only while ref_int最低價品項 is zero or below, so once a call sets it above
                ' zero, later calls with the same references leave it and the promotion number
                ' unchanged.
                ref_int最低價品項 = CINT_X(refdtCost.Rows(0)("C18") & "") '最低價商品設定
                ref_s最低價活動單號 = refdtCost.Rows(0)("A01") & "" '最低價的活動單號
            End If
            '--------------------------------------------------------------------


            sCurName部門名 = refdtCost.Rows(0)("類別") & ""

            sTmpS01 = refdtCost.Rows(0)("類別品代碼") & ""
            ' The field must hold the code before the LINQ filters run, because fun_指定商品 and
            ' fun_非指定商品 receive only the row and read the code from here.
            s類別品代碼 = sTmpS01

            C02 = refdtCost.Rows(0)("C03") & ""   '符合類別
            ' C00 comes from column C02 and selects the case below. Any value other than A, B or C
            ' leaves every line untouched and goes straight to the gifts.
            C00 = refdtCost.Rows(0)("C02") & "" '類別(A:指定單品
            D2 = CDBL_X(refdtCost.Rows(0)("C04") & "")  '門檻金額

            xn1 = Fun_Days.Trim(CDBL_X(refdtCost.Rows(0)("C04") & "")) '數量/金額

            ' The promotion number is appended to every changed line's C11 and to the gift text.
            sCur單號 = refdtCost.Rows(0)("A01") & ""

            ' The gift item codes C05, C07 and C09 pair with the quantities C06, C08 and C10 read
            ' below.
            C05 = Fun_Days.Trim(refdtCost.Rows(0)("C05") & "")
            C07 = Fun_Days.Trim(refdtCost.Rows(0)("C07") & "")
            C09 = Fun_Days.Trim(refdtCost.Rows(0)("C09") & "")

            '贈品數量
            D06 = CDBL_X(refdtCost.Rows(0)("C06") & "")
            D08 = CDBL_X(refdtCost.Rows(0)("C08") & "")
            D10 = CDBL_X(refdtCost.Rows(0)("C10") & "")

            '---------------------------------------------------------------------------
            '---------------------------------------------------------------------------
            c01 = refdtCost.Rows(0)("C01") & ""

            Select Case C00

                Case "A" ' 指定單品

                    If sCurName部門名 = "A" Then

                        ' Da1 sums DefAmt × C02 over matching undiscounted lines with a non-zero
                        ' quantity. Db1 sums C02 only over matching lines with a non-zero DefAmt,
                        ' so quantity priced at zero does not pull the average down.
                        Da1 = refdtItem.AsEnumerable().Where(AddressOf fun_指定商品).Where(AddressOf fun_數量).Sum(AddressOf element_amount)
                        Db1 = refdtItem.AsEnumerable().Where(AddressOf fun_指定商品).Where(AddressOf fun_金額).Sum(AddressOf element_quantity)
                    Else
                        Da1 = refdtItem.AsEnumerable().Where(AddressOf fun_非指定商品).Where(AddressOf fun_數量).Sum(AddressOf element_amount)
                        Db1 = refdtItem.AsEnumerable().Where(AddressOf fun_非指定商品).Where(AddressOf fun_金額).Sum(AddressOf element_quantity)
                    End If

                    ' Example: lines of 1 × 100 and 2 × 130 give Da1 = 360 and Db1 = 3, so the
                    ' unit price is 120.
                    D折扣單價 = CDBL_X(Da1) / CDBL_X(Db1)

                    '減掉不應該有折扣的部份
                    D折扣後 = Fun_Days.RoundS(CDBL_X(c01) * D折扣單價 - D2, DB.intRound)

                    ' D折扣後 is the amount to remove, c01 units at the average price minus the
                    ' special price D2, for example 3 × 120 − 300 = 60. A special price at or
                    ' above that total is clamped to zero, which removes nothing.
                    If D折扣後 < 0 Then D折扣後 = 0

                    '沒有註記折扣則,設定折扣 -----------------------------
                    '----------------------------------------------------
                    For d1 As Integer = refdtItem.Rows.Count - 1 To 0 Step -1


                        ' The loop walks from the last line to the first, so the reduction is
                        ' taken from later matching lines first. Only lines with an empty DisType
                        ' are considered.
                        If refdtItem.Rows(d1).Item("DisType") = "" Then



                            ' sToC04 records how much is taken off this line.
                            sToC04 = ""

                            sCur商品品名 = Fun_Days.Trim(refdtItem.Rows(d1).Item("C01Name") & "")
                            ' The list amount is rounded to DB.intRound. It feeds the label and
                            ' the C06 ratio, while C04 holds the current amount that is actually
                            ' reduced.
                            ss折扣前 = Fun_Days.RoundS(CDBL_X(refdtItem.Rows(d1).Item("DefAmt")) * CDBL_X(refdtItem.Rows(d1).Item("C02")), DB.intRound).ToString

                            s1 = "【" & a1 & "折扣:總價 {0} (特價) " & a1 & " {1}】"
                            s1 = String.Format(s1, xn1, Fun_Days.FormatRound(DB, c01, False, False))
                            s1 &= sCur商品品名 & " 原金額:" & Fun_Days.FormatRound(DB, ss折扣前, False, False)

                            If sCurName部門名 = "A" Then
                                ' Matching is by item code, trimmed and compared without regard to
                                ' case.
                                If Fun_Days.Trim(refdtItem.Rows(d1).Item("C01")).ToLower = Fun_Days.Trim(sTmpS01).ToLower Then
                                    '如果是該類別,才有折扣
                                    If D折扣後 > 0 Then
                                        ' Example: with 150 to remove and lines whose C04 are 100
                                        ' (last) and 300, the last line drops to 0 and leaves 50,
                                        ' then the other becomes 250 and the remainder is 0.
                                        If CDBL_X(refdtItem.Rows(d1).Item("C04")) - D折扣後 > 0 Then
                                            sToC04 = D折扣後.ToString
                                            ss折扣後 = CDBL_X(refdtItem.Rows(d1).Item("C04")) - D折扣後
                                            ' Once the remainder is zero, every further matching
                                            ' line keeps its C04 and sToC04 "0" but is still
                                            ' marked "E".
                                            D折扣後 = 0
                                        Else
                                            ss折扣後 = "0"
                                            ' The whole line amount is consumed, and the rest of
                                            ' the reduction carries to the next matching line up.
                                            D折扣後 = D折扣後 - CDBL_X(refdtItem.Rows(d1).Item("C04"))
                                            sToC04 = refdtItem.Rows(d1).Item("C04")
                                        End If
                                    Else
                                        ss折扣後 = CDBL_X(refdtItem.Rows(d1).Item("C04"))
                                        sToC04 = "0"
                                    End If

                                    ' The "E" mark makes the DisType checks here and in the
                                    ' filters skip this line on any later call.
                                    refdtItem.Rows(d1).Item("DisType") = "E"
                                    refdtItem.Rows(d1).Item("C04") = ss折扣後

                                    If CDBL_X(ss折扣前) = 0 Then '不能除0
                                        refdtItem.Rows(d1).Item("C06") = "100"
                                    Else
                                        ' C06 is the remaining share as a whole percentage: after
                                        ' 250 and before 300 gives 0.8333, rounded to 0.83, so 83.
                                        refdtItem.Rows(d1).Item("C06") = Fun_Days.RoundS(CDBL_X(ss折扣後) / CDBL_X(ss折扣前), 2) * 100
                                    End If


                                    ' Kind A records the new line price in C11.
                                    refdtItem.Rows(d1).Item("C11") = s1 & " 特價:" & ss折扣後 & " 折扣編號:" & sCur單號
                                End If
                            Else

                                ' Category branch: the arithmetic is the same as above, but lines
                                ' match on kindid instead of C01.
                                If Fun_Days.Trim(refdtItem.Rows(d1).Item("kindid")).ToLower = Fun_Days.Trim(sTmpS01).ToLower Then
                                    '如果是該類別,才有折扣
                                    If D折扣後 > 0 Then
                                        If CDBL_X(refdtItem.Rows(d1).Item("C04")) - D折扣後 > 0 Then
                                            sToC04 = D折扣後.ToString
                                            ss折扣後 = CDBL_X(refdtItem.Rows(d1).Item("C04")) - D折扣後
                                            D折扣後 = 0
                                        Else
                                            ss折扣後 = "0"
                                            D折扣後 = D折扣後 - CDBL_X(refdtItem.Rows(d1).Item("C04"))
                                            sToC04 = refdtItem.Rows(d1).Item("C04")
                                        End If
                                    Else
                                        ss折扣後 = CDBL_X(refdtItem.Rows(d1).Item("C04"))
                                        sToC04 = "0"
                                    End If

                                    refdtItem.Rows(d1).Item("DisType") = "E"
                                    refdtItem.Rows(d1).Item("C04") = ss折扣後
                                    If CDBL_X(ss折扣前) = 0 Then '不能除0
                                        refdtItem.Rows(d1).Item("C06") = "100"
                                    Else
                                        refdtItem.Rows(d1).Item("C06") = Fun_Days.RoundS(CDBL_X(ss折扣後) / CDBL_X(ss折扣前), 2) * 100
                                    End If
                                    refdtItem.Rows(d1).Item("C11") = s1 & " 特價:" & ss折扣後 & " 折扣編號:" & sCur單號

                                End If

                            End If

                        End If
                    Next

                ' Kind B spreads the fixed amount D2 directly, with no averaging, and D2 itself is
                ' spent down as lines absorb it.
                Case "B"

                    ' As in kind A, lines are walked from last to first, so later lines absorb the
                    ' amount first.
                    For d1 As Integer = refdtItem.Rows.Count - 1 To 0 Step -1
                        If refdtItem.Rows(d1).Item("DisType") = "" Then


                            sToC04 = ""
                            sCur商品品名 = Fun_Days.Trim(refdtItem.Rows(d1).Item("C01Name") & "")
                            ss折扣前 = Fun_Days.RoundS(CDBL_X(refdtItem.Rows(d1).Item("DefAmt")) * CDBL_X(refdtItem.Rows(d1).Item("C02")), DB.intRound).ToString

                            s1 = "【" & a1 & "折扣:總價 {0} (折價) " & a1 & " {1}】"
                            s1 = String.Format(s1, xn1, Fun_Days.FormatRound(DB, c01, False, False))
                            s1 &= sCur商品品名 & " 原金額:" & Fun_Days.FormatRound(DB, ss折扣前, False, False)


                            If sCurName部門名 = "A" Then
                                If Fun_Days.Trim(refdtItem.Rows(d1).Item("C01")).ToLower = Fun_Days.Trim(sTmpS01).ToLower Then
                                    '如果是該類別,才有折扣
                                    If D2 > 0 Then
                                        ' Example: D2 = 50 with lines whose C04 are 30 (last) and
                                        ' 80 gives 0, leaving 20, then 60.
                                        If CDBL_X(refdtItem.Rows(d1).Item("C04")) - D2 > 0 Then
                                            sToC04 = D2.ToString
                                            ss折扣後 = CDBL_X(refdtItem.Rows(d1).Item("C04")) - D2
                                            D2 = 0
                                        Else
                                            ss折扣後 = "0"
                                            D2 = D2 - CDBL_X(refdtItem.Rows(d1).Item("C04"))
                                            sToC04 = refdtItem.Rows(d1).Item("C04")
                                        End If
                                    Else
                                        ss折扣後 = CDBL_X(refdtItem.Rows(d1).Item("C04"))
                                        sToC04 = "0"
                                    End If

                                    refdtItem.Rows(d1).Item("DisType") = "E"
                                    refdtItem.Rows(d1).Item("C04") = ss折扣後
                                    If CDBL_X(ss折扣前) = 0 Then '不能除0
                                        refdtItem.Rows(d1).Item("C06") = "100"
                                    Else
                                        refdtItem.Rows(d1).Item("C06") = Fun_Days.RoundS(CDBL_X(ss折扣後) / CDBL_X(ss折扣前), 2) * 100
                                    End If

                                    ' Kind B records in C11 the amount taken off this line, not
                                    ' the new price.
                                    refdtItem.Rows(d1).Item("C11") = s1 & " 折價:" & sToC04 & " 折扣編號:" & sCur單號
                                End If
                            Else

                                ' Category branch for kind B, matched on kindid.
                                If Fun_Days.Trim(refdtItem.Rows(d1).Item("kindid")).ToLower = Fun_Days.Trim(sTmpS01).ToLower Then
                                    '如果是該類別,才有折扣
                                    If D2 > 0 Then
                                        If CDBL_X(refdtItem.Rows(d1).Item("C04")) - D2 > 0 Then
                                            sToC04 = D2.ToString
                                            ss折扣後 = CDBL_X(refdtItem.Rows(d1).Item("C04")) - D2
                                            D2 = 0
                                        Else
                                            ss折扣後 = "0"
                                            D2 = D2 - CDBL_X(refdtItem.Rows(d1).Item("C04"))
                                            sToC04 = refdtItem.Rows(d1).Item("C04")
                                        End If
                                    Else
                                        ss折扣後 = CDBL_X(refdtItem.Rows(d1).Item("C04"))
                                        sToC04 = "0"
                                    End If

                                    refdtItem.Rows(d1).Item("DisType") = "E"
                                    refdtItem.Rows(d1).Item("C04") = ss折扣後
                                    If CDBL_X(ss折扣前) = 0 Then '不能除0
                                        refdtItem.Rows(d1).Item("C06") = "100"
                                    Else
                                        refdtItem.Rows(d1).Item("C06") = Fun_Days.RoundS(CDBL_X(ss折扣後) / CDBL_X(ss折扣前), 2) * 100
                                    End If

                                    refdtItem.Rows(d1).Item("C11") = s1 & " 折價:" & sToC04 & " 折扣編號:" & sCur單號
                                End If

                            End If

                        End If
                    Next

                ' Kind C sets each matching line to D2 percent of its list amount. Lines do not
                ' share a remainder, so walking front to back gives the same result.
                Case "C" ' 指定商品類別

                    For ia = 0 To refdtItem.Rows.Count - 1
                        If refdtItem.Rows(ia).Item("DisType") = "" Then

                            sCur商品品名 = Fun_Days.Trim(refdtItem.Rows(ia).Item("C01Name") & "")
                            ss折扣前 = Fun_Days.RoundS(CDBL_X(refdtItem.Rows(ia).Item("DefAmt")) * CDBL_X(refdtItem.Rows(ia).Item("C02")), DB.intRound).ToString

                            s1 = "【" & a1 & "折扣:總價(折數) " & a1 & " {0}】"
                            s1 = String.Format(s1, Fun_Days.FormatRound(DB, c01, False, False))
                            s1 &= sCur商品品名 & " 原金額:" & Fun_Days.FormatRound(DB, ss折扣前, False, False)

                            '原金額*折數
                            ss折扣後 = Fun_Days.RoundS(CDBL_X(ss折扣前) * ((CDBL_X(D2) / 100)), DB.intRound_金額)

                            ' ss折扣後 is worked out for every undiscounted line but stored only
                            ' where the code matches. It rounds to DB.intRound_金額, for example 250
                            ' at D2 = 80 gives 200.
                            If sCurName部門名 = "A" Then

                                If Fun_Days.Trim(refdtItem.Rows(ia).Item("C01")).ToLower = Fun_Days.Trim(sTmpS01).ToLower Then

                                    '如果是該類別,才有折扣

                                    refdtItem.Rows(ia).Item("DisType") = "E"
                                    ' C04 is replaced from the list amount rather than reduced
                                    ' from its current value.
                                    refdtItem.Rows(ia).Item("C04") = ss折扣後


                                    If CDBL_X(ss折扣前) = 0 Then '不能除0
                                        refdtItem.Rows(ia).Item("C06") = "100"
                                    Else
                                        ' With rounding, C06 here is close to D2 itself, for
                                        ' example 200 / 250 gives 80.
                                        refdtItem.Rows(ia).Item("C06") = Fun_Days.RoundS(CDBL_X(ss折扣後) / CDBL_X(ss折扣前), 2) * 100
                                    End If

                                    refdtItem.Rows(ia).Item("C11") = s1 & " 折數:" & D2 & "% 折扣編號:" & sCur單號

                                End If


                            Else

                                ' Category branch for kind C, matched on kindid.
                                If Fun_Days.Trim(refdtItem.Rows(ia).Item("kindid")).ToLower = Fun_Days.Trim(sTmpS01).ToLower Then

                                    '如果是該類別,才有折扣

                                    refdtItem.Rows(ia).Item("DisType") = "E"
                                    refdtItem.Rows(ia).Item("C04") = ss折扣後

                                    If CDBL_X(ss折扣前) = 0 Then '不能除0
                                        refdtItem.Rows(ia).Item("C06") = "100"
                                    Else
                                        refdtItem.Rows(ia).Item("C06") = Fun_Days.RoundS(CDBL_X(ss折扣後) / CDBL_X(ss折扣前), 2) * 100
                                    End If

                                    refdtItem.Rows(ia).Item("C11") = s1 & " 折數:" & D2 & "% 折扣編號:" & sCur單號

                                End If

                            End If


                        End If
                    Next

            End Select


            '-----------------------------------------------------------------------------------------------------------

            If sCurName部門名 = "A" Then
                ' The gift label names a product or a product category to follow the 類別 test used
                ' above, and shows the c01 threshold.
                s2 = "【" & a1 & "折扣】(贈品) "
                s2 &= String.Format("商品 滿" & a1 & ":{0} ", Fun_Days.FormatRound(DB, c01, False, False))
                s2 &= "折扣編號:" & sCur單號

            Else
                s2 = "【" & a1 & "折扣】(贈品) "
                s2 &= String.Format("商品類別 滿" & a1 & ":{0} ", Fun_Days.FormatRound(DB, c01, False, False))
                s2 &= "折扣編號:" & sCur單號

            End If

            '5.檢查 refdt贈品
            pri_InsertAt_dt_贈品(refdt贈品, C05, D06, s2, errMessasge)
            ' The same label goes to each gift slot. errMessasge is passed to all three calls and
            ' checked only after the last one.
            pri_InsertAt_dt_贈品(refdt贈品, C07, D08, s2, errMessasge)
            pri_InsertAt_dt_贈品(refdt贈品, C09, D10, s2, errMessasge)


            ' A non-empty message is raised as an error so that it leaves through the same Catch
            ' path as any exception.
            If errMessasge.Trim <> "" Then
                Err.Description = errMessasge
                Err.Raise(1)
            End If


        Catch ex As Exception
            ' In a Visual Basic Catch block, Err.Description holds either the message set above or
            ' the caught exception's message.
            errMessasge = Err.Description
            ' Changes already written to refdtItem stay in place when False is returned.
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' 類別品代碼 of the promotion being worked, read by the row filters below.
    ''' </summary>
    Private s類別品代碼 As String = ""

    ''' <summary>
    ''' A line not yet discounted whose item code C01 is the promotion's item.
    ''' </summary>
    Private Function fun_指定商品(r As DataRow) As Boolean
        ' Empty DisType means the line is not yet discounted. Codes are trimmed and lower-cased on
        ' both sides before comparing.
        Return r.Item("DisType") & "" = "" AndAlso Fun_Days.Trim(r.Item("C01")).ToLower = Fun_Days.Trim(s類別品代碼).ToLower
    End Function

    ''' <summary>
    ''' A line not yet discounted whose category kindid is the promotion's category.
    ''' </summary>
    Private Function fun_非指定商品(r As DataRow) As Boolean
        ' Same as fun_指定商品, but it compares the line's category kindid.
        Return r.Item("DisType") & "" = "" AndAlso Fun_Days.Trim(r.Item("kindid")).ToLower = Fun_Days.Trim(s類別品代碼).ToLower
    End Function

    ''' <summary>
    ''' A line with a quantity.
    ''' </summary>
    Private Function fun_數量(r As DataRow) As Boolean
        ' Together with element_amount, this keeps zero-quantity lines out of Da1.
        Return CDBL_X(r.Item("C02")) <> 0
    End Function

    ''' <summary>
    ''' A line with a list price.
    ''' </summary>
    Private Function fun_金額(r As DataRow) As Boolean
        ' Together with element_quantity, this keeps zero-price quantity out of Db1.
        Return CDBL_X(r.Item("DefAmt")) <> 0
    End Function

    ''' <summary>
    ''' The line's list amount, DefAmt × C02 (the 數量金額 of Bfun.SaleTotalPrice.vb).
    ''' </summary>
    Private Function element_amount(r As DataRow) As Double
        ' The list amount summed into Da1.
        Return CDBL_X(r.Item("DefAmt")) * CDBL_X(r.Item("C02"))
    End Function

    ''' <summary>
    ''' The line's quantity C02, so that Da1 / Db1 is the list unit price (2 × 120 − 200 = 40).
    ''' </summary>
    Private Function element_quantity(r As DataRow) As Double
        ' The quantity summed into Db1.
        Return CDBL_X(r.Item("C02"))
    End Function

End Class
