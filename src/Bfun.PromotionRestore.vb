' Reverts and reapplies whole-order unit-price discounts on the lines of an item DataTable. The
' clearing routine walks the lines backwards. It drops F-type lines, tags kept lines with Z, and
' restores list prices on E and G lines. It also builds SQL text in a StringBuilder that creates
' an Item_2529 work table and inserts each line left with a blank discount type. The unit-price
' routine reads the first row of a campaign table and rewrites one item line as type E, then adds
' that campaign's add-on and gifts to a gift table once. Both report failure through an error
' string and a False result.
Partial Public Class Bfun

    ''' <summary>
    ''' 清除任何折扣還原
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="sb"></param>
    ''' <returns></returns>
    Private Function fun_折扣活動_清除還原(ByRef DB As ClassDB, _
                                           ByRef sb As Text.StringBuilder, _
                                           ByRef refdtItem As DataTable, _
                                           ByRef leItem As Boolean, _
                                           ByRef decQty As Double, _
                                           ByVal byLang As String, _
                                           ByRef errMessage As String) As Object
        ' Returns a boxed True or False. On success, sb holds the CREATE TABLE statement followed
        ' by one INSERT per counted line, decQty holds their sum, and leItem tells whether any
        ' line was inserted. On failure, errMessage gets the error text and sb may be left partly
        ' filled.
        Dim Tablename As String = ""
        Dim intI As Integer
        Dim tmpC02 As Double
        ' Reset first, so a call that counts no line reports False here.
        leItem = False
        Try
            ' The builder is emptied, so any SQL the caller left in it is lost, and the table
            ' definition always comes first.
            sb.Clear()
            Select Case DB.PubDBType
                ' Access gets char columns and every other database type gets nchar; the decimal
                ' columns are the same in both.
                Case "ACCESS"
                    Tablename = String.Format(" Create Table {0}", _
                                              Ft_Tb(DB.PubDBType, "Item_2529"))
                    Tablename += " (A01 char (26),"
                    Tablename += " C01 char (9) null,"
                    Tablename += " C02 decimal(16,4) null,"
                    Tablename += " DefAmt decimal(16,4) null,"
                    Tablename += " C02gp decimal(16,4) null"
                    Tablename += ")"
                    sb.AppendLine(Tablename)
                Case Else
                    Tablename = String.Format(" Create Table {0}", _
                                              Ft_Tb(DB.PubDBType, "Item_2529"))
                    Tablename += " (A01 nchar (26),"
                    Tablename += " C01 nchar (9) null,"
                    Tablename += " C02 decimal (16,4) null,"
                    Tablename += " DefAmt decimal (16,4) null,"
                    Tablename += " C02gp decimal (16,4) null"
                    Tablename += ")"
                    sb.AppendLine(Tablename)
            End Select
            decQty = 0

            '-----------------------------------------------------------------------
            '先計算總"金額"或"總數量" --- 到 Item_2529
            '-----------------------------------------------------------------------
            '從後面開始處理
            For intI = refdtItem.Rows.Count - 1 To 0 Step -1
                ' Lines with a blank C01 are never changed or counted. Walking from the last row
                ' down keeps the indices of rows not yet visited valid when RemoveAt deletes the
                ' current row.
                If Trim(refdtItem.Rows(intI).Item("C01")) <> "" Then
                    '換金額的贈品 "Z" 這時 DisType 為空值
                    If Trim(refdtItem.Rows(intI).Item("DisType")) = "Z" Then
                        ' A Z from an earlier pass is cleared so the line is judged again below.
                        ' If it still qualifies for keeping, it is tagged Z again; otherwise it
                        ' falls through as an ordinary line and is counted.
                        refdtItem.Rows(intI).Item("DisType") = ""
                        refdtItem.Rows(intI).Item("DisCode") = ""
                        refdtItem.Rows(intI).Item("DisDelID") = ""
                    End If
                    ' F lines are removed outright rather than restored, so the E/F/G case further
                    ' down never sees an F.
                    If Trim(refdtItem.Rows(intI).Item("DisType") & "") = "F" Then
                        '不是Z傳回的贈品
                        refdtItem.Rows.RemoveAt(intI)
                    Else
                        ' Lines with C07 or C17, or whose C11 text contains the add-on, gift or
                        ' manual-discount marker, keep their pricing and are tagged Z. This also
                        ' keeps them out of Item_2529, since only lines with a blank DisType are
                        ' counted.
                        If Trim(refdtItem.Rows(intI).Item("C07") & "") <> "" Then
                            '===保留====
                            refdtItem.Rows(intI).Item("DisType") = "Z"
                        ElseIf _
                                (Trim(refdtItem.Rows(intI).Item("C17") & "") <> "") Or _
                                        InStr_fw(refdtItem.Rows(intI).Item("C11").ToString.Trim, pub_加購品, byLang) <> 0 Or _
                                        InStr_fw(refdtItem.Rows(intI).Item("C11").ToString.Trim, pub_贈品, byLang) <> 0 Or _
                                        InStr_fw(refdtItem.Rows(intI).Item("C11").ToString.Trim, pub_手動折扣, byLang) <> 0 Then
                            '因為原始的贈品, 加購已換在最前面, 所以也要改"Z"
                            refdtItem.Rows(intI).Item("DisType") = "Z"
                        Else
                            '不是 Z 開始改到 E ---開始
                            If Trim(refdtItem.Rows(intI).Item("DisType")) <> "" Then
                                ' Only E and G reach the reset below. Any other non-blank type
                                ' jumps past it and keeps its price, and because its DisType stays
                                ' non-blank it is not counted either.
                                Select Case Trim(refdtItem.Rows(intI).Item("DisType"))
                                    Case "E", "F", "G"
                                        '放整單
                                    Case Else
                                        GoTo Step_跳品項
                                End Select

                                ' Clearing the type, code, delete id and the C11 description makes
                                ' the line look undiscounted, so the check at the label counts it.
                                refdtItem.Rows(intI).Item("DisType") = ""
                                refdtItem.Rows(intI).Item("DisCode") = ""
                                refdtItem.Rows(intI).Item("DisDelID") = ""
                                refdtItem.Rows(intI).Item("C11") = ""

                                ' This restores list price: C03 becomes DefAmt, and C04 becomes
                                ' DefAmt × C02 rounded with DB.intRound_金額, e.g. 25 × 3 = 75.
                                refdtItem.Rows(intI).Item("C03") = RoundS(refdtItem.Rows(intI).Item("DefAmt"), DB.intRound)
                                refdtItem.Rows(intI).Item("C04") = RoundS(CDBL_X(refdtItem.Rows(intI).Item("DefAmt")) * CDBL_X(refdtItem.Rows(intI).Item("C02")), DB.intRound_金額)
                                ' C06 becomes 0 for a zero list price and 100 otherwise, the same
                                ' 100 the unit-price routine writes.
                                If CDBL_X(refdtItem.Rows(intI).Item("DefAmt")) = 0 Then
                                    refdtItem.Rows(intI).Item("C06") = "0"
                                Else
                                    refdtItem.Rows(intI).Item("C06") = 100
                                End If
                            End If
Step_跳品項:
                            If Trim(refdtItem.Rows(intI).Item("DisType")) = "" Then
                                tmpC02 = 0
                                ' PuC957 A counts by amount: C02 × DefAmt, e.g. 3 × 25 = 75,
                                ' passed through RoundS. Any other value counts by quantity, C02
                                ' converted with CINT_X, e.g. 3.
                                If DB.PuC957 = "A" Then
                                    tmpC02 = RoundS(CDBL_X(refdtItem.Rows(intI).Item("C02")) * CDBL_X(refdtItem.Rows(intI).Item("DefAmt")))
                                Else
                                    tmpC02 = CINT_X(refdtItem.Rows(intI).Item("C02"))
                                End If
                                ' The work row stores C01 in A01, kindid in C01, the amount or
                                ' quantity in C02, the list price in DefAmt and the raw C02 in
                                ' C02gp. The three numeric values go through DB.sqlstr with True.
                                Tablename = String.Format(" insert into {0} (A01,C01,C02,DefAmt,C02gp) values (", _
                                                          Ft_Tb(DB.PubDBType, "Item_2529"))

                                Tablename += String.Format("{0}", _
                                                           DB.sqlstr(refdtItem.Rows(intI).Item("C01")))
                                Tablename += String.Format(",{0}", _
                                                           DB.sqlstr(refdtItem.Rows(intI).Item("kindid")))
                                Tablename += String.Format(",{0}", _
                                                           DB.sqlstr(tmpC02.ToString, True))
                                Tablename += String.Format(",{0}", _
                                                           DB.sqlstr(refdtItem.Rows(intI).Item("DefAmt"), True))
                                Tablename += String.Format(",{0})", _
                                                           DB.sqlstr(refdtItem.Rows(intI).Item("C02"), True))
                                sb.AppendLine(Tablename)

                                ' decQty sums the same values written to C02, so it is a total
                                ' amount under PuC957 A and a total quantity otherwise.
                                decQty = decQty + tmpC02
                                leItem = True
                            End If
                        End If
                    End If
                End If
                '----------------------------
            Next intI

        Catch ex As Exception
            ' Err.Description carries the message of the exception caught here, and False is
            ' returned boxed in the Object result.
            errMessage = Err.Description
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' 全發票上的相同品號(活動單號);折數:(%折扣);折扣:(要扣抵的折扣金額);特價:(已填好金額)
    ''' </summary>
    ''' <param name="errMessasge"></param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Private Function fun_折扣活動_全部_單價(ByRef DB As ClassDB, _
                                         ByRef refdtCost As DataTable, _
                                         ByRef refdtItem As DataTable, _
                                         ByRef refdt贈品 As DataTable, _
                                         ByVal intRowItem As Integer, _
                                         ByRef ref_int最低價品項 As Integer, _
                                         ByRef ref_s最低價活動單號 As String, _
                                         ByRef errMessasge As String) As Boolean
        ' Applies one campaign, taken only from the first row of refdtCost, to the item line at
        ' intRowItem, and adds the campaign's add-on and gifts to refdt贈品. refdtCost must hold at
        ' least one row, and intRowItem must be a valid row index. errMessasge must arrive empty
        ' and not Nothing, because any text in it at the end makes the call fail.
        Dim tmp加購品數量 As Double
        Dim tmp贈品數量1 As Double
        Dim tmp贈品數量2 As Double
        Dim tmp單位 As String
        Dim tmp金額數量 As String
        Dim tmp活動單號 As String
        Dim tmp折扣規則 As String
        Dim tmp折扣說明 As String = ""
        tmp單位 = ""
        Dim tmp加購品 As String
        Dim tmp贈品1 As String
        Dim tmp贈品2 As String

        '---折扣相關
        Dim tmp折扣方式 As String
        Dim tmp折扣數量 As String
        Dim tmp折扣後單價 As String
        Try
            '找出最低價的活動單號
            If ref_int最低價品項 <= 0 AndAlso Trim(refdtCost.Rows(0).Item("C17") & "") = "Y" Then
                ref_int最低價品項 = CINT_X(refdtCost.Rows(0).Item("C18") & "")
                ref_s最低價活動單號 = refdtCost.Rows(0).Item("A01") & ""
            End If

            tmp金額數量 = refdtCost.Rows(0).Item("C03") & ""
            tmp折扣方式 = refdtCost.Rows(0).Item("C02") & ""
            ' tmp折扣數量 is declared String, so the CDBL_X result is stored as text. Case A passes
            ' that text to RoundS, while cases B and C convert it back with CDBL_X.
            tmp折扣數量 = CDBL_X(refdtCost.Rows(0).Item("C04") & "")
            tmp活動單號 = refdtCost.Rows(0).Item("A01") & ""
            tmp折扣規則 = refdtCost.Rows(0).Item("A02") & ""
            tmp加購品 = Trim(refdtCost.Rows(0).Item("C05") & "")
            tmp贈品1 = Trim(refdtCost.Rows(0).Item("C07") & "")
            tmp贈品2 = Trim(refdtCost.Rows(0).Item("C09") & "")
            tmp加購品數量 = CDBL_X(refdtCost.Rows(0).Item("C06") & "")
            tmp贈品數量1 = CDBL_X(refdtCost.Rows(0).Item("C08") & "")
            tmp贈品數量2 = CDBL_X(refdtCost.Rows(0).Item("C10") & "")

            tmp單位 = Trim(refdtItem.Rows(intRowItem).Item("C01Name") & "")

            '----取價方式
            Dim tmp條件 As String
            tmp條件 = "數量"
            ' PuC957 B labels the description as a quantity discount and every other value as an
            ' amount discount. The label changes only the text, not the price math.
            If DB.PuC957 = "B" Then
                tmp條件 = "數量"
            Else
                tmp條件 = "金額"
            End If

            tmp折扣說明 = "【" & tmp條件 & "折扣:單價】" & tmp單位 & " 原單價:" & FormatRound(DB, refdtItem.Rows(intRowItem).Item("DefAmt"))
            '------------------
            Select Case tmp折扣方式
                ' In case A, C04 is the special price itself. For example, 80 with C02 = 2 gives
                ' C03 = 80 and C04 = 160.
                Case "A"
                    '             1  -----------優惠單價SpecailPrice
                    tmp折扣後單價 = RoundS(tmp折扣數量, DB.intRound)
                    refdtItem.Rows(intRowItem).Item("DisType") = "E"
                    refdtItem.Rows(intRowItem).Item("C03") = tmp折扣後單價
                    refdtItem.Rows(intRowItem).Item("C04") = RoundS(CDBL_X(tmp折扣後單價) * CDBL_X(refdtItem.Rows(intRowItem).Item("C02")), DB.intRound_金額)
                    refdtItem.Rows(intRowItem).Item("C06") = "100"
                    refdtItem.Rows(intRowItem).Item("C11") = tmp折扣說明 & " 特價:" & tmp折扣後單價 & " 折扣編號:" & tmp活動單號
                ' In case B, C04 is subtracted from the list price. For example, DefAmt 100 less
                ' 15 gives a unit price of 85.
                Case "B"
                    '             2 ----------換算成折扣金額
                    tmp折扣後單價 = RoundS(refdtItem.Rows(intRowItem).Item("DefAmt") - CDBL_X(tmp折扣數量), DB.intRound)
                    refdtItem.Rows(intRowItem).Item("DisType") = "E"
                    refdtItem.Rows(intRowItem).Item("C03") = tmp折扣後單價
                    refdtItem.Rows(intRowItem).Item("C04") = RoundS(CDBL_X(tmp折扣後單價) * CDBL_X(refdtItem.Rows(intRowItem).Item("C02")), DB.intRound_金額)
                    refdtItem.Rows(intRowItem).Item("C06") = "100"
                    refdtItem.Rows(intRowItem).Item("C11") = tmp折扣說明 & " 折價:" & tmp折扣數量 & " 折扣編號:" & tmp活動單號
                ' In case C, C04 is a percentage of the list price, e.g. 100 × 80 / 100 = 80.
                ' Every case marks the line E, which the clearing routine later restores. Any
                ' other discount method leaves the line unchanged but still adds the gifts.
                Case "C"
                    '             3 ----------打折
                    tmp折扣後單價 = RoundS(refdtItem.Rows(intRowItem).Item("DefAmt") * (CDBL_X(tmp折扣數量) / 100), DB.intRound)
                    refdtItem.Rows(intRowItem).Item("DisType") = "E"
                    refdtItem.Rows(intRowItem).Item("C03") = tmp折扣後單價
                    refdtItem.Rows(intRowItem).Item("C04") = RoundS(CDBL_X(tmp折扣後單價) * CDBL_X(refdtItem.Rows(intRowItem).Item("C02")), DB.intRound_金額)
                    refdtItem.Rows(intRowItem).Item("C06") = "100"
                    refdtItem.Rows(intRowItem).Item("C11") = tmp折扣說明 & " 折數:" & tmp折扣數量 & "% 折扣編號:" & tmp活動單號
            End Select

            ' This description depends only on the condition label and the campaign number, so it
            ' serves as the key for the duplicate check below.
            Dim tmp說明_贈品說明說明 As String = "【" & tmp條件 & "折扣】(贈品)" & " 折扣編號:" & tmp活動單號

            ' The add-on and both gifts share one description. Each call reports through
            ' errMessasge, which is checked only after all three.
            ' Called once per line: the gifts go in with the first line only.
            If Not refdt贈品.AsEnumerable.Any(Function(r) r.Item("C11") & "" = tmp說明_贈品說明說明) Then
                pri_InsertAt_dt_贈品(refdt贈品, tmp加購品, tmp加購品數量, tmp說明_贈品說明說明, errMessasge)
                pri_InsertAt_dt_贈品(refdt贈品, tmp贈品1, tmp贈品數量1, tmp說明_贈品說明說明, errMessasge)
                pri_InsertAt_dt_贈品(refdt贈品, tmp贈品2, tmp贈品數量2, tmp說明_贈品說明說明, errMessasge)
            End If

            '最後檢察是否有產生錯誤
            If errMessasge.Trim <> "" Then
                Err.Description = errMessasge
                Err.Raise(1)
            End If
        Catch ex As Exception
            errMessasge = Err.Description
            Return False
        End Try
        Return True
    End Function

End Class
