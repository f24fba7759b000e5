' Adds promotion handling and item-maintenance helpers to Bfun; each helper reports failure
' through a Boolean result and a ByRef message string. The red-blue pairing routine walks each
' promotion header and pulls its detail rows. It hands those rows to per-row pricing or gift
' routines that mark the item DataTable, then adjusts or clears those marks and appends gift and
' total rows to a second DataTable. The other members stand alone: an SMS sender that makes one
' HTTP GET and reads a key=value reply, an item-code generator or validator driven by DB.PuC15, a
' string cleaner, and a barcode clash check against three tables. Errors are raised by setting
' Err.Description and then calling Err.Raise, so the message carries into the routine's own Catch
' block.
Partial Public Class Bfun

    ''' <summary>
    ''' 折扣紅藍配 處理update to dt加贈品
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="refdt_紅藍配_單">紅藍配 單 dt</param>
    ''' <param name="refdt_CostALL_紅藍配">紅藍配 商品</param>
    ''' <param name="refdtItem">舊資料</param>
    ''' <param name="refdt贈品">要新增的資料</param>
    ''' <param name="errMessage"></param>
    ''' <returns></returns>
    ''' <remarks>累計金額方式 依另外選的單品折扣方式來處理</remarks>
    Private Function fun_折扣紅藍配_處理(ByRef DB As ClassDB,
                                         ByRef refdt_紅藍配_單 As DataTable,
                                         ByRef refdt_CostALL_紅藍配 As DataTable,
                                         ByRef refdtItem As DataTable,
                                         ByRef refdt贈品 As DataTable,
                                         ByVal byLang As String,
                                         ByRef errMessage As String
                                         ) As Boolean


        ' These three codes and the three numbers declared below are set from each promotion's
        ' first detail row and then paired up into gift rows at the end of the loop.
        Dim so效期上架 As String
        Dim so效期計算依據_to處理formAddPrType As String     '訂單日=0,上架日=1
        Dim so效期天數 As String
        Dim su_折扣說明 As String


        Dim ddd費用固定卷值 As Double
        Dim ddd效期天數 As Double
        Dim ddd說明折扣 As Double
        Try
            Dim sW As String = ""         '滿額方式
            su_折扣說明 = ""
            Dim i明細筆數 As Integer
            ' Each row of refdt_紅藍配_單 is one promotion, keyed by A01, and promotions are applied
            ' in table order against the same refdtItem.
            For Each dr_單 As DataRow In refdt_紅藍配_單.Rows
                ' Counts the item lines not yet discounted; once none is left, this and every later
                ' promotion are skipped.
                i明細筆數 = refdtItem.AsEnumerable().Where(Function(drItem) drItem("DisType").ToString = "").Count()
                If fun_App1.CDBL_X(i明細筆數) > 0 Then
                    '-----
                    Dim dt_side As New DataTable
                    ' The A01 value is quoted straight into the RowFilter, and ToTable copies the
                    ' matching rows into dt_side. The filter is then reset so that later readers
                    ' of the shared DefaultView see every row again.
                    refdt_CostALL_紅藍配.DefaultView.RowFilter = " A01='" & Fun_Days.Trim(dr_單("A01").ToString) & "'"
                    dt_side = refdt_CostALL_紅藍配.DefaultView.ToTable
                    refdt_CostALL_紅藍配.DefaultView.RowFilter = ""

                    ' A promotion with no detail rows adds nothing, not even gift rows.
                    If dt_side.Rows.Count >= 1 Then
                        Dim so滿額減少金額 As String = ""
                        Dim s說明折扣 As String = ""
                        Dim d單品總金額 As Decimal = 0
                        Dim s滿額支代碼_dr As String = ""

                        Dim sFreeNote As String
                        '-------
                        Dim s單_金額_or_數量 As String = "數量" '"金額"
                        ' The choice only changes the label word used in the note texts below, not
                        ' any arithmetic.
                        If DB.PuC957 = "B" Then
                            s單_金額_or_數量 = "數量"
                        Else  'DB.PuC957="A"
                            s單_金額_or_數量 = "金額"
                        End If


                        ' Type, threshold mode, discount mode, rate and gift settings are all read
                        ' from the first detail row only; the later rows are used only by the
                        ' per-row routines.
                        sW = dt_side.Rows(0).Item("類別") & ""
                        s滿額支代碼_dr = dt_side.Rows(0).Item("A01") & ""

                        Dim s滿額金額 As String = dt_side.Rows(0).Item("C03") & ""
                        Dim s單品折扣方式 As String = dt_side.Rows(0).Item("C02") & ""
                        Dim s折替金額或比率 As String = fun_App1.CDBL_X(dt_side(0)("C04") & "")

                        so效期上架 = Fun_Days.Trim(dt_side(0)("C05") & "") '效期上架
                        so效期計算依據_to處理formAddPrType = Fun_Days.Trim(dt_side(0)("C07") & "")
                        so效期天數 = Fun_Days.Trim(dt_side(0)("C09") & "")

                        ddd費用固定卷值 = fun_App1.CDBL_X(dt_side(0)("C06") & "")
                        ddd說明折扣 = fun_App1.CDBL_X(dt_side(0)("C08") & "")
                        ddd效期天數 = fun_App1.CDBL_X(dt_side(0)("C10") & "")
                        su_折扣說明 = dt_side(0)("C01") & "" '折扣說明


                        '-----
                        Select Case s滿額金額
                            ' Mode "A" applies the unit-price routine to each detail row; any
                            ' failure raises, so the rest of this promotion and all later
                            ' promotions stop.
                            Case "A" '商品以單品單價為單位 
                                For Each dr_cos As DataRow In dt_side.Rows
                                    If fun_折扣紅藍配_單品_單價(DB, dr_cos, refdtItem, byLang, errMessage) = False Then
                                        Err.Description = errMessage
                                        Err.Raise(1)
                                    End If
                                Next

                            ' Mode "C" passes d單品總金額 through every per-row call and then compares
                            ' the value it holds afterwards with the C04 amount, using the C02
                            ' discount mode chosen below.
                            Case "C" '商品以單品總價超過後折扣
                                For Each dr_cos As DataRow In dt_side.Rows
                                    If fun_折扣紅藍配_單品_總價(DB, dr_cos, refdtItem, d單品總金額, byLang, errMessage) = False Then
                                        Err.Description = errMessage
                                        Err.Raise(1)
                                    End If
                                Next

                                Dim s折扣說明 As String = ""
                                Select Case s單品折扣方式
                                    Case "A"
                                        '減少金額
                                        If fun_App1.CDBL_X(d單品總金額) > fun_App1.CDBL_X(s折替金額或比率) Then
                                            so滿額減少金額 = fun_App1.CDBL_X(d單品總金額) - fun_App1.CDBL_X(s折替金額或比率)
                                            s說明折扣 = "【" & s單_金額_or_數量 & "紅藍配:總價:" & d單品總金額 & "(特價:" & s折替金額或比率 & ") " & "折扣編號:" & s滿額支代碼_dr
                                        Else
                                            '清單
                                            Dim drs As DataRow
                                            ' Threshold not reached: every item row tagged with
                                            ' this promotion code has C11, DisDelID and DisType
                                            ' cleared, so it counts as undiscounted again for
                                            ' later promotions.
                                            For Each drs In refdtItem.Select("DisDelID = '" & s滿額支代碼_dr & "'")
                                                drs("C11") = ""
                                                drs("DisDelID") = ""
                                                drs("DisType") = ""
                                            Next
                                        End If
                                    Case "B"
                                        '折價
                                        If fun_App1.CDBL_X(d單品總金額) > fun_App1.CDBL_X(s折替金額或比率) Then
                                            ' Fixed discount: the reduction is C04 itself, e.g.
                                            ' total 1200 with C04 = 150 gives 150, but only when
                                            ' the total is greater than 150.
                                            so滿額減少金額 = s折替金額或比率
                                            s說明折扣 = "【" & s單_金額_or_數量 & "紅藍配:總價:" & d單品總金額 & "(折價:" & s折替金額或比率 & ") " & "折扣編號:" & s滿額支代碼_dr
                                        Else
                                            '清單
                                            Dim drs As DataRow
                                            For Each drs In refdtItem.Select("DisDelID = '" & s滿額支代碼_dr & "'")
                                                drs("C11") = ""
                                                drs("DisDelID") = ""
                                                drs("DisType") = ""
                                            Next
                                        End If
                                    Case "C"
                                        '折數
                                        '清單
                                        For Each drs As DataRow In refdtItem.Select("DisDelID = '" & s滿額支代碼_dr & "'")
                                            ' Percentage mode has no threshold test and sets no
                                            ' reduction. Each tagged row's C04 is scaled by
                                            ' rate/100 and rounded to DB.intRound_金額 places, e.g.
                                            ' 500 at rate 85 becomes 425, and the rate and note
                                            ' are stored in C06 and C11.
                                            Dim s多少錢 As String = drs.Item("C04")
                                            Dim s多少錢_折扣後 As String = Fun_Days.RoundS(fun_App1.CDBL_X(s多少錢) * (fun_App1.CDBL_X(s折替金額或比率) / 100), DB.intRound_金額)

                                            drs("C04") = s多少錢_折扣後
                                            drs("C06") = s折替金額或比率
                                            s折扣說明 = String.Format("【" & s單_金額_or_數量 & "紅藍配:總價(折數:" & s折替金額或比率 & ")") & " 折扣編號:" & s滿額支代碼_dr
                                            drs("C11") = s折扣說明
                                        Next
                                End Select

                            Case Else

                                ' Any other mode treats each detail row as a gift item through the
                                ' gift routine, raising on the first failure.
                                For Each dr_cos As DataRow In dt_side.Rows
                                    If Not fun_折扣紅藍配_單品_贈品(DB, dr_cos, refdtItem, byLang, errMessage) Then
                                        Err.Description = errMessage
                                        Err.Raise(1)
                                    End If
                                Next

                        End Select

                        ' Modes "A" and "C" build the same note, and the type from the first row
                        ' picks the product or the category wording; other modes get the short
                        ' note with only the promotion code.
                        Select Case s滿額金額
                            Case "A"
                                If sW = "A" Then   '商品
                                    sFreeNote = "【" & s單_金額_or_數量 & "折扣】(贈品) "
                                    sFreeNote = sFreeNote & String.Format("商品 " & "滿" & s單_金額_or_數量 & ":{0} ", Fun_Days.FormatRound(DB, su_折扣說明, False, False))
                                    sFreeNote = sFreeNote & "折扣編號:" & s滿額支代碼_dr
                                Else
                                    sFreeNote = "【" & s單_金額_or_數量 & "折扣】(贈品) "
                                    sFreeNote = sFreeNote & String.Format("商品類別 " & "滿" & s單_金額_or_數量 & ":{0} ", Fun_Days.FormatRound(DB, su_折扣說明, False, False))
                                    sFreeNote = sFreeNote & "折扣編號:" & s滿額支代碼_dr
                                End If
                            Case "C"
                                If sW = "A" Then   '商品
                                    sFreeNote = "【" & s單_金額_or_數量 & "折扣】(贈品) "
                                    sFreeNote = sFreeNote & String.Format("商品 " & "滿" & s單_金額_or_數量 & ":{0} ", Fun_Days.FormatRound(DB, su_折扣說明, False, False))
                                    sFreeNote = sFreeNote & "折扣編號:" & s滿額支代碼_dr
                                Else
                                    sFreeNote = "【" & s單_金額_or_數量 & "折扣】(贈品) "
                                    sFreeNote = sFreeNote & String.Format("商品類別 " & "滿" & s單_金額_or_數量 & ":{0} ", Fun_Days.FormatRound(DB, su_折扣說明, False, False))
                                    sFreeNote = sFreeNote & "折扣編號:" & s滿額支代碼_dr
                                End If
                            Case Else
                                sFreeNote = "【" & s單_金額_or_數量 & "折扣】(贈品) " & "折扣編號:" & s滿額支代碼_dr
                        End Select


                        ' Three gift rows are added for every promotion that has detail rows,
                        ' pairing C05/C06, C07/C08 and C09/C10, all with the same note.
                        pri_InsertAt_dt_贈品(refdt贈品, so效期上架, ddd費用固定卷值, sFreeNote, errMessage)
                        pri_InsertAt_dt_贈品(refdt贈品, so效期計算依據_to處理formAddPrType, ddd說明折扣, sFreeNote, errMessage)
                        pri_InsertAt_dt_贈品(refdt贈品, so效期天數, ddd效期天數, sFreeNote, errMessage)

                        ' A nonzero reduction can only come from the special-price or
                        ' fixed-discount branches of mode "C"; it is added as one more row under
                        ' the Fun_Days.Pb紅藍配_總額_ck_str code.
                        If fun_App1.CDBL_X(so滿額減少金額) <> 0 Then '滿額總額
                            pri_InsertAt_dt_贈品(refdt贈品, Fun_Days.Pb紅藍配_總額_ck_str, CDbl(so滿額減少金額), s說明折扣, errMessage)
                        End If

                        ' errMessage is shared by every call above, so any text left in it by the
                        ' inserts aborts the routine here.
                        If errMessage.Trim = "" Then
                        Else
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If
                    End If
                    '-----
                Else
                    ' Once no undiscounted item line is left, the remaining promotions are
                    ' skipped.
                    Exit For
                End If
            Next
            '--
            Return True
        Catch ex As Exception
            ' Any exception, raised here or thrown by a callee, ends in False with its message;
            ' rows already changed in refdtItem and refdt贈品 are not undone.
            errMessage = Err.Description
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 手機簡訊
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="byNewsletterUser"></param>
    ''' <param name="byNewsletterPass"></param>
    ''' <param name="byToPhone"></param>
    ''' <param name="byToMsg"></param>
    ''' <param name="refMsgid"></param>
    ''' <param name="refStatuscode"></param>
    ''' <param name="errMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fun_get_Http_MitakeAPI(ByRef DB As ClassDB,
                               ByVal byNewsletterUser As String,
                               ByVal byNewsletterPass As String,
                               ByVal byToPhone As String,
                               ByVal byToMsg As String,
                               ByRef refMsgid As String, ByRef refStatuscode As String,
                               ByRef errMessage As String) As Boolean
        Dim responseString As String
        Dim LinesString() As String
        Dim iic As Integer
        Dim strMsg As String
        Dim lineSplit() As String
        Dim myRquest As System.Net.WebRequest
        Dim myResponse As System.Net.WebResponse
        Dim streamReader As System.IO.StreamReader

        Try

            ' The outputs are cleared first so that a reply missing a key leaves it empty rather
            ' than holding a stale value.
            refMsgid = ""
            refStatuscode = ""

            strMsg = My.Settings.MitakeSmsBase & "api/mtk/SmSend"
            '用UTF8編碼
            strMsg = strMsg & "?CharsetURL=UTF8"
            '帳號
            strMsg = strMsg & "&username=" & Uri.EscapeDataString(byNewsletterUser & "")
            '密碼
            strMsg = strMsg & "&password=" & Uri.EscapeDataString(byNewsletterPass & "")
            '電話號碼
            strMsg = strMsg & "&dstaddr=" & Uri.EscapeDataString(byToPhone & "")
            '簡訊來源
            strMsg = strMsg & "&DestName=dorroVia"
            '預約時間
            strMsg = strMsg & "&dlvtime="
            '有效時間
            strMsg = strMsg & "&vldtime=300"
            '內容
            strMsg = strMsg & "&smbody=" & Uri.EscapeDataString(byToMsg & "")
            ' The whole request is a single GET whose query string is built above, with every
            ' caller-supplied value escaped by Uri.EscapeDataString.
            myRquest = System.Net.WebRequest.Create(strMsg)

            ' GetResponse throws on connection failures and HTTP error statuses, which sends
            ' control to the Catch with the status forced to "xx".
            myResponse = myRquest.GetResponse()
            Threading.Thread.Sleep(500)

            ' The body is decoded with Encoding.Default, the system's default code page in .NET
            ' Framework, rather than UTF-8.
            streamReader = New System.IO.StreamReader(myResponse.GetResponseStream(), System.Text.Encoding.Default)
            responseString = streamReader.ReadToEnd()

            streamReader.Close()
            myResponse.Close()

            '取得回傳值
            LinesString = Split(responseString, vbNewLine)

            ' The reply is split on CR LF and lowercased, so keys match regardless of case. The
            ' value is the text between the first and second "=", e.g. "statuscode=1" yields "1",
            ' and a later matching line overwrites an earlier one.
            For iic = 0 To UBound(LinesString)
                LinesString(iic) = LinesString(iic).ToString.ToLower

                If (LinesString(iic).IndexOf("msgid=") >= 0) Then
                    lineSplit = Split(LinesString(iic).ToString, "=")
                    refMsgid = lineSplit(1)
                End If
                If (LinesString(iic).IndexOf("statuscode=") >= 0) Then
                    lineSplit = Split(LinesString(iic).ToString, "=")
                    refStatuscode = lineSplit(1)
                End If
            Next
            '------------------------------------------------------
            Select Case refStatuscode.Trim.ToLower
                ' Only these four codes count as success; any other code, including an empty one
                ' when no statuscode line came back, raises with a message, and the last branch
                ' supplies a generic one.
                Case "0", "1", "2", "4"

                Case "v" '無效的手機號碼
                    ' "v" is matched in lowercase because every reply line was lowercased before
                    ' parsing.
                    Err.Description = "無效的手機號碼"
                    Err.Raise(1)
                Case "5" '簡訊內容有錯誤
                    Err.Description = "簡訊內容有錯誤"
                    Err.Raise(1)
                Case "6" '門號有錯誤
                    Err.Description = "門號有錯誤"
                    Err.Raise(1)
                Case "7" '門號簡訊已停用
                    Err.Description = "門號簡訊已停用"
                    Err.Raise(1)
                Case "8" '門號逾時無送達
                    Err.Description = "門號逾時無送達"
                    Err.Raise(1)

                Case Else
                    Err.Description = "傳送失敗"
                    Err.Raise(1)
            End Select
            '----------------
            Return True
        Catch ex As Exception
            ' Every failure path reports "xx" as the status, which replaces any code parsed from
            ' the reply, while refMsgid keeps whatever was parsed.
            refStatuscode = "xx"
            errMessage = Err.Description
            Return False
        Finally
            If streamReader IsNot Nothing Then streamReader.Close()
            If myResponse IsNot Nothing Then myResponse.Close()
        End Try
    End Function

    ''' <summary>
    ''' debug 新增自動商品編碼
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="cName"></param>
    ''' <param name="ref_sItemCode"></param>
    ''' <param name="referrmsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fun_newItem_CodeGet(ByRef DB As ClassDB,
                                        ByVal cName As String,
                                        ByRef ref_sItemCode As String,
                                        ByRef referrmsg As String) As Boolean

        Dim errMessage As String = ""
        referrmsg = ""
        Try
            '★PuC15 商品編號是否自動編碼
            If DB.PuC15 = "A" Then '商品編號自動編碼
                ' With automatic numbering, the caller's value is discarded and DB.Get_ItemNumber
                ' fills ref_sItemCode; its error text is re-raised on failure.
                ref_sItemCode = ""
                If DB.Get_ItemNumber(DB, ref_sItemCode, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            Else '商品編號要自行編碼
                ' Manual codes must pass three checks in order, and the first failure is returned
                ' through referrmsg.
                If ref_sItemCode.Trim = "" Then
                    Err.Description = "系統設定商品自行編碼「" & cName & "」必須有值。"
                    Err.Raise(1)
                End If
                ' Lengths up to three are rejected, so "ABC" fails and "ABCD" passes.
                If ref_sItemCode.Trim.Length <= 3 Then
                    Err.Description = "系統設定商品自行編碼「" & cName & "」不可編碼小於三碼。"
                    Err.Raise(1)
                End If
                ' Codes that IsNumeric accepts and that are six or fewer long, as Fun_Days.CLEN
                ' measures them, are rejected, e.g. "123456"; a zero-padded "0123456" passes.
                If IsNumeric(ref_sItemCode.Trim) And Fun_Days.CLEN(ref_sItemCode.Trim) <= 6 Then '小於6碼不可 數值
                    ' Numeric strings containing E or e, such as "3.e2", pass IsNumeric through
                    ' exponent notation, so they are allowed and skip the rejection.
                    If InStr(ref_sItemCode.Trim, "E") <> 0 Or _
                       InStr(ref_sItemCode.Trim, "e") <> 0 Then 'chock["3.e2"]
                    Else
                        Err.Description = "系統設定商品自行編碼「" & cName & "」不可編碼為小於6位數的數值。建議前面補0，為7位數。"
                        Err.Raise(1)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            referrmsg = Err.Description
            Return False
        End Try

    End Function
    ''' <summary>
    ''' 取代掉--字串
    ''' </summary>
    ''' <param name="byData"></param>
    ''' <param name="rDataFlag">0.資料/1.欄位</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function upDatafineName(ByVal byData As String, ByVal rDataFlag As Integer) As String
        ' cs_Chack lists sequences to replace; each occurrence of an entry becomes one space.
        Dim cs_Chack() As String = {ChrW(&H2800) & ChrW(&H2800)}
        Dim sR1 As String
        byData = byData.Trim
        ' Replacement happens only for a non-blank value when rDataFlag is 1; otherwise the value
        ' comes back only trimmed, e.g. "A" & pair & "B" with flag 1 becomes "A B".
        If Fun_Days.Trim(byData) <> "" And rDataFlag = 1 Then
            sR1 = ""
            For i As Integer = 0 To cs_Chack.Length - 1
                If byData.IndexOf(cs_Chack(i)) >= 0 Then
                    byData = Replace(Fun_Days.Trim(byData), cs_Chack(i), Space(1))
                End If
            Next
            Return byData
        Else
            Return byData
        End If
    End Function

    ''' <summary>
    ''' 檢查條碼是不使用在商品 Page_Item.aspx
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="cName"></param>
    ''' <param name="cItemCode"></param>
    ''' <param name="cBardCode"></param>
    ''' <param name="referrmsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fun_chack_ItemBarcode(ByRef DB As ClassDB,
                                                    ByVal cName As String,
                                                    ByVal cItemCode As String,
                                                    ByVal cBardCode As String,
                                                    ByRef referrmsg As String,
                                                    Optional by_配對折扣碼 As String = "",
                                                    Optional by_多條碼商品代碼 As String = "") As Boolean
        Dim strSQL As String
        Dim bOK As Boolean = False
        Dim dt1 As New DataTable
        Dim strERR As String = ""

        Try
            referrmsg = ""
            '檢查是返重複資料
            If cBardCode.Trim.Length >= 6 Then
                ' A barcode of six or more characters must not begin with Fun_Days.PuEzBarCode;
                ' the comparison ignores case.
                If Fun_Days.PuEzBarCode.ToUpper = cBardCode.Substring(0, 6).ToUpper Then
                    Err.Description = "條碼前六碼不可使用：" & Fun_Days.PuEzBarCode & ",系統已使用。"
                    Err.Raise(1)
                End If
            End If
            ' This check is case-sensitive and rejects the system code anywhere in the barcode,
            ' not only at the start.
            If InStr(cBardCode, Fun_Days.PuEzBarCodeB) <> 0 Then
                Err.Description = "條碼不可使用" & Fun_Days.PuEzBarCodeB & ",系統已使用。"
                Err.Raise(1)
            End If
            ' Item barcodes in TBA011.C30 are compared. The A01<>cItemCode condition lets an item
            ' keep its own barcode while it is edited, and C30<>'' keeps items with no barcode
            ' from matching.
            strSQL = " select A01,C27,C51 from TBA011 where C30<>'' and C30={0} and A01<>{1}"
            strSQL = String.Format(strSQL, DB.sqlstr(cBardCode, False), DB.sqlstr(cItemCode, False))
            dt1 = DB.GetDataTable(DB, strSQL, strERR)

            If strERR.Trim <> "" Then
                Err.Description = strERR
                Err.Raise(1)
            End If

            '有資料
            If dt1.Rows.Count <> 0 Then
                ' Only the first clashing row is reported: an empty C51 is labelled a product
                ' code, any other value a combination code, and C27 = "Y" adds the inactive-item
                ' label.
                Dim s代碼類別 As String = ""
                If Fun_Days.Trim(dt1.Rows(0)("C51")) = "" Then
                    s代碼類別 = "商品代碼"
                Else
                    s代碼類別 = "組合代碼"
                End If
                If Fun_Days.Trim(dt1.Rows(0)("C27")) = "Y" Then '失效品
                    s代碼類別 = s代碼類別 & " 失效商品"
                End If
                Err.Description = s代碼類別 & "[" & dt1.Rows(0)("A01").ToString.Trim & "]已使用條碼:" & cBardCode
                Err.Raise(1)
            End If

            ' dt1 is cleared and reset before reuse, so no columns or rows from the first query
            ' remain.
            dt1.Clear()
            dt1.Reset()
            '檢查條碼是不配對折扣碼 
            Dim str配對折扣編號 As String = ""
            ' Pairing-discount barcodes in TBA011PrTyX.C05 are checked, with the record named by
            ' by_配對折扣碼 excluded; any A01 that comes back means a clash.
            strSQL = " select A01 from TBA011PrTyX where C05<>'' and C05={0} and A01<>{1}"
            strSQL = String.Format(strSQL, DB.sqlstr(cBardCode, False), DB.sqlstr(by_配對折扣碼, False))
            str配對折扣編號 = Fun_Days.Trim(DB.GetData(DB, strSQL, False))

            If str配對折扣編號 <> "" Then '有資料
                Err.Description = "配對折扣代碼[" & str配對折扣編號 & "]已使用條碼:" & cBardCode
                Err.Raise(1)
            End If
            '檢查條碼是不商品多條碼

            strSQL = " select a.A01,a.C27,a.C51 from TBA011 a inner join TBA176 b on a.A01=b.A01"
            ' The multi-barcode table TBA176 is joined to TBA011 so the owning item's C27 and C51
            ' can be reported, with the item in by_多條碼商品代碼 excluded.
            strSQL = strSQL & " where b.C01<>'' and b.C01={0} and a.A01<>{1}"
            strSQL = String.Format(strSQL, DB.sqlstr(cBardCode, False), DB.sqlstr(by_多條碼商品代碼, False))
            dt1 = DB.GetDataTable(DB, strSQL, strERR)

            If strERR.Trim <> "" Then
                Err.Description = strERR
                Err.Raise(1)
            End If
            If dt1.Rows.Count <> 0 Then '有資料
                Dim s代碼類別 As String = ""

                If Fun_Days.Trim(dt1.Rows(0)("C51")) = "" Then
                    s代碼類別 = "商品代碼"
                Else
                    s代碼類別 = "組合代碼"
                End If
                If Fun_Days.Trim(dt1.Rows(0)("C27")) = "Y" Then '失效品
                    s代碼類別 = s代碼類別 & " 失效商品"
                End If
                Err.Description = s代碼類別 & "[" & dt1.Rows(0)("A01").ToString.Trim & "]已使用在(商品多條碼):" & cBardCode
                Err.Raise(1)
            End If

            dt1.Clear()
            dt1.Reset()
            ' bOK turns True only after all three lookups find no clash; the first clash found
            ' stops the checks and becomes referrmsg.
            bOK = True
        Catch ex As Exception
            referrmsg = Err.Description
            bOK = False
        End Try
        Return bOK
    End Function

End Class
