' Turns quotations into orders, builds stock-transfer documents from orders, sales, sales returns
' and purchase receipts, and produces order-status and hourly-sales summaries, all through the
' ClassDB passed in. The quote-to-order methods run inside one transaction on DB.objCmd. They post
' stock with fun_whstock and fun_whstock_GS, reset C93 and recompute it with fun_up_訂金稅額, and
' commit last. The transfer methods insert a TBB107 header and TBB108 lines, then post them with
' fun_whstock at sign -1. The summary methods rebuild scratch tables with select ... into and
' aggregate there. Errors set Err.Description and call Err.Raise, and most Catch blocks return
' False with that text.
Imports System.Text

Public Class Business

    ''' <summary>
    ''' Writes a value into TBB009L.C93 for order by_訂單單號, but only when DB.PuC845 is "A". It takes
    ''' C46 from the order row, divides its rounded value by 1 + DB.PuC20 and rounds that to 0
    ''' places. It then stores the difference between C46 and that quotient. Worked numbers: C46 =
    ''' 1050 and PuC20 = 0.05 give 1050 / 1.05 = 1000, so 50 is stored. Returns True when the mode
    ''' is off, when no row qualifies or after the update, and False with referrmsg filled on error.
    ''' </summary>
    Public Function fun_up_訂金稅額(ByRef DB As ClassDB, by_訂單單號 As String, ByRef referrmsg As String) As Boolean

        Dim SQL = ""
        Dim objT As System.Data.DataTable

        Dim dbl_訂單稅額_unroundc46 As Double
        Dim dbl_訂單稅額 As Double
        Dim dbl_訂金稅額 As Double

        referrmsg = ""

        Try

            ' Any other value of PuC845 leaves the order untouched and still returns True, so a
            ' caller cannot tell a skip from an update.
            If DB.PuC845 <> "A" Then

                Return True

            End If

            dbl_訂單稅額_unroundc46 = 0
            dbl_訂單稅額 = 0
            dbl_訂金稅額 = 0

            objT = New DataTable

            Dim Err_Msg = ""

            ' Rows with C46 or C32 at zero or below are filtered out in SQL, so such an order ends
            ' with True and no update. When several rows share A01, only the first returned row is
            ' used.
            SQL = " select C32 as 訂單稅額,C46 from TBB009L "
            SQL += " where A01='" & Replace(by_訂單單號, "'", "''") & "'"

            SQL += " and C46>0 and C32>0"

            objT = DB.GetDataTable(DB, SQL, Err_Msg)

            ' GetDataTable reports failure through Err_Msg rather than by throwing. The text is
            ' copied into Err.Description and raised so it reaches the Catch, which passes it on
            ' in referrmsg.
            If Err_Msg.Trim <> "" Then

                Err.Description = Err_Msg

                Err.Raise(1)

            End If

            If objT.Rows.Count > 0 Then

                dbl_訂單稅額_unroundc46 = CDBL_X(objT.Rows(0)("C46"))

                dbl_訂單稅額 = RoundS(RoundS(dbl_訂單稅額_unroundc46, DB.intRound) / (1 + Convert.ToDouble(DB.PuC20)), 0)

                dbl_訂金稅額 = dbl_訂單稅額_unroundc46 - dbl_訂單稅額

                ' The new value is written only if it is positive and no larger than the order's
                ' C32. For example, a computed 50 is written when C32 is 80, and skipped when C32
                ' is 40, which leaves C93 as it was.
                If CDBL_X(objT.Rows(0)("訂單稅額")) >= dbl_訂金稅額 AndAlso dbl_訂金稅額 > 0 Then

                    ' Throughout this file DB.sqlstr is given True for numeric values and False
                    ' for text. The where clause uses the same order number as the select.
                    SQL = String.Format("update TBB009L set C93={0}", DB.sqlstr(dbl_訂金稅額, True))

                    SQL += String.Format(" where A01={0}", DB.sqlstr(by_訂單單號, False))

                    ' The update runs on DB.objCmd, so when a caller has set objCmd.Transaction,
                    ' as both quote-to-order methods do, it commits or rolls back with the
                    ' caller's work.
                    DB.objCmd.CommandText = SQL

                    DB.objCmd.ExecuteNonQuery()

                End If

            End If

        Catch ex As Exception

            ' Both the Err.Raise path and any other exception land here, and the Err object's
            ' description becomes referrmsg.
            referrmsg = Err.Description

            Return False

        End Try

        Return True

    End Function

    '報轉訂(只用在frmQuotationEn)**************************************************************************************
    Public Function fun_AP_QuotesToOrdedForeign(ByRef DB As ClassDB, ByVal by國外報價單號 As String, ByVal by店點代號 As String, ByVal by訂單日期 As String,
                          ByRef by訂單單號 As String, ByVal by預計出貨天數 As String, ByVal byLanguage As String, ByVal str登入者 As String, ByVal by重計稅 As Boolean, ByRef ErrMessage As String,
                          Optional ByVal by訂金金額 As String = "0", Optional ByVal by訂金來源 As String = "") As Boolean

        ' Creates a new order from foreign-currency quotation by國外報價單號. The quotation header and
        ' its TBB010Q, TBB011Q and TBB011QGS rows are copied into scratch tables, and money
        ' columns are multiplied by the rate in C79. Totals are rebuilt, the rows get a new number
        ' from Fun_Days.NumberMY, and they are inserted into TBB009L, TBB010L, TBB011L and
        ' TBB011LGS. Stock is then posted, the quotation is marked converted, the order header is
        ' finished and C93 is recomputed. A voucher is added, and for an enabled code the deposit
        ' receipt is booked. by訂單單號 receives the number only after the commit.
        Dim SQL As String

        Dim objT As System.Data.DataTable
        Dim objT_報價單資料表 As New System.Data.DataTable

        Dim sb As StringBuilder

        sb = New StringBuilder

        Dim msNum訂單_No As String = ""
        Dim msOtherType As String = ""
        Dim mstr訂金明細 As String = ""

        Dim mdec_外幣匯率 As Decimal = 1 '外幣匯率
        Dim ms訂金幣別 As String = ""  '訂金幣別
        Dim ms訂金放大後str As String = "0"

        Dim msNum預出 As String = by預計出貨天數
        Dim msCustomer As String = ""
        Dim msNum訂單_00_No As String = ""

        Dim mdec_預折扣 As Decimal = 0
        Dim mdec_淨賣價 As Decimal = 0
        Dim mdec_預收稅額 As Decimal = 0

        '訂金計算
        Dim mdec訂金計稅含稅報價 As Decimal = 0

        '訂金計算
        Dim mdec訂金計算未稅報價 As Decimal = 0

        Dim mstr訂金說明 As String = ""
        Dim msCustomerID As String = ""

        If Not IsNumeric(msNum預出) Then msNum預出 = "0"

        Dim mdec總金額 As Decimal
        Dim mdec商品金額 As Decimal
        Dim mDemoItem As Boolean
        Dim objACC As BACC
        Dim mdec服務金額 As Decimal
        Dim ms200 As String
        Dim msUnit As String
        Dim bool盤盈乘以匯率否 As Boolean
        Dim ms收款帳戶來源 As String
        Dim objBFun As Bfun
        Dim mdec含稅報價 As Decimal
        Dim mdec未稅報價 As Decimal
        Dim mdec總報價數 As Decimal
        Dim mNowTime As String
        Dim objACC2 As BACC
        Dim ms傳票_No As String
        Dim ms盤盈_No As String

        Try

            ' The transaction is attached to DB.objCmd, so every statement sent through objCmd
            ' from here on belongs to it, and the Catch rolls all of it back on any raised error.
            DB.objCmd.Transaction = DB.Cn.BeginTransaction()

            ' For Access the four scratch tables are dropped up front so that the select ... into
            ' statements below can create them again.
            Select Case DB.PubDBType.ToUpper
                Case "ACCESS"

                    sb.Clear()
                    SQL = " drop Table " & Ft_Tb(DB.PubDBType, "TBB009Q_170808")
                    sb.AppendLine(SQL)

                    SQL = " drop Table " & Ft_Tb(DB.PubDBType, "TBB010Q_170808")
                    sb.AppendLine(SQL)

                    SQL = " drop Table " & Ft_Tb(DB.PubDBType, "TBB011Q_170808")
                    sb.AppendLine(SQL)

                    SQL = " drop Table " & Ft_Tb(DB.PubDBType, "TBB011QGS_230503")
                    sb.AppendLine(SQL)

                    Exec_Sql(DB, sb, 0, False, "")

            End Select

            sb.Clear()
            '帳款資料來源.
            SQL = " select A01,A02,C05,C15,C31,C32,C35"
            SQL += ",C36,C45,C46,C49,C59,C62,C63,C74,C77,C78,C79,C90 "

            SQL += " from TBB009Q "
            SQL += " where A01='" & Replace(by國外報價單號, "'", "''") & "'"

            ' The quotation header is read once. Its values in objT_報價單資料表 are used throughout,
            ' including C63 near the end, after the scratch copy has been changed.
            objT_報價單資料表 = DB.GetDataTable(DB, SQL, ErrMessage)

            If ErrMessage.Trim <> "" Then

                Err.Description = ErrMessage

                Err.Raise(1)

            End If

            ' An empty result means no quotation exists under that number any more, so the user is
            ' told to query again instead of converting stale data.
            If objT_報價單資料表.Rows.Count <= 0 Then

                Err.Description = "資料發生不同步，請重新查詢"

                Err.Raise(1)

            End If
            ' C45 must still be "0". This method sets it to '1' on the quotation near the end, so
            ' a second conversion of the same quotation is refused here.
            If objT_報價單資料表.Rows(0).Item("C45") <> "0" Then

                Err.Description = "報價單已轉訂單."

                Err.Raise(1)

            End If

            ' Only by訂金來源 = "frmQuotationEn" keeps the deposit passed in. Every other value of
            ' by訂金來源, including the default, uses the quotation's stored C46 instead.
            If by訂金來源 = "frmQuotationEn" Then

            Else
                '將表頭資料設定到frmQuotation(處理報價單已訂金)  顧客訂金設定.在讀檔時設定
                by訂金金額 = objT_報價單資料表.Rows(0).Item("C46").ToString & ""
            End If

            ' The deposit is compared with C15 in the quotation's own currency, before any rate is
            ' applied. For example, a deposit of 5000 against a C15 of 4800 stops the conversion.
            If CDBL_X(by訂金金額) > CDBL_X(CDBL_X(objT_報價單資料表.Rows(0).Item("C15"))) Then

                Err.Description = "錯誤!!訂金不得超過總額。"

                Err.Raise(1)

            End If

            ' A zero deposit skips the closing-date check. Any other amount requires
            ' Bfun.CheckCloseDate to accept the order date for the quotation's C63, otherwise its
            ' message is raised.
            If CDBL_X(by訂金金額) <> 0 Then

                objBFun = New Bfun

                If Not objBFun.CheckCloseDate(DB, objT_報價單資料表.Rows(0).Item("C63") & "", by訂單日期, _
                                 byLanguage, ErrMessage, fw("", byLanguage)) Then

                    Err.Description = ErrMessage

                    Err.Raise(1)

                End If

            End If

            '*****************若整張單沒有外幣匯率，預設「１」*********(整張單只會有一個)
            If DEC_X(objT_報價單資料表.Rows(0).Item("C79")) > 0 Then

                ' A rate of zero or below, including a C79 that DEC_X does not read as a positive
                ' number, falls back to 1, so every multiplication below leaves amounts unchanged.
                mdec_外幣匯率 = objT_報價單資料表.Rows(0).Item("C79")

            Else
                mdec_外幣匯率 = 1
            End If

            ms訂金幣別 = Trim(objT_報價單資料表.Rows(0).Item("C78") & "")

            ' msNum訂單_00_No keeps the C15 text only for the note that is later appended to the
            ' order's C03.
            msNum訂單_00_No = Trim(objT_報價單資料表.Rows(0).Item("C15") & "")

            ' Both values are converted into the local amount with DB.intRound places. For
            ' example, C35 = -10 at a rate of 30 becomes -300.
            mdec_預折扣 = RoundS(DEC_X(objT_報價單資料表.Rows(0).Item("C35")) * mdec_外幣匯率, DB.intRound)
            mdec_淨賣價 = RoundS(DEC_X(objT_報價單資料表.Rows(0).Item("C36")) * mdec_外幣匯率, DB.intRound)

            ' The deposit is converted the same way, so 100 at a rate of 31.5 becomes 3150. This
            ' converted string is what the new order carries in C46. The quotation keeps the
            ' unconverted amount when it is marked converted.
            ms訂金放大後str = RoundS(DEC_X(by訂金金額) * mdec_外幣匯率, DB.intRound)

            msCustomer = Trim(objT_報價單資料表.Rows(0).Item("C05") & "")  '顧客代號

            '**********************************************************************
            SQL = ""
            ms收款帳戶來源 = ""
            bool盤盈乘以匯率否 = False

            '先找出收款帳戶的匯率代號.
            SQL = "select a.C02 from TBA104 a "
            SQL &= " where a.A01='" & objT_報價單資料表.Rows(0)("C59") & "'"
            SQL &= " and a.A02='" & objT_報價單資料表.Rows(0)("C62") & "'"

            ' The TBB009Q C77 value is kept as it is only when TBB104… rather, when TBA104.C02 for
            ' account C59/C62 equals C77 numerically. An empty lookup or a different value
            ' multiplies C77 by the rate. Example with rate 30: C77 = 50 and TBA104.C02 = 50 keep
            ' 50, otherwise C77 becomes 1500.
            ms收款帳戶來源 = DB.GetData(DB, SQL, False)
            If ms收款帳戶來源 = "" Then
                bool盤盈乘以匯率否 = False
            Else
                If DEC_X(objT_報價單資料表.Rows(0)("C77")) = DEC_X(ms收款帳戶來源) Then
                    bool盤盈乘以匯率否 = True
                Else
                    bool盤盈乘以匯率否 = False
                End If
            End If

            If bool盤盈乘以匯率否 Then
                mdec_預收稅額 = RoundS(objT_報價單資料表.Rows(0)("C77"), DB.intRound)
            Else
                mdec_預收稅額 = RoundS(DEC_X(objT_報價單資料表.Rows(0)("C77")) * mdec_外幣匯率, DB.intRound)
            End If

            ' With PuC762 = "A" the converted C31 and C32 are rounded to whole numbers, in step
            ' with the whole-number total built later. Otherwise DB.intRound places are kept.
            If DB.PuC762 = "A" Then
                '含稅報價(利用陣列轉換外幣匯率)
                mdec訂金計稅含稅報價 = RoundS(DEC_X(objT_報價單資料表.Rows(0)("C31")) * mdec_外幣匯率, 0)
                '不含稅報價(利用陣列轉換外幣匯率)
                mdec訂金計算未稅報價 = RoundS(DEC_X(objT_報價單資料表.Rows(0)("C32")) * mdec_外幣匯率, 0)
            Else
                '含稅報價(利用陣列轉換外幣匯率)
                mdec訂金計稅含稅報價 = RoundS(DEC_X(objT_報價單資料表.Rows(0)("C31")) * mdec_外幣匯率, DB.intRound)
                '不含稅報價(利用陣列轉換外幣匯率)
                mdec訂金計算未稅報價 = RoundS(DEC_X(objT_報價單資料表.Rows(0)("C32")) * mdec_外幣匯率, DB.intRound)
            End If

            ' This text is passed to fun_Order_Subpoena_Add and to PRO_MONEY1_訂單訂金. It joins fw
            ' labels with the quotation's A01 and C49, the order date, the deposit currency, the
            ' unconverted deposit and the rate.
            mstr訂金明細 = fw("", byLanguage) & ":" & Space(1) & objT_報價單資料表.Rows(0)("A01").ToString() & ""

            mstr訂金明細 += fw("", byLanguage) & objT_報價單資料表.Rows(0)("C49").ToString() & Space(1)

            mstr訂金明細 += fw("", byLanguage) & by訂單日期 & Space(1) & fw("", byLanguage) & Space(1)

            mstr訂金明細 += ms訂金幣別 & " $" & by訂金金額 & Space(1) & fw("", byLanguage) & mdec_外幣匯率

            mstr訂金說明 = objT_報價單資料表.Rows(0)("A01").ToString() & ""

            msCustomerID = objT_報價單資料表.Rows(0)("C63").ToString() & ""  '訂金記錄是放在新銷售單的單別

            '*****************************Header 檔 Ref *************************
            '*********************************************************************
            sb.Clear()

            ' Each select * into copies only this quotation's rows, so the scratch tables hold one
            ' header and its lines. The unfiltered updates below therefore touch nothing else, and
            ' the later insert ... select * carries every column in table order.
            SQL = " select * into " & Ft_Tb(DB.PubDBType, "TBB009Q_170808") & " from TBB009Q"
            SQL += " where A01='" & Replace(by國外報價單號, "'", "''") & "'"
            sb.AppendLine(SQL)

            SQL = " select * into " & Ft_Tb(DB.PubDBType, "TBB010Q_170808") & " from TBB010Q"
            SQL += " where A01='" & Replace(by國外報價單號, "'", "''") & "'"
            sb.AppendLine(SQL)

            SQL = " select * into " & Ft_Tb(DB.PubDBType, "TBB011Q_170808") & " from TBB011Q"
            SQL += " where A01='" & Replace(by國外報價單號, "'", "''") & "'"
            sb.AppendLine(SQL)

            SQL = " select * into " & Ft_Tb(DB.PubDBType, "TBB011QGS_230503") & " from TBB011QGS"
            SQL += " where A01='" & Replace(by國外報價單號, "'", "''") & "'"
            sb.AppendLine(SQL)

            ' The copies must exist before the conversions that follow, so this batch runs on its
            ' own before the next one is built.
            Exec_SqlMSAC(DB, sb, False, Nothing)

            '利用陣列來轉換外幣匯率
            sb.Clear()
            '(header)表頭訂金處理.
            SQL = " Update " & Ft_Tb(DB.PubDBType, "TBB009Q_170808")
            ' The scratch header's C46 gets the converted deposit here. It is overwritten with the
            ' capped value when the totals are rewritten.
            SQL += String.Format(" set C46={0}", DB.sqlstr(ms訂金放大後str, True))

            sb.AppendLine(SQL)

            'Bottom(明細檔)
            SQL = " Update " & Ft_Tb(DB.PubDBType, "TBB010Q_170808")
            ' Each money column is multiplied by the rate and rounded inside SQL. The rate is put
            ' into the statement text by String.Format.
            SQL += String.Format(" set C02=round({0}* C02,{1})", mdec_外幣匯率, DB.intRound)
            sb.AppendLine(SQL)
            SQL = " Update " & Ft_Tb(DB.PubDBType, "TBB010Q_170808")
            SQL += String.Format(" set C03=round({0}* C03,{1})", mdec_外幣匯率, DB.intRound)
            sb.AppendLine(SQL)

            SQL = " Update " & Ft_Tb(DB.PubDBType, "TBB011Q_170808")
            SQL += String.Format(" set C03=round({0}* C03,{1})", mdec_外幣匯率, DB.intRound)
            sb.AppendLine(SQL)

            SQL = " Update " & Ft_Tb(DB.PubDBType, "TBB011Q_170808")
            SQL += String.Format(" set C04=round({0} * C04,{1})", mdec_外幣匯率, DB.intRound)
            sb.AppendLine(SQL)

            Exec_SqlMSAC(DB, sb, False, Nothing)

            'Sumup..商品金額.服務金額
            SQL = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "C04") & " from " & Ft_Tb(DB.PubDBType, "TBB011Q_170808")
            ' The product total is the sum of the converted TBB011Q C04 values and the service
            ' total is the sum of the converted TBB010Q C03 values. Both sums go through
            ' Ft_IIF_ISnull_Sum.
            mdec商品金額 = DEC_X(DB.GetData(DB, SQL, False))

            SQL = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "C03") & " from " & Ft_Tb(DB.PubDBType, "TBB010Q_170808")
            mdec服務金額 = DEC_X(DB.GetData(DB, SQL, False))

            ' For example, products 1000, services 500, discount -300 and net price 0 give a total
            ' of 1200.
            mdec總金額 = mdec商品金額 + mdec服務金額 + mdec_預折扣 + mdec_淨賣價

            ' With PuC762 = "A" the total is rounded to 0 places and the gap is booked as an extra
            ' service line, so the header and the lines agree. If RoundS(1234.6, 0) returns 1235,
            ' a line of 0.4 is added. A zero gap adds nothing.
            If DB.PuC762 = "A" Then
                mdec含稅報價 = System.Convert.ToDecimal(mdec總金額)

                mdec總報價數 = RoundS(mdec總金額, 0)
                mdec未稅報價 = mdec總報價數 - mdec含稅報價
                '總金額取整後的差額，以差額項目補一筆明細
                If CDbl(mdec未稅報價) <> 0 Then

                    ' The new line number is the highest A03 plus 1, or "1" when the scratch table
                    ' has no lines or the top value is not numeric. A top A03 of 7 gives 8.
                    SQL = " select Top 1 A03 from " & Ft_Tb(DB.PubDBType, "TBB010Q_170808") & " order by A03 desc"
                    mNowTime = DB.GetData(DB, SQL, False)
                    If Not IsNumeric(mNowTime) Then
                        mNowTime = "1"
                    Else
                        mNowTime = Convert.ToString(Convert.ToInt32(mNowTime) + 1)
                    End If

                    ' Values follow this column list position by position. A01 starts empty and
                    ' gets the order number together with the other lines later. A02 is "A", C01
                    ' is Fun_Days.PuPOS差額項目, C02 and C03 both hold the gap, C04 holds the
                    ' customer, and the fixed "100" goes into C07.
                    SQL = "A01,A02,A03,C01,C02,C03,C04,C05,C07,C09,C10,"
                    SQL += "C11,C12,C13,C14,C15,C17,C18,C19,C20,C21,C22,C23,C24"
                    SQL = " insert into " & Ft_Tb(DB.PubDBType, "TBB010Q_170808") & " (" & SQL & ") values ("

                    SQL += DB.sqlstr("", False) & ","

                    SQL += DB.sqlstr("A", False) & ","

                    SQL += DB.sqlstr(mNowTime, True) & ","        '項次

                    SQL += DB.sqlstr(Fun_Days.PuPOS差額項目, False) & ","        '商品代號

                    SQL += DB.sqlstr(mdec未稅報價, True) & ","

                    SQL += DB.sqlstr(mdec未稅報價, True) & ","

                    SQL += DB.sqlstr(msCustomer, False) & ","

                    SQL += DB.sqlstr("", False) & ","

                    SQL += DB.sqlstr("100", True) & ","        '折扣%

                    SQL += DB.sqlstr("", False) & ","
                    SQL += DB.sqlstr("", False) & ","
                    SQL += DB.sqlstr("", False) & ","
                    SQL += DB.sqlstr("", False) & ","
                    SQL += DB.sqlstr("", False) & ","
                    SQL += DB.sqlstr("", False) & ","
                    SQL += DB.sqlstr("", False) & ","
                    SQL += DB.sqlstr("", False) & ","
                    SQL += DB.sqlstr("", False) & ","
                    SQL += DB.sqlstr("", False) & ","
                    SQL += DB.sqlstr(ctime4(0), False) & ","
                    SQL += DB.sqlstr("0", True) & ","
                    SQL += DB.sqlstr("0", True) & ","
                    SQL += DB.sqlstr("0", True) & ","
                    SQL += DB.sqlstr("", False) & ")"
                    DB.objCmd.CommandText = SQL
                    DB.objCmd.ExecuteNonQuery()
                    ' Adding the gap to the service total and the grand total keeps C11 and C15
                    ' equal to the line sums, including the new line.
                    mdec服務金額 += mdec未稅報價
                    mdec總金額 += mdec未稅報價
                End If
            End If

            '訂金不得超過總金額
            If DEC_X(ms訂金放大後str) > mdec總金額 Then
                ' The converted deposit is capped at the rebuilt total, so 3150 against a total of
                ' 3000 is cut to 3000. That value is also the one later used for the deposit
                ' receipt.
                ms訂金放大後str = CStr(mdec總金額)
            End If

            ' The scratch header is rewritten with the rebuilt and converted figures, and C74 gets
            ' the quotation number. Numbers are joined into the SQL with &, which follows the
            ' current culture's number format.
            SQL = String.Format(" Update {0} set ", Ft_Tb(DB.PubDBType, "TBB009Q_170808"))
            SQL += " C10=" & mdec商品金額 & ","
            SQL += " C11=" & mdec服務金額 & ","

            SQL += " C31=" & mdec訂金計稅含稅報價 & ","
            SQL += " C32=" & mdec訂金計算未稅報價 & ","

            SQL += " C35=" & mdec_預折扣 & ","

            SQL += " C36=" & mdec_淨賣價 & ","

            SQL += " C15=" & mdec總金額 & ","

            '預收稅額
            SQL += " C77=" & mdec_預收稅額 & ","

            '訂金記錄
            SQL += String.Format("C74={0},", DB.sqlstr(by國外報價單號, False))

            '訂金註記
            SQL += String.Format("C46={0}", DB.sqlstr(ms訂金放大後str, True))

            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            '產生訂單單號
            msNum訂單_No = Fun_Days.NumberMY(DB, "TBB009L", "A01", by訂單日期, False)
            ' The number comes from Fun_Days.NumberMY for TBB009L.A01 and the order date. It is
            ' written into the scratch header before that header is inserted, and into each
            ' scratch line table below.
            SQL = " Update " & Ft_Tb(DB.PubDBType, "TBB009Q_170808")
            SQL += String.Format(" set A01={0}", DB.sqlstr(msNum訂單_No, False))
            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            '*****************************Header 檔 *************************
            SQL = "A01,A02,"
            ' insert ... select * maps columns by position, so this list must keep the same count
            ' and order as the TBB009Q columns copied into the scratch table.
            SQL += "C01,C02,C03,C04,C05,C10,C11,C12,C13,C14,C15,"
            SQL += "C23,C24,C25,C26,C27,C30,C31,C32,C33,C34,C35,"
            SQL += "C36,C37,C38,C39,C40,C41,C42,C43,C44,C45,C46,"
            SQL += "C47,C48,C49,C50,C51,C52,C53,C54,C55,C56,C57,"
            SQL += "C58,C59,C60,C61,C62,C63,C64,C65,C66,C67,C68,"
            SQL += "C69,C70,C71,C72,C73,C74,C75,C76,C77,C78,C79,"
            SQL += "C80,C81,C82,C83,C84,C85,C86,C87,C88,C89,C90,"
            SQL += "C91,C92,C93"
            SQL = " Insert into TBB009L (" & SQL & ")"
            SQL += " select * from " & Ft_Tb(DB.PubDBType, "TBB009Q_170808")

            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            '*****************************Bottom 明細檔 *************************
            '******************************************************************
            SQL = " Update " & Ft_Tb(DB.PubDBType, "TBB010Q_170808")
            ' The line tables get the same A01 so that the inserted rows belong to the new order.
            SQL += String.Format(" set A01={0}", DB.sqlstr(msNum訂單_No, False))
            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            '先將資料表寫入新的資料表，再將新資料表直接新增去舊資料表，以避免檔案欄位增加時程式未來得及修改
            SQL = " Update " & Ft_Tb(DB.PubDBType, "TBB011Q_170808")
            SQL += String.Format(" set A01={0}", DB.sqlstr(msNum訂單_No, False))
            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            '金額分攤檔
            SQL = " Update " & Ft_Tb(DB.PubDBType, "TBB011QGS_230503")
            SQL += String.Format(" set A01={0}", DB.sqlstr(msNum訂單_No, False))
            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            'TBB010L
            SQL = "A01,A02,A03,C01,C02,C03,C04,C05,C07,C09,C10,"
            ' As with the header, the listed columns must match TBB010Q column by column, because
            ' the scratch rows come from select * on it. The same holds for TBB011Q and TBB011QGS
            ' below.
            SQL += "C11,C12,C13,C14,C15,C17,C18,C19,C20,C21,C22,"
            SQL += "C23,C24,C25,C26,C27,C28"
            SQL = " Insert into TBB010L (" & SQL & ")"
            SQL += " select * from " & Ft_Tb(DB.PubDBType, "TBB010Q_170808")

            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            'TBB011L
            SQL = "A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C10,"
            SQL += "C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,"
            SQL += "C23,C24,C25,C26,C27,C28,C29"
            DB.objCmd.CommandText = " Insert into TBB011L (" & SQL & ")" & _
                                    " select * from " & Ft_Tb(DB.PubDBType, "TBB011Q_170808")
            DB.objCmd.ExecuteNonQuery()

            '金額分攤檔
            SQL = "A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C09,C10,C11"
            DB.objCmd.CommandText = " Insert into TBB011LGS (" & SQL & ")" & _
                                    " select * from " & Ft_Tb(DB.PubDBType, "TBB011QGS_230503")
            DB.objCmd.ExecuteNonQuery()

            '重新取得稅價.....
            '**********************************************************************
            If by重計稅 Then Call Order單號重計稅額(DB, msNum訂單_No)

            ' Stock is posted only after the lines are in TBB011L, since the call is given the new
            ' order number. If by重計稅 is set, Order單號重計稅額 is called for that order first. A False
            ' result raises ErrMessage and undoes the whole conversion.
            If Not fun_whstock(DB, "TBB011L", "TBB011L", True, 1, msNum訂單_No, by店點代號, str登入者, ErrMessage) Then

                Err.Description = ErrMessage

                Err.Raise(1)

            End If

            '金額分攤檔
            If Not fun_whstock_GS(DB, "TBB011LGS", "TBB011LGS", by訂單日期, 1, msNum訂單_No, str登入者, ErrMessage) Then

                Err.Description = ErrMessage

                Err.Raise(1)

            End If

            '報價單已轉換訂單單號
            SQL = " Update TBB009Q SET C45='1',C74='" & msNum訂單_No & "',C46=" & Str(CDBL_X(by訂金金額)).Trim

            ' The quotation gets C45 '1', is linked to the new order in C74 and receives the
            ' unconverted deposit. Str formats that deposit with a period as decimal separator
            ' whatever the culture.
            SQL += " where A01='" & Replace(by國外報價單號, "'", "''") & "'"

            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            ' This note is appended to the order's existing C03. It holds a bracketed label, the
            ' deposit currency, the quotation's C15 text and the rate.
            msOtherType = "【" & Fun_Days.fw(Fun_Days.pub_國外報價轉訂單, byLanguage) & "】"

            msOtherType += ms訂金幣別 & " $" & msNum訂單_00_No & Space(2)

            msOtherType += fw("", byLanguage) & mdec_外幣匯率

            msUnit = ""

            ' C93 is set to 0 here and recomputed by fun_up_訂金稅額 after the scratch tables are
            ' dropped. C02 takes the current time as HH:mm.
            SQL = " Update TBB009L SET C45='1',"
            SQL += String.Format("C01={0},", DB.sqlstr(by訂單日期, False))
            SQL += String.Format("C02={0},", DB.sqlstr(Format(TimeOfDay, "HH:mm"), False))
            SQL += String.Format("C03=C03+{0},", DB.sqlstr(msOtherType, False))
            SQL += "C93=0,"

            '用公司政策的訂價
            If DB.PuC60 = "A" Then
                ' PuC60 = "A" writes "00001" to both C47 and C90, and any other value writes
                ' "00003". msUnit keeps the choice for the TBB009AC lookup below.
                SQL += String.Format("C47={0},", DB.sqlstr("00001", False))
                SQL += String.Format("C90={0},", DB.sqlstr("00001", False))
                msUnit = "00001"
            Else
                SQL += String.Format("C47={0},", DB.sqlstr("00003", False))
                SQL += String.Format("C90={0},", DB.sqlstr("00003", False))
                msUnit = "00003"
            End If
            ' C68 is the order date moved forward by msNum預出 days, written as yyyy/MM/dd; msNum預出
            ' was forced to "0" when not numeric. A value of 7 gives the date a week after the
            ' order.
            SQL += String.Format("C68={0}", DB.sqlstr(Fun_Days.FormatDay(Convert.ToDateTime(by訂單日期).AddDays(msNum預出), "yyyy/MM/dd"), False))
            SQL += String.Format(" where A01={0} ", DB.sqlstr(msNum訂單_No, False))

            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            ' The scratch tables are dropped before the commit, so the next conversion can create
            ' them again.
            sb.Clear()
            SQL = " drop Table " & Ft_Tb(DB.PubDBType, "TBB009Q_170808")
            sb.AppendLine(SQL)

            SQL = " drop Table " & Ft_Tb(DB.PubDBType, "TBB010Q_170808")
            sb.AppendLine(SQL)

            SQL = " drop Table " & Ft_Tb(DB.PubDBType, "TBB011Q_170808")
            sb.AppendLine(SQL)

            SQL = " drop Table " & Ft_Tb(DB.PubDBType, "TBB011QGS_230503")
            sb.AppendLine(SQL)

            Exec_SqlMSAC(DB, sb, False, Nothing)

            '報轉訂更新訂金記錄銷單號與日期.
            If Not fun_up_訂金稅額(DB, msNum訂單_No, ErrMessage) Then

                ' This call must follow the header update, which set C93 to 0 and C46 to the
                ' capped converted deposit the new value is derived from.
                Err.Description = ErrMessage

                Err.Raise(1)

            End If

            objACC = New BACC

            ms200 = ""

            If Not objACC.fun_Order_Subpoena_Add(DB, msNum訂單_No, ms200, str登入者, mstr訂金明細, ErrMessage) Then

                Err.Description = ErrMessage

                Err.Raise(1)

            End If

            objT = New System.Data.DataTable

            mDemoItem = False

            ' TBB009AC is looked up by the C47/C90 code just written. No row resets C90 to "00003"
            ' on both the quotation and the order. A row with C02 = "Y" enables the deposit
            ' receipt.
            SQL = " select A01,C02 from TBB009AC "
            SQL += String.Format(" where A01={0}", DB.sqlstr(msUnit, False))

            objT = DB.GetDataTable(DB, SQL, ErrMessage)

            If ErrMessage.Trim <> "" Then
                Err.Description = ErrMessage
                Err.Raise(1)
            End If

            If objT.Rows.Count <= 0 Then

                SQL = String.Format(" update TBB009Q set C90={0} where A01={1}", _
                                    DB.sqlstr("00003", False), DB.sqlstr(by國外報價單號, False))
                DB.objCmd.CommandText = SQL
                DB.objCmd.ExecuteNonQuery()

                SQL = String.Format(" update TBB009L set C90={0} where A01={1}", _
                                    DB.sqlstr("00003", False), DB.sqlstr(msNum訂單_No, False))
                DB.objCmd.CommandText = SQL
                DB.objCmd.ExecuteNonQuery()

            Else
                If Fun_Days.Trim(objT.Rows(0)("C02")) = "Y" Then mDemoItem = True
            End If

            '有核帳
            If mDemoItem AndAlso CDBL_X(ms訂金放大後str) > 0 Then

                ' The receipt is booked only for an enabled code and a converted deposit above 0.
                ' PRO_MONEY1_訂單訂金 fills ms盤盈_No, and fun_傳票_收款_Add then needs that number together
                ' with the quotation's C63.
                objACC2 = New BACC
                ms盤盈_No = ""
                If objACC2.PRO_MONEY1_訂單訂金(DB, msNum訂單_No, ms盤盈_No, _
                                         by訂單日期, ms訂金放大後str, mstr訂金明細, ErrMessage) Then

                Else
                    Err.Description = ErrMessage
                    Err.Raise(1)
                End If

                ms傳票_No = ""

                If Not objACC2.fun_傳票_收款_Add(DB, ms盤盈_No, objT_報價單資料表.Rows(0).Item("C63") & "",
                                            ms傳票_No, str登入者, ErrMessage) Then
                    Err.Description = ErrMessage
                    Err.Raise(1)
                End If

            End If

            ' The commit happens only after every step has succeeded. Until here nothing written
            ' through objCmd is permanent.
            DB.objCmd.Transaction.Commit()

        Catch ex As Exception

            ' The rollback undoes everything sent through objCmd in this transaction, and by訂單單號
            ' keeps the value the caller passed.
            DB.objCmd.Transaction.Rollback()

            ErrMessage = Err.Description

            Return False

        End Try

        by訂單單號 = msNum訂單_No

        Return True

    End Function

    '報轉訂(只用在frmQuotation)**************************************************************************************
    Public Function fun_AP_QuotesToOrded(ByRef DB As ClassDB, ByVal by報價單號 As String, ByVal by店點代號 As String, ByVal by訂單日期 As String,
                      ByRef by訂單單號 As String, ByVal by預計出貨天數 As String, ByVal byLanguage As String, ByVal str登入者 As String, ByRef ErrMessage As String,
                                         Optional ByVal by訂金金額 As String = "0", Optional ByVal by訂金來源 As String = "") As Boolean

        ' Converts a quotation held in TBB009L itself. No copy or new number is made; the row for
        ' by報價單號 becomes an order when C45 is set to '1'. Inside one transaction the method checks
        ' the row and the deposit, and posts stock for the row's TBB011L and TBB011LGS lines. It
        ' then rewrites the header, recomputes C93, adds a voucher and may book the deposit
        ' receipt. by訂單單號 is never assigned here.
        Dim SQL As String

        Dim objT_報價單資料表 As New DataTable
        Dim objT As New DataTable

        Dim ms訂單備註 As String = ""
        Dim ms訂單預設交易幣別 As String = ""

        Dim mNum預出 As String = by預計出貨天數

        If Not IsNumeric(mNum預出) Then mNum預出 = "0"

        ErrMessage = ""

        Try

            DB.objCmd.Transaction = DB.Cn.BeginTransaction()

            '帳款資料來源.
            SQL = " select A01,C03,C15,C45,C47,C46,C49,A02,C63,C90 from TBB009L "

            ' The read goes through objAdapt with objCmd, which already carries the transaction.
            ' It returns the header fields needed later, including C90 for the TBB009AC lookup.
            SQL += String.Format(" where A01={0}", DB.sqlstr(by報價單號, False))

            DB.objCmd.CommandText = SQL

            DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(objT_報價單資料表)

            ' A missing row and a C45 other than "0" are both refused before anything is written.
            If objT_報價單資料表.Rows.Count <= 0 Then

                Err.Description = "資料發生非同步,同重新查詢資料."

                Err.Raise(1)

            ElseIf Fun_Days.Trim(objT_報價單資料表.Rows(0).Item("C45").ToString() & "") <> "0" Then

                Err.Description = "報價單不是有效單據。"

                Err.Raise(1)

            Else

                ' The current note and C47 are kept: the note is extended below, and C47 is filled
                ' in only when it is blank.
                ms訂單備註 = objT_報價單資料表.Rows(0).Item("C03") & ""

                ms訂單預設交易幣別 = objT_報價單資料表.Rows(0).Item("C47") & ""

                ' As in the foreign path, only by訂金來源 = "frmQuotation" keeps the passed deposit
                ' and other callers use the stored C46. The chosen deposit is then checked against
                ' C15 and, when it is not zero, against the closing date.
                If by訂金來源 = "frmQuotation" Then

                Else
                    '將表頭資料設定到frmQuotation(處理報價單已訂金)  顧客訂金設定.在讀檔時設定
                    by訂金金額 = objT_報價單資料表.Rows(0).Item("C46").ToString & ""
                End If


                If CDBL_X(by訂金金額) > CDBL_X(CDBL_X(objT_報價單資料表.Rows(0).Item("C15"))) Then

                    Err.Description = "錯誤!!訂金不得超過總額。"

                    Err.Raise(1)

                End If

                If CDBL_X(by訂金金額) <> 0 Then

                    Dim objBFun As Bfun

                    objBFun = New Bfun

                    If Not objBFun.CheckCloseDate(DB, objT_報價單資料表.Rows(0).Item("C63") & "", by訂單日期, _
                                     byLanguage, ErrMessage, fw("", byLanguage)) Then

                        Err.Description = ErrMessage

                        Err.Raise(1)

                    End If

                End If

            End If

            ' Stock is posted for the same document number before the header update. A failure
            ' raises its message and rolls everything back.
            If Not fun_whstock(DB, "TBB011L", "TBB011L", True, 1, by報價單號, by店點代號, str登入者, ErrMessage) Then

                Err.Description = ErrMessage

                Err.Raise(1)

            End If

            '金額分攤檔
            If Not fun_whstock_GS(DB, "TBB011LGS", "TBB011LGS", by訂單日期, 1, by報價單號, str登入者, ErrMessage) Then

                Err.Description = ErrMessage

                Err.Raise(1)

            End If

            ' The bracketed Fun_Days.pub_報價轉訂單 label is appended and the result is cut to 1000
            ' characters with Left. A note already near that length therefore loses its end, label
            ' included.
            ms訂單備註 += "【" & Fun_Days.pub_報價轉訂單 & "】"

            ms訂單備註 = Left(ms訂單備註, 1000)

            SQL = " Update TBB009L SET C45='1',"
            SQL += String.Format("C01={0},", DB.sqlstr(by訂單日期, False))
            SQL += String.Format("C02={0},", DB.sqlstr(Format(TimeOfDay, "HH:mm"), False))
            SQL += String.Format("C03={0},", DB.sqlstr(ms訂單備註, False))
            ' C46 receives the deposit chosen above, and C93 is set to 0 so that fun_up_訂金稅額 can
            ' recompute it.
            SQL += String.Format("C46={0},", DB.sqlstr(by訂金金額, True))

            SQL += "C93=0,"

            ' A blank C47 is filled with "00001" when PuC60 is "A" and with "00003" otherwise.
            ' Unlike the foreign path, C90 is not written here.
            If ms訂單預設交易幣別.Trim = "" Then

                If DB.PuC60 = "A" Then
                    SQL += String.Format("C47={0},", DB.sqlstr("00001", False))


                Else
                    SQL += String.Format("C47={0},", DB.sqlstr("00003", False))

                End If
            End If
            SQL += String.Format("C68={0}", DB.sqlstr(Fun_Days.FormatDay(Convert.ToDateTime(by訂單日期).AddDays(mNum預出), "yyyy/MM/dd"), False))
            ' The update also requires A02 to equal by店點代號. When it does not, no row changes and
            ' no error is raised.
            SQL += String.Format(" where A01={0} and A02={1}", DB.sqlstr(by報價單號, False), DB.sqlstr(by店點代號, False))


            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            '報轉訂更新訂金記錄銷單號與日期.
            If Not fun_up_訂金稅額(DB, by報價單號, ErrMessage) Then

                ' This runs after the header update, so it sees the new C46 and the zeroed C93.
                Err.Description = ErrMessage

                Err.Raise(1)

            End If

            Dim objACC As BACC

            objACC = New BACC


            Dim ms200 As String = ""

            ' The voucher text argument is empty here, whereas the foreign path passes its deposit
            ' details.
            If Not objACC.fun_Order_Subpoena_Add(DB, by報價單號, ms200, str登入者, "", ErrMessage) Then

                Err.Description = ErrMessage

                Err.Raise(1)

            End If

            '檢查此據點的顧客是否有連帶訂金
            objT = New DataTable

            Dim mDemoItem As Boolean = False

            SQL = " select A01,C02 from TBB009AC "
            ' C90 comes from the row read at the start. This method's own header update does not
            ' change C90.
            SQL += String.Format(" where A01={0}", DB.sqlstr(objT_報價單資料表.Rows(0)("C90").ToString(), False))

            objT = DB.GetDataTable(DB, SQL, ErrMessage)

            If ErrMessage.Trim <> "" Then

                Err.Description = ErrMessage
                Err.Raise(1)

            End If

            ' An unknown code is replaced by "00003" on the order only. With a known code, C02 =
            ' "Y" enables the receipt.
            If objT.Rows.Count <= 0 Then

                SQL = String.Format(" update TBB009L set C90={0} where A01={1}", DB.sqlstr("00003", False), DB.sqlstr(by報價單號, False))
                DB.objCmd.CommandText = SQL
                DB.objCmd.ExecuteNonQuery()

            Else
                If Fun_Days.Trim(objT.Rows(0)("C02")) = "Y" Then mDemoItem = True
            End If

            '有核帳
            If mDemoItem AndAlso CDBL_X(by訂金金額) > 0 Then

                ' The receipt uses the deposit as passed or read, with no rate applied, and a
                ' fixed text naming the order.
                Dim objACC2 As New BACC

                Dim ms盤盈_No As String = ""

                If objACC2.PRO_MONEY1_訂單訂金(DB, by報價單號, ms盤盈_No, by訂單日期, by訂金金額, "訂單單據﹕" & by報價單號 & " 訂金現金收款﹕", ErrMessage) Then

                Else
                    Err.Description = ErrMessage
                    Err.Raise(1)
                End If

                Dim ms傳票_No As String = ""

                If Not objACC2.fun_傳票_收款_Add(DB, ms盤盈_No, objT_報價單資料表.Rows(0).Item("C63") & "",
                                                 ms傳票_No, str登入者, ErrMessage) Then
                    Err.Description = ErrMessage
                    Err.Raise(1)
                End If

            End If

            DB.objCmd.Transaction.Commit()

        Catch ex As Exception

            DB.objCmd.Transaction.Rollback()

            ErrMessage = Err.Description

            Return False

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Summarises converted orders (C45 = '1') per C63 value into mydt2 and fills five counters.
    ''' Scratch tables are dropped, order quantities may be refreshed, and counts of overdue and
    ''' due-today orders are read. One scratch row per order line is then built, for an order-date
    ''' range or, when either order-date bound is blank, for a planned ship-date range. Stock is
    ''' matched to the lines, and order sets are counted per C63 and merged into one row each. Each
    ''' row gets a status text, and a total row is added.
    ''' </summary>
    Public Function fun_Main_OrderFlag(ByRef DB As ClassDB, strType As String, str起始日 As String, str終止日 As String, str預計出貨起日 As String, str預計出貨止日 As String, _
                                str倉庫代號 As String, ByRef mydt2 As DataTable, ByRef le訂單顯示 As Integer, ByRef le訂單缺貨 As Integer, ByRef le預計出貨 As Integer, _
                                           ByRef le訂單日預計超過 As Integer, ByRef le預計超過all As Integer, ByVal byLanguage As String, ByRef ErrMessage As String) As Boolean

        Dim SQL As String
        Dim sb As StringBuilder
        Dim blResult As Boolean
        Dim mydt As DataTable
        Dim i As Integer
        Dim tmpStr As String
        Dim dbl可出貨 As Double = 0.0
        Dim dbl已列印量 As Double = 0.0
        Dim dbl缺貨數量 As Double = 0.0
        Dim dbl缺貨商品數 As Double = 0.0
        Dim dbl訂單未出 As Double = 0.0
        Dim dbl當日預計超過 As Double = 0.0

        sb = New StringBuilder
        blResult = False
        mydt = New System.Data.DataTable
        le訂單顯示 = 0
        le訂單缺貨 = 0
        le預計出貨 = 0
        le訂單日預計超過 = 0
        le預計超過all = 0

        Try

            ' Dropping first lets the select ... into statements below create the scratch tables
            ' even when an earlier run left them behind.
            SQL = " drop table " & Ft_Tb(DB.PubDBType, "TBB009L_170822")
            sb.AppendLine(SQL)

            SQL = " drop table " & Ft_Tb(DB.PubDBType, "all_170822")
            sb.AppendLine(SQL)

            SQL = " drop table " & Ft_Tb(DB.PubDBType, "Noout_170822")
            sb.AppendLine(SQL)

            SQL = " drop table " & Ft_Tb(DB.PubDBType, "Prn_170822")
            sb.AppendLine(SQL)

            SQL = " drop table " & Ft_Tb(DB.PubDBType, "Out_170822")
            sb.AppendLine(SQL)

            SQL = " drop table " & Ft_Tb(DB.PubDBType, "TBB009LFlag170824")
            sb.AppendLine(SQL)

            SQL = " drop table " & Ft_Tb(DB.PubDBType, "defDay_170822")
            sb.AppendLine(SQL)

            Exec_Sql(DB, sb, 0, False, "")

            Try
                Dim msOQty As String = ""
                ' This refresh has its own transaction and Try. On failure it is rolled back and
                ' swallowed, and the report still runs on the current data.
                DB.objCmd.Transaction = DB.Cn.BeginTransaction()

                SQL = " select C12 from TBA021"
                msOQty = DB.GetData(DB, SQL, False) & ""

                ' fun_OrderQtyRecalculateUp runs when TBA021.C12 is blank or differs from Cdays,
                ' and C12 then receives Cdays, so the refresh runs again only after Cdays changes.
                ' A False result raises without a message and ends in the inner Catch.
                If msOQty.Trim = "" Then
                    If fun_OrderQtyRecalculateUp(DB) Then
                        SQL = String.Format(" Update TBA021 set C12={0}", DB.sqlstr(Cdays, False))
                        DB.objCmd.CommandText = SQL
                        DB.objCmd.ExecuteNonQuery()
                    Else
                        Err.Raise(1)
                    End If
                ElseIf msOQty <> Cdays Then
                    If fun_OrderQtyRecalculateUp(DB) Then
                        SQL = String.Format(" Update TBA021 set C12={0}", DB.sqlstr(Cdays, False))
                        DB.objCmd.CommandText = SQL
                        DB.objCmd.ExecuteNonQuery()
                    Else
                        Err.Raise(1)
                    End If
                End If
                DB.objCmd.Transaction.Commit()
            Catch ex As Exception
                DB.objCmd.Transaction.Rollback()
            End Try

            If str倉庫代號.Trim <> "" Then
                ' fun_倉庫代號清單 rebuilds the comma list as quoted values, which every "C63 in (...)"
                ' clause below relies on.
                str倉庫代號 = fun_倉庫代號清單(DB, str倉庫代號)
            End If

            '預計出貨日超過
            SQL = " select count(*) from TBB009L where C70 <'" & Cdays() & "' and C70<>''"
            ' C70 is compared with Cdays() as text, so the count holds only when both use the same
            ' fixed-width date format. Blank C70 values are excluded.
            SQL += " and C45='1' "
            '將倉庫代號判斷放在前面，確保資料取得意思.
            If str倉庫代號.Trim <> "" Then
                SQL += " and C63 in (" & str倉庫代號 & ")"
            End If
            tmpStr = DB.GetData(DB, SQL, False)

            If IsNumeric(tmpStr) Then
                le預計超過all = CInt(tmpStr)
            End If

            SQL = " Select count(*)"
            SQL += " from TBB009L a "
            SQL += " where a.C45='1'"
            ' Using the same date at both ends of between counts the orders whose C70 equals
            ' today's getDay_yyyy_MM_dd value.
            SQL &= " and a.C70 between '" & getDay_yyyy_MM_dd() & "' and '" + getDay_yyyy_MM_dd() + "'"

            '調閱據點訂單(預計出貨日)
            If str倉庫代號.Trim <> "" Then
                SQL += " and a.C63 in (" & str倉庫代號 & ")"
            End If

            tmpStr = DB.GetData(DB, SQL, False)

            If IsNumeric(tmpStr) Then le預計出貨 = Convert.ToInt32(tmpStr) Else le預計出貨 = 0

            sb.Clear()

            ' Both order-date bounds must be non-blank for the filter to use C01. Otherwise the
            ' planned ship-date bounds on C70 are used, whatever they hold.
            If str起始日.Trim <> "" And str終止日.Trim <> "" Then

                ' Each scratch row is one TBB011L line: item C01, quantity C02, whQty set to 0 for
                ' later, prnQty from the header's C44, the TBA106 C10 code as 出庫代號, and the
                ' planned date. The inner join on TBA106 drops orders whose C63 has no TBA106 row.
                SQL = " Select a.A01,a.C63,b.C01,b.C02,"
                SQL += " 0 as whQty,"
                SQL += " a.C44 as prnQty,"
                SQL += " c.C10 as 出庫代號,"
                SQL += " a.C70 as 預計出貨日"
                SQL += " into " & Ft_Tb(DB.PubDBType, "TBB009L_170822") & " from ((TBB009L a "
                SQL += " inner join TBB011L b on a.A01=b.A01 and a.A02=b.A02)"
                SQL += " inner join TBA106 c on a.C63=c.A01)"
                SQL += " where a.C45='1'"

                SQL += " and a.C01 between '" & Replace(str起始日, "'", "''") & "' and '" & Replace(str終止日, "'", "''") & "'"
                If str倉庫代號.Trim <> "" Then
                    SQL += " and a.C63 in (" & str倉庫代號 & ")"
                End If
                sb.AppendLine(SQL)

                ' Orders that have TBB010L lines but no TBB011L lines are added with a blank item
                ' and quantity 0, one row per TBB010L line. They count as orders but are never
                ' counted as short.
                SQL = " insert into " & Ft_Tb(DB.PubDBType, "TBB009L_170822")

                SQL += " Select a.A01,a.C63,'' as C01,0 as C02,"

                SQL += " 0 as whQty,"
                SQL += " a.C44 as prnQty,"
                SQL += " c.C10 as 出庫代號,"
                SQL += " a.C70 as 預計出貨日"
                SQL += " from (((TBB009L a "

                SQL += " inner join TBB010L b on a.A01=b.A01 and a.A02=b.A02)"
                SQL += " inner join TBA106 c on a.C63=c.A01)"
                SQL += " left join TBB011L d on a.A01=d.A01)"
                SQL += " where a.C45='1' "

                SQL += " and a.C01 between '" & Replace(str起始日, "'", "''") & "' and '" & Replace(str終止日, "'", "''") & "'"
                If str倉庫代號.Trim <> "" Then
                    SQL += " and a.C63 in (" & str倉庫代號 & ")"
                End If
                SQL += " and d.A01 is null"
                sb.AppendLine(SQL)

            Else
                SQL = " Select a.A01,a.C63,b.C01,b.C02,"
                SQL += " 0 as whQty,"
                SQL += " a.C44 as prnQty,"
                SQL += " c.C10 as 出庫代號,"
                SQL += " a.C70 as 預計出貨日"
                SQL += " into " & Ft_Tb(DB.PubDBType, "TBB009L_170822") & " from ((TBB009L a "
                SQL += " inner join TBB011L b on a.A01=b.A01 and a.A02=b.A02)"
                SQL += " inner join TBA106 c on a.C63=c.A01)"
                SQL += " where a.C45='1'"

                SQL += " and a.C70 between '" & Replace(str預計出貨起日, "'", "''") & "' and '" & Replace(str預計出貨止日, "'", "''") & "'"

                If str倉庫代號.Trim <> "" Then
                    SQL += " and a.C63 in (" & str倉庫代號 & ")"
                End If
                sb.AppendLine(SQL)

                SQL = " insert into " & Ft_Tb(DB.PubDBType, "TBB009L_170822")
                SQL += " Select a.A01,a.C63,'' as C01,0 as C02,"
                SQL += " 0 as whQty,"
                SQL += " a.C44 as prnQty,"
                SQL += " c.C10 as 出庫代號,"
                SQL += " a.C70 as 預計出貨日"

                SQL += " from (((TBB009L a "
                SQL = SQL & " inner join TBB010L b on a.A01=b.A01 and a.A02=b.A02)"
                SQL = SQL & " inner join TBA106 c on a.C63=c.A01)"
                SQL = SQL & " left join TBB011L d on a.A01=d.A01)"
                SQL += " where a.C45='1'"

                SQL += " and a.C70 between '" & Replace(str預計出貨起日, "'", "''") & "' and '" & Replace(str預計出貨止日, "'", "''") & "'"

                If str倉庫代號.Trim <> "" Then
                    SQL += " and a.C63 in (" & str倉庫代號 & ")"
                End If
                SQL += " and d.A01 is null"
                sb.AppendLine(SQL)

            End If

            ' A blank 出庫代號 falls back to the order's own C63 before stock is matched.
            SQL = " update " & Ft_Tb(DB.PubDBType, "TBB009L_170822") & " set 出庫代號=C63 " & " where 出庫代號=''"
            sb.AppendLine(SQL)

            ' whQty takes TBB005.C01 where the item and 出庫代號 match and that quantity is above 0;
            ' other lines keep 0. Stock is not reduced as lines are matched, so every line is
            ' compared with the full quantity.
            SQL = Ft_Update_Join(DB.PubDBType, Ft_Tb(DB.PubDBType, "TBB009L_170822"), "TBB005", "a.WhQty=b.C01", "a.C01=b.A01 and a.出庫代號=b.A03", "b.C01>0")

            sb.AppendLine(SQL)

            ' Distinct A01 and C63 pairs give one row per order, which is the base for 訂單未出.
            SQL = " select distinct(A01),C63 into " & Ft_Tb(DB.PubDBType, "all_170822") & " from " & Ft_Tb(DB.PubDBType, "TBB009L_170822")
            sb.AppendLine(SQL)

            ' An order lands here if any of its lines needs more than its matched stock. For
            ' example, C02 = 5 with whQty = 3 is short by 2.
            SQL = " select distinct(A01),C63 into " & Ft_Tb(DB.PubDBType, "Noout_170822") & " from " & Ft_Tb(DB.PubDBType, "TBB009L_170822")
            SQL += " where C02-whQty >0   "
            sb.AppendLine(SQL)

            ' Orders whose header C44 is above 0 form the printed set.
            SQL = " select distinct(A01),C63 into " & Ft_Tb(DB.PubDBType, "Prn_170822") & " from " & Ft_Tb(DB.PubDBType, "TBB009L_170822")
            SQL += " where prnQty>0"
            sb.AppendLine(SQL)

            ' Out starts as the set of all orders. The delete below removes the short ones,
            ' leaving only orders whose every line is covered.
            SQL = " select distinct(A01),C63 into " & Ft_Tb(DB.PubDBType, "Out_170822") & " from " & Ft_Tb(DB.PubDBType, "TBB009L_170822")
            sb.AppendLine(SQL)

            'prn預計超過
            SQL = " select distinct(A01),C63,預計出貨日 into " & Ft_Tb(DB.PubDBType, "defDay_170822") & " from " & Ft_Tb(DB.PubDBType, "TBB009L_170822")
            ' Only orders with a non-blank planned date go here. The date filter is applied when
            ' they are counted.
            SQL += " where 預計出貨日<>''"
            sb.AppendLine(SQL)

            ' Pairs are matched by the concatenation A01+C63 as a single text value.
            SQL = " delete from " & Ft_Tb(DB.PubDBType, "Out_170822") & " where A01+C63 in ( select A01+C63 from " & Ft_Tb(DB.PubDBType, "Noout_170822") & ") "
            sb.AppendLine(SQL)

            ' where 1=0 creates the counter table empty. C63 takes its type from TBA106.A01 and
            ' the count columns take theirs from the literal zeros.
            SQL = " select A01 as C63,0 as lessQty,0 as allQty,0 as OutQty,"
            SQL += " 0 as NoOutQty,0 as prnQty ,0 as prn預計超過 into " & Ft_Tb(DB.PubDBType, "TBB009LFlag170824")
            SQL += " from TBA106 where 1=0"
            sb.AppendLine(SQL)

            ' Each insert fills one counter column and leaves the others at 0. The final select
            ' sums per C63 to merge them into one row.
            SQL = " insert into " & Ft_Tb(DB.PubDBType, "TBB009LFlag170824") & " (C63,lessQty,allQty,OutQty,NoOutQty,prnQty,prn預計超過)"
            SQL += " select C63,0,COUNT(*) as allQty,0,0,0,0 from " & Ft_Tb(DB.PubDBType, "all_170822") & " group by C63"
            sb.AppendLine(SQL)

            SQL = " insert into " & Ft_Tb(DB.PubDBType, "TBB009LFlag170824") & " (C63,lessQty,allQty,OutQty,NoOutQty,prnQty,prn預計超過)"
            SQL += " select C63,0,0,COUNT(*) as OutQty,0,0,0 from " & Ft_Tb(DB.PubDBType, "Out_170822") & " group by C63"
            sb.AppendLine(SQL)

            SQL = " insert into " & Ft_Tb(DB.PubDBType, "TBB009LFlag170824") & " (C63,lessQty,allQty,OutQty,NoOutQty,prnQty,prn預計超過)"
            SQL += " select C63,0,0,0,COUNT(*) as NoOutQty,0,0 from " & Ft_Tb(DB.PubDBType, "Noout_170822") & " group by C63"
            sb.AppendLine(SQL)

            SQL = " insert into " & Ft_Tb(DB.PubDBType, "TBB009LFlag170824") & " (C63,lessQty,allQty,OutQty,NoOutQty,prnQty,prn預計超過)"
            SQL += " select C63,0,0,0,0,COUNT(*) as prnQty,0 from " & Ft_Tb(DB.PubDBType, "Prn_170822") & " group by C63"
            sb.AppendLine(SQL)
            '缺貨數量累積
            SQL = " insert into " & Ft_Tb(DB.PubDBType, "TBB009LFlag170824") & " (C63,lessQty,allQty,OutQty,NoOutQty,prnQty,prn預計超過)"
            ' lessQty is the summed shortfall of all short lines for a C63. Two lines short by 2
            ' and 3 give 5.
            SQL += " select C63,sum(C02-whqty),0,0,0,0,0 from " & Ft_Tb(DB.PubDBType, "TBB009L_170822")
            SQL += " where (C02-whqty)>0 "
            SQL += " Group by C63"
            sb.AppendLine(SQL)

            'prn預計超過
            SQL = " insert into " & Ft_Tb(DB.PubDBType, "TBB009LFlag170824") & " (C63,lessQty,allQty,OutQty,NoOutQty,prnQty,prn預計超過)"
            ' Overdue orders are those whose planned date sorts before Cdays() as text.
            SQL += " select C63,0,0,0,0,0,COUNT(*) as prn預計超過 from " & Ft_Tb(DB.PubDBType, "defDay_170822")
            SQL += " where 預計出貨日<>'' and 預計出貨日<'" & Cdays() & "'"
            SQL += " group by C63"
            sb.AppendLine(SQL)

            Exec_Sql(DB, sb, 0, True, "")

            ' The summed columns get display names. 訂單狀況 is a column made by Ft_Cast_nvarchar with
            ' length 255 and is filled row by row below. The left join keeps a row even when
            ' TBA106 has no name for it.
            SQL = " select a.C63,b.C01 as 據點,"
            SQL += " SUM(a.allQty) as 訂單未出,"
            SQL += " SUM(a.lessQty) as 缺貨商品數,"
            SQL += " SUM(a.OutQty) as 可出貨,"
            SQL += " SUM(a.NoOutQty) as 缺貨,"
            SQL += " SUM(a.prnQty) as 已列印,"
            SQL += " SUM(a.prn預計超過) as 預計超過,"
            SQL &= Ft_Cast_nvarchar(DB.PubDBType, 255) & " as 訂單狀況"
            SQL += " from " & Ft_Tb(DB.PubDBType, "TBB009LFlag170824") & " a left join TBA106 b on a.C63=b.A01"
            SQL += " group by a.C63,b.C01 order by 1"

            DB.objCmd.CommandText = SQL

            DB.objAdapt.SelectCommand = DB.objCmd
            ' Fill adds these rows to whatever mydt2 already holds.
            DB.objAdapt.Fill(mydt2)

            Dim countL As String
            For i = 0 To mydt2.Rows.Count - 1

                ' countL is the number of orders not fully deliverable. For example, 10 orders
                ' with 7 deliverable give 3.
                countL = CDBL_X(mydt2.Rows(i)("訂單未出")) - CDBL_X(mydt2.Rows(i)("可出貨"))

                ' Four format strings from fw each receive one number (deliverable, printed, not
                ' deliverable and overdue) and are joined into one status text.
                mydt2.Rows(i).Item("訂單狀況") = _
                String.Format(fw("", byLanguage), mydt2.Rows(i)("可出貨") & "") & _
                String.Format(fw("", byLanguage), mydt2.Rows(i)("已列印") & "") & _
                String.Format(fw("", byLanguage), countL) & _
                String.Format(fw("", byLanguage), mydt2.Rows(i)("預計超過") & "")

                dbl訂單未出 = dbl訂單未出 + CDBL_X(mydt2.Rows(i)("訂單未出"))
                dbl缺貨商品數 = dbl缺貨商品數 + CDBL_X(mydt2.Rows(i)("缺貨商品數"))
                dbl可出貨 = dbl可出貨 + CDBL_X(mydt2.Rows(i)("可出貨"))

                dbl缺貨數量 = dbl缺貨數量 + CDBL_X(mydt2.Rows(i)("缺貨"))
                dbl已列印量 = dbl已列印量 + CDBL_X(mydt2.Rows(i)("已列印"))
                dbl當日預計超過 = dbl當日預計超過 + CDBL_X(mydt2.Rows(i)("預計超過"))
            Next

            '顯示預計超過數字
            For i = 0 To mydt2.Rows.Count - 1
                ' le訂單顯示 sums 訂單未出. le訂單缺貨 adds 訂單未出 minus 可出貨, but only for rows with short
                ' orders, and le訂單日預計超過 sums 預計超過. These ByRef Integer counters take Double sums
                ' by implicit conversion.
                If CDBL_X(mydt2.Rows(i)("訂單未出")) > 0 Then
                    le訂單顯示 += CDBL_X(mydt2.Rows(i)("訂單未出"))
                End If

                If CDBL_X(mydt2.Rows(i)("缺貨")) > 0 Then
                    le訂單缺貨 += CDBL_X(mydt2.Rows(i)("訂單未出")) - CDBL_X(mydt2.Rows(i)("可出貨"))
                End If

                If CDBL_X(mydt2.Rows(i)("預計超過")) > 0 Then
                    le訂單日預計超過 += CDBL_X(mydt2.Rows(i)("預計超過"))
                End If
            Next

            ' A total row is added only when there are two or more C63 rows. It uses C63 "Z0000"
            ' and the totals gathered in the first loop.
            If mydt2.Rows.Count > 1 Then
                Dim dr As DataRow = mydt2.NewRow()
                Dim bl數 As String = CDBL_X(dbl訂單未出) - CDBL_X(dbl可出貨)
                dr.Item("C63") = "Z0000"
                dr.Item("據點") = Fun_Days.fw("", byLanguage)
                dr.Item("訂單未出") = dbl訂單未出
                dr.Item("缺貨商品數") = dbl缺貨商品數
                dr.Item("可出貨") = dbl可出貨
                dr.Item("缺貨") = dbl缺貨數量
                dr.Item("已列印") = dbl已列印量
                dr.Item("預計超過") = dbl當日預計超過
                dr.Item("訂單狀況") = String.Format(fw("", byLanguage), dbl可出貨) & _
                                String.Format(fw("", byLanguage), dbl已列印量) & _
                                String.Format(fw("", byLanguage), bl數) & _
                                String.Format(fw("", byLanguage), dbl當日預計超過)
                mydt2.Rows.Add(dr)
            End If

            ' The drop statements are appended to sb and run by Exec_Sql.
            SQL = " drop table " & Ft_Tb(DB.PubDBType, "TBB009L_170822")
            sb.AppendLine(SQL)

            SQL = " drop table " & Ft_Tb(DB.PubDBType, "all_170822")
            sb.AppendLine(SQL)

            SQL = " drop table " & Ft_Tb(DB.PubDBType, "Noout_170822")
            sb.AppendLine(SQL)

            SQL = " drop table " & Ft_Tb(DB.PubDBType, "Prn_170822")
            sb.AppendLine(SQL)

            SQL = " drop table " & Ft_Tb(DB.PubDBType, "Out_170822")
            sb.AppendLine(SQL)

            SQL = " drop table " & Ft_Tb(DB.PubDBType, "TBB009LFlag170824")
            sb.AppendLine(SQL)

            SQL = " drop table " & Ft_Tb(DB.PubDBType, "defDay_170822")
            sb.AppendLine(SQL)

            Exec_Sql(DB, sb, 0, False, "")

            blResult = True

        Catch ex As Exception

            ' mydt2 may already hold rows when a later step fails.
            ErrMessage = Err.Description

            blResult = False

        End Try

        Return blResult

    End Function

    ''' <summary>
    ''' Turns a comma-separated list such as "'A01', B02" into the items A01 and B02 for an SQL in
    ''' list. Each item is trimmed, loses one pair of surrounding single quotes, and has doubled
    ''' quotes inside made single. It is then quoted again by DB.sqlstr, and the items are joined
    ''' with commas. A value that itself contains a comma is split in two.
    ''' </summary>
    Private Function fun_倉庫代號清單(ByRef DB As ClassDB, ByVal str倉庫代號 As String) As String
        Dim sbList As New StringBuilder
        For Each strItem As String In str倉庫代號.Split(","c)
            Dim strCode As String = strItem.Trim
            If strCode.Length >= 2 AndAlso strCode.StartsWith("'") AndAlso strCode.EndsWith("'") Then
                strCode = strCode.Substring(1, strCode.Length - 2).Replace("''", "'")
            End If
            If sbList.Length > 0 Then sbList.Append(",")
            sbList.Append(DB.sqlstr(strCode, False))
        Next
        Return sbList.ToString
    End Function

    ''' <summary>
    ''' Builds a transfer that moves order byOrderID's TBB011L quantities, summed per item, from
    ''' byOutWarehouse to the order's C63, and then posts it. An order without TBB011L lines returns
    ''' True and creates nothing. The same warehouse on both sides is refused. When PuC24 is "B",
    ''' any item short in byOutWarehouse stops the transfer. byAllocationID receives the TBB107
    ''' number on success and "" on failure.
    ''' </summary>
    Public Function fun_OrderToAllocation(ByRef DB As ClassDB, ByVal byOrderID As String, ByVal byOutWarehouse As String, ByVal bynewday As String,
                                ByRef byAllocationID As String, ByVal byLanguage As String, ByVal str登入者 As String, ByRef byErrMsg As String) As Boolean

        Dim sb As StringBuilder
        Dim blResult As Boolean
        Dim mydt As DataTable
        Dim SQL, SQL1 As String
        Dim InQty, MinusQty As Integer
        Dim i As Integer
        Dim msNum As String
        Dim newDay As String = bynewday
        Dim in_warehouse As String
        Dim out_warehouse As String
        Dim msNum1 As String

        sb = New StringBuilder
        blResult = False
        mydt = New System.Data.DataTable
        msNum = ""

        SQL = " select top 1 A01 from TBB011L where A01='" & Replace(byOrderID, "'", "''") & "'"

        If DB.GetData(DB, SQL, False).Trim = "" Then
            Return True
        End If

        Try
            ' The left join keeps items with no stock in byOutWarehouse, and Ft_IIF_Isnull
            ' replaces their Qty with 0.
            SQL = " Select x.Item,x.InQty,x.C63," & Ft_IIF_Isnull(DB.PubDBType, "y.C01", "0") & " as Qty from "
            SQL += " (Select b.C01 as Item,sum(b.C02) as InQty,a.C63 from TBB009L a "
            SQL += " inner join TBB011L b on a.A01=b.A01 and a.A02=b.A02"
            SQL += String.Format(" where a.A01={0} and C33='' Group by b.C01,a.C63) x ", DB.sqlstr(byOrderID, False))

            SQL += String.Format(" left join {0} y on x.Item=y.A01 ", Ft_TBB5_A01C01(DB.PubDBType, byOutWarehouse, False))

            DB.objCmd.CommandText = SQL
            DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(mydt)

            ' No rows means the order does not exist or no line passed the C33 filter.
            If mydt.Rows.Count <= 0 Then
                Err.Description = "無法出貨可能原因:" + vbCrLf + vbCrLf
                Err.Description += "1.訂單不存在或訂單已轉銷售。" + vbCrLf + vbCrLf
                Err.Description += "2.出貨據點無任何庫存"
                Err.Raise(1)
            End If

            ' The comparison ignores case and surrounding spaces. Only the first row's C63 is
            ' checked, since every row comes from one order.
            If Trim(mydt.Rows(0).Item("C63")).ToUpper = byOutWarehouse.Trim.ToUpper Then
                Err.Description = "出貨倉庫與訂單倉庫都相同。"
                Err.Raise(1)
            End If

            sb.Clear()
            ' A non-empty answer from Fun_Days.ChackDay for newDay replaces it with Cdays().
            If Fun_Days.ChackDay(newDay, "XXXX", True) <> "" Then newDay = Cdays()

            For i = 0 To mydt.Rows.Count - 1
                InQty = Convert.ToInt32(IIf(IsNumeric(mydt.Rows(i).Item("InQty")), mydt.Rows(i).Item("InQty"), 0))
                MinusQty = Convert.ToInt32(IIf(IsNumeric(mydt.Rows(i).Item("InQty")), mydt.Rows(i).Item("Qty"), 0))

                '出貨庫也要(綜合調度單)
                If DB.PuC24 = "B" AndAlso MinusQty < InQty Then
                    ' For example, stock 2 against a need of 5 stops the transfer, and the message
                    ' shows MinusQty − InQty, here -3.
                    Err.Description = "出貨據點庫存不足，商品：" + Fun_Days.Trim(mydt.Rows(i).Item("Item") & "") + " 缺 " + (MinusQty - InQty).ToString + vbCrLf + vbCrLf + "出貨失敗。"
                    Err.Raise(1)
                End If

                ' The transfer number is taken once, on the first row, and shared by the header
                ' and every TBB108 line. The header records the date, the source and target, a
                ' description with both names from get_house_name, the order number and type "B".
                If i = 0 Then
                    msNum = Fun_Days.NumberMY(DB, "TBB107", "A01", Cdays, False)

                    SQL1 = " A01,C01,C02,C03,C04,C05,C06,C07"
                    SQL = " insert into TBB107 (" & SQL1 & ") values ("
                    SQL += DB.sqlstr(msNum, False) & ","
                    SQL += DB.sqlstr(newDay, False) & ","
                    SQL += DB.sqlstr(byOutWarehouse, False) & ","
                    SQL += DB.sqlstr(mydt.Rows(0).Item("C63").ToString, False) & ","
                    out_warehouse = ""
                    in_warehouse = ""
                    out_warehouse = get_house_name(DB, byOutWarehouse)
                    in_warehouse = get_house_name(DB, Fun_Days.Trim(mydt.Rows(0).Item("C63") & ""))
                    SQL += DB.sqlstr("''", False) & ","

                    SQL += DB.sqlstr(out_warehouse & "→" & in_warehouse & _
                    Fun_Days.fw("", byLanguage) & byOrderID & Fun_Days.fw("", byLanguage), False) & ","
                    SQL += DB.sqlstr(byOrderID, False) & ","
                    SQL += DB.sqlstr("B", False) & ")"
                    sb.AppendLine(SQL)
                End If

                SQL1 = " A01,A02,C01,C02,C03"
                SQL = " insert into TBB108  (" & SQL1 & ") values ("
                SQL += DB.sqlstr(msNum, False) & ","
                SQL += DB.sqlstr(i + 1, True) & ","
                SQL += DB.sqlstr(mydt.Rows(i).Item("Item").ToString, False) & ","
                SQL += DB.sqlstr(mydt.Rows(i).Item("InQty").ToString, True) & ","
                SQL += DB.sqlstr("", False) & ")"
                sb.AppendLine(SQL)
            Next

            ' All inserts run as one batch before stock is posted, because fun_whstock is given
            ' only the transfer number.
            Exec_SqlMSAC(DB, sb, False, Nothing)

            msNum1 = ""

            ' Sign -1 is passed here and in the other transfer methods. msNum1 collects the error
            ' text, which becomes the raised message.
            If Not fun_whstock(DB, "TBB108", "TBB108", True, -1, msNum, "", str登入者, msNum1) Then
                Err.Description = msNum1
                Err.Raise(1)
            End If

            byErrMsg = ""
            byAllocationID = msNum
            blResult = True
        Catch ex As Exception
            byAllocationID = ""
            byErrMsg = Err.Description
        End Try

        Return blResult
    End Function

    ''' <summary>
    ''' Builds a transfer of sale bySalesID's quantities (TBB009/TBB011 lines, summed per item) from
    ''' byOutWarehouse to the sale's C43, dated with the sale's C01. Only a sale whose C50 is blank
    ''' is read. C50 receives the transfer number in the same batch, so a second call finds no rows
    ''' and fails. Type "C" marks these headers. Under PuC24 = "B", the stock check skips items
    ''' whose TBA011.C17 is not blank.
    ''' </summary>
    Public Function fun_SalesToAllocation(ByRef DB As ClassDB, ByVal bySalesID As String, ByVal byOutWarehouse As String, _
                                ByRef byAllocationID As String, ByVal byLanguage As String, ByVal str登入者 As String, ByRef byErrMsg As String) As Boolean

        Dim sb As StringBuilder
        Dim blResult As Boolean
        Dim mydt As DataTable
        Dim SQL, SQL1 As String
        Dim InQty, MinusQty As Integer
        Dim i As Integer
        Dim msNum As String
        Dim newDay As String = ""
        Dim in_warehouse As String
        Dim out_warehouse As String
        Dim msNum1 As String

        sb = New StringBuilder
        blResult = False
        mydt = New System.Data.DataTable
        msNum = ""

        SQL = " select top 1 A01 from TBB011 where A01='" & Replace(bySalesID, "'", "''") & "'"

        If DB.GetData(DB, SQL, False).Trim = "" Then
            Return True
        End If

        Try
            ' Qty is read without a null fallback. The IsNumeric check below turns a missing stock
            ' row into 0.
            SQL = " Select x.Item,x.InQty,x.C43,y.C01 as Qty,x.newDay from "
            SQL += " (Select b.C01 as Item,sum(b.C02) as InQty,a.C43,a.C01 as newDay from TBB009 a "
            SQL += " inner join TBB011 b on a.A01=b.A01 and a.A02=b.A02"
            SQL += String.Format(" where a.A01={0} and C50='' Group by b.C01,a.C43,a.C01) x ", DB.sqlstr(bySalesID, False))

            SQL += String.Format(" left join {0} y on x.Item=y.A01 ", Ft_TBB5_A01C01(DB.PubDBType, byOutWarehouse, False))

            DB.objCmd.CommandText = SQL
            DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(mydt)

            If mydt.Rows.Count <= 0 Then
                Err.Description = "銷單不存在或者單據已有調撥單。"
                Err.Raise(1)
            Else
                If mydt.Rows(0).Item("C43").ToString.Trim.ToUpper = byOutWarehouse.Trim.ToUpper Then
                    Err.Description = "出貨據點與銷單據點都相同。"
                    Err.Raise(1)
                End If
                ' The sale's own date becomes the transfer date unless ChackDay rejects it.
                newDay = mydt.Rows(0).Item("newDay").ToString.Trim()
            End If
            If Fun_Days.ChackDay(newDay, "XXXX", True) <> "" Then
                newDay = Cdays()
            End If

            sb.Clear()

            For i = 0 To mydt.Rows.Count - 1
                InQty = Convert.ToInt32(IIf(IsNumeric(mydt.Rows(i).Item("InQty")), mydt.Rows(i).Item("InQty"), 0))
                MinusQty = Convert.ToInt32(IIf(IsNumeric(mydt.Rows(i).Item("Qty")), mydt.Rows(i).Item("Qty"), 0))

                If DB.PuC24 = "B" AndAlso MinusQty < InQty Then
                    SQL = String.Format(" select C17 from TBA011 where A01={0}", DB.sqlstr(Fun_Days.Trim(mydt.Rows(i).Item("Item") & ""), False))
                    If DB.GetData(DB, SQL, False).Trim = "" Then
                        Err.Description = "出貨據點庫存不足，商品：" + mydt.Rows(i).Item("Item").ToString.Trim + " 缺 " + (MinusQty - InQty).ToString + vbCrLf + vbCrLf + "銷售失敗。"
                        Err.Raise(1)
                    End If
                End If
                If i = 0 Then
                    msNum = Fun_Days.NumberMY(DB, "TBB107", "A01", Cdays, False)

                    SQL1 = " A01,C01,C02,C03,C04,C05,C06,C07"
                    SQL = " insert into TBB107 (" & SQL1 & ") values ("
                    SQL += DB.sqlstr(msNum, False) & ","
                    SQL += DB.sqlstr(newDay, False) & ","
                    SQL += DB.sqlstr(byOutWarehouse, False) & ","
                    SQL += DB.sqlstr(mydt.Rows(0).Item("C43").ToString, False) & ","
                    SQL += DB.sqlstr("''", False) & ","
                    out_warehouse = ""
                    in_warehouse = ""
                    out_warehouse = get_house_name(DB, byOutWarehouse)
                    in_warehouse = get_house_name(DB, mydt.Rows(0).Item("C43") & "")

                    SQL += DB.sqlstr(out_warehouse & "→" & in_warehouse & _
                    Fun_Days.fw("", byLanguage) & bySalesID & Fun_Days.fw("", byLanguage), False) & ","
                    SQL += DB.sqlstr(bySalesID, False) & ","
                    SQL += DB.sqlstr("C", False) & ")"
                    sb.AppendLine(SQL)

                    ' Stamping C50 inside the batch ties the sale to this transfer and blocks a
                    ' repeat.
                    SQL = String.Format("Update TBB009 Set C50={0}", DB.sqlstr(msNum, False))
                    SQL += String.Format(" where A01={0}", DB.sqlstr(bySalesID, False))
                    sb.AppendLine(SQL)


                End If

                SQL1 = " A01,A02,C01,C02,C03"
                SQL = " insert into TBB108  (" & SQL1 & ") values ("
                SQL += DB.sqlstr(msNum, False) & ","            ' A01	說明單號
                SQL += DB.sqlstr(i + 1, True) & ","              ' A02	項次明細
                SQL += DB.sqlstr(mydt.Rows(i).Item("Item").ToString, False) & ","          ' C01	商品庫存單號
                SQL += DB.sqlstr(mydt.Rows(i).Item("InQty").ToString, True) & ","          ' C02	說明數量
                SQL += DB.sqlstr("", False) & ")"      ' C03	說明領用單號/調撥單號
                sb.AppendLine(SQL)
            Next

            Exec_SqlMSAC(DB, sb, False, Nothing)

            msNum1 = ""

            If Not fun_whstock(DB, "TBB108", "TBB108", True, -1, msNum, "", str登入者, msNum1) Then
                Err.Description = msNum1
                Err.Raise(1)
            End If

            byErrMsg = ""
            byAllocationID = msNum
            blResult = True
        Catch ex As Exception
            byAllocationID = ""
            byErrMsg = Err.Description
        End Try

        Return blResult
    End Function

    ''' <summary>
    ''' Builds a transfer for sales return bySalesID (TBB009R/TBB011R) in the opposite direction,
    ''' from the return's C43 to byOutWarehouse, dated with the return's C01. No stock check is
    ''' made. C50 must be blank and receives the transfer number, so a return is transferred only
    ''' once. Type "D" marks the header.
    ''' </summary>
    Public Function fun_SalesUnToAllocation(ByRef DB As ClassDB, ByVal bySalesID As String, ByVal byOutWarehouse As String, _
                                ByRef byAllocationID As String, ByVal byLanguage As String, ByVal str登入者 As String, ByRef byErrMsg As String) As Boolean

        Dim sb As StringBuilder
        Dim blResult As Boolean
        Dim mydt As DataTable
        Dim SQL, SQL1 As String
        Dim InQty As Integer
        Dim i As Integer
        Dim msNum As String
        Dim newDay As String = ""
        Dim in_warehouse As String
        Dim out_warehouse As String
        Dim msNum1 As String

        sb = New StringBuilder
        blResult = False
        mydt = New System.Data.DataTable
        msNum = ""

        SQL = " select top 1 A01 from TBB011R where A01='" & Replace(bySalesID, "'", "''") & "'"

        If DB.GetData(DB, SQL, False).Trim = "" Then
            Return True
        End If

        Try
            SQL = " Select b.C01 as Item,sum(b.C02) as InQty,a.C43,a.C01 as newDay from TBB009R a "
            SQL += " inner join TBB011R b on a.A01=b.A01 and a.A02=b.A02"
            SQL += String.Format(" where a.A01={0} and C50='' Group by b.C01,a.C43,a.C01 ", DB.sqlstr(bySalesID, False))

            DB.objCmd.CommandText = SQL
            DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(mydt)

            If mydt.Rows.Count <= 0 Then
                Err.Description = "【銷售退回單】不存在或者單據已有調撥單。"
                Err.Raise(1)
            Else
                If mydt.Rows(0).Item("C43").ToString.Trim.ToUpper = byOutWarehouse.Trim.ToUpper Then
                    Err.Description = "退貨據點與銷單據點都相同。"
                    Err.Raise(1)
                End If
                newDay = mydt.Rows(0).Item("newDay").ToString.Trim()
            End If
            If Fun_Days.ChackDay(newDay, "XXXX", True) <> "" Then
                newDay = Cdays()
            End If

            sb.Clear()
            For i = 0 To mydt.Rows.Count - 1
                InQty = Convert.ToInt32(IIf(IsNumeric(mydt.Rows(i).Item("InQty")), mydt.Rows(i).Item("InQty"), 0))

                If i = 0 Then
                    msNum = Fun_Days.NumberMY(DB, "TBB107", "A01", Cdays, False)

                    SQL1 = " A01,C01,C02,C03,C04,C05,C06,C07"
                    SQL = " insert into TBB107 (" & SQL1 & ") values ("
                    SQL += DB.sqlstr(msNum, False) & ","
                    SQL += DB.sqlstr(newDay, False) & ","
                    ' Source and target are swapped compared with fun_SalesToAllocation: C02 gets
                    ' the return's C43 and C03 gets byOutWarehouse, matching the names in the
                    ' description.
                    SQL += DB.sqlstr(mydt.Rows(0).Item("C43").ToString, False) & ","
                    SQL += DB.sqlstr(byOutWarehouse, False) & ","
                    SQL += DB.sqlstr("''", False) & ","
                    out_warehouse = ""
                    in_warehouse = ""
                    out_warehouse = get_house_name(DB, mydt.Rows(0).Item("C43").ToString)
                    in_warehouse = get_house_name(DB, byOutWarehouse)

                    SQL += DB.sqlstr(out_warehouse & "→" & in_warehouse & _
                    "，銷退單" & bySalesID & " 退回", False) & ","
                    SQL += DB.sqlstr(bySalesID, False) & ","
                    SQL += DB.sqlstr("D", False) & ")"
                    sb.AppendLine(SQL)

                    SQL = String.Format("Update TBB009R Set C50={0}", DB.sqlstr(msNum, False))
                    SQL += String.Format(" where A01={0}", DB.sqlstr(bySalesID, False))
                    sb.AppendLine(SQL)
                End If

                SQL1 = " A01,A02,C01,C02,C03"
                SQL = " insert into TBB108  (" & SQL1 & ") values ("
                SQL += DB.sqlstr(msNum, False) & ","            ' A01	說明單號
                SQL += DB.sqlstr(i + 1, True) & ","              ' A02	項次明細
                SQL += DB.sqlstr(mydt.Rows(i).Item("Item").ToString, False) & ","          ' C01	商品庫存單號
                SQL += DB.sqlstr(mydt.Rows(i).Item("InQty").ToString, True) & ","          ' C02	說明數量
                SQL += DB.sqlstr("", False) & ")"      ' C03	說明領用單號/調撥單號
                sb.AppendLine(SQL)
            Next

            Exec_SqlMSAC(DB, sb, False, Nothing)

            msNum1 = ""

            If Not fun_whstock(DB, "TBB108", "TBB108", True, -1, msNum, "", str登入者, msNum1) Then
                Err.Description = msNum1
                Err.Raise(1)
            End If

            byErrMsg = ""
            byAllocationID = msNum
            blResult = True
        Catch ex As Exception
            byAllocationID = ""
            byErrMsg = Err.Description
        End Try

        Return blResult
    End Function

    ''' <summary>
    ''' Builds a transfer for purchase receipt byRestockNumeric (TBB014/TBB015, with lot rows in
    ''' TBB015GS) from the header's C18 to its C06. It returns True without doing anything when C06
    ''' is blank, when C07 already holds a transfer, or when both codes are equal. Each line also
    ''' gets a TBB108GS row with lot and expiry, and both fun_whstock and fun_whstock_GS post the
    ''' transfer.
    ''' </summary>
    Public Function fun_RestockToAllocation(ByRef DB As ClassDB, ByVal byRestockNumeric As String, ByVal byOutWarehouse As String, _
                                ByRef byAllocationID As String, ByVal byLanguage As String, ByVal str登入者 As String, ByRef byErrMsg As String) As Boolean

        Dim sb As StringBuilder
        Dim blResult As Boolean
        Dim mydt As DataTable
        Dim SQL, SQL1 As String
        Dim InQty As Integer
        Dim i As Integer
        Dim msNum As String
        Dim newDay As String = ""
        Dim in_warehouse As String
        Dim out_warehouse As String
        Dim msNum1 As String
        Dim msCheck入庫倉庫 As String
        Dim msCheck出庫倉庫 As String

        sb = New StringBuilder
        blResult = False
        mydt = New System.Data.DataTable
        msNum = ""

        SQL = " select top 1 A01 from TBB015 where A01='" & Replace(byRestockNumeric, "'", "''") & "'"

        If DB.GetData(DB, SQL, False).Trim = "" Then
            Return True
        End If

        Try
            ' Quantities come from the lot rows, so each item is split by lot C03 and expiry C04.
            ' An item received in two lots gives two TBB108 lines, each with its own quantity.
            SQL = " Select b.C01 as Item,sum(b2.C07) as InQty,a.C18 as 出庫倉庫,a.C06 as 入庫倉庫,a.C01 as newDay,a.C07 as 調撥單號"
            SQL += ",b2.C03 as 批號,b2.C04 as 有效日"
            SQL += " from TBB014 a "
            SQL += " inner join TBB015 b on a.A01=b.A01 and a.A02=b.A02"
            SQL += " inner join TBB015GS b2 on b.A01=b2.A01 and b.A02=b2.A02 and b.A03=b2.A03"
            SQL += String.Format(" where a.A01={0} Group by b.C01,b2.C03,b2.C04,a.C01,a.C06,a.C07,a.C18 ", DB.sqlstr(byRestockNumeric, False))

            DB.objCmd.CommandText = SQL
            DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(mydt)

            If mydt.Rows.Count <= 0 Then
                Err.Description = "【進貨單】不存在或者單據已有調撥單。"
                Err.Raise(1)
            Else
                ' These early returns leave byAllocationID unchanged.
                If Fun_Days.Trim(mydt.Rows(0).Item("入庫倉庫")) = "" Then
                    Return True
                End If
                If Fun_Days.Trim(mydt.Rows(0).Item("調撥單號")) <> "" Then
                    Return True
                End If
                '出入庫倉庫相同時，不需調撥
                If mydt.Rows(0).Item("出庫倉庫").ToString.Trim.ToUpper = mydt.Rows(0).Item("入庫倉庫").ToString.Trim.ToUpper Then
                    ' The codes are compared ignoring case and surrounding spaces.
                    Return True
                End If
                newDay = mydt.Rows(0).Item("newDay").ToString.Trim()
            End If
            If Fun_Days.ChackDay(newDay, "XXXX", True) <> "" Then
                newDay = Cdays()
            End If

            msCheck出庫倉庫 = ""
            msCheck入庫倉庫 = ""
            sb.Clear()
            For i = 0 To mydt.Rows.Count - 1
                InQty = Convert.ToInt32(IIf(IsNumeric(mydt.Rows(i).Item("InQty")), mydt.Rows(i).Item("InQty"), 0))

                If i = 0 Then

                    msCheck出庫倉庫 = Fun_Days.Trim(mydt.Rows(0).Item("出庫倉庫") & "")
                    msCheck入庫倉庫 = Fun_Days.Trim(mydt.Rows(0).Item("入庫倉庫") & "")

                    msNum = Fun_Days.NumberMY(DB, "TBB107", "A01", Cdays, False)

                    SQL1 = " A01,C01,C02,C03,C04,C05,C06,C07"
                    SQL = " insert into TBB107 (" & SQL1 & ") values ("
                    SQL += DB.sqlstr(msNum, False) & ","
                    SQL += DB.sqlstr(newDay, False) & ","
                    SQL += DB.sqlstr(mydt.Rows(0).Item("出庫倉庫").ToString, False) & ","
                    SQL += DB.sqlstr(mydt.Rows(0).Item("入庫倉庫").ToString, False) & ","
                    SQL += DB.sqlstr("''", False) & ","
                    out_warehouse = ""
                    in_warehouse = ""
                    out_warehouse = get_house_name(DB, mydt.Rows(0).Item("出庫倉庫").ToString)
                    in_warehouse = get_house_name(DB, mydt.Rows(0).Item("入庫倉庫").ToString)

                    SQL += DB.sqlstr(out_warehouse & "→" & in_warehouse & _
                    "，進貨單" & byRestockNumeric & " 入庫", False) & ","
                    SQL += DB.sqlstr(byRestockNumeric, False) & ","
                    SQL += DB.sqlstr("E", False) & ")"
                    sb.AppendLine(SQL)

                    ' Writing the transfer number into TBB014.C07 makes a repeat call stop at the
                    ' C07 check above.
                    SQL = String.Format("Update TBB014 Set C07={0}", DB.sqlstr(msNum, False))
                    SQL += String.Format(" where A01={0}", DB.sqlstr(byRestockNumeric, False))
                    sb.AppendLine(SQL)


                End If

                SQL1 = " A01,A02,C01,C02,C03"
                SQL = " insert into TBB108  (" & SQL1 & ") values ("
                SQL += DB.sqlstr(msNum, False) & ","            ' A01	說明單號
                SQL += DB.sqlstr(i + 1, True) & ","              ' A02	項次明細
                SQL += DB.sqlstr(mydt.Rows(i).Item("Item").ToString, False) & ","          ' C01	商品庫存單號
                SQL += DB.sqlstr(mydt.Rows(i).Item("InQty").ToString, True) & ","          ' C02	說明數量
                SQL += DB.sqlstr("", False) & ")"      ' C03	說明領用單號/調撥單號
                sb.AppendLine(SQL)

                ' TBB108GS uses the same number and line numbers as TBB108. Per the inline notes,
                ' C02 is the source code, C03 and C04 are lot and expiry, C07 is the quantity, C08
                ' is 0 and C09 is the target code.
                SQL1 = " A01,A02,C01,C02,C03,C04,C05,C06,C07,C08,C09,C10,C11"
                SQL = " insert into TBB108GS  (" & SQL1 & ") values ("
                SQL += DB.sqlstr(msNum, False) & ","            ' A01	說明單號
                SQL += DB.sqlstr(i + 1, True) & ","              ' A02	項次明細
                SQL += DB.sqlstr(mydt.Rows(i).Item("Item").ToString, False) & ","          ' C01	商品庫存單號
                SQL += DB.sqlstr(msCheck出庫倉庫, False) & ","          ' C02	據點
                SQL += DB.sqlstr(mydt.Rows(i).Item("批號").ToString, False) & ","          ' C03	批號
                SQL += DB.sqlstr(mydt.Rows(i).Item("有效日").ToString, False) & ","          ' C04	有效日
                SQL += DB.sqlstr("", False) & ","      '未來用1
                SQL += DB.sqlstr("", False) & ","      '未來用2
                SQL += DB.sqlstr(mydt.Rows(i).Item("InQty").ToString, True) & ","          ' C07	說明數量
                SQL += DB.sqlstr("0", True) & ","
                SQL += DB.sqlstr(msCheck入庫倉庫, False) & ","
                SQL += DB.sqlstr("", False) & ","
                SQL += DB.sqlstr("", False) & ")"
                sb.AppendLine(SQL)
            Next

            Exec_SqlMSAC(DB, sb, False, Nothing)

            msNum1 = ""

            If Not fun_whstock(DB, "TBB108", "TBB108", True, -1, msNum, "", str登入者, msNum1) Then
                Err.Description = msNum1
                Err.Raise(1)
            End If

            ' Lot-level posting uses newDay as its date and the same sign -1.
            If Not fun_whstock_GS(DB, "TBB108GS", "TBB108GS", newDay, -1, msNum, str登入者, msNum1) Then
                Err.Description = msNum1
                Err.Raise(1)
            End If

            byErrMsg = ""
            byAllocationID = msNum
            blResult = True
        Catch ex As Exception
            byAllocationID = ""
            byErrMsg = Err.Description
        End Try

        Return blResult
    End Function

    '據點消耗時間表(依時段統計服務次數、販售次數、金額與來客數)
    Public Function fun_ConsumptionTimeXY(ByRef DB As ClassDB, ByVal str據點代號 As String, ByVal str日期起 As String, ByVal str日期訖 As String,
                                          ByVal str顧客代號 As String, ByVal str日期塞選 As String,
                                          ByRef refdtTable As DataTable, ByRef errMessage As String) As Boolean
        ' Groups sales from TBB009 by the first two characters of time C02 (e.g. "14:30" into
        ' "14") for a date range, with optional C43 and C04 filters. In str日期塞選, "B" keeps
        ' Ft_datepart values 2–6, "C" keeps 1 and 7, and any other value keeps all days. Amount
        ' rows and count rows go into one scratch table and are summed per hour into refdtTable.
        Dim SQL As String
        Dim sb As New StringBuilder

        Try

            ' Reset clears the columns as well as the rows. refdtTable is later replaced by the
            ' table GetDataTable returns.
            refdtTable.Clear()
            refdtTable.Reset()
            sb.Clear()
            sb.AppendLine("Drop Table " & Ft_Tb(DB.PubDBType, "TBB010_service_190711"))
            sb.AppendLine("Drop Table " & Ft_Tb(DB.PubDBType, "TBB011_Item_190711"))
            sb.AppendLine("Drop Table " & Ft_Tb(DB.PubDBType, "prnSaleTime_190711"))
            Exec_Sql(DB, sb, 0, False, "")

            '服務次數
            SQL = " select a.A01,a.C02 into " & Ft_Tb(DB.PubDBType, "TBB010_service_190711") & " from TBB009 a"

            ' Grouping by A01 and C02 keeps one row per sale that has any TBB010 line, so a sale
            ' with three service lines counts once. Two such sales at 09:05 and 09:40 give 服務次數 2
            ' for "09".
            SQL += " inner join TBB010 b on a.A01=b.A01"
            SQL += String.Format(" where a.C01 between {0} and {1} ", DB.sqlstr(str日期起, False), DB.sqlstr(str日期訖, False))

            If Trim(str據點代號) <> "" Then
                SQL += String.Format(" and a.C43={0}", DB.sqlstr(str據點代號, False))
            End If

            If Trim(str顧客代號) <> "" Then
                SQL += String.Format(" and a.C04={0}", DB.sqlstr(str顧客代號, False))
            End If

            Select Case str日期塞選
                Case "B"
                    SQL += " and " & Ft_datepart(DB.PubDBType, "a.C01") & " in ('2','3','4','5','6')"
                Case "C"
                    SQL += " and " & Ft_datepart(DB.PubDBType, "a.C01") & " in ('1','7')"
            End Select

            SQL += " group by a.A01,a.C02"

            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()


            '產品次數
            SQL = " select a.A01,a.C02 into " & Ft_Tb(DB.PubDBType, "TBB011_Item_190711") & " from TBB009 a "
            ' The same one-row-per-sale rule applies to sales with TBB011 lines, which feed 販售次數.
            SQL += " inner join TBB011 b on a.A01=b.A01"
            SQL += String.Format(" where a.C01 between {0} and {1} ", DB.sqlstr(str日期起, False), DB.sqlstr(str日期訖, False))

            If Trim(str據點代號) <> "" Then
                SQL += String.Format(" and a.C43={0}", DB.sqlstr(str據點代號, False))
            End If

            If Trim(str顧客代號) <> "" Then
                SQL += String.Format(" and a.C04={0}", DB.sqlstr(str顧客代號, False))
            End If

            Select Case str日期塞選
                Case "B"
                    SQL += " and " & Ft_datepart(DB.PubDBType, "a.C01") & " in ('2','3','4','5','6')"
                Case "C"
                    SQL += " and " & Ft_datepart(DB.PubDBType, "a.C01") & " in ('1','7')"
            End Select

            SQL += " group by a.A01,a.C02"

            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            '抓來客數、販售與服務次數
            SQL = " select left(a.C02,2) as 時間,"
            ' The zero placeholder columns fix the table shape that the two inserts below fill
            ' with counts.
            SQL += Ft_Cdbl(DB.PubDBType, "0") & " as 服務次數,"
            SQL += Ft_Cdbl(DB.PubDBType, "0") & " as 販售次數, "
            SQL += " sum(a.C10) as 產品總額,"
            SQL += " sum(a.C11) as 服務總額,"
            SQL += " sum(a.C48) as 來客數"
            SQL += " into " & Ft_Tb(DB.PubDBType, "prnSaleTime_190711") & " from TBB009 a "
            SQL += String.Format(" where a.C01 between {0} and {1} ", DB.sqlstr(str日期起, False), DB.sqlstr(str日期訖, False))

            If Trim(str據點代號) <> "" Then
                SQL += String.Format(" and a.C43={0}", DB.sqlstr(str據點代號, False))
            End If

            If Trim(str顧客代號) <> "" Then
                SQL += String.Format(" and a.C04={0}", DB.sqlstr(str顧客代號, False))
            End If

            Select Case str日期塞選
                Case "B"
                    SQL += " and " & Ft_datepart(DB.PubDBType, "a.C01") & " in ('2','3','4','5','6')"
                Case "C"
                    SQL += " and " & Ft_datepart(DB.PubDBType, "a.C01") & " in ('1','7')"
            End Select

            ' Amount rows come straight from TBB009, so the hourly sums include every sale that
            ' passes the filters, whether or not it has lines.
            SQL += " group by left(a.C02,2)"

            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            '抓服務次數
            SQL = " insert into " & Ft_Tb(DB.PubDBType, "prnSaleTime_190711") & " (時間,服務次數,販售次數,產品總額,服務總額,來客數) "
            SQL += " select left(C02,2) as 時間,"
            SQL += "count(*) as 服務次數,"
            SQL += "0 as 販售次數,"
            SQL += "0 as 產品總額,"
            SQL += "0 as 服務總額,"
            SQL += "0 as 來客數"
            SQL += " from " & Ft_Tb(DB.PubDBType, "TBB010_service_190711") & " group by left(C02,2)"
            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            '抓產品販售次數
            SQL = " insert into " & Ft_Tb(DB.PubDBType, "prnSaleTime_190711") & " (時間,服務次數,販售次數,產品總額,服務總額,來客數) "
            SQL += " select left(C02,2) as 時間,"
            SQL += "0 as 服務次數,"
            SQL += "count(*) as 販售次數,"
            SQL += "0 as 產品總額,"
            SQL += "0 as 服務總額,"
            SQL += "0 as 來客數"
            SQL += " from " & Ft_Tb(DB.PubDBType, "TBB011_Item_190711") & " group by left(C02,2)"
            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            ' Each hour can have up to three rows (amounts, service counts and product counts),
            ' and these sums merge them. order by 時間 sorts the two-character text.
            SQL = " select 時間,"
            SQL += " sum(服務次數) as 服務次數,"
            SQL += " sum(販售次數) as 販售次數,"
            SQL += " sum(產品總額) as 產品總額,"
            SQL += " sum(服務總額) as 服務總額,"
            SQL += " sum(來客數) as 來客數"
            SQL += " from " & Ft_Tb(DB.PubDBType, "prnSaleTime_190711") & " group by 時間 order by 時間"
            refdtTable = DB.GetDataTable(DB, SQL, errMessage)


            If errMessage.Trim <> "" Then
                Err.Description = errMessage
                Err.Raise(1)
            End If

            '************************************************************************************
            sb.Clear()
            ' The scratch tables are dropped only on success. The next run drops any leftovers at
            ' its start.
            sb.AppendLine("Drop Table " & Ft_Tb(DB.PubDBType, "TBB010_service_190711"))
            sb.AppendLine("Drop Table " & Ft_Tb(DB.PubDBType, "TBB011_Item_190711"))
            sb.AppendLine("Drop Table " & Ft_Tb(DB.PubDBType, "prnSaleTime_190711"))
            Exec_Sql(DB, sb, 0, False, "")

        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Builds sdtTBB005, keyed by ItemCode and WhID, with Qty, defQty and PurQty per warehouse for
    ''' every code in tbItem.C01. Items whose TBA011.C51 is blank are read directly from TBB005.
    ''' When PuC703 is "A", items with a non-blank C51 get a derived stock per warehouse: the
    ''' smallest Ft_Int(stock / TBA011GRIT.C02) over their TBA011GRIT rows. For example, 10 units
    ''' against C02 = 2 and 12 units against C02 = 3 give min(5, 4) = 4.
    ''' </summary>
    Public Function pubCustOrderIn_getTBB005(ByRef DB As ClassDB, ByRef tbItem As DataTable, ByRef sdtTBB005 As DataTable, ByRef errMesage As String) As Boolean
        Dim mySQL As String
        Dim strGoodSN As String = "" '商品代號
        errMesage = ""
        Try
            Dim intR As Integer
            For intR = 0 To tbItem.Rows.Count - 1
                ' Each code is quoted by DB.sqlstr and followed by a comma, and Left removes the
                ' last comma after the loop.
                strGoodSN &= DB.sqlstr(Trim(tbItem.Rows(intR).Item("C01") & ""), False) & ","
            Next

            If strGoodSN.Trim <> "" Then
                strGoodSN = Left(strGoodSN, strGoodSN.Length - 1)

                mySQL = " select a.A01 as ItemCode,a.A03 as WhID,a.C01 as Qty,a.C01 as defQty,a.C04 as PurQty"
                mySQL += " from TBB005 a inner join TBA011 b on a.A01=b.A01 where a.A01 in(" & strGoodSN & ") and C51=''"
                '訂單已有庫存也要出(先依業務開關)
                If DB.PuC703 = "A" Then
                    mySQL += " union "
                    mySQL += " select a.A01 as ItemCode,a.A03 as WhID,a.C01 as Qty ,a.C01 as defQty,a.C04 as PurQty"
                    mySQL += " from (Select x.A01,y.A03,"
                    mySQL += "min(" & Ft_Int(DB.PubDBType, "y.YC01/x.C02") & ") as C01,0 as C03,"
                    mySQL += "min(" & Ft_Int(DB.PubDBType, "y.YC04/x.C02") & ") as C04"
                    mySQL += " from (TBA011GRIT x "
                    mySQL += "     left join  (select A01,A03,"
                    mySQL += Ft_IIF_ISnull_Sum(DB.PubDBType, "C01") & " as YC01,"
                    mySQL += Ft_IIF_ISnull_Sum(DB.PubDBType, "C04") & " as YC04"
                    mySQL += "     from TBB005 Group by A01,A03) y on x.C01=y.A01) Group by x.A01,y.A03) a inner join "
                    mySQL += " TBA011 b on a.A01=b.A01 "
                    mySQL += " where b.C51<>'' and a.A01 in(" & strGoodSN & ")"
                    mySQL += " and a.A03<>''"
                End If
            Else
                ' With no item codes, a where 1=0 query returns an empty table. Unlike the other
                ' branch, it has no PurQty column.
                mySQL = " select A01 as ItemCode,A03 as WhID,C01 as Qty ,C01 as defQty"
                mySQL += " from TBB005 where 1=0"
            End If

            ' sdtTBB005 is replaced by the new table from GetDataTable, so the caller's variable
            ' ends up pointing to that table.
            sdtTBB005.Clear()

            sdtTBB005 = DB.GetDataTable(DB, mySQL, errMesage)

            ' pubItemAllotP3 finds rows through this key. Setting it throws if two rows share an
            ' ItemCode and WhID pair, and union merges only rows that are identical in every
            ' column.
            sdtTBB005.PrimaryKey = New DataColumn() {sdtTBB005.Columns("ItemCode"),
                sdtTBB005.Columns("WhID")}

        Catch ex As Exception
            errMesage = Err.Description
            Return False
        End Try

        Return True

    End Function

    '順序2商品庫存(ITEM)庫存數-需求數
    Public Function pubItemAllotP3(ByRef reftbItem As DataTable, ByRef reftbOrder As DataTable, ByRef refsdtTBB005 As DataTable, ByVal byLang As String) As Boolean
        ' Allocates stock to each reftbItem row with EC45 = "1", using a copy of refsdtTBB005, and
        ' sets each row's state and name marker. The order row with the same A01 gives 出貨倉庫 (into
        ' whOrderID) and 訂單倉庫 (into whOutID). Qty, defQty and PurQty are read for whOrderID, and
        ' whOutID's PurQty is added when the two differ. Up to C02 of the remaining Qty goes into
        ' intYes, and the rest is written back, so later rows for the same item and warehouse see
        ' less. The higher state spreads to all order rows with that A01.
        Dim sheetResult As DataTable '結果表 一樣TBB005格式,用來更新某庫房商品庫存
        Dim tmpItem As New DataTable
        Dim tmpA03 As New DataTable
        Dim strErrMessage As String
        Dim i As Integer
        Dim tmpInt As Integer = 0
        Dim stockDefInt As Decimal '原先TBB005商品庫存數量
        Dim stockLeft As Decimal
        Dim purQty As Decimal
        Dim whOutID As String
        Dim itemNO As String
        Dim needed As Integer
        Dim ComStockUsed As String
        Dim itemC01Name As String
        Dim itemIdx As Integer
        Dim orderIdx As Integer
        Dim diff As Double
        Dim whOrderID As String

        sheetResult = New DataTable

        Try
            ' The work runs on copies that are written back only after the loop, so an exception
            ' returns False and leaves reftbItem and reftbOrder unchanged. refsdtTBB005 itself
            ' never receives the reduced quantities.
            tmpItem = reftbItem.Copy
            tmpA03 = reftbOrder.Copy
            sheetResult = refsdtTBB005.Copy
            tmpInt = 0
            strErrMessage = ""
            Fun_Days.pub_ConvStr(byLang)

            For i = 0 To tmpItem.Rows.Count - 1

                If Fun_Days.Trim(tmpItem.Rows(i).Item("EC45")) = "1" Then
                    ComStockUsed = ""
                    itemNO = tmpItem.Rows(i).Item("A01")
                    itemC01Name = tmpItem.Rows(i).Item("C01")
                    needed = tmpItem.Rows(i).Item("Qty")

                    '初始化
                    stockLeft = 0
                    stockDefInt = 0
                    purQty = 0

                    whOrderID = ""
                    whOutID = ""

                    '先抓訂單的出貨倉庫與訂單倉庫
                    ComStockUsed = "A01='" & itemNO & "'"
                    tmpA03.DefaultView.RowFilter = ComStockUsed
                    ' Rows(0) of an empty filter result throws, so every item's A01 needs a
                    ' matching row in reftbOrder.
                    whOrderID = tmpA03.DefaultView.ToTable.Rows(0).Item("出貨倉庫") & ""
                    whOutID = tmpA03.DefaultView.ToTable.Rows(0).Item("訂單倉庫") & ""
                    tmpA03.DefaultView.RowFilter = ""

                    ComStockUsed = "WhID='" & whOrderID & "' AND ItemCode='" & itemC01Name & "'"
                    sheetResult.DefaultView.RowFilter = ComStockUsed

                    '以TBB005來決定可用庫存&不可庫存數量
                    If sheetResult.DefaultView.ToTable.Rows.Count > 0 Then
                        ' Without a stock row, all three quantities stay 0.
                        stockLeft = fun_App1.DEC_X(sheetResult.DefaultView.ToTable.Rows(0).Item("Qty"))
                        stockDefInt = fun_App1.DEC_X(sheetResult.DefaultView.ToTable.Rows(0).Item("defQty"))
                        purQty = fun_App1.DEC_X(sheetResult.DefaultView.ToTable.Rows(0).Item("PurQty"))
                    Else
                        stockLeft = 0
                        stockDefInt = 0
                        purQty = 0
                    End If
                    sheetResult.DefaultView.RowFilter = ""

                    '出貨倉庫與訂單倉庫不同時，加上訂單倉庫的採購數
                    If whOrderID.Trim <> whOutID.Trim Then
                        ComStockUsed = "WhID='" & whOutID & "' AND ItemCode='" & itemC01Name & "'"
                        sheetResult.DefaultView.RowFilter = ComStockUsed
                        If sheetResult.DefaultView.ToTable.Rows.Count > 0 Then
                            purQty += fun_App1.DEC_X(sheetResult.DefaultView.ToTable.Rows(0).Item("PurQty"))
                        End If
                        sheetResult.DefaultView.RowFilter = ""
                    End If

                    ' Qty is overwritten with defQty, the stock before any allocation, and the
                    ' shortfall below is measured from it.
                    tmpItem.Rows(i).Item("PurQty") = purQty
                    tmpItem.Rows(i).Item("Qty") = stockDefInt

                    '有可用庫存時，先扣庫存
                    If stockLeft > 0 Then
                        ' Qty 5 with C02 8 gives intYes 5 and leaves 0. Qty 10 with C02 8 gives
                        ' intYes 8 and leaves 2.
                        If stockLeft >= tmpItem.Rows(i).Item("C02") Then
                            stockLeft = stockLeft - tmpItem.Rows(i).Item("C02")
                            tmpItem.Rows(i).Item("intYes") = tmpItem.Rows(i).Item("C02")
                        Else
                            tmpItem.Rows(i).Item("intYes") = stockLeft
                            stockLeft = 0
                        End If
                    Else
                        tmpItem.Rows(i).Item("intYes") = 0
                    End If

                    '出庫後,更新結果表的庫存數
                    tmpInt = sheetResult.Rows.IndexOf(sheetResult.Rows.Find({itemC01Name, whOrderID}))
                    ' Rows.Find uses the ItemCode, WhID key, which Copy carries over from the
                    ' table built by pubCustOrderIn_getTBB005.
                    If tmpInt >= 0 Then '有找到
                        sheetResult.Rows(tmpInt)("Qty") = stockLeft
                    End If

                    ' When defQty is below C02, the state is 3 if PurQty plus intYes reaches C02
                    ' and 4 otherwise. When defQty covers C02 but intYes differs from it, the
                    ' state is 2; otherwise intState keeps its value. For example, defQty 5, C02 8
                    ' and intYes 5 give 3 with PurQty 3, and 4 with PurQty 2.
                    If fun_App1.DEC_X(stockDefInt) - fun_App1.DEC_X(tmpItem.Rows(i).Item("C02")) < 0 Then

                        If fun_App1.CDBL_X(tmpItem.Rows(i).Item("PurQty") & "") + fun_App1.CDBL_X(tmpItem.Rows(i).Item("intYes") & "") >=
                        fun_App1.CDBL_X(tmpItem.Rows(i).Item("C02") & "") Then
                            '採購中
                            tmpItem.Rows(i).Item("intState") = 3
                        Else
                            tmpItem.Rows(i).Item("intState") = 4
                        End If

                    ElseIf fun_App1.CDBL_X(tmpItem.Rows(i).Item("C02") & "") <> fun_App1.CDBL_X(tmpItem.Rows(i).Item("intYes") & "") Then
                        '缺貨
                        tmpItem.Rows(i).Item("intState") = 2
                    End If

                    '同單號的訂單狀態取最大值
                    For orderIdx = 0 To tmpA03.Rows.Count - 1
                        ' Only increases are written, so each order ends with the highest state
                        ' among its items.
                        If tmpA03.Rows(orderIdx).Item("A01") = itemNO Then
                            If tmpA03.Rows(orderIdx).Item("intState") < tmpItem.Rows(i).Item("intState") Then
                                tmpA03.Rows(orderIdx).Item("intState") = tmpItem.Rows(i).Item("intState")
                            End If
                        End If
                    Next
                    '更新品名的缺貨註記
                    If (tmpItem.Rows(i).Item("C01Name") & "") <> "" Then
                        ' An earlier marker is cut off at the position Fun_Days.InStr_fw reports
                        ' for pub_缺, or for pub_缺def when pub_缺 is not found, so repeated runs do
                        ' not stack markers.
                        itemIdx = Fun_Days.InStr_fw(tmpItem.Rows(i).Item("C01Name"), Fun_Days.pub_缺, byLang)
                        If itemIdx = 0 Then
                            itemIdx = Fun_Days.InStr_fw(tmpItem.Rows(i).Item("C01Name"), Fun_Days.pub_缺def, byLang)
                        End If

                        If itemIdx <> 0 Then
                            tmpItem.Rows(i).Item("C01Name") = Left(tmpItem.Rows(i).Item("C01Name") & "", itemIdx - 1)
                        End If

                        '缺的數字為"所需數量"-"出貨數"
                        diff = 0
                        ' A new marker is added only when defQty is below C02. For example, 5
                        ' against 8 appends pub_缺, then "3", then "}".
                        diff = fun_App1.CDBL_X(tmpItem.Rows(i).Item("Qty")) - fun_App1.CDBL_X(tmpItem.Rows(i).Item("C02"))

                        If diff < 0 Then

                            tmpItem.Rows(i).Item("C01Name") = tmpItem.Rows(i).Item("C01Name") & pub_缺 & Math.Abs(fun_App1.CDBL_X(diff)).ToString & "}"

                        End If
                    End If
                End If
            Next

            '將tmpItem的結果資料帶回原tbItem,Order資料換到原本的TBORder
            For i = 0 To reftbItem.Rows.Count - 1
                ' Results are copied back by row index, which matches because Copy keeps the row
                ' order.
                reftbItem.Rows(i).Item("intYes") = tmpItem.Rows(i).Item("intYes")
                reftbItem.Rows(i).Item("intState") = tmpItem.Rows(i).Item("intState")
                reftbItem.Rows(i).Item("C01Name") = tmpItem.Rows(i).Item("C01Name")
                reftbItem.Rows(i).Item("PurQty") = tmpItem.Rows(i).Item("PurQty")
                reftbItem.Rows(i).Item("Qty") = tmpItem.Rows(i).Item("Qty")
            Next

            For i = 0 To reftbOrder.Rows.Count - 1
                reftbOrder.Rows(i).Item("intState") = tmpA03.Rows(i).Item("intState")
            Next
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Sets only PurQty and Qty, for every row of reftbItem. There is no EC45 filter, allocation,
    ''' state or marker here. The order-row and stock lookups are the same as in pubItemAllotP3:
    ''' 訂單倉庫's PurQty is added when it differs from 出貨倉庫, and Qty is set to defQty.
    ''' </summary>
    Public Function pubItemAllotP4(ByRef reftbItem As DataTable, ByRef reftbOrder As DataTable, ByRef refsdtTBB005 As DataTable, ByVal byLang As String) As Boolean
        Dim sheetResult As DataTable '結果表 一樣TBB005格式
        Dim tmpItem As New DataTable
        Dim tmpA03 As New DataTable
        Dim strErrMessage As String
        Dim tmpInt As Integer = 0
        Dim stockLeft As Decimal
        Dim purQty As Decimal
        Dim stockDefInt As Decimal '原先TBB005商品庫存數量
        Dim i As Integer
        Dim needed As Integer
        Dim itemC01Name As String
        Dim itemNO As String
        Dim whOrderID As String
        Dim whOutID As String
        Dim ComStockUsed As String

        sheetResult = New DataTable

        Try
            tmpItem = reftbItem.Copy
            tmpA03 = reftbOrder.Copy
            sheetResult = refsdtTBB005.Copy
            tmpInt = 0
            strErrMessage = ""

            For i = 0 To tmpItem.Rows.Count - 1
                ComStockUsed = ""
                itemNO = tmpItem.Rows(i).Item("A01")
                itemC01Name = tmpItem.Rows(i).Item("C01")
                needed = tmpItem.Rows(i).Item("Qty")

                '初始化
                stockLeft = 0
                stockDefInt = 0
                purQty = 0

                whOrderID = ""
                whOutID = ""

                '先抓訂單的出貨倉庫與訂單倉庫
                ComStockUsed = "A01='" & itemNO & "'"
                tmpA03.DefaultView.RowFilter = ComStockUsed
                ' As in pubItemAllotP3, a missing order row makes Rows(0) throw, and the method
                ' returns False with reftbItem unchanged.
                whOrderID = tmpA03.DefaultView.ToTable.Rows(0).Item("出貨倉庫") & ""
                whOutID = tmpA03.DefaultView.ToTable.Rows(0).Item("訂單倉庫") & ""
                tmpA03.DefaultView.RowFilter = ""

                ComStockUsed = "WhID='" & whOrderID & "' AND ItemCode='" & itemC01Name & "'"
                sheetResult.DefaultView.RowFilter = ComStockUsed

                '以TBB005來決定可用庫存&不可庫存數量
                If sheetResult.DefaultView.ToTable.Rows.Count > 0 Then
                    stockLeft = fun_App1.DEC_X(sheetResult.DefaultView.ToTable.Rows(0).Item("Qty"))
                    stockDefInt = fun_App1.DEC_X(sheetResult.DefaultView.ToTable.Rows(0).Item("defQty"))
                    purQty = fun_App1.DEC_X(sheetResult.DefaultView.ToTable.Rows(0).Item("PurQty"))
                Else
                    stockLeft = 0
                    stockDefInt = 0
                    purQty = 0
                End If

                '出貨倉庫與訂單倉庫不同時，加上訂單倉庫的採購數
                If whOrderID.Trim <> whOutID.Trim Then
                    ComStockUsed = "WhID='" & whOutID & "' AND ItemCode='" & itemC01Name & "'"
                    sheetResult.DefaultView.RowFilter = ComStockUsed
                    If sheetResult.DefaultView.ToTable.Rows.Count > 0 Then
                        purQty += fun_App1.DEC_X(sheetResult.DefaultView.ToTable.Rows(0).Item("PurQty"))
                    End If
                    sheetResult.DefaultView.RowFilter = ""
                End If

                tmpItem.Rows(i).Item("PurQty") = purQty
                tmpItem.Rows(i).Item("Qty") = stockDefInt

            Next

            '將tmpItem的結果資料帶回原tbItem
            For i = 0 To reftbItem.Rows.Count - 1
                ' Results are copied back by row index after the loop, as in pubItemAllotP3.
                reftbItem.Rows(i).Item("PurQty") = tmpItem.Rows(i).Item("PurQty")
                reftbItem.Rows(i).Item("Qty") = tmpItem.Rows(i).Item("Qty")
            Next

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

End Class
