' Applies one unit-price discount campaign, read from the first row of refdtCost, to the cart rows
' in refdtItem, then queues up to three gift lines from the same campaign into refdt贈品. The
' campaign's C02 code picks how the new unit price is worked out. The C01 or kindid column on each
' row is matched against the campaign's 類別品代碼 to find the rows it applies to. Matched rows that
' were still undiscounted get the new price, a line total and a note, and are marked "E". The
' lowest-price item settings pass back through ByRef only while the caller still holds a
' non-positive value, so the first campaign that enables them wins. Errors come back through
' errMessasge, with a False return.
Partial Public Class Bfun

    ''' <summary>
    ''' 折扣活動_單品_單價
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="refdtCost"></param>
    ''' <param name="refdtItem"></param>
    ''' <param name="refdt贈品"></param>
    ''' <param name="ref_int最低價品項"></param>
    ''' <param name="ref_s最低價活動單號"></param>
    ''' <param name="errMessasge"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fun_折扣活動_單品_單價(ByRef DB As ClassDB, ByRef refdtCost As DataTable, ByRef refdtItem As DataTable,
                                    ByRef refdt贈品 As DataTable, ByRef ref_int最低價品項 As Integer, ByRef ref_s最低價活動單號 As String, ByRef errMessasge As String) As Boolean
        ' The gift quantities for the three gift slots: C06, C08 and C10 pair with the item codes
        ' in C05, C07 and C09.
        Dim fCost1 As Double
        Dim fCost2 As Double
        Dim fCost3 As Double
        Dim m_bool算最低價品項 As Boolean

        Dim mKindID As String = ""
        Dim mkindds As String = ""

        Dim mC01Name As String = ""
        Dim mNote As String = ""
        Dim mA01 As String = ""
        Dim mA02 As String = ""
        Dim mC03 As String
        Dim mC01 As String = ""
        Dim mC05 As String
        Dim mC07 As String
        Dim mC09 As String
        Dim mC04 As String
        Dim m_s贈品說明 As String

        Dim i2 As Integer
        Dim m_s折扣價 As String
        Try
            ' This word only labels the notes. When PuC957 is "B" the notes read as
            ' quantity-based, and for any other value they read as amount-based.
            Dim m_s數量 As String = "數量"

            If DB.PuC957 = "B" Then
                m_s數量 = "數量"
            Else
                m_s數量 = "金額"
            End If

            m_bool算最低價品項 = False

            ' The setting is taken only while the caller's value is zero or negative. A later
            ' campaign can't overwrite one that was already set unless its C18 converted to a
            ' non-positive number.
            If ref_int最低價品項 <= 0 Then
                If Fun_Days.Trim(refdtCost.Rows(0).Item("C17") & "") = "Y" Then m_bool算最低價品項 = True
                If m_bool算最低價品項 = True Then
                    ref_int最低價品項 = CINT_X(refdtCost.Rows(0).Item("C18") & "")
                    ref_s最低價活動單號 = refdtCost.Rows(0).Item("A01") & ""
                End If
            End If

            ' 類別 chooses the match column further down. "A" compares the item code in C01, and
            ' anything else compares the row's kindid. 類別品代碼 is the value both are matched
            ' against.
            mKindID = refdtCost.Rows(0).Item("類別") & ""
            mkindds = refdtCost.Rows(0).Item("類別品代碼") & ""

            mC03 = Fun_Days.Trim(refdtCost.Rows(0).Item("C03") & "")   '判斷依據
            mNote = refdtCost.Rows(0).Item("C02") & ""         '折扣單價金額類型：固定單價(SP)(A) 折扣單價(B) 折扣單價百分比(C)
            mC04 = CDBL_X(refdtCost.Rows(0).Item("C04") & "")  '折扣內容
            mA01 = refdtCost.Rows(0).Item("A01") & ""          '折扣單號
            mA02 = refdtCost.Rows(0).Item("A02") & ""

            '贈品品號,C05,數量,C06
            mC05 = Fun_Days.Trim(refdtCost.Rows(0).Item("C05") & "")
            fCost1 = CDBL_X(refdtCost.Rows(0).Item("C06") & "")
            '贈品品號,C07,數量,C08
            mC07 = Fun_Days.Trim(refdtCost.Rows(0).Item("C07") & "")
            fCost2 = CDBL_X(refdtCost.Rows(0).Item("C08") & "")
            '贈品品號,C09,數量,C10
            mC09 = Fun_Days.Trim(refdtCost.Rows(0).Item("C09") & "")
            fCost3 = CDBL_X(refdtCost.Rows(0).Item("C10") & "")

            ' mC01 is shown only in the gift note below. It is formatted as the spend or quantity
            ' threshold, and it plays no part in the pricing.
            mC01 = refdtCost.Rows(0).Item("C01") & "" '活動條件批次檔內容

            ' A C02 value other than A, B or C changes no rows. Gifts are still inserted after the
            ' Select.
            Select Case mNote

                Case "A"

                    ' In fixed-price mode the price doesn't depend on the row, so it is rounded
                    ' once to DB.intRound before the loop.
                    m_s折扣價 = Fun_Days.RoundS(mC04, DB.intRound)

                    For i2 = 0 To refdtItem.Rows.Count - 1

                        ' Only rows no earlier discount has claimed are looked at. Setting DisType
                        ' to "E" below keeps this and any other pass that tests for an empty
                        ' DisType from pricing the row twice.
                        If refdtItem.Rows(i2).Item("DisType") = "" Then

                            If mKindID = "A" Then

                                ' The match trims and ignores case, so " ab1" and "AB1" count as
                                ' the same code.
                                If Fun_Days.Trim(refdtItem.Rows(i2).Item("C01")).ToLower = Fun_Days.Trim(mkindds).ToLower Then

                                    mC01Name = Fun_Days.Trim(refdtItem.Rows(i2).Item("C01Name") & "")
                                    ' mNote is reused here as a scratch string for the row note.
                                    ' Once it has been overwritten, the Select above is no longer
                                    ' reading it.
                                    mNote = "【" & m_s數量 & "折扣:單價】" & mC01Name & " 原單價:" & Fun_Days.FormatRound(DB, refdtItem.Rows(i2).Item("DefAmt"), False, False)
                                    refdtItem.Rows(i2).Item("DisType") = "E"
                                    refdtItem.Rows(i2).Item("C03") = m_s折扣價
                                    ' Line total = new unit price × quantity in C02, rounded to
                                    ' DB.intRound_金額. For example, a price of 50 and a quantity of
                                    ' 3 give 150.
                                    refdtItem.Rows(i2).Item("C04") = Fun_Days.RoundS(CDBL_X(m_s折扣價) * CDBL_X(refdtItem.Rows(i2).Item("C02")), DB.intRound_金額)
                                    refdtItem.Rows(i2).Item("C06") = "100"
                                    refdtItem.Rows(i2).Item("C11") = mNote & " 特價:" & m_s折扣價 & " 折扣編號:" & mA01

                                End If
                            Else

                                If Fun_Days.Trim(refdtItem.Rows(i2).Item("kindid")).ToLower = Fun_Days.Trim(mkindds).ToLower Then

                                    mC01Name = Fun_Days.Trim(refdtItem.Rows(i2).Item("C01Name") & "")
                                    mNote = "【" & m_s數量 & "折扣:單價】" & mC01Name & " 原單價:" & Fun_Days.FormatRound(DB, refdtItem.Rows(i2).Item("DefAmt"), False, False)
                                    refdtItem.Rows(i2).Item("DisType") = "E"
                                    refdtItem.Rows(i2).Item("C03") = m_s折扣價
                                    refdtItem.Rows(i2).Item("C04") = Fun_Days.RoundS(CDBL_X(m_s折扣價) * CDBL_X(refdtItem.Rows(i2).Item("C02")), DB.intRound_金額)
                                    refdtItem.Rows(i2).Item("C06") = "100"
                                    refdtItem.Rows(i2).Item("C11") = mNote & " 特價:" & m_s折扣價 & " 折扣編號:" & mA01

                                End If
                            End If
                        End If

                    Next

                Case "B"

                    For i2 = 0 To refdtItem.Rows.Count - 1

                        If refdtItem.Rows(i2).Item("DisType") = "" Then

                            ' The price is worked out for every unclaimed row, even ones that
                            ' won't match. For example, DefAmt 120 minus a C04 of 15 gives 105.
                            ' Nothing here stops the result from going below zero when C04 exceeds
                            ' DefAmt.
                            m_s折扣價 = Fun_Days.RoundS(refdtItem.Rows(i2).Item("DefAmt") - CDBL_X(mC04), DB.intRound)

                            If mKindID = "A" Then

                                If Fun_Days.Trim(refdtItem.Rows(i2).Item("C01")).ToLower = Fun_Days.Trim(mkindds).ToLower Then

                                    mC01Name = Fun_Days.Trim(refdtItem.Rows(i2).Item("C01Name") & "")
                                    mNote = "【" & m_s數量 & "折扣:單價】" & mC01Name & " 原單價:" & Fun_Days.FormatRound(DB, refdtItem.Rows(i2).Item("DefAmt"), False, False)
                                    refdtItem.Rows(i2).Item("DisType") = "E"
                                    refdtItem.Rows(i2).Item("C03") = m_s折扣價
                                    refdtItem.Rows(i2).Item("C04") = Fun_Days.RoundS(CDBL_X(m_s折扣價) * CDBL_X(refdtItem.Rows(i2).Item("C02")), DB.intRound_金額)
                                    refdtItem.Rows(i2).Item("C06") = "100"
                                    ' This note shows the amount taken off, not the resulting
                                    ' price.
                                    refdtItem.Rows(i2).Item("C11") = mNote & " 折價:" & mC04 & " 折扣編號:" & mA01

                                End If
                            Else

                                If Fun_Days.Trim(refdtItem.Rows(i2).Item("kindid")).ToLower = Fun_Days.Trim(mkindds).ToLower Then

                                    mC01Name = Fun_Days.Trim(refdtItem.Rows(i2).Item("C01Name") & "")
                                    mNote = "【" & m_s數量 & "折扣:單價】" & mC01Name & " 原單價:" & Fun_Days.FormatRound(DB, refdtItem.Rows(i2).Item("DefAmt"), False, False)
                                    refdtItem.Rows(i2).Item("DisType") = "E"
                                    refdtItem.Rows(i2).Item("C03") = m_s折扣價
                                    refdtItem.Rows(i2).Item("C04") = Fun_Days.RoundS(CDBL_X(m_s折扣價) * CDBL_X(refdtItem.Rows(i2).Item("C02")), DB.intRound_金額)
                                    refdtItem.Rows(i2).Item("C06") = "100"
                                    refdtItem.Rows(i2).Item("C11") = mNote & " 折價:" & mC04 & " 折扣編號:" & mA01

                                End If
                            End If

                        End If

                    Next

                Case "C"

                    For i2 = 0 To refdtItem.Rows.Count - 1

                        If refdtItem.Rows(i2).Item("DisType") = "" Then

                            ' C04 is a percentage of the original price. For example, DefAmt 200
                            ' with C04 80 gives 200 × 0.8 = 160, rounded to DB.intRound.
                            m_s折扣價 = Fun_Days.RoundS(refdtItem.Rows(i2).Item("DefAmt") * (CDBL_X(mC04) / 100), DB.intRound)

                            If mKindID = "A" Then

                                If Fun_Days.Trim(refdtItem.Rows(i2).Item("C01")).ToLower = Fun_Days.Trim(mkindds).ToLower Then

                                    mC01Name = Fun_Days.Trim(refdtItem.Rows(i2).Item("C01Name") & "")
                                    mNote = "【" & m_s數量 & "折扣:單價】" & mC01Name & " 原單價:" & Fun_Days.FormatRound(DB, refdtItem.Rows(i2).Item("DefAmt"), False, False)
                                    refdtItem.Rows(i2).Item("DisType") = "E"
                                    refdtItem.Rows(i2).Item("C03") = m_s折扣價
                                    refdtItem.Rows(i2).Item("C04") = Fun_Days.RoundS(CDBL_X(m_s折扣價) * CDBL_X(refdtItem.Rows(i2).Item("C02")), DB.intRound_金額)
                                    refdtItem.Rows(i2).Item("C06") = "100"
                                    refdtItem.Rows(i2).Item("C11") = mNote & " 折數:" & mC04 & "% 折扣編號:" & mA01


                                End If
                            Else

                                If Fun_Days.Trim(refdtItem.Rows(i2).Item("kindid")).ToLower = Fun_Days.Trim(mkindds).ToLower Then

                                    mC01Name = Fun_Days.Trim(refdtItem.Rows(i2).Item("C01Name") & "")
                                    mNote = "【" & m_s數量 & "折扣:單價】" & mC01Name & " 原單價:" & Fun_Days.FormatRound(DB, refdtItem.Rows(i2).Item("DefAmt"), False, False)
                                    refdtItem.Rows(i2).Item("DisType") = "E"
                                    refdtItem.Rows(i2).Item("C03") = m_s折扣價
                                    refdtItem.Rows(i2).Item("C04") = Fun_Days.RoundS(CDBL_X(m_s折扣價) * CDBL_X(refdtItem.Rows(i2).Item("C02")), DB.intRound_金額)
                                    refdtItem.Rows(i2).Item("C06") = "100"
                                    refdtItem.Rows(i2).Item("C11") = mNote & " 折數:" & mC04 & "% 折扣編號:" & mA01


                                End If
                            End If

                        End If

                    Next
            End Select

            ' The gift note is built once and shared by all three gift slots. The only difference
            ' between the branches is the wording: item versus item category.
            If mKindID = "A" Then
                m_s贈品說明 = "【" & m_s數量 & "折扣】(贈品) "
                m_s贈品說明 = m_s贈品說明 & String.Format("商品 滿" & m_s數量 & ":{0} ", Fun_Days.FormatRound(DB, mC01, False, False))
                m_s贈品說明 = m_s贈品說明 & "折扣編號:" & mA01
            Else
                m_s贈品說明 = "【" & m_s數量 & "折扣】(贈品) "
                m_s贈品說明 = m_s贈品說明 & String.Format("商品類別 滿" & m_s數量 & ":{0} ", Fun_Days.FormatRound(DB, mC01, False, False))
                m_s贈品說明 = m_s贈品說明 & "折扣編號:" & mA01
            End If

            ' Each slot is passed on as-is, even when its code or quantity is blank. Any error
            ' text pri_InsertAt_dt_贈品 reports is left in errMessasge.
            Call pri_InsertAt_dt_贈品(refdt贈品, mC05, fCost1, m_s贈品說明, errMessasge)
            Call pri_InsertAt_dt_贈品(refdt贈品, mC07, fCost2, m_s贈品說明, errMessasge)
            Call pri_InsertAt_dt_贈品(refdt贈品, mC09, fCost3, m_s贈品說明, errMessasge)

            ' Raising here sends any gift-insert error through the same Catch path as runtime
            ' exceptions. For example, an empty refdtCost fails on Rows(0) and also ends up there.
            If errMessasge.Trim <> "" Then
                Err.Description = errMessasge
                Err.Raise(1)
            End If

        Catch ex As Exception
            ' Err.Description holds either the raised gift error or the message of the caught
            ' exception. The caller gets it back through errMessasge together with False.
            errMessasge = Err.Description
            Return False
        End Try
        ' True means every step ran. Rows the campaign matched are updated in place in refdtItem,
        ' and gifts are added to refdt贈品.
        Return True
    End Function


End Class
