' Applies one red-blue pairing discount definition, passed as a DataRow, to the matching line
' items of an item DataTable and edits those rows in place. Each function first selects items by
' code: category "A" matches on C01, any other category matches on kindid. It then keeps only rows
' that are still unclaimed and not special. The unit-price variant rewrites each row's prices. The
' total-price variant leaves prices alone, tags the rows and adds their C04 amounts to a
' caller-held total. The gift variant only tags the rows. Every row marked with DisType "E" is
' skipped by later calls, so calling order decides which discount claims an item.
Partial Public Class Bfun

    ''' <summary>
    ''' Reprices each eligible matching item by the definition's operator in C02, using C04 as the
    ''' discount value. After that, C03 holds the new unit price, C04 holds that price times the
    ''' row's C02 rounded to DB.intRound_金額, C06 is "100", and C11 holds a readable description. It
    ''' returns True on success and False with errMessasge filled if anything throws.
    ''' </summary>
    Private Function fun_折扣紅藍配_單品_單價(ByRef DB As ClassDB, ByRef Row2_單品 As System.Data.DataRow, ByRef refdtItem As System.Data.DataTable, byLang As String, ByRef errMessasge As String) As Boolean

        Dim str折扣op As String
        Dim WorkDisc As String
        Dim str類別 As String = ""
        Dim str類別品代碼 As String = ""
        Dim workDiscTitle As String
        Dim workDiscA04 As String
        Dim Dis1col As String = ""
        Dim strC01Name As String = ""

        Dim X444 As String

        Dim workdblDisc As String

        Dim strWhere As String
        Dim dr, dr_B As System.Data.DataRow

        Dim dblWork As String
        Dim dblWork_B As String
        Dim dr_C As System.Data.DataRow

        Dim sPCS As String

        Try

            ' The label inserted into every C11 text is "數量" when DB.PuC957 is "B" and "金額" for
            ' any other value.
            X444 = "數量"
            If DB.PuC957 = "B" Then
                X444 = "數量"
            Else
                X444 = "金額"
            End If

            str類別 = Row2_單品("類別") & ""
            str類別品代碼 = Row2_單品("類別品代碼") & ""
            WorkDisc = Row2_單品("C03") & ""

            str折扣op = Row2_單品("C02") & ""
            ' C04 of the definition is the discount value: a fixed price for "A", an amount off
            ' for "B" and a percentage for "C". CDBL_X converts it from text before it is kept as
            ' a string.
            workdblDisc = fun_App1.CDBL_X(Row2_單品("C04") & "")

            workDiscTitle = Row2_單品("A01") & ""
            workDiscA04 = Row2_單品("A02") & ""

            '紅色配件
            If str類別 = "A" Then
                ' The code is concatenated straight into a DataTable.Select expression. A code
                ' containing an apostrophe makes the expression invalid, and the resulting
                ' exception ends in the Catch and returns False.
                strWhere = "C01='" & str類別品代碼 & "'"
            Else
                strWhere = "kindid='" & str類別品代碼 & "'"
            End If

            ' Any operator other than "A", "B" or "C" matches no case, so no row changes and the
            ' function still returns True.
            Select Case str折扣op
                Case "A"
                    ' For a fixed special price, the new unit price is the same for every row, so
                    ' it is rounded once, to DB.intRound, before the loop.
                    dblWork = Fun_Days.RoundS(workdblDisc, DB.intRound)
                    For Each dr In refdtItem.Select(strWhere)

                        ' Rows with a non-blank C07 are never touched by this pairing logic.
                        If Fun_Days.Trim(dr("C07") & "") = "" Then

                            ' The empty Then branch is an exclusion. A row with a C17 value, or
                            ' whose C11 text already contains the add-on, gift or manual-discount
                            ' marker, is left as it is.
                            If Not (Fun_Days.Trim(dr("C17") & "") = "") Or
                               Fun_Days.InStr_fw(dr("C11").ToString.Trim, Fun_Days.pub_加購品, byLang) <> 0 Or
                               Fun_Days.InStr_fw(dr("C11").ToString.Trim, Fun_Days.pub_贈品, byLang) <> 0 Or
                               Fun_Days.InStr_fw(dr("C11").ToString.Trim, Fun_Days.pub_手動折扣, byLang) <> 0 Then
                            Else
                                ' A row takes a discount only while DisType is empty, and the
                                ' branches below set it to "E". A second definition run over the
                                ' same row skips it.
                                If dr("DisType") = "" Then
                                    If str類別 = "A" Then

                                        ' The code is compared again after trimming and
                                        ' lowercasing, so a row only changes when its code equals
                                        ' the definition's code apart from spaces and case.
                                        If Fun_Days.Trim(dr("C01")).ToLower = Fun_Days.Trim(str類別品代碼).ToLower Then
                                            strC01Name = Fun_Days.Trim(dr("C01Name") & "")
                                            Dis1col = "【" & X444 & "折扣:單價】" & strC01Name &
                                                " 原單價:" & Fun_Days.FormatRound(DB, dr("DefAmt"))
                                            dr("DisType") = "E"
                                            dr("C03") = dblWork
                                            ' Example: a special price of 99 on a row whose C02 is
                                            ' 3 gives C04 = 297, rounded to the amount precision.
                                            dr("C04") = Fun_Days.RoundS(fun_App1.CDBL_X(dblWork) * fun_App1.CDBL_X(dr("C02")), DB.intRound_金額)
                                            dr("C06") = "100"
                                            dr("C11") = Dis1col & " 特價:" & dblWork &
                                                " 折扣編號:" & workDiscTitle
                                        End If

                                    Else
                                        If Fun_Days.Trim(dr("kindid")).ToLower = Fun_Days.Trim(str類別品代碼).ToLower Then
                                            strC01Name = Fun_Days.Trim(dr("C01Name") & "")
                                            Dis1col = "【" & X444 & "折扣:單價】" & strC01Name &
                                                " 原單價:" & Fun_Days.FormatRound(DB, dr("DefAmt"))
                                            dr("DisType") = "E"
                                            dr("C03") = dblWork
                                            dr("C04") = Fun_Days.RoundS(fun_App1.CDBL_X(dblWork) * fun_App1.CDBL_X(dr("C02")), DB.intRound_金額)
                                            dr("C06") = "100"
                                            dr("C11") = Dis1col & " 特價:" & dblWork &
                                                " 折扣編號:" & workDiscTitle
                                        End If
                                    End If
                                End If

                            End If

                        End If

                    Next
                Case "B"
                    For Each dr_B In refdtItem.Select(strWhere)

                        If Fun_Days.Trim(dr_B("C07") & "") = "" Then

                            If Not (Fun_Days.Trim(dr_B("C17") & "") = "") Or
                               Fun_Days.InStr_fw(dr_B("C11").ToString.Trim, Fun_Days.pub_加購品, byLang) <> 0 Or
                               Fun_Days.InStr_fw(dr_B("C11").ToString.Trim, Fun_Days.pub_贈品, byLang) <> 0 Or
                               Fun_Days.InStr_fw(dr_B("C11").ToString.Trim, Fun_Days.pub_手動折扣, byLang) <> 0 Then
                            Else
                                If dr_B("DisType") = "" Then
                                    ' The amount off depends on each row's own DefAmt, so it is
                                    ' computed per row. For example, DefAmt 120 with a definition
                                    ' value of 20 gives a unit price of 100. Nothing stops the
                                    ' result from going below zero.
                                    dblWork_B = Fun_Days.RoundS(dr_B("DefAmt") - fun_App1.CDBL_X(workdblDisc), DB.intRound)
                                    If str類別 = "A" Then

                                        If Fun_Days.Trim(dr_B("C01")).ToLower = Fun_Days.Trim(str類別品代碼).ToLower Then
                                            strC01Name = Fun_Days.Trim(dr_B("C01Name") & "")
                                            Dis1col = "【" & X444 & "折扣:單價】" & strC01Name &
                                                " 原單價:" & Fun_Days.FormatRound(DB, dr_B("DefAmt"))
                                            dr_B("DisType") = "E"
                                            dr_B("C03") = dblWork_B
                                            dr_B("C04") = Fun_Days.RoundS(fun_App1.CDBL_X(dblWork_B) * fun_App1.CDBL_X(dr_B("C02")), DB.intRound_金額)
                                            dr_B("C06") = "100"
                                            ' Unlike case "A", the text records the amount taken
                                            ' off rather than the resulting price.
                                            dr_B("C11") = Dis1col & " 折價:" & workdblDisc &
                                                " 折扣編號:" & workDiscTitle
                                        End If

                                    Else
                                        If Fun_Days.Trim(dr_B("kindid")).ToLower = Fun_Days.Trim(str類別品代碼).ToLower Then
                                            strC01Name = Fun_Days.Trim(dr_B("C01Name") & "")
                                            Dis1col = "【" & X444 & "折扣:單價】" & strC01Name &
                                                " 原單價:" & Fun_Days.FormatRound(DB, dr_B("DefAmt"))
                                            dr_B("DisType") = "E"
                                            dr_B("C03") = dblWork_B
                                            dr_B("C04") = Fun_Days.RoundS(fun_App1.CDBL_X(dblWork_B) * fun_App1.CDBL_X(dr_B("C02")), DB.intRound_金額)
                                            dr_B("C06") = "100"
                                            dr_B("C11") = Dis1col & " 折價:" & workdblDisc &
                                                " 折扣編號:" & workDiscTitle
                                        End If
                                    End If
                                End If

                            End If

                        End If

                    Next
                Case "C"
                    For Each dr_C In refdtItem.Select(strWhere)
                        If Fun_Days.Trim(dr_C("C07") & "") = "" Then

                            If Not (Fun_Days.Trim(dr_C("C17") & "") = "") Or
                               Fun_Days.InStr_fw(dr_C("C11").ToString.Trim, Fun_Days.pub_加購品, byLang) <> 0 Or
                               Fun_Days.InStr_fw(dr_C("C11").ToString.Trim, Fun_Days.pub_贈品, byLang) <> 0 Or
                               Fun_Days.InStr_fw(dr_C("C11").ToString.Trim, Fun_Days.pub_手動折扣, byLang) <> 0 Then
                            Else
                                If dr_C("DisType") = "" Then
                                    ' The percentage is applied to DefAmt per row. For example,
                                    ' DefAmt 200 with a value of 85 gives 200 × 0.85 = 170,
                                    ' rounded to DB.intRound.
                                    sPCS = Fun_Days.RoundS(dr_C("DefAmt") * (fun_App1.CDBL_X(workdblDisc) / 100), DB.intRound)
                                    If str類別 = "A" Then

                                        If Fun_Days.Trim(dr_C("C01")).ToLower = Fun_Days.Trim(str類別品代碼).ToLower Then
                                            strC01Name = Fun_Days.Trim(dr_C("C01Name") & "")
                                            Dis1col = "【" & X444 & "折扣:單價】" & strC01Name &
                                                " 原單價:" & Fun_Days.FormatRound(DB, dr_C("DefAmt"))
                                            dr_C("DisType") = "E"
                                            dr_C("C03") = sPCS
                                            dr_C("C04") = Fun_Days.RoundS(fun_App1.CDBL_X(sPCS) * fun_App1.CDBL_X(dr_C("C02")), DB.intRound_金額)
                                            dr_C("C06") = "100"
                                            dr_C("C11") = Dis1col & " 折數:" & workdblDisc &
                                                "% 折扣編號:" & workDiscTitle
                                        End If

                                    Else
                                        If Fun_Days.Trim(dr_C("kindid")).ToLower = Fun_Days.Trim(str類別品代碼).ToLower Then
                                            strC01Name = Fun_Days.Trim(dr_C("C01Name") & "")
                                            Dis1col = "【" & X444 & "折扣:單價】" & strC01Name &
                                                " 原單價:" & Fun_Days.FormatRound(DB, dr_C("DefAmt"))
                                            dr_C("DisType") = "E"
                                            dr_C("C03") = sPCS
                                            dr_C("C04") = Fun_Days.RoundS(fun_App1.CDBL_X(sPCS) * fun_App1.CDBL_X(dr_C("C02")), DB.intRound_金額)
                                            dr_C("C06") = "100"
                                            dr_C("C11") = Dis1col & " 折數:" & workdblDisc &
                                                "% 折扣編號:" & workDiscTitle
                                        End If
                                    End If
                                End If

                            End If

                        End If
                    Next
            End Select

        Catch ex As Exception
            ' Rows changed before the exception stay changed, because every edit is made directly
            ' on the shared table.
            errMessasge = Err.Description
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Claims the eligible matching items for a total-price pairing without changing their unit
    ''' prices. Each claimed row gets DisType "E", a description in C11 and the definition's A01 in
    ''' DisDelID. Its C04 is added to refdec_總額, so the caller can price the group as a whole
    ''' afterwards.
    ''' </summary>
    Private Function fun_折扣紅藍配_單品_總價(ByRef DB As ClassDB, ByRef Row2_單品 As System.Data.DataRow, ByRef refdtItem As System.Data.DataTable, ByRef refdec_總額 As Decimal, byLang As String, ByRef errMessasge As String) As Boolean

        Dim str折扣op As String
        Dim dblWork As Double = 0
        Dim WorkDisc As String
        Dim str類別 As String = ""
        Dim str類別品代碼 As String = ""
        Dim strWhere As String
        Dim dr As System.Data.DataRow
        Dim workDiscTitle As String
        Dim f11 As String = ""
        Dim X444 As String
        Dim workdblDisc_Str As String

        Try

            X444 = "數量"
            If DB.PuC957 = "B" Then
                X444 = "數量"
            Else
                X444 = "金額"
            End If

            str類別 = Row2_單品("類別") & ""
            ' Unlike the unit-price variant, the code is trimmed before it goes into the filter,
            ' so surrounding spaces in the definition do not prevent matches.
            str類別品代碼 = Fun_Days.Trim(Row2_單品("類別品代碼") & "")
            WorkDisc = Row2_單品("C03") & ""

            str折扣op = Row2_單品("C02") & ""
            dblWork = fun_App1.CDBL_X(Row2_單品("C04") & "")
            workdblDisc_Str = Fun_Days.Trim(fun_App1.CDBL_X(Row2_單品("C04") & ""))

            workDiscTitle = Row2_單品("A01") & ""

            '紅色配件
            If str類別 = "A" Then
                strWhere = "C01='" & str類別品代碼 & "'"
            Else
                strWhere = "kindid='" & str類別品代碼 & "'"
            End If

            For Each dr In refdtItem.Select(strWhere)

                If Fun_Days.Trim(dr("C07") & "") = "" Then

                    If Not (Fun_Days.Trim(dr("C17") & "") = "") Or
                    Fun_Days.InStr_fw(dr("C11").ToString.Trim, Fun_Days.pub_加購品, byLang) <> 0 Or
                    Fun_Days.InStr_fw(dr("C11").ToString.Trim, Fun_Days.pub_贈品, byLang) <> 0 Or
                    Fun_Days.InStr_fw(dr("C11").ToString.Trim, Fun_Days.pub_手動折扣, byLang) <> 0 Then
                    Else
                        If dr("DisType") = "" Then


                            ' The operator only chooses the description text here. For an unknown
                            ' operator, f11 stays empty and the claimed rows get a blank C11.
                            Select Case str折扣op
                                Case "A"
                                    f11 = String.Format("【" & X444 & "紅藍配:總價(特價)") & " 折扣編號:" & workDiscTitle
                                Case "B"
                                    f11 = String.Format("【" & X444 & "紅藍配:總價(折價)") & " 折扣編號:" & workDiscTitle
                                Case "C"
                                    f11 = String.Format("【" & X444 & "紅藍配:總價(折數)") & " 折扣編號:" & workDiscTitle
                            End Select

                            If str類別 = "A" Then
                                If Fun_Days.Trim(dr("C01")).ToLower = Fun_Days.Trim(str類別品代碼).ToLower Then
                                    dr("DisType") = "E"
                                    dr("C11") = f11
                                    dr("DisDelID") = workDiscTitle
                                    ' refdec_總額 is passed ByRef and is never reset here. Each
                                    ' claimed row's C04 adds onto whatever the caller passed in,
                                    ' for example 50 + 120 + 80 = 250.
                                    refdec_總額 = refdec_總額 + fun_App1.CDBL_X(dr("C04"))
                                End If
                            Else
                                If Fun_Days.Trim(dr("kindid")).ToLower = Fun_Days.Trim(str類別品代碼).ToLower Then
                                    dr("DisType") = "E"
                                    dr("C11") = f11
                                    dr("DisDelID") = workDiscTitle
                                    refdec_總額 = refdec_總額 + fun_App1.CDBL_X(dr("C04"))
                                End If
                            End If

                        End If
                    End If

                End If

            Next

        Catch ex As Exception
            ' A failure part way through leaves the earlier rows claimed and their amounts already
            ' added to refdec_總額.
            errMessasge = Err.Description
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Marks the eligible matching items as taken by a gift-type pairing and writes the description
    ''' into C11. It changes no prices or quantities. It has no declared return type, so the True or
    ''' False it returns comes back as an Object.
    ''' </summary>
    Private Function fun_折扣紅藍配_單品_贈品(ByRef DB As ClassDB, ByRef Row2_單品 As System.Data.DataRow, ByRef refdtItem As System.Data.DataTable, byLang As String, ByRef errMessasge As String)

        Dim str類別 As String = ""
        Dim str類別品代碼 As String = ""
        Dim workdblDisc As String
        Dim workDiscTitle As String
        Dim workunitlist As String

        Dim X444 As String
        Dim Dis1col As String = ""
        Dim strC01Name As String = ""
        Dim sPCS, 序號 As String
        Dim strWhere As String
        Dim dr As System.Data.DataRow

        Try

            X444 = "數量"
            If DB.PuC957 = "B" Then
                X444 = "數量"
            Else
                X444 = "金額"
            End If

            str類別 = Row2_單品("類別") & ""
            str類別品代碼 = Row2_單品("類別品代碼") & ""
            ' workdblDisc, sPCS and 序號 are read from C04, C07 and C09 of the definition. Only C05,
            ' C07 and C09 take part in the condition below.
            workdblDisc = fun_App1.CDBL_X(Row2_單品("C04") & "")

            workDiscTitle = Row2_單品("A01") & ""
            workunitlist = Fun_Days.Trim(Row2_單品("C05") & "")
            sPCS = Fun_Days.Trim(Row2_單品("C07") & "")
            序號 = Fun_Days.Trim(Row2_單品("C09") & "")

            ''紅色配件
            If str類別 = "A" Then
                strWhere = "C01='" & str類別品代碼 & "'"
            Else
                strWhere = "kindid='" & str類別品代碼 & "'"
            End If

            ' Items are marked only when the definition has at least one of C05, C07 or C09 filled
            ' in. Otherwise the function returns True without touching any row.
            If Not workunitlist.Trim = "" Or Not sPCS.Trim = "" Or Not 序號.Trim = "" Then

                For Each dr In refdtItem.Select(strWhere)
                    If Fun_Days.Trim(dr("C07") & "") = "" Then

                        If Not (Fun_Days.Trim(dr("C17") & "") = "") Or
                           Fun_Days.InStr_fw(dr("C11").ToString.Trim, Fun_Days.pub_加購品, byLang) <> 0 Or
                           Fun_Days.InStr_fw(dr("C11").ToString.Trim, Fun_Days.pub_贈品, byLang) <> 0 Or
                           Fun_Days.InStr_fw(dr("C11").ToString.Trim, Fun_Days.pub_手動折扣, byLang) <> 0 Then
                        Else

                            If dr("DisType") = "" Then
                                If str類別 = "A" Then
                                    If Fun_Days.Trim(dr("C01")).ToLower = Fun_Days.Trim(str類別品代碼).ToLower Then

                                        strC01Name = Fun_Days.Trim(dr("C01Name") & "")
                                        Dis1col = "【" & X444 & "折扣】" & strC01Name

                                        ' Setting DisType to "E" here stops later discount passes
                                        ' from repricing these items.
                                        dr("DisType") = "E"
                                        dr("C11") = Dis1col & "折扣編號:" & workDiscTitle
                                    End If
                                Else
                                    If Fun_Days.Trim(dr("kindid")).ToLower = Fun_Days.Trim(str類別品代碼).ToLower Then
                                        strC01Name = Fun_Days.Trim(dr("C01Name") & "")
                                        Dis1col = "【" & X444 & "折扣】" & strC01Name

                                        dr("DisType") = "E"
                                        dr("C11") = Dis1col & "折扣編號:" & workDiscTitle
                                    End If
                                End If
                            End If

                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' As in the other two variants, the error text goes to errMessasge, and rows marked
            ' before the failure stay marked.
            errMessasge = Err.Description
            Return False
        End Try

        Return True

    End Function

End Class
