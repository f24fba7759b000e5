' Resolves a customer for an order, saves the order header, and rebuilds the order's detail lines,
' all through the ClassDB connection passed in and the values of a cs_ordersave form. AddCuID_API
' finds or creates a TBA037 customer and writes its number into TBB009L.C04 for the order whose
' A01 is formd.TxtA01. OrderIn inserts the TBB009L header row when myDataFlag is 1.
' OrderIn_DtillUpdate stages lines in temporary tables, replaces the order's TBB010L, TBB011L and
' TBB011LGR rows, and recomputes header totals. On an exception each method copies Err.Description
' into referrmsg and returns False.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.management
Imports System.Math
Imports System.Text
Public Class BAPI


    ''' <summary>
    ''' Returns True when a customer was found or created, and False with referrmsg set on an
    ''' exception. If TxtC04 is blank it searches TBA037 by platform name and account, or else by
    ''' name plus phone or email, and writes the hit into TBB009L.C04. If nothing is found it
    ''' inserts a new customer and returns at once. Otherwise, unless a shopee platform match
    ''' cleared by_leaddflag, the closing block copies each non-blank form value over the customer's
    ''' columns.
    ''' </summary>
    Function AddCuID_API(ByVal byInfileFlag As String, ByRef DB As ClassDB, ByRef formd As cs_ordersave, ByVal leadd As Boolean, ByVal by平台名稱 As String, ByVal by平台顧客帳號 As String, ByVal by_s手機載具號碼 As String, ByVal by_sloginuser As String, ByRef referrmsg As String) As Boolean
        Dim sqlstr As String
        Dim PuC01 As String = ""
        Dim by_s00 As String = "", by_s00_1 As String = ""
        Dim by_s01 As String = ""
        Dim by_s02 As String = ""
        Dim by_s03 As String = ""
        Dim by_s04 As String = ""
        Dim by_s05 As String = ""
        Dim by_s06 As String = ""
        Dim by_s07 As String = ""
        Dim by_s08 As String = ""
        Dim by_s09 As String = ""
        Dim by_s10 As String = ""
        Dim by_s11 As String = ""
        Dim by_s12 As String = ""
        Dim by_s13 As String = ""
        Dim by_s14 As String = ""
        Dim by_s15 As String = ""
        Dim by_s16 As String = ""
        Dim by_s18 As String = ""
        Dim by_s19 As String = ""
        Dim by_s20 As String = ""
        Dim by_s29 As String = ""
        Dim by_s30 As String = ""
        Dim by_s40 As String = ""
        Dim by_s54 As String = ""
        Dim by_s55 As String = ""
        Dim by_s56 As String = ""
        Dim by_s59 As String = ""
        Dim by_s60 As String = ""
        Dim by_ps1 As String = ""
        Dim by_ps2 As String = ""
        Dim by_s載具號碼 As String
        by_s載具號碼 = ""
        by_s載具號碼 = Fun_Days.Trim(by_s手機載具號碼)
        ' A carrier value that starts with "/" and is exactly 8 characters long is checked
        ' character by character. If Fun_Days.CLEN returns 2 for any character, the carrier is
        ' blanked, so it reaches neither the new row's C59 nor the C59 refresh. Values of any
        ' other shape pass through unchanged.
        If by_s載具號碼.Trim <> "" Then
            If Microsoft.VisualBasic.Left(by_s載具號碼, 1) = "/" Then
                If by_s載具號碼.Length = 8 Then
                    For i As Integer = 1 To by_s載具號碼.Length
                        If Fun_Days.CLEN(Mid(by_s載具號碼.Trim, i, 1)) = 2 Then
                            by_s載具號碼 = ""
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        ' Field-to-column pairs used below: TxtC49 to by_s18 (C02 and the name match), TxtC51 to
        ' by_s20 (C07), TxtC50 to by_s19 (the phone), TxtC38 to by_s12 (C31), TxtC39 to by_s13
        ' (C15), txtC42 to by_s16 (C14), txtPS/txtPS1 to C20/C40, and TxtA01 to by_s30, the order
        ' whose header gets the customer number.
        by_s00 = formd.TxtC13
        by_s08 = formd.Txttax1
        by_s09 = formd.Txttax2
        by_s01 = formd.txtC46
        by_s02 = formd.TxtC35
        by_s03 = formd.TxtC36
        by_s04 = formd.TxtC01
        by_s05 = formd.TxtC03
        by_s06 = formd.ComboC05
        by_s07 = formd.ComboC52
        by_s10 = formd.ComboA02
        by_s11 = formd.TxtC37
        by_s12 = formd.TxtC38
        by_s13 = formd.TxtC39
        by_s14 = formd.TxtC40
        by_s15 = formd.TxtC41
        by_s16 = formd.txtC42
        by_s18 = formd.TxtC49
        by_s19 = formd.TxtC50
        by_s20 = formd.TxtC51
        by_s29 = formd.TxtC04
        by_s00_1 = formd.TxtC15
        by_s30 = formd.TxtA01
        by_s40 = formd.TxtC24
        by_ps1 = formd.txtPS
        by_ps2 = formd.txtPS1
        by_s00 = formd.TxtC13.ToString
        by_s08 = formd.Txttax1.ToString
        by_s09 = formd.Txttax2.ToString
        by_s01 = formd.txtC46.ToString
        by_s02 = formd.TxtC35.ToString
        by_s03 = formd.TxtC36.ToString
        by_s00_1 = formd.TxtC15.ToString
        ' by_s54 and by_s59 start blank, so a newly created customer gets blank C19 and C45.
        by_s54 = ""
        by_s55 = formd.TxtC55
        by_s56 = formd.TxtC56
        by_s59 = ""
        by_s60 = "0"
        Dim strOrder As New StringBuilder
        Dim by_message As String = ""
        Dim by_err60 As String = ""
        Dim by_leaddflag As Boolean = True
        ' The phone arrives already trimmed. It is matched raw against C08/C09, and a normalised
        ' copy is kept in by_手機載具號碼_手機.
        Dim by_手機載具號碼_Tel1 As String = by_s19.Trim

        Dim by_手機載具號碼_手機 As String = ""
        Try


            ' The normalised phone defaults to the raw value, so when TxtC04 names the customer
            ' the refresh writes the phone to C08 exactly as entered.
            by_手機載具號碼_手機 = by_手機載具號碼_Tel1
            ' Lookup and normalisation run only when the form has no customer number. Otherwise
            ' the TxtC04 value is used as is (see the Else below).
            If by_s29.Trim = "" Then
                If by_手機載具號碼_Tel1.Trim <> "" Then
                    ' Taiwan prefixes are swapped for a leading 0. "+886 0912345678" (15
                    ' characters) keeps the right 9 and becomes "0912345678"; "+886912345678" and
                    ' "886912345678" give the same result. Any other format stays as entered.
                    If Microsoft.VisualBasic.Left(by_手機載具號碼_Tel1, 6) = "+886 0" Then
                        by_手機載具號碼_手機 = "0" & Microsoft.VisualBasic.Right(by_手機載具號碼_Tel1, by_手機載具號碼_Tel1.Trim.Length - 6)
                    ElseIf Microsoft.VisualBasic.Left(by_手機載具號碼_Tel1, 4) = "+886" Then
                        by_手機載具號碼_手機 = "0" & Microsoft.VisualBasic.Right(by_手機載具號碼_Tel1, by_手機載具號碼_Tel1.Trim.Length - 4)
                    ElseIf Microsoft.VisualBasic.Left(by_手機載具號碼_Tel1, 3) = "886" Then
                        by_手機載具號碼_手機 = "0" & Microsoft.VisualBasic.Right(by_手機載具號碼_Tel1, by_手機載具號碼_Tel1.Trim.Length - 3)
                    End If
                End If

                ' With both a platform name and an account, the first search looks for C20
                ' containing "name【account】" anywhere. The value passes through DB.sqlstr, and
                ' rows with an empty C20 are excluded.
                If by平台名稱.Trim <> "" And by平台顧客帳號.Trim <> "" Then
                    sqlstr = " select A01 from TBA037 "
                    sqlstr += String.Format(" where C20 like {0}", DB.sqlstr("%" & by平台名稱.Trim & "【" & by平台顧客帳號.Trim & "】%", False))
                    sqlstr += " and C20<>''"
                    PuC01 = DB.GetData(DB, sqlstr, False)
                    ' A bracketed hit from a shopee import clears by_leaddflag, so the closing
                    ' refresh leaves that customer's stored fields untouched. Other import flags
                    ' keep the refresh.
                    If Fun_Days.Trim(PuC01) <> "" Then
                        Select Case byInfileFlag
                            Case "shopee_API", "shopee_"
                                by_leaddflag = False
                        End Select
                    End If
                    ' Fallback: matches the name and account run together without brackets, for
                    ' customers whose C20 was stored that way.
                    If Fun_Days.Trim(PuC01) = "" Then
                        Dim mydt1 As DataTable = New DataTable
                        sqlstr = " select A01,C20 from TBA037 "
                        sqlstr += String.Format(" where C20 like {0}", DB.sqlstr("%" & by平台名稱.Trim & by平台顧客帳號.Trim & "%", False))
                        sqlstr += " and C20<>''"
                        mydt1 = DB.GetDataTable(DB, sqlstr, by_err60)
                        If mydt1.Rows.Count >= 1 Then
                            Select Case byInfileFlag
                                Case "shopee_API", "shopee_"
                                    Dim mv As String
                                    Dim mv1 As String
                                    Dim sno As Int16
                                    ' Shopee imports accept a row only if the unbracketed key runs
                                    ' to the end of C20. This prevents account "abc" from adopting
                                    ' a customer stored as "shopeeabcd". The first accepted row
                                    ' ends the loop.
                                    For j As Integer = 0 To mydt1.Rows.Count - 1
                                        mv = Fun_Days.Trim(mydt1.Rows(j)("C20"))
                                        sno = mv.IndexOf(by平台名稱.Trim & by平台顧客帳號.Trim)
                                        If sno >= 0 Then
                                            ' Any exception for a row, including a failed update,
                                            ' is swallowed and the loop moves on to the next row.
                                            ' PuC01 and by_leaddflag may already be set by then.
                                            Try
                                                Dim ix As Int16 = (by平台名稱.Trim & by平台顧客帳號.Trim).Length
                                                ' Worked case: C20 "shopeeabc" with name "shopee"
                                                ' and account "abc" gives sno 0 and ix 9. The
                                                ' remainder from index 9 is "", so the row is taken.
                                                mv1 = mv.Substring(sno + ix, mv.Length - (sno + ix))
                                                If mv1.Trim = "" Then
                                                    PuC01 = mydt1.Rows(j)("A01")
                                                    by_leaddflag = False
                                                    mv1 = by平台名稱.Trim & "【" & by平台顧客帳號.Trim & "】"
                                                    ' Rewrites the stored C20 to the bracketed form so
                                                    ' the first query finds this customer directly next
                                                    ' time. Replace changes every occurrence, and the
                                                    ' saved text is the trimmed C20.
                                                    mv = mv.Replace(by平台名稱.Trim & by平台顧客帳號.Trim, by平台名稱.Trim & "【" & by平台顧客帳號.Trim & "】")
                                                    sqlstr = " update TBA037 set C20 =" & DB.sqlstr(mv, False) & " Where A01=" & DB.sqlstr(PuC01, False)
                                                    DB.objCmd.CommandText = sqlstr
                                                    DB.objCmd.ExecuteNonQuery()
                                                    Exit For
                                                End If
                                            Catch ex As Exception

                                            End Try
                                        End If

                                    Next
                                ' Non-shopee imports take the first matching row's A01, with no
                                ' end-of-text check, and by_leaddflag stays True.
                                Case Else
                                    PuC01 = mydt1.Rows(0)("A01") & ""
                            End Select
                        End If
                    End If
                Else
                    ' Without platform data the checks run as a cascade, each only if the previous
                    ' found nothing: C02 built by fun_TQL.Ft_Like from by_s18, with C08 or C09
                    ' equal to the raw phone. Then the same with the normalised phone, then C02
                    ' with C07 equal to by_s20.
                    If PuC01.Trim = "" AndAlso by_s19.Trim <> "" Then
                        sqlstr = " select A01 from TBA037 where " & fun_TQL.Ft_Like(DB, " ", "C02", by_s18.Trim) & " and (C08={0} or C09={0})"
                        sqlstr = String.Format(sqlstr, DB.sqlstr(by_手機載具號碼_Tel1, False))
                        PuC01 = DB.GetData(DB, sqlstr, False)
                    End If
                    If PuC01.Trim = "" AndAlso by_s19.Trim <> "" Then
                        sqlstr = " select A01 from TBA037 where " & fun_TQL.Ft_Like(DB, " ", "C02", by_s18.Trim) & " and (C08={0} or C09={0})"
                        sqlstr = String.Format(sqlstr, DB.sqlstr(by_手機載具號碼_手機, False))
                        PuC01 = DB.GetData(DB, sqlstr, False)
                    End If
                    If PuC01.Trim = "" AndAlso by_s20.Trim <> "" Then
                        sqlstr = " select A01 from TBA037 where " & fun_TQL.Ft_Like(DB, " ", "C02", by_s18.Trim) & " and C07={0}"
                        sqlstr = String.Format(sqlstr, DB.sqlstr(by_s20.Trim, False))
                        PuC01 = DB.GetData(DB, sqlstr, False)
                    End If
                End If
                ' A found customer number is written to the order header keyed only by A01 =
                ' TxtA01. When nothing is found, PuC01 stays blank and the creation branch below
                ' runs.
                by_s29 = PuC01     '顧客編號
                If by_s29.Trim <> "" Then
                    sqlstr = " update TBB009L set C04 =" & DB.sqlstr(by_s29, False) & " Where A01=" & DB.sqlstr(by_s30, False)
                    DB.objCmd.CommandText = sqlstr
                    DB.objCmd.ExecuteNonQuery()
                End If
            Else
                ' A given customer number skips the lookup and the TBB009L update here. OrderIn
                ' already stores TxtC04 in the header's C04.
                PuC01 = by_s29.Trim
            End If
            ' No customer was resolved, so a new TBA037 row is created and the method returns True
            ' right after inserting it.
            If PuC01.Trim = "" Then
                ' Sorting on the last 12 characters, left-padded with zeros, makes string order
                ' follow numeric order for ids of up to 12 digits. The top row is therefore the
                ' largest numeric A01 accepted by fun_TQL.Ft_Isnumeric.
                sqlstr = "select Top 1 A01 from TBA037 where 1=1 and " + fun_TQL.Ft_Isnumeric(DB, "A01", True) + " order by right('000000000000'+rtrim(right(A01,12)),12) desc"
                PuC01 = DB.GetData(DB, sqlstr, False)
                If PuC01.Trim = "" Then
                    ' The first customer ever created gets "00001".
                    PuC01 = "00001"
                Else '取最後一個序號+1
                    Dim textlen As Integer = 12
                    Dim nowtextlen As Integer = 0
                    Dim nowlen As Integer = PuC01.Trim.Length
                    ' Worked case: the last id "00042" has length 5. Right(...,12) gives "00042",
                    ' CDbl gives 42, and adding 1 gives 43. Fun_Days.AddZero receives "43" with
                    ' width 5.
                    PuC01 = Fun_Days.AddZero(CStr(CDbl(Microsoft.VisualBasic.Right(PuC01.Trim, textlen - nowtextlen)) + 1), nowlen - nowtextlen)
                End If
                ' 61 columns, A01 then C01 through C60. The values below are positional, so adding
                ' a column means inserting its value at the same position.
                Dim fldlist As String
                fldlist = "A01,C01,C02,C03,C04,C05,C06,C07,C08,C09,C10,C11,C12,C13,C14,"
                fldlist = fldlist + "C15,C16,C17,C18,C19,C20,C21,C22,C23,C24,C25,C26,C27,C28,C29,"
                fldlist = fldlist + "C30,C31,C32,C33,C34,C35,C36,C37,C38,C39,C40,C41,C42,C43,C44,C45,"
                fldlist = fldlist + "C46,C47,C48,C49,C50,C51,C52,C53,C54,C55,C56,C57,C58,C59,"
                fldlist = fldlist + "C60"
                sqlstr = " insert into TBA037 (" + fldlist + ") values ("
                ' Value positions: A01 new id, C02 by_s18, C07 by_s20, C08 normalised phone, C14
                ' by_s16, C15 by_s13, C19 by_s54, C20 by_ps1, C26/C27 Fun_Days.Cdays, C31 by_s12.
                ' The same columns are written by the refresh updates, so both paths store each
                ' field in the same place.
                sqlstr = sqlstr & DB.sqlstr(PuC01, False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(by_s18.Trim, False))
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(by_s20.Trim, False))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(by_手機載具號碼_手機, False))
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(by_s16.Trim, False))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(by_s13.Trim, False))
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(by_s54.Trim, False))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(by_ps1.Trim, False))
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr(Fun_Days.Cdays, False) & ","
                sqlstr = sqlstr & DB.sqlstr(Fun_Days.Cdays, False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(by_s12.Trim, False))
                ' C32 is "Y" when the caller passes leadd False, and blank otherwise.
                If leadd = False Then
                    sqlstr = sqlstr & DB.sqlstr("Y", False) & "" & ","
                Else
                    sqlstr = sqlstr & DB.sqlstr("", False) & "" & ","
                End If
                sqlstr = sqlstr & DB.sqlstr(Fun_Days.Cdays, False) & "" & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & "" & ","
                ' The second argument of DB.sqlstr is True wherever a numeric column gets a
                ' number. Here C35 is 0, and C48 to C51 below follow the same form.
                sqlstr = sqlstr & DB.sqlstr(0, True) & "" & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & "" & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & "" & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & "" & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & "" & ","
                ' Continues the mapping: C40 by_ps2, C43 by_s55 (TxtC55), C44 by_s56 (TxtC56), C45
                ' by_s59.
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(by_ps2.Trim, False))
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr("", False) & ","
                sqlstr = sqlstr & DB.sqlstr(by_s55, False) & ","
                sqlstr = sqlstr & DB.sqlstr(by_s56, False) & ","
                sqlstr = sqlstr & DB.sqlstr(by_s59, False) & ","
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr("", False))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr("", False))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr("0", True))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr("0", True))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr("0", True))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr("0", True))
                ' C52 and C53 take Fun_Days.ctime5, and C54 and C55 take the login user.
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(Fun_Days.ctime5, False))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(Fun_Days.ctime5, False))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(by_sloginuser, False))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(by_sloginuser, False))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr("", False))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr("", False))
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr("", False))
                ' C59 holds the carrier after the "/" check, and C60, the last column, is blank.
                sqlstr = sqlstr & String.Format("{0},", DB.sqlstr(by_s載具號碼, False))
                sqlstr = sqlstr & String.Format("{0})", DB.sqlstr("", False))
                DB.objCmd.CommandText = sqlstr
                DB.objCmd.ExecuteNonQuery()
                by_s29 = PuC01     '顧客編號
                ' Links the new customer to the order header, the same way as for a found
                ' customer.
                sqlstr = " update TBB009L set C04 =" & DB.sqlstr(by_s29, False) & " Where A01=" & DB.sqlstr(by_s30, False)
                DB.objCmd.CommandText = sqlstr
                DB.objCmd.ExecuteNonQuery()
                ' Returning here skips the refresh, because the new row already holds the form
                ' values.
                Return True
            End If

            ' Refresh: each non-blank form value overwrites its customer column, and blank values
            ' leave the stored data alone. All updates go into strOrder and run as one batch.
            If by_leaddflag = True Then
                strOrder.Clear()
                If by_ps1.Trim <> "" Then
                    sqlstr = " update TBA037 set C20 =" & DB.sqlstr(by_ps1, False) & " Where A01=" & DB.sqlstr(by_s29, False)
                    strOrder.AppendLine(sqlstr)
                End If
                If by_ps2.Trim <> "" Then
                    sqlstr = " update TBA037 set C40 =" & DB.sqlstr(by_ps2, False) & " Where A01=" & DB.sqlstr(by_s29, False)
                    strOrder.AppendLine(sqlstr)
                End If
                If by_s18.Trim <> "" Then
                    sqlstr = " update TBA037 set C02 =" & DB.sqlstr(by_s18, False) & " Where A01=" & DB.sqlstr(by_s29, False)
                    strOrder.AppendLine(sqlstr)
                End If
                If by_s19.Trim <> "" Then
                    ' C08 gets the normalised phone when a lookup ran, and the raw phone when
                    ' TxtC04 supplied the customer.
                    sqlstr = " update TBA037 set C08 =" & DB.sqlstr(by_手機載具號碼_手機, False) & " Where A01=" & DB.sqlstr(by_s29, False)
                    strOrder.AppendLine(sqlstr)
                End If
                If by_s20.Trim <> "" Then
                    sqlstr = " update TBA037 set C07 =" & DB.sqlstr(by_s20, False) & " Where A01=" & DB.sqlstr(by_s29, False)
                    strOrder.AppendLine(sqlstr)
                End If
                If by_s12.Trim <> "" Then
                    sqlstr = " update TBA037 set C31 =" & DB.sqlstr(by_s12, False) & " Where A01=" & DB.sqlstr(by_s29, False)
                    strOrder.AppendLine(sqlstr)
                End If
                If by_s13.Trim <> "" Then

                    by_message = Fun_Days.Trim(by_s13 & "")
                    by_message = by_message.Replace(vbCrLf, "")

                    sqlstr = " update TBA037 set C15 =" & DB.sqlstr(by_s13, False) & " Where A01=" & DB.sqlstr(by_s29, False)
                    strOrder.AppendLine(sqlstr)
                End If
                If by_s16.Trim <> "" Then
                    sqlstr = " update TBA037 set C14 =" & DB.sqlstr(by_s16, False) & " Where A01=" & DB.sqlstr(by_s29, False)
                    strOrder.AppendLine(sqlstr)
                End If
                If by_s55.Trim <> "" Then
                    sqlstr = " update TBA037 set C43 =" & DB.sqlstr(by_s55, False) & " Where A01=" & DB.sqlstr(by_s29, False)
                    strOrder.AppendLine(sqlstr)
                End If
                If by_s56.Trim <> "" Then
                    sqlstr = " update TBA037 set C44 =" & DB.sqlstr(by_s56, False) & " Where A01=" & DB.sqlstr(by_s29, False)
                    strOrder.AppendLine(sqlstr)
                End If
                If by_s59.Trim <> "" Then
                    sqlstr = " update TBA037 set C45 =" & DB.sqlstr(by_s59, False) & " Where A01=" & DB.sqlstr(by_s29, False)
                    strOrder.AppendLine(sqlstr)
                End If
                If by_s54.Trim <> "" Then
                    sqlstr = " update TBA037 set C19 =" & DB.sqlstr(by_s54, False) & " Where A01=" & DB.sqlstr(by_s29, False)
                    strOrder.AppendLine(sqlstr)
                End If
                If by_s載具號碼.Trim <> "" Then
                    sqlstr = " update TBA037 set C59 =" & DB.sqlstr(by_s載具號碼, False) & " Where A01=" & DB.sqlstr(by_s29, False)
                    strOrder.AppendLine(sqlstr)
                End If
                ' The batch runs only if at least one field produced an update.
                If strOrder.Length > 0 Then
                    fun_TQL.Exec_SqlMSAC(DB, strOrder, False, Nothing)
                End If
            End If
        Catch ex As Exception
            ' Statements executed before the failure, such as the TBB009L update, were already
            ' sent when control reaches here.
            referrmsg = Err.Description
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Only myDataFlag = 1 writes anything: it generates an order number, returns it in cNo and
    ''' ref訂單單號, and inserts the TBB009L header. Any other flag returns True with both outputs
    ''' blank. A shopee-marked order whose C89 already exists fails with a message.
    ''' </summary>
    Function OrderIn(ByRef formd As cs_ordersave, ByRef DB As ClassDB, ByRef myDataFlag As Int16, ByRef cNo As String, ByRef add1 As String, ByRef ref訂單單號 As String, ByVal by_sloginuser As String, ByRef referrmsg As String) As Boolean

        ' Outputs are cleared first, so on failure or with no insert the caller sees blank
        ' numbers.
        cNo = ""
        ref訂單單號 = ""
        referrmsg = ""
        Dim Sqlstr As String = ""
        Dim by_s01 As String = ""
        Dim by_s02 As String = ""
        Dim by_s03 As String = ""
        Dim by_s04 As String = ""
        Dim by_s05 As String = ""
        Dim by_s06 As String = ""
        Dim by_s07 As String = ""
        Dim by_s08 As String = ""
        Dim by_s09 As String = ""
        Dim by_s10 As String = ""
        Dim by_s11 As String = ""
        Dim by_s12 As String = ""
        Dim by_s13 As String = ""
        Dim by_s14 As String = ""
        Dim by_s15 As String = ""
        Dim by_s16 As String = ""
        Dim by_s17 As String = ""
        Dim by_s18 As String = ""
        Dim by_s19 As String = ""
        Dim by_s20 As String = ""
        Dim by_s21 As String = ""
        Dim by_s22 As String = ""
        Dim by_s23 As String = ""
        Dim by_s24 As String = ""
        Dim by_s25 As String = ""
        Dim by_s31 As String = ""
        Dim by_s32 As String = ""
        Dim by_s33 As String = ""
        Dim by_s34 As String = ""
        Dim by_s35 As String = ""
        Dim by_s40 As String
        Dim by_s47 As String = ""
        Dim by_s48 As String = ""
        Dim by_s49 As String = "0"
        Dim by_s53 As String = ""
        Dim by_s54 As String = ""
        Dim by_s55 As String = ""
        Dim by_s56 As String = ""
        Dim by_s59 As String = ""
        Dim by_s60 As String = "0"
        Dim by_s61 As String = ""
        Dim by_s62 As String = ""
        Dim by_s64 As String = ""
        Dim by_s71 As String = ""
        Dim by_bonusflag As String = ""
        Dim by_viptype As String = ""
        Dim by_A02 As String = ""

        ' Form field names mostly mirror header columns (TxtC37 to C37, txtC46 to C46, TxtC49 to
        ' C49). The money fields pass through fun_App1.CDBL_X before being written as numbers.
        by_s01 = formd.TxtA01 '單號
        by_s02 = formd.ComboA02 '單別
        by_s03 = formd.TxtC01 '客戶代號
        by_s04 = formd.TxtC02 '客戶中文名
        by_s05 = formd.TxtC03 '付款方式代號 
        by_s06 = formd.TxtC04 '顧客編號
        by_s07 = formd.ComboC05
        by_s08 = fun_App1.CDBL_X(formd.TxtC13) '未稅銷售額
        by_s09 = fun_App1.CDBL_X(formd.TxtC15)
        by_s10 = formd.TxtC24 '客戶單號
        by_s11 = fun_App1.CDBL_X(formd.TxtC35)
        by_s12 = fun_App1.CDBL_X(formd.TxtC36)
        by_s13 = formd.TxtC37
        by_s14 = formd.TxtC38
        by_s15 = formd.TxtC39
        by_s16 = formd.TxtC40
        by_s17 = formd.TxtC41
        by_s18 = formd.txtC42
        by_s19 = fun_App1.CDBL_X(formd.txtC46)
        by_s20 = formd.TxtC49 '收件人
        by_s21 = formd.TxtC50
        by_s22 = formd.TxtC51
        by_viptype = formd.ComboC52
        by_s23 = fun_App1.CDBL_X(formd.Txttax1) '稅額
        by_s24 = fun_App1.CDBL_X(formd.Txttax2) '總計
        by_s25 = formd.TxtC59
        by_bonusflag = formd.TxtC60
        by_s53 = formd.txtC72
        by_s54 = formd.txtC73
        by_s71 = "0"
        by_s31 = formd.TxtC62
        by_s32 = String.Concat(formd.ComboC63, "")
        by_s40 = ""
        ' Reads a day count from TBA001WH.C173 for the ComboC63 value. This lookup and the date
        ' arithmetic sit outside the Try, so their exceptions reach the caller instead of
        ' referrmsg.
        Sqlstr = String.Format(" select C173 from TBA001WH where A01={0}", DB.sqlstr(by_s32, False))
        by_s40 = fun_App1.CDBL_X(DB.GetData(DB, Sqlstr, False))
        ' Worked case: C173 = 30 makes by_s47 the date 30 days after Fun_Days.Cdays, formatted
        ' yyyy/MM/dd. It is stored in C68.
        by_s47 = Fun_Days.FormatDay(Convert.ToDateTime(Fun_Days.Cdays).AddDays(by_s40), "yyyy/MM/dd") '下次結帳日
        by_s55 = formd.LabelC46
        ' DB.PuC21 comes from the connection object, not the form, and goes to C67.
        by_s56 = DB.PuC21
        by_s59 = formd.txtC70
        by_s60 = formd.TxtC77
        by_s61 = Fun_Days.Trim(formd.TxtC86)
        by_s62 = Fun_Days.Trim(formd.TxtC87)
        by_s64 = Fun_Days.Trim(formd.TxtC89)
        Dim myDT32 As DataTable
        Dim Sqlstr_chk As String
        Try
            ' When a customer number is given, by_s10 (C24) is replaced by that customer's
            ' TBA037.C01. If no row matches, it becomes blank.
            If by_s06.Trim <> "" Then
                Sqlstr = " select C01 from TBA037 "
                Sqlstr += String.Format(" where A01={0}", DB.sqlstr(by_s06, False))
                by_s10 = Fun_Days.Trim(DB.GetData(DB, Sqlstr, False) & "")
            End If
            If myDataFlag = 1 Then
                '-產生單號
                cNo = Fun_Days.NumberMY(DB, "TBB009L", "A01", by_s03, False)
                by_s01 = cNo
                ref訂單單號 = by_s01
                ' 82 columns. The values below are positional and must stay in this order.
                Sqlstr = " insert into TBB009L (A01,A02,C01,C02,C03,C04,C05,C10,C11,C12,C13,C14,C15,C23,C24,C25,C26,C27,C30,"
                Sqlstr += "C31,C32,C33,C34,C35,C36,C37,C38,C39,C40,C41,C42,C43,C44,C45,C46,C47,C48,C49,C50,C51,C52,C53,C54,"
                Sqlstr += "C55,C56,C57,C58,C59,C60,C61,C62,C63,C64,C65,C66,C67,C68,C69,C70,C71,C72,C73,C74,C75,C76,C77,C78,C79,C80,C81,C82,C83,C84,C85,"
                Sqlstr += "C86,C87,C88,C89,C90,C91,C92,C93) values ("
                Sqlstr &= DB.sqlstr(cNo, False) & ","
                ' A02 is always "A". OrderIn_DtillUpdate filters TBB009L by ComboA02, so its
                ' totals reach this header only when that combo holds "A".
                Sqlstr &= DB.sqlstr("A", False) & ","
                Sqlstr &= DB.sqlstr(by_s03, False) & ","
                Sqlstr &= DB.sqlstr(by_s04, False) & ","
                Sqlstr &= DB.sqlstr(by_s05, False) & ","
                Sqlstr &= DB.sqlstr(by_s06, False) & ","
                Sqlstr &= DB.sqlstr(by_s07, False) & ","
                ' C10 to C15 start at 0. OrderIn_DtillUpdate later fills C10, C11 and C15 from the
                ' detail sums.
                Sqlstr &= DB.sqlstr(0, True) & ","
                Sqlstr &= DB.sqlstr(0, True) & ","
                Sqlstr &= DB.sqlstr(0, True) & ","
                Sqlstr &= DB.sqlstr(0, True) & ","
                Sqlstr &= DB.sqlstr(0, True) & ","
                Sqlstr &= DB.sqlstr(0, True) & ","
                Sqlstr &= DB.sqlstr(by_sloginuser, False) & ","
                Sqlstr &= DB.sqlstr(by_s10, False) & ","
                Sqlstr &= DB.sqlstr(0, True) & ","
                Sqlstr &= DB.sqlstr(0, True) & ","
                Sqlstr &= DB.sqlstr("", False) & ","
                Sqlstr &= DB.sqlstr(0, True) & ","
                ' C31 gets the tax and C32 the total, both numeric. C35 and C36 below take TxtC35
                ' and TxtC36, which feed the C15 total formula later.
                Sqlstr &= DB.sqlstr(by_s23, True) & ","
                Sqlstr &= DB.sqlstr(by_s24, True) & ","
                Sqlstr &= DB.sqlstr("", False) & ","
                Sqlstr &= DB.sqlstr("", False) & ","
                Sqlstr &= DB.sqlstr(by_s11, True) & ","
                Sqlstr &= DB.sqlstr(by_s12, True) & ","
                Sqlstr &= DB.sqlstr(by_s13, False) & ","
                Sqlstr &= DB.sqlstr(by_s14, False) & ","
                Sqlstr &= DB.sqlstr(by_s15, False) & ","
                Sqlstr &= DB.sqlstr(by_s16, False) & ","
                Sqlstr &= DB.sqlstr(by_s17, False) & ","
                Sqlstr &= DB.sqlstr(by_s18, False) & ","
                Sqlstr &= DB.sqlstr("", False) & ","
                Sqlstr &= DB.sqlstr("0", True) & ","
                ' C44 is 0 and C45 is the text "1". C46 gets txtC46 as a number, and C47 gets
                ' LabelC46.
                Sqlstr &= DB.sqlstr("1", False) & ","
                Sqlstr &= DB.sqlstr(by_s19, True) & ","
                Sqlstr &= DB.sqlstr(by_s55, False) & ","
                Sqlstr &= DB.sqlstr("", False) & ","
                Sqlstr &= DB.sqlstr(by_s20, False) & ","
                Sqlstr &= DB.sqlstr(by_s21, False) & ","
                Sqlstr &= DB.sqlstr(by_s22, False) & ","
                Sqlstr &= DB.sqlstr(by_viptype, False) & ","
                Sqlstr &= DB.sqlstr("", False) & ","
                Sqlstr &= DB.sqlstr("", False) & ","
                Sqlstr &= DB.sqlstr("", False) & ","
                Sqlstr &= DB.sqlstr("", False) & ","
                Sqlstr &= DB.sqlstr("", False) & ","
                Sqlstr &= DB.sqlstr("0", True) & ","
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s25, False))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_bonusflag, False))
                Sqlstr += String.Format("{0},", DB.sqlstr("0", True))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s31, False))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s32, False))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s33, False))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s34, False))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s35, False))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s56, False))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s47.Trim, False))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s48, False))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s59, False))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s49, True))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s53, False))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s54, False))
                Sqlstr += String.Format("{0},", DB.sqlstr("", False))
                Sqlstr += String.Format("{0},", DB.sqlstr("", False))
                Sqlstr += String.Format("{0},", DB.sqlstr("", False))
                Sqlstr += String.Format("{0},", DB.sqlstr(by_s60, True))
                Sqlstr += String.Format("{0},", DB.sqlstr("", False))
                Sqlstr += String.Format("{0},", DB.sqlstr("0", True))
                Sqlstr += String.Format("{0},", DB.sqlstr("0", True))
                Sqlstr += String.Format("{0},", DB.sqlstr("", False))
                Sqlstr += String.Format("{0},", DB.sqlstr("", False))
                Sqlstr += String.Format("{0},", DB.sqlstr("", False))
                Sqlstr += String.Format("{0},", DB.sqlstr("", False))
                Sqlstr += String.Format("{0}", DB.sqlstr("0", True))
                ' C86 and C87 carry TxtC86 and TxtC87, C89 carries TxtC89, and C90 is fixed at
                ' "00001". The duplicate check below reads C86 and C89.
                Sqlstr += String.Format(",{0}", DB.sqlstr(by_s61, False))
                Sqlstr += String.Format(",{0}", DB.sqlstr(by_s62, False))
                Sqlstr += String.Format(",{0}", DB.sqlstr("", False))
                Sqlstr += String.Format(",{0}", DB.sqlstr(by_s64, False))
                Sqlstr += String.Format(",{0}", DB.sqlstr("00001", False))
                Sqlstr += String.Format(",{0}", DB.sqlstr("", False))
                Sqlstr += String.Format(",{0}", DB.sqlstr("0", True))
                Sqlstr += String.Format(",{0}", DB.sqlstr("0", True))
                Sqlstr += ")"
                ' The duplicate check runs after the insert text is built but before it executes.
                ' Only rows whose C86 matches one of the three shopee patterns count.
                myDT32 = New DataTable
                Sqlstr_chk = " select top 1 A01 from TBB009L"
                Sqlstr_chk += String.Format(" where C89 = {0}", DB.sqlstr(by_s64, False))
                ' A blank C89 never matches, so orders without that number skip the check.
                Sqlstr_chk += " and C89<>''"
                ' fun_TQL.Ft_Like receives the connectors "And(" and "or", and the closing ")" is
                ' appended by hand. The three patterns must stay together inside those
                ' parentheses.
                Sqlstr_chk += fun_TQL.Ft_Like(DB, "And(", "C86", "shopee")
                Sqlstr_chk += fun_TQL.Ft_Like(DB, "or", "C86", "shopee_")
                Sqlstr_chk = Sqlstr_chk + fun_TQL.Ft_Like(DB, "or", "C86", "shopee_API") & ") "
                myDT32 = DB.GetDataTable(DB, Sqlstr_chk, by_A02)
                ' by_A02 receives GetDataTable's error text. A failed query aborts the save rather
                ' than being read as "no duplicate".
                If by_A02.Trim <> "" Then
                    ' Err.Raise(1) keeps the Description set just before it, so the Catch copies
                    ' this message into referrmsg.
                    Err.Description = by_A02
                    Err.Raise(1)
                End If
                If myDT32.Rows.Count >= 1 Then
                    Err.Description = "編號:" & by_s64 & " 已建立。"
                    Err.Raise(1)
                End If
                '-正式寫入資料
                DB.objCmd.CommandText = Sqlstr
                ' Reached only when neither the query error nor the duplicate check fired.
                DB.objCmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            referrmsg = Err.Description
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Rebuilds the detail lines of order TxtA01 / ComboA02 from mydt2 (into TBB010L) and mydt3
    ''' (into TBB011L, or into mydt4 when C17 is set). It stages rows in three temporary tables,
    ''' validates items and stock, then deletes and reinserts the real rows. It recomputes
    ''' TBB009L.C10, C11 and C15 and drops the temp tables. mydt4 is cleared and refilled as a side
    ''' effect.
    ''' </summary>
    Function OrderIn_DtillUpdate(ByRef formd As cs_ordersave, ByRef DB As ClassDB, ByRef mydt2 As DataTable, ByRef mydt3 As DataTable, ByRef mydt4 As DataTable, ByVal by_sloginuser As String, ByRef referrmsg As String) As Boolean
        Dim sqlstr As String
        Dim strOrder As StringBuilder
        Dim myDataTable As DataTable
        Dim Sqlstr_kind As String = ""
        sqlstr = ""
        Dim MaxNo As Integer
        Dim MaxNo2 As Integer
        Dim MaxNo3 As Integer
        Dim byTotalAmt1 As Double
        Dim byTotalAmt2 As Double
        Dim byTotalAmt3 As Double
        Dim byTotalAmt4 As Double
        Dim bystring As String
        Dim ByHaveOrderitem As Boolean
        Dim ByHaveOrderitem_youhui As Boolean
        Dim ByHaveOrderitem_Itme61 As Boolean
        Dim ByHaveOrderitem_youhui1 As Boolean
        ' by_s30 (TxtA01, the order number) and by_s55 (ComboA02) key every row written here and
        ' the TBB009L totals update.
        Dim by_s00 As String = formd.TxtC13
        Dim by_s01 As String
        Dim by_s02 As String
        Dim by_s03 As String
        Dim by_s04 As String
        Dim by_s05 As String
        Dim by_s06 As String
        Dim by_s07 As String
        Dim by_s08 As String = fun_App1.CDBL_X(formd.Txttax1)
        Dim by_s09 As String = fun_App1.CDBL_X(formd.Txttax2)
        Dim by_s10 As String
        Dim by_s11 As String
        Dim by_s12 As String
        Dim by_s13 As String
        Dim by_s14 As String
        Dim by_s15 As String
        Dim by_s18 As String
        Dim by_s19 As String
        Dim by_s20 As String
        Dim by_s25 As String
        Dim by_s26 As String
        Dim by_s29 As String
        Dim by_s30 As String
        Dim by_s40 As String
        Dim by_s55 As String
        Dim by_s63 As String
        Dim by_ps1 As String
        Dim by_ps2 As String
        Dim by_A03 As String
        Dim by_err60 As String
        '----------------------------
        by_s01 = formd.txtC46
        by_s02 = formd.TxtC35
        by_s03 = formd.TxtC36
        '----------------
        by_s10 = formd.TxtC15
        by_s25 = formd.TxtC25
        by_s26 = formd.TxtC26
        '---------------
        by_s04 = formd.TxtC01
        by_s05 = formd.TxtC03
        by_s06 = formd.ComboC05
        by_s07 = formd.ComboC52
        by_s55 = formd.ComboA02
        by_s63 = formd.ComboC63
        '------------------


        by_s11 = formd.TxtC37
        by_s12 = formd.TxtC38
        by_s13 = formd.TxtC39
        by_s14 = formd.TxtC40
        by_s15 = formd.TxtC41
        '----------------------
        by_s18 = formd.TxtC49
        by_s19 = formd.TxtC50
        by_s20 = formd.TxtC51
        by_s29 = formd.TxtC04
        by_s10 = formd.TxtC15
        by_s30 = formd.TxtA01
        by_s40 = formd.TxtC24
        '-----------------
        by_ps1 = formd.txtPS
        by_ps2 = formd.txtPS1
        '-----------
        MaxNo = 1
        MaxNo2 = 1
        MaxNo3 = 1

        myDataTable = New DataTable
        ByHaveOrderitem_youhui = False

        strOrder = New StringBuilder

        ByHaveOrderitem_youhui1 = False
        ByHaveOrderitem_Itme61 = False
        byTotalAmt1 = 0
        byTotalAmt2 = 0

        byTotalAmt4 = 0
        byTotalAmt3 = 0
        '-----------------
        bystring = ""
        ByHaveOrderitem = False
        by_A03 = ""
        '--------------------------------------
        Try
            ' SELECT ... INTO ... WHERE 1=0 creates empty temporary tables with the real tables'
            ' column types. The statement fails if a table of that name still exists, which is why
            ' every exit drops them.
            strOrder.Clear()
            sqlstr = " select "
            sqlstr += "A01,A02,A03,C01,C02,C03,C04,C05,C07,C09,C10,"
            sqlstr += "C11,C12,C13,C14,C15,C17,C18,C19,C20,C21,C22,C23,C24"
            ' fun_TQL.Ft_Tb turns the base name into the table name for DB.PubDBType. Every later
            ' reference goes through the same call so the names agree.
            sqlstr += " into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB010LTemp")
            sqlstr += " from TBB010L where 1=0 "
            strOrder.AppendLine(sqlstr)
            '---TBB011L
            sqlstr = " select "
            sqlstr += "A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C10,"
            sqlstr += "C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,C23,C24,C25"
            sqlstr += " into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB011LTemp")
            sqlstr += " from TBB011L where 1=0 "
            strOrder.AppendLine(sqlstr)
            '---TBB011LGR
            sqlstr = " select "
            sqlstr += "A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C10,"
            sqlstr += "C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,C23,C24,C25"
            sqlstr += " into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB011LGRTemp")
            sqlstr += " from TBB011LGR where 1=0 "
            strOrder.AppendLine(sqlstr)
            fun_TQL.Exec_SqlMSAC(DB, strOrder, False, Nothing)
            strOrder.Clear()
            '---------------------------------------
            MaxNo = 1
            ' Only rows with a non-blank C01 are staged. Rows C01 "X", "", "Y" get A03 1 and 2, so
            ' the numbering has no gaps.
            For i As Int32 = 0 To mydt2.Rows.Count - 1
                If Fun_Days.Trim(mydt2.Rows(i)("C01") & "") <> "" Then
                    sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB010LTemp")
                    sqlstr += " (A01,A02,A03,C01,C02,C03,C04,C05,C07,C09,C10,"
                    sqlstr += "C11,C12,C13,C14,C15,C17,C18,C19,C20,C21,C22,C23,C24) values ("
                    sqlstr &= DB.sqlstr(by_s30, False) & ","
                    sqlstr &= DB.sqlstr(by_s55, False) & ","
                    sqlstr &= DB.sqlstr(MaxNo, True) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C01") & "", False) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C02") & "", True) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C03") & "", True) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C04") & "", False) & ","
                    sqlstr &= DB.sqlstr("", False) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C07") & "", True) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C09") & "", False) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C10") & "", False) & ","
                    sqlstr &= DB.sqlstr("", False) & ","
                    sqlstr &= DB.sqlstr("", False) & ","
                    sqlstr &= DB.sqlstr("", False) & ","
                    ' Column C14 of TBB010L takes the grid's G1Flag column. C05 and C11 to C13 are
                    ' written blank.
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("G1Flag") & "", False) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C15") & "", False) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C17") & "", False) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C18") & "", False) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C19") & "", False) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C20") & "", False) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C21") & "", True) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C22") & "", True) & ","
                    sqlstr &= DB.sqlstr(mydt2.Rows(i)("C23") & "", True) & ","
                    sqlstr &= DB.sqlstr("", False) & ")"
                    strOrder.AppendLine(sqlstr)
                    If Fun_Days.Trim(mydt2.Rows(i)("C15") & "") <> "" Then
                        ByHaveOrderitem = True
                    End If
                    MaxNo = MaxNo + 1
                    ' Set for any staged line. Checked after the mydt4 step to reject a save with
                    ' no lines.
                    ByHaveOrderitem_youhui = True
                End If
            Next
            MaxNo2 = 1
            ' Rows whose C17 is filled are routed into mydt4 instead of TBB011LTemp, and mydt4 is
            ' cleared first so a second call does not accumulate rows.
            mydt4.Clear()
            For i As Int32 = 0 To mydt3.Rows.Count - 1
                If Fun_Days.Trim(mydt3.Rows(i)("C01") & "") <> "" Then
                    If Fun_Days.Trim(mydt3.Rows(i)("C17") & "") = "" Then
                        ' Collects quoted item codes, each followed by a comma, for the item check
                        ' below.
                        bystring = bystring & DB.sqlstr(mydt3.Rows(i)("C01"), False) & ","
                        sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "TBB011LTemp")
                        sqlstr += " (A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C10,"
                        sqlstr += "C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,C23,C24,C25) values ("
                        sqlstr &= DB.sqlstr(by_s30, False) & ","
                        sqlstr &= DB.sqlstr(by_s55, False) & ","
                        sqlstr &= DB.sqlstr(MaxNo2, True) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C01") & "", False) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C02") & "", True) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C03") & "", True) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C04") & "", True) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C05") & "", False) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C06") & "", True) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C07") & "", False) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C08") & "", False) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C10") & "", False) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C11") & "", False) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C12") & "", False) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C13") & "", False) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C14") & "", True) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C15") & "", True) & ","
                        sqlstr &= DB.sqlstr(mydt3.Rows(i)("C16") & "", True) & ","
                        ' C17 is written blank, which these rows already are, and C18 takes
                        ' G2Flag. C04 is the column summed into header C10.
                        sqlstr += String.Format("{0},", DB.sqlstr("", False))
                        sqlstr += String.Format("{0},", DB.sqlstr(mydt3.Rows(i)("G2Flag") & "", False))
                        sqlstr += String.Format("{0},", DB.sqlstr(mydt3.Rows(i)("C19") & "", False))
                        sqlstr += String.Format("{0},", DB.sqlstr(mydt3.Rows(i)("C20") & "", False))
                        sqlstr += String.Format("{0},", DB.sqlstr(mydt3.Rows(i)("C21") & "", False))
                        sqlstr += String.Format("{0},", DB.sqlstr(mydt3.Rows(i)("C22") & "", False))
                        sqlstr += String.Format("{0},", DB.sqlstr(mydt3.Rows(i)("C23") & "", False))
                        sqlstr += String.Format("{0},", DB.sqlstr(mydt3.Rows(i)("C24") & "", True))
                        sqlstr += String.Format("{0})", DB.sqlstr(mydt3.Rows(i)("C25") & "", True))
                        strOrder.AppendLine(sqlstr)
                        If Fun_Days.Trim(mydt3.Rows(i)("C10") & "") <> "" Then
                            ByHaveOrderitem = True
                        End If
                        MaxNo2 = MaxNo2 + 1
                        ByHaveOrderitem_youhui = True
                    Else
                        ' G2Flag becomes mydt4's C18, just as it becomes C18 for staged rows.
                        Dim myrow As DataRow = mydt4.NewRow
                        myrow("C01") = mydt3.Rows(i)("C01") & ""
                        myrow("C02") = mydt3.Rows(i)("C02") & ""
                        myrow("C03") = mydt3.Rows(i)("C03") & ""
                        myrow("C04") = mydt3.Rows(i)("C04") & ""
                        myrow("C05") = mydt3.Rows(i)("C05") & ""
                        myrow("C06") = mydt3.Rows(i)("C06") & ""
                        myrow("C13") = mydt3.Rows(i)("C13") & ""
                        myrow("C18") = mydt3.Rows(i)("G2Flag") & ""
                        ' C22 is copied only when mydt4's IndexOf reports it above position 0.
                        If mydt4.Columns.IndexOf("C22") > 0 Then myrow("C22") = mydt3.Rows(i)("C22") & ""
                        ' InsertAt 0 places each row first, so mydt4 ends up in reverse order of
                        ' mydt3.
                        mydt4.Rows.InsertAt(myrow, 0)
                    End If

                End If
            Next
            '判斷是否為庫存帳，或非庫存帳
            If bystring.Trim <> "" Then
                ' Drops the trailing comma: "'A','B'," becomes "'A','B'".
                bystring = bystring.Substring(0, bystring.Length - 1)
                ' Non-blank text from fun_App5.fun_chackItemNotGRItem aborts the save with that
                ' text. The check runs only when at least one line went to TBB011LTemp.
                by_err60 = fun_App5.fun_chackItemNotGRItem(DB, bystring)
                If by_err60.Trim <> "" Then
                    Err.Description = by_err60
                    Err.Raise(1)
                End If
            End If
            '-----------------------------------------------------------------
            fun_App5.OrderIn_DtillUpdate_mydt4_ALL_TEST(DB, by_s30, by_s55, "LGR", "L", "L", ByHaveOrderitem_youhui, MaxNo, MaxNo2, mydt4, strOrder)

            ' Runs the staged TBB010LTemp and TBB011LTemp inserts, together with whatever the
            ' mydt4 step left in strOrder.
            fun_TQL.Exec_SqlMSAC(DB, strOrder, False, Nothing)

            ' A save with no lines is rejected unless TxtC25 or TxtC26 is non-zero. The flag is
            ' read as the mydt4 call left it.
            If ByHaveOrderitem_youhui = False Then
                If fun_App1.CDBL_X(by_s25) = 0 And fun_App1.CDBL_X(by_s26) = 0 Then
                    Err.Description = "錯誤!!無任何明細資料，無法存檔!!"
                    Err.Raise(1)
                End If
            End If
            Dim bystring1 As String = ""
            ' Fun_Days.fun_whstock is given TBB011L, the staged temp table and this order's keys.
            ' A False result fails with the message it returns in bystring1.
            If Fun_Days.fun_whstock(DB, "TBB011L", fun_TQL.Ft_Tb(DB.PubDBType, "TBB011LTemp"), True, 1, by_s30, by_s55, by_sloginuser, bystring1) = False Then
                Err.Description = bystring1
                Err.Raise(1)
            End If
            '-----------------------------------------------------------------
            strOrder.Clear()
            ' Old lines are deleted before the staged ones are inserted, in one batch, so saving
            ' twice replaces the lines rather than duplicating them.
            sqlstr = " Delete From TBB010L Where A01=" & DB.sqlstr(by_s30, False) & " and A02=" & DB.sqlstr(by_s55, False)
            strOrder.AppendLine(sqlstr)
            sqlstr = " Delete From TBB011L Where A01=" & DB.sqlstr(by_s30, False) & " and A02=" & DB.sqlstr(by_s55, False)
            strOrder.AppendLine(sqlstr)
            sqlstr = " Delete From TBB011LGR Where A01=" & DB.sqlstr(by_s30, False) & " and A02=" & DB.sqlstr(by_s55, False)
            strOrder.AppendLine(sqlstr)

            by_A03 = " (A01,A02,A03,C01,C02,C03,C04,C05,C07,C09,C10,"
            by_A03 += "C11,C12,C13,C14,C15,C17,C18,C19,C20,C21,C22,C23,C24)"
            sqlstr = " Insert Into TBB010L " & by_A03 & " "
            sqlstr += "select A01,A02,A03,C01,C02,C03,C04,C05,C07,C09,C10,"
            sqlstr += "C11,C12,C13,C14,C15,C17,C18,C19,C20,C21,C22,C23,C24"
            sqlstr += " from " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB010LTemp") + ""
            strOrder.AppendLine(sqlstr)
            by_A03 = " (A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C10,"
            by_A03 += "C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,C23,C24,C25)"
            sqlstr = " Insert Into TBB011L " & by_A03 & " "
            sqlstr += "select A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C10,"
            sqlstr += "C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,C23,C24,C25"
            sqlstr += " from " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB011LTemp")
            strOrder.AppendLine(sqlstr)
            by_A03 = " (A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C10,"
            by_A03 += "C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,C23,C24,C25)"
            sqlstr = " Insert Into TBB011LGR " & by_A03 & " "
            ' SELECT * works here because TBB011LGRTemp was created with exactly this column list
            ' in this order.
            sqlstr += "select * from " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB011LGRTemp")
            strOrder.AppendLine(sqlstr)
            fun_TQL.Exec_SqlMSAC(DB, strOrder, False, Nothing)
            '----------------計算合計
            If DB.PubDBType = "MSSQL" Then
                sqlstr = " Update TBB009L set "
                sqlstr += " C10=(select isnull(Sum(C04),0) from " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB011LTemp") + "),"
                sqlstr += " C11=(select isnull(Sum(C03),0) from " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB010LTemp") + "),"
                sqlstr += " C14=0,"
                sqlstr += " C30=0,"
                sqlstr += " C15=C35+C36" & "+(select isnull(Sum(C04),0) from " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB011LTemp") + ") + (select isnull(Sum(C03),0) from " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB010LTemp") + ")"
                sqlstr &= " where A01=" & DB.sqlstr(by_s30, False)
                sqlstr &= " and A02=" & DB.sqlstr(by_s55, False)
                DB.objCmd.CommandText = sqlstr
                DB.objCmd.ExecuteNonQuery()
            Else
                ' Other databases read the two sums first with fun_TQL.Ft_IIF_ISnull_Sum and write
                ' them as literals.
                sqlstr = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "C04") & " from " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB011LTemp")
                byTotalAmt1 = DB.GetData(DB, sqlstr, False)
                sqlstr = "select " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "C03") & " from " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB010LTemp") 'TBB010L
                byTotalAmt2 = DB.GetData(DB, sqlstr, False)
                sqlstr = " Update TBB009L set "
                sqlstr += " C10=" & byTotalAmt1 & ","
                sqlstr += " C11=" & byTotalAmt2 & ","
                ' byTotalAmt4 and byTotalAmt3 are still 0 here, so C14 and C30 are reset as in the
                ' MSSQL branch.
                sqlstr += " C14=" & byTotalAmt4 & ","
                sqlstr += " C15=" & (byTotalAmt1 + byTotalAmt2) & ","
                sqlstr += " C30=" & byTotalAmt3
                sqlstr &= " where A01=" & DB.sqlstr(by_s30, False)
                sqlstr &= " and A02=" & DB.sqlstr(by_s55, False)
                '----------------------------------------------------------------------
                DB.objCmd.CommandText = sqlstr
                DB.objCmd.ExecuteNonQuery()
                '----------------------------------------------------------------------
                sqlstr = " Update TBB009L set C15=(C11+C10+C35+C36)"
                sqlstr &= " where A01=" & DB.sqlstr(by_s30, False)
                sqlstr &= " and A02=" & DB.sqlstr(by_s55, False)
                DB.objCmd.CommandText = sqlstr
                DB.objCmd.ExecuteNonQuery()
            End If
            ' The temp tables are dropped on success so the next call can recreate them.
            strOrder.Clear()
            sqlstr = " Drop Table " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB010LTemp")
            strOrder.AppendLine(sqlstr)
            sqlstr = " Drop Table " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB011LTemp")
            strOrder.AppendLine(sqlstr)
            sqlstr = " Drop Table " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB011LGRTemp")
            strOrder.AppendLine(sqlstr)
            fun_TQL.Exec_SqlMSAC(DB, strOrder, False, Nothing)

            ' Customer remarks go through fun_App2.UPCUSPS only when there is something to write
            ' and the order has a customer number. A non-blank reply fails the call after the
            ' lines are already saved.
            If (by_ps1.Trim <> "" Or by_ps2.Trim <> "") And by_s29.Trim <> "" Then
                fun_App2.UPCUSPS(DB, by_ps1, by_ps2, by_s29, bystring1)
                If bystring1.Trim <> "" Then
                    Err.Description = bystring1
                    Err.Raise(1)
                End If
            End If

        Catch ex As Exception
            referrmsg = Err.Description
            ' The temporary tables go on this path too: left on the connection, they stop the next call's SELECT INTO.
            strOrder.Clear()
            strOrder.AppendLine(" Drop Table " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB010LTemp"))
            strOrder.AppendLine(" Drop Table " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB011LTemp"))
            strOrder.AppendLine(" Drop Table " + fun_TQL.Ft_Tb(DB.PubDBType, "TBB011LGRTemp"))
            ' Drop failures are swallowed, since the tables may already be gone, for example when
            ' UPCUSPS failed after the drops above.
            Try
                fun_TQL.Exec_SqlMSAC(DB, strOrder, False, Nothing)
            Catch
            End Try
            Return False
        End Try
        Return True
    End Function
End Class
