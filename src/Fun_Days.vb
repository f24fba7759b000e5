' Shared helpers for a database-backed sales and stock program: constants for document types,
' payment and account codes, plus functions for time stamps, zero padding, rounding, date checks,
' fixed-width text and serial document numbers. Several label strings are module-level variables
' that pub_ConvStr rewrites in place through fw, and each call runs fw again on their current
' values. NumberMY and NumberMYD_New read the highest existing number in a date range through the
' caller's ClassDB command and adapter, then add one to its tail. Stock edits and TBB012 deletes
' are passed on to Bislogic. The two deposit routines chain a delete, ledger lines through
' fun_App7 and a final sum step, in that order.
Imports System.Text
Module Fun_Days
    ''' <summary>
    ''' Names returned by fun_get_dbType for the two database kinds it tells apart.
    ''' </summary>
    Public Const PubDBMsSqlName As String = "MSSQL"
    Public Const PubDBAccessName As String = "ACCESS"

    Public Const PubstrSalon As String = "A"
    Public Const vbCrLf2 As String = vbCrLf & vbCrLf
    Public Const pub_DELDay As String = "2021/12/31"
    '現金	00001
    '信用卡 00002
    '應收帳款00003
    '儲值抵扣00004


    Public Const PubAR多種支付 As String = "00000"
    Public Const PubAR現金 As String = "00001"
    Public Const PubAR信用卡 As String = "00002"
    Public Const PubAR應收帳款 As String = "00003"
    Public Const PubAR儲值抵扣 As String = "00004"
    '**工單庫存管理
    Public Const PuTBB014_工單 As String = "TBB163"
    Public Const PuTBB018_工單 As String = "TBB163"
    '加工 維修 租借
    Public Const PuTBB018_C08_加工 As String = "A"
    Public Const PuTBB018_C08_維修 As String = "B"
    Public Const PuTBB018_C08_租借 As String = "C"
    '工單租借出貨更新工作站
    Public Const PuTBB020_C08_租借 As String = "C"
    ''' <summary>
    ''' Channel tags for Shopee orders; pub_E蝦皮New is a prefix shared by the other three.
    ''' </summary>
    Public Const pub_E蝦皮New As String = "shopee_"
    Public Const pub_E蝦皮24h As String = "shopee_24h"
    Public Const pub_E蝦皮24h非寄倉 As String = "shopee_24h(非寄倉)"
    Public Const pub_E蝦皮_API As String = "shopee_API"


    '申請單
    Public Const PuTBB107申請單 As String = "A"
    '訂單
    Public Const PuTBB107訂單 As String = "B"
    '銷單
    Public Const PuTBB107銷單 As String = "C"
    '銷退
    Public Const PuTBB107銷退 As String = "D"
    '進退貨
    Public Const PuTBB107進貨 As String = "E"


    ''' <summary>
    ''' POS item codes and display names; these are variables rather than constants, so other code
    ''' can reassign them at run time.
    ''' </summary>
    Public PuPOS差額項目 As String = "001"
    Public PuPOS配組折扣 As String = "008"
    Public PuPOS配組折扣名稱 As String = "配組折扣"
    Public PuPOS紅藍配 As String = "009"
    Public PuPOS紅藍配名稱 As String = "紅藍配折扣"

    '報價單轉訂單
    Public pub_國外報價轉訂單 As String = "國外報價轉訂單"
    Public pub_報價轉訂單 As String = "報價轉訂單"
    Public Pub_訂金 As String = "訂金"

    Public pub_缺 As String = "{缺"
    ''' <summary>
    ''' Keeps the unconverted marker text, since pub_ConvStr rewrites pub_缺 but not this copy.
    ''' </summary>
    Public pub_缺def As String = "{缺"
    Public pub_加購品 As String = "加購品"
    Public pub_贈品 As String = "贈品"
    Public pub_手動折扣 As String = "手動折扣"

    Public PuEzBarCode As String = "EZTOOL"

    Public PuEzBarCodeB As String = "$$"


    Public Pb紅藍配_總額_ck_str As String = "1€@"


    ''' <summary>
    ''' Account codes; PuCodeAc2005 is the account the two tax1 routines below use for their single
    ''' ledger line.
    ''' </summary>
    Public PuCodeAc2001 As String = "2001"
    Public PuCodeAc2005 As String = "2005"
    Public PuCodeAc5101 As String = "5101"
    Public PuCodeAc5202 As String = "5202"
    Public PuCodeAc5301 As String = "5301"
    Public PuCodeAc5402 As String = "5402"

    Public PuCodeAc7400 As String = "7400"
    Public PuCodeAc7401 As String = "7401"
    Public PuCodeAc7402 As String = "7402"
    Public PuCodeAc7403 As String = "7403"
    Public PuCodeAc4153 As String = "4153"

    Public PuCodeAc7410 As String = "7410"
    Public PuCodeAc7411 As String = "7411"
    Public PuCodeAc7412 As String = "7412"
    Public PuCodeAc7413 As String = "7413"
    Public PuCodeAc7415 As String = "7415"
    Public PuCodeAc7416 As String = "7416"
    Public PuCodeAc4A91 As String = "4A91"
    Public PuCodeAc5A91 As String = "5A91"




    ''' <summary>
    ''' Single-letter type codes for TBB012 records; PuTBB012訂單 is the type the tax1 routines delete
    ''' by and pass to fun_App7.
    ''' </summary>
    Public PuTBB012訂單 As String = "Y"
    Public PuTBB012銷單 As String = "S"
    Public PuTBB012銷退 As String = "U"
    Public PuTBB012發票 As String = "V"
    Public PuTBB012領料 As String = "A"

    Public PuTBB012進貨 As String = "I"
    Public PuTBB012退貨 As String = "R"

    Public PuTBB012整批收款 As String = "X"
    Public PuTBB012整批付款 As String = "W"


    ''' <summary>
    ''' Returns the 1-based position of str2 in str1, or 0 when absent; only on a miss does it
    ''' search again for str2 converted by fw, so with byLang "A" a match in either form is found.
    ''' No return type is declared, so the Integer comes back as Object.
    ''' </summary>
    Public Function InStr_fw(ByVal str1 As String, ByVal str2 As String, ByVal byLang As String)
        Dim RR As Integer
        RR = InStr(str1, str2)
        If RR <= 0 Then
            RR = InStr(str1, fw(str2, byLang))
        End If
        Return RR
    End Function


    '繁體轉簡體
    Public Function fw(cTextTW As String, byLanguage As String) As String
        Dim fx As New Bislogic
        Try
            Select Case byLanguage
                Case "A"
                    fw = fx.pu_twcn(cTextTW)
                Case Else
                    fw = cTextTW
            End Select
        Catch ex As Exception
            fw = cTextTW
        End Try
    End Function
    ''' <summary>
    ''' Case-insensitive test for the Jet OLEDB provider text; an empty string or any other provider
    ''' counts as MSSQL, while Nothing throws on ToLower.
    ''' </summary>
    Public Function fun_get_dbType(ByVal DBconnectionstring As String) As String
        If DBconnectionstring.ToLower.IndexOf("Microsoft.Jet.OLEDB".ToLower) < 0 Then
            Return PubDBMsSqlName
        Else
            Return PubDBAccessName
        End If
    End Function
    ''' <summary>
    ''' Rewrites the shared labels in place with fw; each call converts the current value again
    ''' rather than the original text, and the result is always True.
    ''' </summary>
    Public Function pub_ConvStr(ByVal byLang As String) As Boolean
        pub_缺 = fw(pub_缺, byLang)
        pub_報價轉訂單 = fw(pub_報價轉訂單, byLang)
        pub_手動折扣 = fw(pub_手動折扣, byLang)
        pub_贈品 = fw(pub_贈品, byLang)
        pub_加購品 = fw(pub_加購品, byLang)
        Pub_訂金 = fw(Pub_訂金, byLang)
        pub_國外報價轉訂單 = fw(pub_國外報價轉訂單, byLang)
        Return True
    End Function

    ''' <summary>
    ''' Left-pads with zeros to Lens characters, e.g. "7" with Lens 3 passes through "07" to "007";
    ''' a longer string comes back unchanged and is never cut. Numbers passed in become strings by
    ''' implicit conversion.
    ''' </summary>
    Public Function AddZero(ByVal AAA As String, ByVal Lens As Integer) As String
        Dim BBB As String
        BBB = AAA
        If Len(BBB) > Lens Then Return BBB
        If Len(BBB) = Lens Then Return BBB
        Do Until Len(BBB) = Lens
            BBB = "0" & BBB
        Loop
        Return BBB
    End Function
    ''' <summary>
    ''' These time and date helpers format with the invariant culture, so the separators are always
    ''' "/" and ":" whatever the machine's regional settings.
    ''' </summary>
    Public Function getDay_HH_mm()
        Return Date.Now.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Function getDay_HH_mm_ss()
        Return Date.Now.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Function getDay_yyyy_MM_dd()
        Return Date.Now.ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Seventeen digits: date, time and three-digit milliseconds, with no separators.
    ''' </summary>
    Public Function getDayyyyyMMddHHmmssfff() As String
        Return Date.Now.ToString("yyyyMMddHHmmssfff", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' With bsec 0 the tail is the real milliseconds; otherwise the stamp stops at seconds and
    ''' bsec, padded to three digits, takes their place, e.g. bsec 5 ends in "005". A bsec whose
    ''' text is longer than three characters, such as 12.5, is appended in full.
    ''' </summary>
    Public Function ctime4(Optional bsec As Double = 0) As String
        If bsec = 0 Then
            Dim RR As String = Date.Now.ToString("yyyyMMddHHmmssfff", System.Globalization.CultureInfo.InvariantCulture)
            Return RR
        Else
            Dim RR As String = Date.Now.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture)
            RR &= AddZero(bsec.ToString, 3)
            Return RR
        End If
    End Function

    Public Function ctime5() As String
        Dim RR As String = ""
        Return Date.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Function Ctime() As String
        Dim RR As String = Date.Now.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        Return RR
    End Function

    Public Function Cdays() As String
        Return Date.Now.ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Rounds by formatting to the given number of decimals and converting the text back to Double,
    ''' e.g. 1.26 at precision 1 becomes "1.3" and then 1.3. Non-numeric input gives 0; precisions
    ''' other than 0 to 4 use two decimals.
    ''' </summary>
    Public Function RoundS(ByVal DouValue As Object, Optional ByVal DouPrecise As Double = 0) As Double
        ' Concatenating with an empty string turns Nothing into text that IsNumeric can test.
        DouValue = DouValue & ""
        If Not IsNumeric(DouValue) Then DouValue = 0
        Select Case DouPrecise
            Case 0
                Return Format(CDbl(DouValue), "#0")
            Case 1
                Return Format(CDbl(DouValue), "#0.0")
            Case 2
                Return Format(CDbl(DouValue), "#0.00")
            Case 3
                Return Format(CDbl(DouValue), "#0.000")
            Case 4
                Return Format(CDbl(DouValue), "#0.0000")
            Case Else
                Return Format(CDbl(DouValue), "#0.00")
        End Select
    End Function

    ''' <summary>
    ''' Builds the date text by hand so the separator is always "/", with month and day padded to
    ''' two digits by AddZero. dtBDay is already a Date, so Date.Parse first turns it into text in
    ''' the current culture and reads it back; only if that throws does the Format branch below run.
    ''' </summary>
    Public Function FormatDay(ByVal dtBDay As Date, ByVal cBFormatstr As String) As String
        Dim boo轉換功能 As Boolean = False
        Dim strTemp As String = ""
        Try
            Dim dt1 As Date = Date.Parse(dtBDay)
            Select Case cBFormatstr.Trim
                Case "yyyy"
                    strTemp = dt1.Year
                Case "yyyy/MM"
                    strTemp = dt1.Year & "/" & AddZero(dt1.Month, 2)
                Case "yyyy/MM/dd"
                    strTemp = dt1.Year & "/" & AddZero(dt1.Month, 2) & "/" & AddZero(dt1.Day, 2)
                ' Any format other than the three named ones falls back to yyyy/MM/dd.
                Case Else
                    strTemp = dt1.Year & "/" & AddZero(dt1.Month, 2) & "/" & AddZero(dt1.Day, 2)
            End Select
            boo轉換功能 = True
        Catch ex As Exception
            boo轉換功能 = False
        End Try
        If Not boo轉換功能 Then
            Select Case cBFormatstr.Trim
                Case "yyyy"
                    strTemp = Format(dtBDay, "yyyy")
                Case "yyyy/MM"
                    strTemp = Format(dtBDay, "yyyy/MM")
                    ' Format writes the culture's date separator in place of "/", so the pieces
                    ' are cut at fixed positions and rejoined with a literal "/".
                    strTemp = strTemp.Substring(0, 4) & "/" & strTemp.Substring(5, 2)
                Case "yyyy/MM/dd"
                    strTemp = Format(dtBDay, "yyyy/MM/dd")
                    strTemp = strTemp.Substring(0, 4) & "/" & strTemp.Substring(5, 2) & "/" & strTemp.Substring(8, 2)
                Case Else
                    strTemp = Format(dtBDay, "yyyy/MM/dd")
                    strTemp = strTemp.Substring(0, 4) & "/" & strTemp.Substring(5, 2) & "/" & strTemp.Substring(8, 2)
            End Select
        End If
        Return strTemp
    End Function
    ''' <summary>
    ''' Returns the next serial number for pField in pTable: a date prefix plus a counter one above
    ''' the highest existing value in that period. DB.PuC36 "A" or code6 gives yyyyMM plus six
    ''' digits, any other setting yyyyMMdd plus four digits. rDay must be a valid date exactly ten
    ''' characters long, otherwise today is used. The query runs on DB.objCmd and DB.objAdapt,
    ''' replacing their command text.
    ''' </summary>
    Public Function NumberMY(ByRef DB As ClassDB, ByVal pTable As String, ByVal pField As String, Optional ByVal rDay As String = "", Optional code6 As Boolean = False) As String
        Dim strsql As String = ""
        Dim strSBYear As String = ""
        Dim strEBYear As String = ""
        Dim objAdapt As DataTable = New DataTable
        Dim NumberMYStr As String
        NumberMYStr = ""
        If Not IsDate(rDay) Then
            rDay = Cdays()
        Else
            If rDay.Length <> 10 Then
                rDay = Cdays()
            End If
        End If
        ' Both bounds share the date prefix, so a plain string BETWEEN picks only numbers of this
        ' month or day.
        If DB.PuC36 = "A" Then
            strSBYear = Format(CDate(rDay), "yyyyMM") & "000000"
            strEBYear = Format(CDate(rDay), "yyyyMM") & "999999"
        Else
            strSBYear = Format(CDate(rDay), "yyyyMMdd") & "0000"
            strEBYear = Format(CDate(rDay), "yyyyMMdd") & "9999"
        End If
        ' code6 forces the monthly range even when PuC36 is not "A", and its block after the query
        ' overrides the four-digit result.
        If code6 Then
            strSBYear = Format(CDate(rDay), "yyyyMM") & "000000"
            strEBYear = Format(CDate(rDay), "yyyyMM") & "999999"
        End If
        ' With PuC701 "A", TBB009 and TBB009L share one sequence: the value from each table is
        ' combined through UNION ALL and taken again in the outer select. The result column is
        ' named A01 while the row is read by pField, so this branch expects pField to be A01.
        If (pTable = "TBB009" Or pTable = "TBB009L") And DB.PuC701 = "A" Then
            strsql = "select " & Ft_IIF_ISnull_MAX(DB.PubDBType, "x.A01", "'" & strSBYear & "'") & " as A01 FROM ("
            strsql &= " select " & Ft_IIF_ISnull_MAX(DB.PubDBType, "a.A01", "'" & strSBYear & "'") & " as A01 from TBB009 a"
            strsql = strsql & " where a.A01 between '" & strSBYear & "' and '" & strEBYear & "'"
            strsql &= " union all"
            strsql &= " select " & Ft_IIF_ISnull_MAX(DB.PubDBType, "a.A01", "'" & strSBYear & "'") & " as A01 from TBB009L a"
            strsql = strsql & " where a.A01 between '" & strSBYear & "' and '" & strEBYear & "'"
            strsql &= " ) as x"


        Else
            ' Top 1 with a descending sort yields the highest number in range, or no row when the
            ' period has none.
            strsql = "select Top 1 " & pField & " from " & pTable
            strsql = strsql & " where " & pField & " between " & ""
            strsql = strsql & "'" & strSBYear & "' and '" & strEBYear & "'"
            strsql = strsql & " order by " & pField & " desc "
        End If


        DB.objCmd.CommandText = strsql
        DB.objAdapt.SelectCommand = DB.objCmd
        DB.objAdapt.Fill(objAdapt)
        If DB.PuC36 = "A" Then
            If objAdapt.Rows.Count > 0 Then
                ' The last six digits of the found value plus one, padded back, e.g. yyyyMM000041
                ' gives yyyyMM000042. Since AddZero never truncates, a counter past 999999 grows
                ' to seven digits.
                NumberMYStr = Format(CDate(rDay), "yyyyMM") & AddZero(CDbl(Right(CStr(CDbl(objAdapt.Rows(0).Item(pField))), 6)) + 1, 6)
            Else
                ' An empty month starts at 000001.
                NumberMYStr = Format(CDate(rDay), "yyyyMM") & "000001"
            End If
        Else
            If objAdapt.Rows.Count > 0 Then
                ' Daily form: yyyyMMdd0041 gives yyyyMMdd0042, and 9999 plus one becomes the
                ' five-digit 10000.
                NumberMYStr = Format(CDate(rDay), "yyyyMMdd") & AddZero(CDbl(Right(CStr(CDbl(objAdapt.Rows(0).Item(pField))), 4)) + 1, 4)
            Else
                NumberMYStr = Format(CDate(rDay), "yyyyMMdd") & "0001"
            End If
        End If
        If code6 Then
            If objAdapt.Rows.Count > 0 Then
                NumberMYStr = Format(CDate(rDay), "yyyyMM") & AddZero(CDbl(Right(CStr(CDbl(objAdapt.Rows(0).Item(pField))), 6)) + 1, 6)
            Else
                NumberMYStr = Format(CDate(rDay), "yyyyMM") & "000001"
            End If
        End If
        ' Only the local result table is released; the command and adapter stay with DB for later
        ' calls.
        objAdapt.Reset()
        objAdapt.Dispose()
        Return NumberMYStr
    End Function

    ''' <summary>
    ''' Same as the daily branch of NumberMY without the PuC36, code6 and TBB009 cases: always
    ''' yyyyMMdd plus a four-digit counter, starting at 0001 for an empty day. Unlike NumberMY, the
    ''' length check trims rDay first.
    ''' </summary>
    Public Function NumberMYD_New(ByRef DB As ClassDB, ByVal pTable As String, ByVal pField As String, Optional ByVal rDay As String = "") As String
        Dim strsql As String = ""
        Dim strSBYear As String = ""
        Dim strEBYear As String = ""
        Dim objAdapt As DataTable = New DataTable
        Dim NumberMYStr As String
        NumberMYStr = ""
        If IsDate(rDay) Then
            If rDay.Trim.Length <> 10 Then
                rDay = Cdays()
            End If
        Else
            rDay = Cdays()
        End If
        strSBYear = Format(CDate(rDay), "yyyyMMdd") & "0000"
        strEBYear = Format(CDate(rDay), "yyyyMMdd") & "9999"
        strsql = "select top 1 " & pField & " from " & pTable
        strsql = strsql & " where " & pField & " between " & ""
        strsql = strsql & "'" & strSBYear & "' and '" & strEBYear & "'"
        strsql = strsql & "order by " & pField & " desc "
        DB.objCmd.CommandText = strsql
        DB.objAdapt.SelectCommand = DB.objCmd
        DB.objAdapt.Fill(objAdapt)
        If objAdapt.Rows.Count > 0 Then
            NumberMYStr = Format(CDate(rDay), "yyyyMMdd") & AddZero(CDbl(Right(CStr(CDbl(objAdapt.Rows(0).Item(pField))), 4)) + 1, 4)
        Else
            NumberMYStr = Format(CDate(rDay), "yyyyMMdd") & "0001"
        End If
        objAdapt.Reset()
        objAdapt.Dispose()
        Return NumberMYStr
    End Function


    ''' <summary>
    ''' Passes the stock edit to Bislogic.fun_stockEdit and returns its outcome; ErrMessage is
    ''' handed through for the callee to fill.
    ''' </summary>
    Public Function fun_whstock(ByRef DB As ClassDB, ByVal strType As String, ByVal strTable As String, ByVal leInto As Boolean, ByVal intpn As Integer, ByVal str單號 As String, ByVal str店號 As String, ByVal str登入者 As String, ByRef ErrMessage As String) As Boolean
        Dim fx As New Bislogic
        If Not fx.fun_stockEdit(DB, strType, strTable, leInto, intpn, str單號, str店號, str登入者, ErrMessage) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only an intpn of -1, 0 or 1 reaches Bislogic.fun_stockEdit_GS; any other value returns False
    ''' with a message asking to run again, and no stock call is made. referrmsg is cleared first,
    ''' and the login name is joined with an empty string so Nothing arrives as an empty string.
    ''' </summary>
    Public Function fun_whstock_GS(ByRef DB As ClassDB, ByVal strType As String, ByVal strTable As String, ByVal s單據日期 As String, ByVal intpn As Integer, ByVal str單號 As String, ByVal str登入者 As String, ByRef referrmsg As String) As Boolean
        referrmsg = ""
        Dim strMSG As String = ""
        If intpn >= -1 And intpn <= 1 Then
            Dim fx As New Bislogic
            If Not fx.fun_stockEdit_GS(DB, strType, strTable, s單據日期, intpn, str單號, str登入者 & "", referrmsg) Then
                Return False
            End If
            Return True
        Else
            referrmsg = "資料發生異常!!請重新在執行一次。"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes TBB012 records of type PuTBB012訂單 for TxtA01 and store "A", then, when TxtC46 is
    ''' non-zero, writes a header and one line on account PuCodeAc2005 through fun_App7 and ends
    ''' with sub_OtherMatherUpSum. The line text joins title1, the order number, TxtC49, TxtC01 and
    ''' the translated Pub_訂金 label with spaces. A failed delete raises error 1, so nothing is
    ''' written after it.
    ''' </summary>
    Public Sub tax1_報價轉訂單訂金(ByRef DB As ClassDB, ByRef TxtA01 As String, ByRef TxtC01 As String, ByRef Txttax2 As String, ByRef TxtC46 As String, ByRef TxtC49 As String, ByRef ComboA02 As String, ByRef ComboC63 As String, ByRef title1 As String, ByVal byLanguage As String)
        Dim strCmdtext As StringBuilder = New StringBuilder
        Dim strInputFile As String = ""
        Dim objAdapt As DataTable = New DataTable
        Dim DeletTBB012msg As String = ""
        Dim strtemp As String
        If Not fun_DelTBB012(DB, PuTBB012訂單, TxtA01, "A", DeletTBB012msg) Then
            ' Err.Raise without a description keeps the one just set on Err, so the caller sees
            ' the delete message.
            Err.Description = DeletTBB012msg
            Err.Raise(1)
        End If
        Dim Amount3 As Double = CDBL_X(TxtC46)
        If Amount3 <> 0 Then
            ' Header for the entry, built from TxtC01, Txttax2 and ComboC63 under type PuTBB012訂單
            ' and number TxtA01, with the fixed text "SysTem".
            fun_App7.sub_OtherMather(DB, strInputFile, TxtC01, "1", Txttax2, Txttax2, "SysTem", PuTBB012訂單, TxtA01, ComboC63)
            If CDBL_X(TxtC46) <> 0 Then
                strtemp = title1 & ":" & Space(1) & TxtA01 & Space(1) & fw("", byLanguage) & TxtC49 & Space(1) & fw("", byLanguage) & TxtC01 & Space(1) & fw("", byLanguage) & fw(Pub_訂金, byLanguage)
                fun_App7.sub_OtherInData(DB, strInputFile, PuCodeAc2005, strtemp, TxtC46, True)
            End If
        End If


        ' strInputFile starts empty and is passed to each fun_App7 call; the sum step runs only if
        ' it holds text by then.
        If strInputFile.Trim <> "" Then
            fun_App7.sub_OtherMatherUpSum(DB, strInputFile)
        End If
    End Sub
    ''' <summary>
    ''' Same steps as tax1_報價轉訂單訂金, but the ledger line text is title1 alone and no TxtC49 is taken.
    ''' </summary>
    Public Sub tax1_國外報價轉訂單訂金(ByRef DB As ClassDB, ByRef TxtA01 As String, ByRef TxtC01 As String, ByRef Txttax2 As String, ByRef TxtC46 As String, ByRef ComboA02 As String, ByRef ComboC63 As String, ByRef title1 As String, ByVal byLanguage As String)
        Dim strCmdtext As StringBuilder = New StringBuilder
        Dim strInputFile As String = ""
        Dim objAdapt As DataTable = New DataTable
        Dim DeletTBB012msg As String = ""

        Dim strtemp As String
        If Not fun_DelTBB012(DB, PuTBB012訂單, TxtA01, "A", DeletTBB012msg) Then
            Err.Description = DeletTBB012msg
            Err.Raise(1)
        End If
        Dim Amount3 As Double = CDBL_X(TxtC46)

        If Amount3 <> 0 Then
            fun_App7.sub_OtherMather(DB, strInputFile, TxtC01, "1", Txttax2, Txttax2, "SysTem", PuTBB012訂單, TxtA01, ComboC63)
            If CDBL_X(TxtC46) <> 0 Then
                strtemp = title1
                fun_App7.sub_OtherInData(DB, strInputFile, PuCodeAc2005, strtemp, TxtC46, True)
            End If
        End If


        If strInputFile.Trim <> "" Then
            fun_App7.sub_OtherMatherUpSum(DB, strInputFile)
        End If
    End Sub
    ''' <summary>
    ''' Wraps Bislogic.fun_tbb012DEL; on failure ErrMsg holds whatever the callee set and the result
    ''' is False.
    ''' </summary>
    Public Function fun_DelTBB012(ByRef DB As ClassDB, ByVal by類型 As String, ByVal by單號 As String, ByVal by店號 As String, ByRef ErrMsg As String) As Boolean
        Dim userDBSTOCKDB As New Bislogic
        If Not userDBSTOCKDB.fun_tbb012DEL(DB, by類型, by單號, by店號, ErrMsg) Then
            ErrMsg = ErrMsg
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns an empty string when rData is valid, or when it is blank and rleSel is False;
    ''' otherwise a message naming rColName. A valid value contains "/", is exactly ten characters
    ''' long and passes IsDate, so a short form such as yyyy/M/d with eight characters is rejected.
    ''' </summary>
    Public Function ChackDay(ByVal rData As String, ByVal rColName As String, ByVal rleSel As Boolean) As String
        Dim strErrorMsg As String = ""
        ' This Trim is the module's own, so Nothing counts as blank instead of throwing.
        If Trim(rData) = "" Then
            If rleSel = True Then
                Return "請輸入「" & rColName & "」..."
            End If
        Else
            If InStr(rData, "/") Then
                If Len(rData) = 10 Then
                    If IsDate(rData) <> True Then
                        Return "「" & rColName & "」 輸入錯誤，格式為 yyyy/MM/dd..."
                    End If
                Else
                    Return "「" & rColName & "」 輸入錯誤，格式為 yyyy/MM/dd..."
                End If
            Else
                Return "「" & rColName & "」輸入錯誤，格式為 yyyy/MM/dd..."
            End If
        End If
        Return strErrorMsg
    End Function

    ''' <summary>
    ''' True when any character counts 2 in CLEN, that is, has a code above 255. Nothing input
    ''' throws inside the Try and yields False.
    ''' </summary>
    Public Function Sqlchack_NCHAR(ByVal rData As String) As Boolean
        Try
            ' The loop runs over the untrimmed length but reads the trimmed text; positions past
            ' its end give an empty string from Mid, whose width 0 never matches.
            For iks As Integer = 1 To rData.Length
                If CLEN(Mid(rData.Trim, iks, 1)) = 2 Then
                    Return True
                End If
            Next
        Catch

        End Try

        Return False
    End Function
    ''' <summary>
    ''' Display width: characters above code 255 count 2, others 1, e.g. "A" plus one CJK character
    ''' gives 3.
    ''' </summary>
    Public Function CLEN(rStr As String) As Integer
        Dim cal As Integer = 0
        For Each cw As Char In rStr.ToCharArray
            cal = cal + IIf(AscW(cw) > 255, 2, 1)
        Next
        Return cal
    End Function
    ''' <summary>
    ''' Fits ABC into PP display columns as CLEN counts them: trailing characters are dropped until
    ''' it fits, then spaces fill the rest, after the text or before it when strInt is True. E.g. PP
    ''' 5 with three CJK characters (width 6) keeps two (width 4) plus one space.
    ''' </summary>
    Public Function PrnStr(PP As Integer, ABC As String, Optional strInt As Boolean = False) As String
        Dim ABS As String = ""
        Try
            Do Until CLEN(ABC) <= PP
                ABC = Left(ABC, Len(ABC) - 1)
            Loop
            ABS = Space(PP - CLEN(ABC))
            If strInt Then
                Return ABS & ABC
            Else
                Return ABC + ABS
            End If
        Catch ex As Exception
            Return ABC
        End Try
    End Function

    ''' <summary>
    ''' Shadows the VB Trim inside this module; it takes any Object and joins it with an empty
    ''' string first, so numbers and Nothing become text before trimming.
    ''' </summary>
    Public Function Trim(AA) As String
        Return Microsoft.VisualBasic.Trim(AA & "")
    End Function


    ''' <summary>
    ''' Formats a number to DB.intRound decimals (0 to 5, anything else 2); non-numeric input
    ''' becomes 0. DB.PuC714 "B" always shows every decimal while other settings drop trailing
    ''' zeros, and BoolIntRound True leaves out thousands grouping. E.g. 1234.5 at two places is
    ''' "1,234.50" under "B" and "1,234.5" otherwise.
    ''' </summary>
    Public Function FormatRound(ByRef DB As ClassDB, ByVal rData As Object, Optional ByVal BoolIntRound As Boolean = False, Optional ByVal zero_empty As Boolean = False) As String
        rData = IIf(IsNumeric(rData & ""), rData, 0)
        Dim strTEMP As String = ""
        If DB.PuC714 = "B" Then
            If BoolIntRound = True Then
                Select Case DB.intRound
                    Case 0
                        strTEMP = Format(CDbl(rData), "#0")
                    Case 1
                        strTEMP = Format(CDbl(rData), "#0.0")
                    Case 2
                        strTEMP = Format(CDbl(rData), "#0.00")
                    Case 3
                        strTEMP = Format(CDbl(rData), "#0.000")
                    Case 4
                        strTEMP = Format(CDbl(rData), "#0.0000")
                    Case 5
                        strTEMP = Format(CDbl(rData), "#0.00000")
                    Case Else
                        strTEMP = Format(CDbl(rData), "#0.00")
                End Select
            Else
                Select Case DB.intRound
                    Case 0
                        strTEMP = Format(CDbl(rData), "##,##0")
                    Case 1
                        strTEMP = Format(CDbl(rData), "##,##0.0")
                    Case 2
                        strTEMP = Format(CDbl(rData), "##,##0.00")
                    Case 3
                        strTEMP = Format(CDbl(rData), "##,##0.000")
                    Case 4
                        strTEMP = Format(CDbl(rData), "##,##0.0000")
                    Case 5
                        strTEMP = Format(CDbl(rData), "##,##0.00000")
                    Case Else
                        strTEMP = Format(CDbl(rData), "##,##0.00")
                End Select
            End If
        Else
            If BoolIntRound = True Then
                Select Case DB.intRound
                    Case 0
                        strTEMP = Format(CDbl(rData), "#0")
                    Case 1
                        strTEMP = Format(CDbl(rData), "#0.#")
                    Case 2
                        strTEMP = Format(CDbl(rData), "#0.##")
                    Case 3
                        strTEMP = Format(CDbl(rData), "#0.###")
                    Case 4
                        strTEMP = Format(CDbl(rData), "#0.####")
                    Case 5
                        strTEMP = Format(CDbl(rData), "#0.#####")
                    Case Else
                        strTEMP = Format(CDbl(rData), "#0.##")
                End Select
            Else
                Select Case DB.intRound
                    Case 0
                        strTEMP = Format(CDbl(rData), "##,##0")
                    Case 1
                        strTEMP = Format(CDbl(rData), "##,##0.#")
                    Case 2
                        strTEMP = Format(CDbl(rData), "##,##0.##")
                    Case 3
                        strTEMP = Format(CDbl(rData), "##,##0.###")
                    Case 4
                        strTEMP = Format(CDbl(rData), "##,##0.####")
                    Case 5
                        strTEMP = Format(CDbl(rData), "##,##0.#####")
                    Case Else
                        strTEMP = Format(CDbl(rData), "##,##0.##")
                End Select
            End If
        End If
        ' The zero test reads the formatted text through CDBL_X rather than rData, so it sees the
        ' value after rounding.
        If zero_empty And CDBL_X(strTEMP) = 0 Then
            strTEMP = ""
        End If
        Return strTEMP
    End Function


    ''' <summary>
    ''' Same width-based truncation and padding as PrnStr, including the return of the cut text on
    ''' an exception.
    ''' </summary>
    Public Function PrnStrTESTTESST(PP As Integer, ABC As String, Optional strInt As Boolean = False) As String
        Dim ABS As String = ""
        Try
            Do Until CLEN(ABC) <= PP
                ABC = Left(ABC, Len(ABC) - 1)
            Loop
            ABS = Space(PP - CLEN(ABC))
            If strInt Then
                Return ABS & ABC
            Else
                Return ABC + ABS
            End If
        Catch ex As Exception
            Return ABC
        End Try
    End Function

    ''' <summary>
    ''' Same width-based truncation and padding as PrnStr.
    ''' </summary>
    Public Function PrnStrTESTTESSTP2(PP As Integer, ABC As String, Optional strInt As Boolean = False) As String
        Dim ABS As String = ""
        Try
            Do Until CLEN(ABC) <= PP
                ABC = Left(ABC, Len(ABC) - 1)
            Loop
            ABS = Space(PP - CLEN(ABC))
            If strInt Then
                Return ABS & ABC
            Else
                Return ABC + ABS
            End If
        Catch ex As Exception
            Return ABC
        End Try
    End Function

    ''' <summary>
    ''' Same width-based truncation and padding as PrnStr; strInt True right-aligns.
    ''' </summary>
    Public Function PrnStrTESTTESSTP3(PP As Integer, ABC As String, Optional strInt As Boolean = False) As String
        Dim ABS As String = ""
        Try
            Do Until CLEN(ABC) <= PP
                ABC = Left(ABC, Len(ABC) - 1)
            Loop
            ABS = Space(PP - CLEN(ABC))
            If strInt Then
                Return ABS & ABC
            Else
                Return ABC + ABS
            End If
        Catch ex As Exception
            Return ABC
        End Try
    End Function

    ''' <summary>
    ''' Same width-based truncation and padding as PrnStr, measured with CLEN.
    ''' </summary>
    Public Function PrnStrTESTTESSTP4(PP As Integer, ABC As String, Optional strInt As Boolean = False) As String
        Dim ABS As String = ""
        Try
            Do Until CLEN(ABC) <= PP
                ABC = Left(ABC, Len(ABC) - 1)
            Loop
            ABS = Space(PP - CLEN(ABC))
            If strInt Then
                Return ABS & ABC
            Else
                Return ABC + ABS
            End If
        Catch ex As Exception
            Return ABC
        End Try
    End Function
    ''' <summary>
    ''' Same width-based truncation and padding as PrnStr; a negative PP returns an empty string.
    ''' </summary>
    Public Function PrnStrTESTTESSTP5(PP As Integer, ABC As String, Optional strInt As Boolean = False) As String
        Dim ABS As String = ""
        Try
            Do Until CLEN(ABC) <= PP
                ABC = Left(ABC, Len(ABC) - 1)
            Loop
            ABS = Space(PP - CLEN(ABC))
            If strInt Then
                Return ABS & ABC
            Else
                Return ABC + ABS
            End If
        Catch ex As Exception
            Return ABC
        End Try
    End Function


    ''' <summary>
    ''' Same width-based truncation and padding as PrnStr; text already within PP columns is only
    ''' padded.
    ''' </summary>
    Public Function PrnStrTESTTESSTP6(PP As Integer, ABC As String, Optional strInt As Boolean = False) As String
        Dim ABS As String = ""
        Try
            Do Until CLEN(ABC) <= PP
                ABC = Left(ABC, Len(ABC) - 1)
            Loop
            ABS = Space(PP - CLEN(ABC))
            If strInt Then
                Return ABS & ABC
            Else
                Return ABC + ABS
            End If
        Catch ex As Exception
            Return ABC
        End Try
    End Function
End Module
