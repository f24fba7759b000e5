''' <summary>
''' Turns business documents into accounting vouchers: a header row in TBB154 and numbered line rows
''' in TBB155. The sources are batch receipts (TBB100/TBB101), order deposits (TBB009L) and sales
''' (TBB009). The voucher builders, except the sales one, first get a voucher number from
''' fun_AccMaster_InUp, then call fun_AccDetails_InUp once per debit or credit line, passing a
''' running sequence counter; the sales builder uses fun_傳票主檔_InUp and fun_傳票明細_InUp instead. The
''' remittance and check branches of the receipt builder also record a bank transaction in TBB159,
''' which moves the TBB160 balance, or copy checks into TBB161; PRO_MONEY1_訂單訂金 creates a batch
''' receipt for an order's outstanding deposit, and fun_AccCodeadd registers account codes in
''' TBA140. Every method shares the ClassDB connection and its objCmd command, and reports failure
''' by returning False with the text in errMessage: each sets Err.Description, calls Err.Raise(1),
''' and its Catch copies the description out.
''' </summary>
Public Class BACC
    ''' <summary>
    ''' 整批收款 傳票add
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="by收款單號"></param>
    ''' <param name="byWhID"></param>
    ''' <param name="ref傳票編碼"></param>
    ''' <param name="by登入者"></param>
    ''' <param name="errMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fun_傳票_收款_Add(ByRef DB As ClassDB, ByVal by收款單號 As String, ByVal byWhID As String, ByRef ref傳票編碼 As String, ByVal by登入者 As String, ByRef errMessage As String) As Boolean
        ' Builds one voucher for batch receipt by收款單號. It reads the TBB100 header and the grouped
        ' TBB101 lines, creates the voucher header, then debits each nonzero payment component of
        ' the header (C02, C15, C04, C10, C11, C12), credits the C14 entries, and credits each
        ' grouped receipt line. iIndex numbers the detail rows 1, 2, 3 in the order they are
        ' written. ref傳票編碼 is filled only when the receipt has joined lines.
        Dim SQL As String = ""
        Dim strSend As String = ""
        Dim i As Integer
        Dim dt, dt2, dtNM As New DataTable, dt3 As New DataTable
        dt2 = New DataTable
        dtNM = New DataTable
        ' Receives C06 of the TBB009AC row keyed "00001" (marked 現金 above); it is the account
        ' debited for the cash amount C02.
        Dim ARWayN As String 'nvarchar(150) Unchecked
        Dim ARn As String = ""
        strSend = ""
        Dim iIndex As Integer = 0
        ARWayN = ""
        ' Cleared up front so the caller sees an empty voucher number after an early return or a
        ' failure.
        ref傳票編碼 = ""

        ' When DB.PuC836 is "B", nothing is written and True comes back with an empty voucher
        ' number, the same result a caller gets from a receipt without lines.
        If DB.PuC836 = "B" Then
            Return True
        End If

        Try
            '現金,科目,返回Codename

            SQL = " Select C06 from TBB009AC "
            SQL += $" where A01={DB.sqlstr("00001")}"
            ARWayN = DB.GetData(DB, SQL, False)
            ' An empty cash account stops the whole voucher; Err.Raise jumps to the Catch, which
            ' hands this text back through errMessage and returns False.
            If ARWayN.Trim = "" Then
                Err.Description = "有設置啟用【會計系統】請先至" + vbCrLf + vbCrLf +
                    "【會計系統】【基本設定】【銷售收款方式 對應 會計科目】" + vbCrLf + vbCrLf +
                    "設定對應的會計科目。" + vbCrLf + vbCrLf +
                    "不使用可至" + vbCrLf + vbCrLf +
                    "【設定】【基礎設定】【功能使用】" + vbCrLf + vbCrLf +
                    "【會計系統】設為,不使用即可"
                Err.Raise(1)
            End If

            SQL = " Select *"
            SQL += " from TBB100 a"
            SQL += $" where a.A01={DB.sqlstr(by收款單號)}"
            ' dt3 is the single receipt header; Rows(0) is read throughout below without a count
            ' check, so the receipt number must exist in TBB100.
            dt3 = DB.GetDataTable(DB, SQL, errMessage)
            If errMessage.Trim <> "" Then
                Err.Description = errMessage
                Err.Raise(1)
            End If

            '現金,科目,返回Codename
            SQL = " Select b.C06 as 科目,b.C01 as CodeName,sum(a.C03) as 款項,a.C06 as 支付類型,a.C04 as 單據種類"
            SQL += " from (TBB101 a inner join TBB009AC b on a.C06=b.A01)"
            SQL += $" where a.A01={DB.sqlstr(by收款單號)}"
            SQL += " group by b.C06,b.C01,a.C06,a.C04"
            dtNM = DB.GetDataTable(DB, SQL, errMessage)
            If errMessage.Trim <> "" Then
                Err.Description = errMessage
                Err.Raise(1)
            End If
            ' With no TBB101 line joined to TBB009AC, no header or line is written and the method
            ' still returns True with an empty voucher number.
            If dtNM.Rows.Count > 0 Then
                Dim KEYN As String = ""
                Dim CLNM, KeyNM As String
                CLNM = ""
                '取得key號
                SQL = " select a.sName from "
                SQL += "("
                SQL += " select b.C02 as sName from TBB101 a inner join TBA037 b on a.C02=b.A01"
                SQL += " where a.C04 in('A','C','D')" '單據種類A=訂單訂金.C=資產銷售頭款 D=其他收入
                SQL += $" and a.A01={DB.sqlstr(by收款單號)}"
                SQL += " union all"
                SQL += " select b.C01 as sName from TBB101 a inner join TBA006 b on a.C02=b.A01"
                SQL += " where a.C04 in('B')" '單據種類B=銷貨單.
                SQL += $" and a.A01={DB.sqlstr(by收款單號)}"
                SQL += ") a group by a.sName"

                dt = DB.GetDataTable(DB, SQL, errMessage)
                If errMessage.Trim <> "" Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
                ' CLNM starts with one space and joins names with 、, so names X and Y give " X、Y";
                ' it is appended to every line memo.
                For i = 0 To dt.Rows.Count - 1
                    If CLNM.Trim = "" Then
                        CLNM = Space(1) & Fun_Days.Trim(dt.Rows(i)("sName") & "")
                    Else
                        CLNM = CLNM & "、" & Fun_Days.Trim(dt.Rows(i)("sName") & "")
                    End If
                Next
                dt.Clear()

                ' accInsert is this same instance, so detail rows go through this class's
                ' fun_AccDetails_InUp.
                Dim accInsert As BACC = Me

                ' The header takes the receipt date C01 and the receipt memo C09; strSend receives
                ' the new voucher number that every detail row below must use.
                If fun_AccMaster_InUp(DB, dt3.Rows(0)("C01"), byWhID, DB.puACC_InCode_整批收款, by收款單號, Fun_Days.Trim(dt3.Rows(0)("C09")), by登入者, strSend, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
                If strSend.Trim = "" Then
                    Err.Description = "請重新執行一次動作."
                    Err.Raise(1)
                End If

                Dim Notes As String = ""

                ' Cash debit posted to the account read into ARWayN at the top.
                If CDBL_X(dt3.Rows(0)("C02")) <> 0 Then
                    iIndex += 1
                    Notes = "收款單號:" & by收款單號 & " 現金" & CLNM
                    If accInsert.fun_AccDetails_InUp(DB, strSend, iIndex.ToString, ARWayN, DB.puACC_InCode_整批收款, by收款單號, CDBL_X(dt3.Rows(0)("C02")).ToString, DB.puACC_借, Notes, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                End If
                ' C15 is debited to the account in DB.puAC_Ce_預收貨款.
                If CDBL_X(dt3.Rows(0)("C15")) <> 0 Then
                    iIndex += 1
                    Notes = "收款單號:" & by收款單號 & " 預收貨款 " + CLNM
                    If accInsert.fun_AccDetails_InUp(DB, strSend, iIndex.ToString, DB.puAC_Ce_預收貨款, DB.puACC_InCode_整批收款, by收款單號, CDBL_X(dt3.Rows(0)("C15")).ToString, DB.puACC_借, Notes, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                End If
                ' Remittance needs a bank-specific account: TBA166.C04 for the bank code in C05.
                ' After the debit, a bank transaction of class "B" (+1 sign) is recorded, and its
                ' number is written back into TBB100.C06.
                If CDBL_X(dt3.Rows(0)("C04")) <> 0 Then '匯款 .銀行往來自動寫入
                    Dim BankStr As String
                    Dim str科目, str往來編號 As String
                    str往來編號 = ""
                    BankStr = Fun_Days.Trim(dt3.Rows(0)("C05") & "")
                    str科目 = DB.GetData(DB, $"select C04 from TBA166 where A01={DB.sqlstr(BankStr)}", False)
                    If str科目.Trim = "" Then
                        Err.Description = "存款銀行:" & BankStr & ",請設置【銀行往來科目】"
                        Err.Raise(1)
                    End If
                    iIndex += 1
                    Notes = "收款單號:" & by收款單號 & " 匯款" & CLNM
                    If accInsert.fun_AccDetails_InUp(DB, strSend, iIndex.ToString, str科目, DB.puACC_InCode_整批收款, by收款單號, CDBL_X(dt3.Rows(0)("C04")).ToString, DB.puACC_借, Notes, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                    ' fun_銀行往來_SysTem inserts the TBB159 row and adds the amount to the bank's
                    ' TBB160 balance; str往來編號 comes back filled on success.
                    If fun_銀行往來_SysTem(DB, dt3.Rows(0)("C01"), "B", BankStr, byWhID, CDBL_X(dt3.Rows(0)("C04")), DB.puACC_InCode_整批收款, by收款單號, Notes, str往來編號, by登入者, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    Else
                        ' Runs on the shared objCmd, the same command object used for every other
                        ' insert in this class.
                        SQL = $"Update TBB100 set C06={DB.sqlstr(str往來編號)}"
                        SQL += $" where A01={DB.sqlstr(by收款單號)}"
                        DB.objCmd.CommandText = SQL
                        DB.objCmd.ExecuteNonQuery()
                    End If
                End If
                ' C10 is either split into TBB102's own accounts or posted whole to
                ' DB.puAC_Ce_整批收款_認列營業支出. The split is used only when C10 equals the sum of
                ' TBB102.C01 and every TBB102.A02 exists in TBA140.
                If CDBL_X(dt3.Rows(0)("C10")) <> 0 Then
                    Dim strTotal, SQLNM As String
                    Dim bl106 As Boolean = False
                    Dim dt5 As DataTable
                    strTotal = ""
                    SQL = " select sum(C01) from TBB102"
                    SQL += $" where A01={DB.sqlstr(by收款單號)} "
                    strTotal = DB.GetData(DB, SQL, False)
                    dt5 = New DataTable
                    SQL = " select a.A01,a.A02 from TBB102 a "
                    SQL += " left join TBA140 b on a.A02=b.A01"
                    SQL += $" where a.A01={DB.sqlstr(by收款單號)} "
                    ' The left join with b.A01 Is null keeps only TBB102 rows whose account is not
                    ' in TBA140; bl106 stays True only when there are none.
                    SQL += " and b.A01 Is null "
                    dt5 = DB.GetDataTable(DB, SQL, errMessage)
                    If errMessage.Trim <> "" Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                    If dt5.Rows.Count <= 0 Then
                        bl106 = True
                    End If
                    ' Example: C10 = 150 with TBB102 rows of 100 and 50 on known accounts gives
                    ' two debits, 100 and 50. If the rows summed to 140, or one account were
                    ' unknown, a single debit of 150 goes to the recognition account.
                    If CDBL_X(dt3.Rows(0)("C10")) = CDBL_X(strTotal) And bl106 = True Then
                        Dim dt6, dt7 As New DataTable
                        SQL = " select * from TBB102"
                        SQL += $" where A01={DB.sqlstr(by收款單號)} "

                        dt6 = DB.GetDataTable(DB, SQL, errMessage)
                        If errMessage.Trim <> "" Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If

                        For i = 0 To dt6.Rows.Count - 1
                            iIndex += 1
                            ' Each split row's memo is built from its own C02 text followed by the
                            ' name list.
                            Notes = "收款單號:" & by收款單號 & " " & dt6.Rows(i)("C02") & CLNM
                            If accInsert.fun_AccDetails_InUp(DB, strSend, iIndex.ToString, dt6.Rows(i)("A02"), DB.puACC_InCode_整批收款, by收款單號, CDBL_X(dt6.Rows(i)("C01")).ToString, DB.puACC_借, Notes, errMessage) = False Then
                                Err.Description = errMessage
                                Err.Raise(1)
                            End If
                        Next
                    Else
                        iIndex += 1

                        Notes = "收款單號:" & by收款單號 & " 認列營業支出" & CLNM
                        If accInsert.fun_AccDetails_InUp(DB, strSend, iIndex.ToString, DB.puAC_Ce_整批收款_認列營業支出, DB.puACC_InCode_整批收款, by收款單號, CDBL_X(dt3.Rows(0)("C10")).ToString, DB.puACC_借, Notes, errMessage) = False Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If
                    End If
                End If
                ' C14 is credited row by row from TBB102Un, each with its own account A02 and
                ' amount C01; unlike the C10 branch, there is no sum or account check here.
                If CDBL_X(dt3.Rows(0)("C14")) <> 0 Then
                    Dim dt7 As New DataTable
                    SQL = " select * from TBB102Un"
                    SQL += $" where A01={DB.sqlstr(by收款單號)} "
                    dt7 = DB.GetDataTable(DB, SQL, errMessage)
                    If errMessage.Trim <> "" Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                    For i = 0 To dt7.Rows.Count - 1
                        iIndex += 1

                        Notes = "收款單號:" & by收款單號 & " " & dt7.Rows(i)("C02") & CLNM
                        If accInsert.fun_AccDetails_InUp(DB, strSend, iIndex.ToString, dt7.Rows(i)("A02"), DB.puACC_InCode_整批收款, by收款單號, CDBL_X(dt7.Rows(i)("C01")).ToString, DB.puACC_貸, Notes, errMessage) = False Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If
                    Next
                End If
                ' The check amount is debited to DB.puAC_Ce_應收票據, and each check of the receipt is
                ' then copied into TBB161 through fun_收款_應收票據_SysTem.
                If CDBL_X(dt3.Rows(0)("C11")) <> 0 Then
                    iIndex += 1
                    Notes = "收款單號:" & by收款單號 & " 收款支票" & CLNM
                    If accInsert.fun_AccDetails_InUp(DB, strSend, iIndex.ToString, DB.puAC_Ce_應收票據, DB.puACC_InCode_整批收款, by收款單號, CDBL_X(dt3.Rows(0)("C11")).ToString, DB.puACC_借, Notes, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                    'RP120-T
                    Notes = "整批收款單號:" & by收款單號 & " " & Fun_Days.Trim(CLNM)
                    If fun_收款_應收票據_SysTem(DB, by收款單號, dt3.Rows(0)("C01") & "", byWhID, dt3.Rows(0)("C05") & "", by登入者, Notes, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                End If
                ' C12 is debited to the account in DB.puAC_Ce_應付帳款.
                If CDBL_X(dt3.Rows(0)("C12")) <> 0 Then
                    iIndex += 1
                    Notes = "收款單號:" & by收款單號 & " 銷貨退回" & CLNM
                    If accInsert.fun_AccDetails_InUp(DB, strSend, iIndex.ToString, DB.puAC_Ce_應付帳款, DB.puACC_InCode_整批收款, by收款單號, CDBL_X(dt3.Rows(0)("C12")).ToString, DB.puACC_借, Notes, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                End If
                ' Credit side, one line per grouped receipt row with a positive amount; zero or
                ' negative groups are skipped without using a sequence number. A document type
                ' outside A–D keeps the memo of the previous iteration.
                For i = 0 To dtNM.Rows.Count - 1
                    If CDBL_X(dtNM.Rows(i)("款項")) > 0 Then
                        iIndex += 1
                        If dtNM.Rows(i)("單據種類") = "A" Then
                            Notes = "收款單號:" & by收款單號 & " " & Fun_Days.Trim(dtNM.Rows(i)("CodeName")) & CLNM
                        ElseIf dtNM.Rows(i)("單據種類") = "B" Then
                            Notes = "收款單號:" & by收款單號 & " " & Fun_Days.Trim(dtNM.Rows(i)("CodeName")) & " 進貨退回" & CLNM
                        ElseIf dtNM.Rows(i)("單據種類") = "C" Then
                            Notes = "收款單號:" & by收款單號 & " " & Fun_Days.Trim(dtNM.Rows(i)("CodeName")) & " 訂單訂金" & CLNM
                        ElseIf dtNM.Rows(i)("單據種類") = "D" Then
                            Notes = "其他收入單號:" & by收款單號 & " " & Fun_Days.Trim(dtNM.Rows(i)("CodeName")) & " 其他收入" & CLNM
                        End If
                        ' Payment type "00001" credits DB.puAC_Ce_應收帳款 instead of the account
                        ' joined from TBB009AC.
                        If Fun_Days.Trim(dtNM.Rows(i)("支付類型")) = "00001" Then
                            If accInsert.fun_AccDetails_InUp(DB, strSend, iIndex.ToString, DB.puAC_Ce_應收帳款, DB.puACC_InCode_整批收款, by收款單號, CDBL_X(dtNM.Rows(i)("款項")).ToString, DB.puACC_貸, Notes, errMessage) = False Then
                                Err.Description = errMessage
                                Err.Raise(1)
                            End If
                        Else
                            If accInsert.fun_AccDetails_InUp(DB, strSend, iIndex.ToString, dtNM.Rows(i)("科目"), DB.puACC_InCode_整批收款, by收款單號, CDBL_X(dtNM.Rows(i)("款項")).ToString, DB.puACC_貸, Notes, errMessage) = False Then
                                Err.Description = errMessage
                                Err.Raise(1)
                            End If
                        End If
                    End If
                Next
                ' The voucher number is handed back only after every line has been written.
                ref傳票編碼 = strSend
            End If
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' RP120
    ''' 整批收款-寫入應收票據
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="str收款單號"></param>
    ''' <param name="str日期"></param>
    ''' <param name="str據點代號"></param>
    ''' <param name="str託收銀行"></param>
    ''' <param name="by登入者"></param>
    ''' <param name="stradd備註"></param>
    ''' <param name="errMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fun_收款_應收票據_SysTem(ByRef DB As ClassDB, ByVal str收款單號 As String, ByVal str日期 As String, ByVal str據點代號 As String, ByVal str託收銀行 As String, ByVal by登入者 As String, ByVal stradd備註 As String, ByRef errMessage As String) As Boolean
        ' Copies each check of a batch receipt from TBB103 into TBB161, one row per check. Each
        ' row gets a new number, status "E", the collection bank, the source code and receipt
        ' number, and the memo. With no TBB103 rows nothing is inserted and True is returned.
        Dim SQLK, strA, SQL As String
        Dim dt As New DataTable
        stradd備註 = Fun_Days.Trim(stradd備註 & "")
        Dim strNum As String
        Dim Notes As String
        strNum = ""
        Dim i As Integer
        Try
            '收款單號
            SQL = $" select * from TBB103 where A01={DB.sqlstr(str收款單號)}"
            dt = DB.GetDataTable(DB, SQL, errMessage)
            If errMessage.Trim <> "" Then
                Err.Description = errMessage
                Err.Raise(1)
            End If
            For i = 0 To dt.Rows.Count - 1
                ' A number is drawn inside the loop, keyed by today's date from Fun_Days.Cdays, so
                ' every check row gets its own A01.
                strNum = Fun_Days.NumberMY(DB, "TBB161", "A01", Fun_Days.Cdays(), False) '取號A01

                ' 31 columns, A01 plus C01 to C30; the VALUES list below is positional, so both
                ' must stay in the same order.
                SQLK = "A01,C01,C02,C03,C04,C05,C06,C07,C08,C09,C10"
                SQLK += "  ,C11,C12,C13,C14,C15,C16,C17,C18,C19,C20"
                SQLK += "  ,C21,C22,C23,C24,C25,C26,C27,C28,C29,C30"

                SQL = " insert into TBB161 (" + SQLK + ") values ("
                SQL += DB.sqlstr(strNum) & ","
                SQL += DB.sqlstr(str日期) & ","
                ' TBB103 C03, C04 and C08 go to C02, C03 and C08, A02 goes to C15, and C09 goes to
                ' the due date C26.
                SQL += DB.sqlstr(dt.Rows(i)("C03")) & ","
                SQL += DB.sqlstr(dt.Rows(i)("C04")) & ","
                SQL += DB.sqlstr("") & ","
                SQL += DB.sqlstr("") & ","
                SQL += DB.sqlstr("") & ","
                SQL += DB.sqlstr("") & ","
                SQL += DB.sqlstr(dt.Rows(i)("C08"), True) & ","
                SQL += DB.sqlstr("") & ","
                SQL += DB.sqlstr("0", True) & ","
                SQL += DB.sqlstr("E") & "," 'E兌現中
                SQL += DB.sqlstr(str託收銀行) & ","
                SQL += DB.sqlstr("") & ","
                SQL += DB.sqlstr("") & ","
                SQL += DB.sqlstr(dt.Rows(i)("A02")) & ","
                SQL += DB.sqlstr("") & ","
                SQL += DB.sqlstr("") & ","
                SQL += DB.sqlstr(DB.puACC_InCode_整批收款) & ","
                SQL += DB.sqlstr(str收款單號) & ","
                ' "S" marks the row as system-created, the same marker the TBB159 insert
                ' documents.
                SQL += DB.sqlstr("S") & "," 'Sys
                ' Creation and update stamps use the invariant format yyyy/MM/dd HH:mm:ss, so they
                ' don't depend on the machine's regional settings.
                SQL += DB.sqlstr(System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & "," '系統日期,
                SQL += DB.sqlstr(System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & "," '系統日期,
                SQL += DB.sqlstr(by登入者) & "," ' C23
                SQL += DB.sqlstr(by登入者) & "," ' C24
                ' The memo is cut to 250 characters before it is quoted.
                strA = Left(stradd備註, 250)
                SQL += DB.sqlstr(strA) & ","
                SQL += DB.sqlstr(dt.Rows(i)("C09")) & "," 'C26到期日
                SQL += DB.sqlstr(str據點代號) & "," 'C27
                SQL += DB.sqlstr("") & "," 'C28
                SQL += DB.sqlstr("") & "," 'C29
                SQL += DB.sqlstr("0", True) & ")"
                DB.objCmd.CommandText = SQL
                DB.objCmd.ExecuteNonQuery()
            Next
            Return True
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 銀行往來新增
    ''' </summary>
    ''' <param name="DB">DB</param>
    ''' <param name="by日期">資料日期</param>
    ''' <param name="by往來分類">營業收入=A,營業支出=B,銀行匯款=C,現金提存=D,其它依公司規範=E(ByVal)</param>
    ''' <param name="by銀行碼"></param>
    ''' <param name="byWhID">據點代號</param>
    ''' <param name="by金額"></param>
    ''' <param name="by來源單別">來源單別,第二碼.請放單別全程名.作為分類</param>
    ''' <param name="by來源單號"></param>
    ''' <param name="ref往來編號"></param>
    ''' <param name="by備註"></param>
    ''' <param name="by登入者"></param>
    ''' <param name="errMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fun_銀行往來_SysTem(ByRef DB As ClassDB, ByVal by日期 As String, ByVal by往來分類 As String, ByVal by銀行碼 As String, ByVal byWhID As String, ByVal by金額 As Double, ByVal by來源單別 As String, ByVal by來源單號 As String, ByVal by備註 As String, ByRef ref往來編號 As String, ByVal by登入者 As String, ByRef errMessage As String) As Boolean
        '系統單據
        ref往來編號 = ""
        ' Records one bank transaction in TBB159 and then applies it to the bank's balance through
        ' fun_銀行存款. The class code fixes the sign stored in C09; the amount C10 is stored as
        ' passed. ref往來編號 is set as soon as the number is drawn, so a later failure returns False
        ' with a number already filled.
        Dim SQLK, SQL As String

        Dim ibyint增減碼 As Short
        Try
            ' Caps the memo at 250 characters.
            by備註 = Left(by備註, 250)

            ' Classes B and C store +1 and A, D and E store -1; any other class raises. For
            ' example, the batch receipt passes "B", so its remittance adds to the balance.
            ibyint增減碼 = 1
            Select Case by往來分類
                Case "B", "C"
                    ibyint增減碼 = 1
                Case "A", "D", "E"
                    ibyint增減碼 = -1
                Case Else
                    Err.Description = "注意!!往來分類只有 A,B,C,D,E"
                    Err.Raise(1)
            End Select

            SQLK = "A01,C01,C02,C03,C04,C05,C06,C07,"
            SQLK += "C08,C09,C10,C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,C23,C24,C25"

            ' The transaction number comes from Fun_Days.NumberMY, keyed on the transaction date.
            ref往來編號 = Fun_Days.NumberMY(DB, "TBB159", "A01", by日期, False) '取號A01

            SQL = " insert into TBB159 (" + SQLK + ") values ("
            SQL += DB.sqlstr(ref往來編號) & ","
            SQL += DB.sqlstr(by日期) & ","
            SQL += DB.sqlstr("") & ","
            SQL += DB.sqlstr("") & ","
            SQL += DB.sqlstr(byWhID) & ","  'C04 門市代號
            SQL += DB.sqlstr(by銀行碼) & "," 'C05 銀行碼
            SQL += DB.sqlstr(by往來分類) & "," 'C06
            SQL += DB.sqlstr("") & "," 'C07
            SQL += DB.sqlstr("") & "," 'C08
            ' C09 增減碼
            SQL += DB.sqlstr(ibyint增減碼.ToString, True) & ","

            SQL += DB.sqlstr(by金額.ToString, True) & "," 'C10
            SQL += DB.sqlstr("") & "," 'C11
            SQL += DB.sqlstr(by來源單別) & ","
            SQL += DB.sqlstr(by來源單號) & ","

            SQL += DB.sqlstr("S") & "," 'Sys 資料建立分類 S=System A=ADD E=Edit
            SQL += DB.sqlstr(System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & "," '系統日期,
            SQL += DB.sqlstr(System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & "," '系統日期,
            SQL += DB.sqlstr(by登入者) & "," ' C17
            SQL += DB.sqlstr(by登入者) & "," ' C18
            SQL += DB.sqlstr(by備註) & ","
            SQL += DB.sqlstr("") & ","
            SQL += DB.sqlstr("") & ","
            SQL += DB.sqlstr("") & ","
            ' The last three columns C23, C24 and C25 get the numbers 1, 0 and 0.
            SQL += DB.sqlstr("1", True) & ","
            SQL += DB.sqlstr("0", True) & ","
            SQL += DB.sqlstr("0", True) & ")"

            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            ' A multiplier of 1 applies the row as stored: the balance moves by C10 × C09.
            If fun_銀行存款(DB, ref往來編號, 1, errMessage) = False Then
                Err.Description = errMessage
                Err.Raise(1)
            End If
            Return True
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves a bank balance by one TBB159 transaction. The delta is C10 × C09 × byint增減碼 and is
    ''' added to C01 and C02 of the TBB160 row for that bank code and the fixed A02 value "NTD".
    ''' Example: C10 1000 with C09 1 adds 1000, and a multiplier of -1 subtracts 1000. An unknown
    ''' transaction number changes nothing and returns True.
    ''' </summary>
    Public Function fun_銀行存款(ByRef DB As ClassDB, ByVal by銀行往來單號 As String, ByVal byint增減碼 As Short, ByRef errMessage As String) As Boolean
        Dim SQL As String
        Dim dt As New DataTable
        Dim int更新筆數 As Short
        Dim strXX As String
        Dim str銀行依據 As String = ""
        Dim dbl本期收入, dbl本期支出, dbl存款金額 As Double
        Dim int收支科目, int支出科目, int增減碼 As Short
        dbl本期收入 = 0
        int增減碼 = 1

        Dim strWhid As String
        strWhid = "NTD"
        Try
            SQL = $"select C05,C09,C10 from TBB159 where A01={DB.sqlstr(by銀行往來單號)}"
            dt = DB.GetDataTable(DB, SQL, errMessage)
            If errMessage.Trim <> "" Then
                Err.Description = errMessage
                Err.Raise(1)
            End If
            ' No transaction row means nothing to apply; this is treated as success.
            If dt.Rows.Count <= 0 Then
                Return True
            End If
            ' Combines the stored sign with the caller's multiplier before scaling the amount.
            int增減碼 = CDBL_X(dt.Rows(0)("C09")) * byint增減碼
            str銀行依據 = Fun_Days.Trim(dt.Rows(0)("C05"))
            dbl本期收入 = CDBL_X(dt.Rows(0)("C10")) * int增減碼
            '本期收入
            SQL = $" Update TBB160 set C01=C01+{DB.sqlstr(dbl本期收入.ToString, True)},C02=C02+{DB.sqlstr(dbl本期收入.ToString, True)} "
            SQL += $" where A01={DB.sqlstr(str銀行依據)}"
            SQL += $" and A02={DB.sqlstr(strWhid)}"

            DB.objCmd.CommandText = SQL
            int更新筆數 = DB.objCmd.ExecuteNonQuery()
            ' The update acts as an upsert: if it touched no row, the balance row is created with
            ' the delta as its starting C01 and C02, empty C03 and C04, and C05 = 0.
            If int更新筆數 <= 0 Then
                SQL = "insert into TBB160 (A01,A02,C01,C02,C03,C04,C05) values("
                SQL += $"{DB.sqlstr(str銀行依據)},"
                SQL += $"{DB.sqlstr(strWhid)},"
                SQL += $"{DB.sqlstr(dbl本期收入.ToString, True)},"
                SQL += $"{DB.sqlstr(dbl本期收入.ToString, True)},"
                SQL += $"{DB.sqlstr("")},"
                SQL += $"{DB.sqlstr("")},"
                SQL += $"{DB.sqlstr("0", True)})"
                DB.objCmd.CommandText = SQL
                int更新筆數 = DB.objCmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds the voucher for an order's deposit C46 from TBB009L. It resolves the paying account,
    ''' checks the voucher date and the closed periods, and creates the header. It then credits the
    ''' deposit tax C93 when nonzero, credits the deposit net of that tax, and debits the full
    ''' deposit. Example: deposit 1050 with tax 50 gives credits of 50 and 1000 against a debit of
    ''' 1050.
    ''' </summary>
    Public Function fun_Order_Subpoena_Add(ByRef DB As ClassDB, ByVal by訂單單號 As String, ByRef ref傳票編碼 As String, ByVal by登入者 As String, ByVal by傳票主摘要 As String, ByRef errMessage As String) As Boolean
        Dim SQL As String = ""
        Dim i As Integer
        Dim dtR, dt_Remark As New DataTable

        Dim ARA17 As String 'nvarchar(150) Unchecked
        Dim ARn As String = ""
        Dim Remark As String = ""
        Dim iIndex As Integer = 0
        Dim PaidID As String = ""
        Dim PaidAC As String = ""
        Dim notes As String = ""
        Dim Remark1 As String = ""
        ref傳票編碼 = ""

        ' Same early exit as the batch receipt: True with an empty voucher number when DB.PuC836
        ' is "B".
        If DB.PuC836 = "B" Then
            Return True
        End If

        Try
            SQL = " Select a.C01,a.C46 as 訂金金額,a.C63,a.C90,a.C93 as 訂金稅額,b.C02 as 顧客名稱,a.C91"
            SQL += " from TBB009L a left join TBA037 b on a.C04=b.A01"
            SQL += $" where a.A01={DB.sqlstr(by訂單單號)}"
            ' Only orders with a positive deposit are read, so an order without one gives no row
            ' and ends with True and an empty voucher number.
            SQL += " and a.C46>0" '保留
            dtR = DB.GetDataTable(DB, SQL, errMessage)
            If errMessage.Trim <> "" Then
                Err.Description = errMessage
                Err.Raise(1)
            End If
            If dtR.Rows.Count > 0 AndAlso CDBL_X(dtR.Rows(0)("訂金金額")) > 0 Then

                ' The customer name, with a leading space, is appended to the deposit memos.
                If Fun_Days.Trim(dtR.Rows(0)("顧客名稱")) <> "" Then Remark = Space(1) & Fun_Days.Trim(dtR.Rows(0)("顧客名稱"))
                ' Order kind C91 "A" or "B" puts a repair or rental number prefix in front of
                ' every memo; other kinds get none.
                Select Case Fun_Days.Trim(dtR.Rows(0)("C91"))
                    Case "A" '維修
                        Remark1 = "維修單號:" + by訂單單號.Trim + Space(2)
                    Case "B" '租借
                        Remark1 = "租借單號:" + by訂單單號.Trim + Space(2)
                    Case Else
                        Remark1 = ""
                End Select

                ' C90 picks the TBB009AC row whose C06 is the debit account; an empty C90 falls
                ' back to the row keyed "00003".
                PaidID = dtR.Rows(0)("C90") 'Paid ID
                If PaidID.Trim = "" Then
                    SQL = " Select C06 from TBB009AC "
                    SQL += $" where A01={DB.sqlstr("00003")}" '借方,填應收帳款帳類別金額
                Else
                    SQL = " Select C06 from TBB009AC "
                    SQL += $" where A01={DB.sqlstr(PaidID)}" '借方,填應收帳款帳類別金額
                End If
                PaidAC = DB.GetData(DB, SQL, False)
                If PaidAC.Trim = "" Then
                    Err.Description = "請先設定【付款科目設定】"
                    Err.Raise(1)
                End If
                ' The voucher date C01 must be present and must pass Fun_Days.ChackDay, which
                ' returns an error text or an empty string.
                If Fun_Days.Trim(dtR.Rows(0)("C01")) = "" Then
                    Err.Description = "傳票日期異常!!"
                    Err.Raise(1)
                End If
                errMessage = Fun_Days.ChackDay(dtR.Rows(0)("C01") & "", "傳票日期", True)
                If errMessage.Trim <> "" Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
                Dim accInsert As BACC = Me

                Dim ACM2, ACM1 As String
                ACM1 = ""
                ' The largest TBB158.A01 is the latest closed period. When it is compared as a
                ' string with the first seven characters of the voucher date, the date must sort
                ' strictly after it; an equal or earlier value is refused.
                ACM1 = Fun_Days.Trim(DB.GetData(DB, " Select max(A01) from TBB158", False) & "")
                ACM2 = Microsoft.VisualBasic.Left(Fun_Days.Trim(dtR.Rows(0)("C01")), 7)
                If ACM2 <= ACM1 Then
                    Err.Description = "已過帳年月:" & ACM1 & vbCrLf & vbCrLf & ACM1 & "資料無法新增.修改.刪除,含之前資料" & vbCrLf & vbCrLf & "請先至【會計系統】【過帳月結】" & vbCrLf & vbCrLf & "刪除過帳資料."
                    Err.Raise(1)
                End If
                Dim MSsql As String
                MSsql = ""
                ' A caller-supplied main memo replaces the default order and deposit memo.
                If by傳票主摘要.Trim = "" Then
                    MSsql = Remark1 & "訂單單號:" + by訂單單號 + " 訂金"
                Else
                    MSsql = by傳票主摘要
                End If
                ' The header uses the order's date C01 and store C63; ARn receives the voucher
                ' number.
                If fun_AccMaster_InUp(DB, dtR.Rows(0)("C01"), Fun_Days.Trim(dtR.Rows(0)("C63")), DB.puACC_InCode_訂單, by訂單單號, MSsql, by登入者, ARn, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
                If ARn.Trim = "" Then
                    Err.Description = "請重新執行一次動作."
                    Err.Raise(1)
                End If
                Dim STR訂金1 As Double
                If CDBL_X(dtR.Rows(0)("訂金金額")) = 0 Then
                    '不寫.需待.銷售轉過來時才會動
                Else
                    '保留訂金,含稅額
                    STR訂金1 = CDBL_X(dtR.Rows(0)("訂金金額"))
                    If CDBL_X(dtR.Rows(0)("訂金稅額")) <> 0 Then
                        iIndex += 1
                        MSsql = Remark1 + "訂單單號:" + by訂單單號 + " 訂金稅額"
                        If accInsert.fun_AccDetails_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_營業稅額, DB.puACC_InCode_訂單, by訂單單號, CDBL_X(dtR.Rows(0)("訂金稅額")).ToString, DB.puACC_貸, MSsql, errMessage) = False Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If
                        ' The tax line is credited separately, so the deposit credit is the
                        ' deposit minus its tax, which keeps debit and credit equal.
                        STR訂金1 = STR訂金1 - CDBL_X(dtR.Rows(0)("訂金稅額"))
                    End If
                    iIndex += 1
                    MSsql = Remark1 + "訂單單號:" + by訂單單號 + " 訂金" + Remark
                    If accInsert.fun_AccDetails_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_訂金, DB.puACC_InCode_訂單, by訂單單號, STR訂金1.ToString, DB.puACC_貸, MSsql, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                    ' Payment "00001" debits DB.puAC_Ce_應收帳款 in place of the account looked up
                    ' from TBB009AC.
                    If PaidID = "00001" Then
                        PaidAC = DB.puAC_Ce_應收帳款
                    End If
                    iIndex += 1
                    MSsql = Remark1 + "訂單單號:" + by訂單單號 + " 訂金" + Remark
                    If accInsert.fun_AccDetails_InUp(DB, ARn, iIndex.ToString, PaidAC, DB.puACC_InCode_訂單, by訂單單號, CDBL_X(dtR.Rows(0)("訂金金額")).ToString, DB.puACC_借, MSsql, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                End If
            End If
            ' ARn is still empty when no deposit row was found.
            ref傳票編碼 = ARn
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Creates one voucher header in TBB154 and returns its number. The source-document code is
    ''' mapped to a readable label. A number is drawn for the voucher date, and the row is inserted
    ''' with that number in both A01 and C05, the source code and number in C17 and C18, stamps,
    ''' user and memo. The method then reads the row back and returns the number only once it is
    ''' found.
    ''' </summary>
    Public Function fun_AccMaster_InUp(ByRef DB As ClassDB, ByVal by傳票日期 As String, ByVal byWhID As String, ByVal by來源單據 As String, ByVal by來源單號 As String, ByVal by摘要 As String, ByVal by登入者 As String, ByRef ref傳票號碼 As String, ByRef errMessage As String) As Boolean
        Dim SQLK As String
        Dim ACM1, SQL As String
        ACM1 = ""
        SQLK = ""
        SQL = ""
        Dim C25來源單據 As String
        ref傳票號碼 = ""
        Try
            DB.sub_OpenMain()
            ' The cases are compared in order with DB's code properties; the first match wins, and
            ' an unmatched code is labelled 系統拋轉.
            Select Case by來源單據
                Case DB.puACC_InCode_訂單
                    C25來源單據 = "訂單"
                Case DB.puACC_InCode_銷售
                    C25來源單據 = "銷售"
                Case DB.puACC_InCode_銷售退回
                    C25來源單據 = "銷售退回"
                Case DB.puACC_InCode_進貨
                    C25來源單據 = "進貨"
                Case DB.puACC_InCode_進貨退回
                    C25來源單據 = "進貨退回"
                Case DB.puACC_InCode_其他收入支出
                    C25來源單據 = "其他收入支出"
                Case DB.puACC_InCode_整批收款
                    C25來源單據 = "整批收款"
                Case DB.puACC_InCode_整批付款
                    C25來源單據 = "整批付款"
                Case DB.puACC_InCode_銀行往來
                    C25來源單據 = "銀行往來"
                Case DB.puACC_InCode_應收票據
                    C25來源單據 = "應收票據"
                Case DB.puACC_InCode_應付票據
                    C25來源單據 = "應付票據"
                Case DB.puACC_InCode_應收票據兌現
                    C25來源單據 = "應收票據兌現"
                Case DB.puACC_InCode_應付票據支付
                    C25來源單據 = "應付票據支付"
                Case DB.puACC_InCode_零用金申請單
                    C25來源單據 = "零用金申請單"
                Case DB.puACC_InCode_請款單
                    C25來源單據 = "請款單"
                Case DB.puACC_InCode_其他收入
                    C25來源單據 = "其他收入"
                Case DB.puACC_InCode_採購單
                    C25來源單據 = "採購單"
                Case DB.puACC_InCode_預付貨款單
                    C25來源單據 = "預付貨款單"
                Case Else
                    C25來源單據 = "系統拋轉"
            End Select

            ' The number is drawn per voucher date; an empty result aborts before anything is
            ' inserted.
            ACM1 = Fun_Days.NumberMY(DB, "TBB154", "A01", by傳票日期, False)
            If ACM1.Trim = "" Then
                Err.Description = "傳票號碼取得失敗,請重新執行一次."
                Err.Raise(1)
            End If
            ' 26 columns, A01 plus C01 to C25, filled positionally by the values below.
            SQLK = "A01"
            SQLK += ",C01,C02,C03,C04,C05,C06,C07,C08,C09,C10"
            SQLK += ",C11,C12,C13,C14,C15,C16,C17,C18,C19,C20"
            SQLK += ",C21,C22,C23,C24,C25"

            SQL = " insert into TBB154 (" + SQLK + ") values ("
            SQL += DB.sqlstr(ACM1) & ","
            SQL += DB.sqlstr(Fun_Days.Trim(by傳票日期)) & ","
            SQL += "''" & ","
            SQL += "''" & ","
            SQL += DB.sqlstr(Fun_Days.Trim(byWhID)) & ","  '原只存字串.序號A01
            SQL += DB.sqlstr(ACM1) & ","
            SQL += "''" & ","
            SQL += "''" & ","
            SQL += "''" & ","
            ' C09 is written as the number 0, and C16 below as the literal "S".
            SQL += "0" & "," 'non-vouchers
            SQL += "''" & ","
            SQL += "''" & ","
            SQL += "''" & ","
            SQL += "''" & ","
            SQL += "''" & ","
            SQL += "''" & ","
            SQL += "'S'" & ","
            SQL += DB.sqlstr(by來源單據) & "," 'C17來源單據
            SQL += DB.sqlstr(by來源單號) & "," 'C18來源單號.訂單單號.銷售單號.請按主檔
            SQL += DB.sqlstr(System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & "," '系統日期,
            SQL += DB.sqlstr(System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & "," '系統日期,
            SQL += DB.sqlstr(by登入者) & "," ' C21
            SQL += DB.sqlstr(by登入者) & "," ' C22
            ' The memo is trimmed and capped at 1000 characters; a blank memo is stored as an
            ' empty string.
            If Fun_Days.Trim(by摘要) <> "" Then
                SQL += DB.sqlstr(Left(Fun_Days.Trim(by摘要), 1000)) & ","
            Else
                SQL += DB.sqlstr("") & ","
            End If
            ' Counted by position after the memo in C23, the source label lands in C24 and the
            ' trailing empty string in C25.
            SQL += DB.sqlstr(C25來源單據) & ","
            SQL += DB.sqlstr("") & ")" '分錄檢查
            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()

            ' Reading the new row back confirms that the insert took effect before the number is
            ' returned.
            SQL = " select A01 from TBB154 "
            SQL += $" where A01={DB.sqlstr(ACM1)}"
            If DB.GetData(DB, SQL, False) = "" Then
                Err.Description = "傳票號碼取得失敗,請重新執行一次."
                Err.Raise(1)
            End If
            ref傳票號碼 = ACM1
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' 更新帳調整單 明細
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="by傳票號碼"></param>
    ''' <param name="by傳票序號"></param>
    ''' <param name="bystr科目碼"></param>
    ''' <param name="by來源"></param>
    ''' <param name="by來源單號"></param>
    ''' <param name="by金額"></param>
    ''' <param name="by借貸"></param>
    ''' <param name="by摘要"></param>
    ''' <param name="errMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fun_AccDetails_InUp(ByRef DB As ClassDB, ByVal by傳票號碼 As String, ByVal by傳票序號 As Integer, ByVal bystr科目碼 As String, ByVal by來源 As String, ByVal by來源單號 As String, ByVal by金額 As String, ByVal by借貸 As String, ByVal by摘要 As String, ByRef errMessage As String) As Boolean
        ' Inserts one line of voucher by傳票號碼 into TBB155, with by傳票序號 as A02, the account, the
        ' debit or credit side, the amount, the memo (capped at 250 characters before the Try) and
        ' the source. The side must equal DB.puACC_借 or DB.puACC_貸, and the header must already
        ' exist in TBB154. Unique sequence numbers come from the callers' running iIndex; no check
        ' for them is made here.
        Dim SQLK As String = ""
        Dim SQL As String = ""
        by摘要 = Left(by摘要, 250)

        Try
            Select Case by借貸
                ' The empty Case accepts the two valid sides; any other value raises before the
                ' database is touched.
                Case DB.puACC_借, DB.puACC_貸
                Case Else
                    Err.Description = "參數請勿亂送."
                    Err.Raise(1)
            End Select

            SQL = " select A01 from TBB154 "
            SQL += $" where A01={DB.sqlstr(by傳票號碼)}"
            If DB.GetData(DB, SQL, False) = "" Then
                Err.Description = "傳票號碼取得失敗,請重新執行一次."
                Err.Raise(1)
            End If

            ' Columns by position: A01 voucher, A02 sequence, C01 account, C02 side, C03 amount,
            ' C04 memo, C08 source code, C09 source number and C10 = 0.
            SQLK = "A01,A02,C01,C02,C03,C04,C05,C06,C07,C08,C09,C10,C11,C12"
            SQL = " insert into TBB155 (" + SQLK + ") values ("
            SQL += DB.sqlstr(by傳票號碼) & ","
            SQL += DB.sqlstr(by傳票序號.ToString, True) & ","
            SQL += DB.sqlstr(bystr科目碼) & ","
            SQL += DB.sqlstr(by借貸) & ","
            SQL += DB.sqlstr(by金額, True) & "," '金額要有正負
            SQL += DB.sqlstr(by摘要) & "," 'C04
            SQL += "''" & "," 'C05
            SQL += "''" & "," 'C06
            SQL += "''" & "," 'C07
            SQL += DB.sqlstr(by來源) & "," 'C08
            SQL += DB.sqlstr(by來源單號) & "," 'C09
            SQL += "0" & "," 'non-vouchers  C10
            SQL += "''" & "," 'C11
            SQL += "''" & ")" 'C12
            DB.objCmd.CommandText = SQL
            DB.objCmd.ExecuteNonQuery()
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Creates a batch receipt for an order's unpaid deposit, computed as C46 minus C92 (a null C92
    ''' counts as 0). Lines are staged in TBB101Temp, a TBB100 header is inserted with cash equal to
    ''' their total, and the temp rows are stamped with the new receipt number and copied into
    ''' TBB101. Bislogic.fun_RP_ReceiptUp then runs. Example: C46 1000 and C92 300 give Amt 700, so
    ''' one 700 line, header cash 700 and "700" appended to the memo.
    ''' </summary>
    Public Function PRO_MONEY1_訂單訂金(ByRef DB As ClassDB, ByVal by訂單單號 As String, ByRef ref收款單號 As String, ByVal f收款日 As String, ByVal f收款現金 As String, ByVal f收款說明 As String, ByRef msgx As String) As Boolean
        '整批收款後.使用收款單號.新增銷售單
        'begin
        Dim strSaveBill As String = ""
        Dim A01 As Boolean = False
        Dim SQ9 As String
        Dim SQ2 As String
        Dim SQL As String
        Dim dt1 As DataTable
        Dim strwhID, strARA17 As String

        Dim AddAllAmt As Decimal
        Dim strSend As String

        Dim SB As New System.Text.StringBuilder

        Dim C04N As String
        Dim dtC04 As DataTable
        Dim dtG11 As DataTable
        Dim dr As DataRow
        Dim IsT1 As Boolean = False
        Dim C96 As String
        Dim i As Integer

        SQ9 = ""
        SQ2 = ""
        SQL = ""
        dtC04 = New DataTable
        dt1 = New DataTable
        dtG11 = New DataTable

        strwhID = ""
        C96 = ""
        ' strARA17 is passed unchanged as the fourth argument of fun_RP_ReceiptUp.
        strARA17 = "B"
        strSend = ""
        ref收款單號 = ""
        dtC04.Columns.Add("C04N", GetType(String))
        ' Nested handlers: the inner Catch clears strSaveBill and raises again with the same
        ' description; the outer Catch copies it to msgx and returns False.
        Try
            Try
                ' Ft_IIF_Isnull writes the null fallback for the database type in DB.PubDBType; SV
                ' is always "V", so every returned row is a candidate line.
                SQL = " Select 'V' as SV,a.A01,a.C01,a.C46-" & Ft_IIF_Isnull(DB.PubDBType, "a.C92", "0") & " as Amt,"
                SQL += Ft_IIF_Isnull(DB.PubDBType, "b.C02", "''") & " as C04N,"
                SQL += "a.C90 as ARA03,"
                SQL += Ft_IIF_Isnull(DB.PubDBType, "c.C01", "''") & " as ARWayN,a.C04,a.C63 as WHID"
                SQL += " from ((TBB009L a left join TBA037 b on a.C04=b.A01)"
                SQL += " left join TBB009AC c on a.C90=c.A01)"
                '剩餘訂金大於0. a.C46-a.C92>0
                SQL += " where(a.C46 - " & Ft_IIF_Isnull(DB.PubDBType, "a.C92", "0") & " > 0)"  '未收訂金大於0
                SQL += " and a.A01 = " & DB.sqlstr(by訂單單號)
                dt1 = DB.GetDataTable(DB, SQL, C96)
                If C96.Trim <> "" Then
                    Err.Description = C96
                    Err.Raise(1)
                End If
                ' An order with nothing left to collect is an error here, unlike the voucher
                ' builders, which return True.
                If dt1.Rows.Count = 0 Then
                    Err.Description = "錯誤!!訂單:" + by訂單單號 + "並無可收訂金金額。"
                    Err.Raise(1)
                End If
                If dt1.Rows.Count > 0 Then
                    strwhID = Fun_Days.Trim(dt1.Rows(0)("WHID"))
                    SB.Clear()
                    ' Any TBB101Temp left by an earlier failed run is dropped first. select * into
                    ' … where 1=0 then recreates it with TBB101's columns and no rows.
                    SQL = " Drop Table " & Ft_Tb(DB.PubDBType, "TBB101Temp")
                    SB.AppendLine(SQL)
                    Exec_Sql(DB, SB, 0, False, "")
                    SB.Clear()
                    SQL = " select * into " & Ft_Tb(DB.PubDBType, "TBB101Temp") & " from TBB101 where 1=0"
                    SB.AppendLine(SQL)

                    ' Each positive numeric Amt becomes a staged line. The insert has no column
                    ' list, so its values must follow TBB101's column order: A01 placeholder, A02
                    ' index, order number, customer, amount, deposit type code, empty receipt
                    ' number, and payment code.
                    For i = 0 To dt1.Rows.Count - 1
                        If dt1.Rows(i)("SV") = "V" Then
                            If IsNumeric(dt1.Rows(i)("Amt")) = True AndAlso dt1.Rows(i)("Amt") > 0 Then
                                SQL = "Insert into " & Ft_Tb(DB.PubDBType, "TBB101Temp")
                                SQL += " Values("
                                'Primary key A01.
                                SQL += DB.sqlstr("") & ","
                                'Primary key 序號.
                                SQL += DB.sqlstr(CStr(i), True) & ","
                                SQL += DB.sqlstr(dt1.Rows(i)("A01")) & ","
                                SQL += DB.sqlstr(dt1.Rows(i)("C04")) & ","
                                SQL += DB.sqlstr(dt1.Rows(i)("Amt"), True) & ","
                                SQL += DB.sqlstr(DB.puAllPay_InCode_訂單訂金) & ","
                                SQL += DB.sqlstr("") & "," '收款單號
                                SQL += DB.sqlstr(dt1.Rows(i)("ARA03")) & ")"
                                AddAllAmt += IIf(IsNumeric(dt1.Rows(i)("Amt")), dt1.Rows(i)("Amt"), 0)
                                SB.AppendLine(SQL)
                                A01 = True
                            End If
                        End If
                    Next

                    ' The cash amount and the memo both come from the staged total, so both
                    ' overwrite what the caller passed in.
                    f收款現金 = AddAllAmt.ToString
                    f收款說明 = f收款說明 & AddAllAmt.ToString

                    ' With no staged line, no header or number is created, yet the copy from the
                    ' empty temp table and fun_RP_ReceiptUp still run, and the method returns True
                    ' with an empty ref收款單號.
                    If A01 Then
                        For i = 0 To dt1.Rows.Count - 1
                            If Fun_Days.Trim(dt1.Rows(i)("SV") & "") = "V" Then
                                If Fun_Days.Trim(dt1.Rows(i)("C04N") & "") <> "" Then
                                    dr = dtC04.NewRow
                                    dr.Item(0) = Fun_Days.Trim(dt1.Rows(i)("C04N") & "")
                                    dtC04.Rows.Add(dr)
                                End If
                            End If
                        Next
                        ' ToTable(True, "C04N") keeps one row per distinct customer name.
                        dtG11 = dtC04.DefaultView.ToTable(True, "C04N") '去除重複的列
                        Dim KeyNM As String = ""
                        Dim iKey As Integer = 0
                        For iKey = 0 To dtG11.Rows.Count - 1
                            If dtG11.Rows(iKey)(0).ToString = "" Then
                                '沒新增多个空
                            Else
                                ' Names are joined with 、, and the trailing separator is then cut
                                ' off.
                                KeyNM = KeyNM & dtG11.Rows(iKey)(0).ToString & "、"
                            End If
                        Next
                        If KeyNM = "" Then
                        Else
                            KeyNM = Microsoft.VisualBasic.Left(KeyNM, Len(KeyNM) - 1)
                        End If
                        If KeyNM = "" Then

                            C04N = f收款說明
                        Else
                            C04N = f收款說明 + "【收款顧客訂金﹕" & KeyNM & "】"
                        End If

                        ' The header memo C09 is capped at 1000 characters.
                        If C04N.Length > 1000 Then
                            C04N = C04N.Substring(0, 1000) '要加這行!!不然程式出錯!!
                        End If
                        strSaveBill = Fun_Days.NumberMY(DB, "TBB100", "A01", "", False)

                        Dim SQLK As String = ""
                        ' Only cash C02 is nonzero. If fun_傳票_收款_Add is later run on this receipt,
                        ' the only debit it writes is the C02 cash line, with credits from the new
                        ' TBB101 rows.
                        SQLK = " A01,C01,C02,C03,C04,C05,C06,C07,C08,C09,C10,C11,C12,C13,C14,C15"
                        SQL = " Insert into TBB100 (" + SQLK + ") Values("
                        SQL += DB.sqlstr(strSaveBill) & ","
                        SQL += DB.sqlstr(f收款日) & ","
                        SQL += DB.sqlstr(f收款現金, True) & "," 'C02現金
                        SQL += DB.sqlstr("0", True) & ","   'C03
                        SQL += DB.sqlstr("0", True) & ","   'C04匯款
                        SQL += DB.sqlstr("") & "," 'C05匯入銀行
                        SQL += DB.sqlstr("") & "," 'C06
                        SQL += DB.sqlstr("") & "," 'C07
                        SQL += DB.sqlstr(strwhID) & "," 'C08
                        SQL += DB.sqlstr(C04N) & "," 'C09
                        SQL += DB.sqlstr("0", True) & "," 'C10
                        SQL += DB.sqlstr("0", True) & "," 'C11
                        SQL += DB.sqlstr("0", True) & "," 'C12
                        SQL += DB.sqlstr("0", True) & "," 'C13
                        SQL += DB.sqlstr("0", True) & "," 'C14
                        SQL += DB.sqlstr("0", True) & ")" 'C15
                        SB.AppendLine(SQL)

                        ' The update has no filter because the temp table holds only this run's
                        ' rows; all of them get the new receipt number.
                        SQL = " Update " & Ft_Tb(DB.PubDBType, "TBB101Temp")
                        SQL += $" Set A01={DB.sqlstr(strSaveBill)}"
                        SB.AppendLine(SQL)
                    End If
                    SQL = " Insert into TBB101 (A01,A02,C01,C02,C03,C04,C05,C06)"
                    SQL += " select A01,A02,C01,C02,C03,C04,C05,C06 From " & Ft_Tb(DB.PubDBType, "TBB101Temp")
                    SB.AppendLine(SQL)
                    ' Every statement queued in SB runs here in one call, in order: create temp,
                    ' insert lines, insert header, stamp, copy. The temp table must exist before
                    ' the inserts, and the stamp must come before the copy.
                    Exec_SqlMSAC(DB, SB, False, Nothing)
                    SB.Clear()

                    Dim AccMS As String = ""
                    Dim iso As New Bislogic
                    ' Called after the batch has run; a failure comes back as text in AccMS and is
                    ' raised.
                    If iso.fun_RP_ReceiptUp(DB, "C", "", strARA17, AccMS) = False Then
                        Err.Description = AccMS
                        Err.Raise(1)
                    End If
                    SB.Clear()
                    ' The temp table is dropped only on success; after a failure, the drop at the
                    ' start of the next call removes it.
                    SQL = " Drop Table " & Ft_Tb(DB.PubDBType, "TBB101Temp")
                    SB.AppendLine(SQL)
                    Exec_SqlMSAC(DB, SB, False, Nothing)
                End If
                ref收款單號 = strSaveBill
                Return True
            Catch ex As Exception
                strSaveBill = ""
                Err.Description = Err.Description
                Err.Raise(1)
            End Try
        Catch ex2 As Exception
            msgx = Err.Description
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' 新增會計科目
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="strAc_Code">傳入代號</param>
    ''' <param name="strAc_Name">傳入名稱</param>
    ''' <param name="leupName">是否要更新名稱,true=更新,false=不更新</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fun_AccCodeadd(ByRef DB As ClassDB, ByVal strAc_Code As String, ByVal strAc_Name As String, ByVal leupName As Boolean, ByVal byLang As String, ByRef errmsg As String) As Boolean
        ' Makes sure an account code exists in TBA140, both its first four characters and, when
        ' longer, the full code. A missing code is inserted with the name (cut to 30 characters),
        ' its first character in C02, and "B" in C03 to C05. An existing code is renamed only when
        ' leupName is True, DB.PuC871 is "B", and the stored name differs. Example: code
        ' "11010001" ensures both "1101" and "11010001".
        Dim SQL As String
        Dim dt1 As New DataTable
        SQL = ""
        Try
            '科目代號請務必以4.8.12碼送入
            strAc_Code = Fun_Days.Trim(strAc_Code & "")
            ' An empty code raises with the text Fun_Days.fw returns for the caller's language.
            If strAc_Code.Trim = "" Then
                Err.Description = Fun_Days.fw("", byLang)
                Err.Raise(1)
            End If
            Dim strCodeTop4 As String
            strCodeTop4 = Microsoft.VisualBasic.Left(strAc_Code.Trim, 4)
            strAc_Name = Microsoft.VisualBasic.Left(strAc_Name.Trim, 30) '怕過長截取
            '頭4碼
            SQL = " select A01,C01 from TBA140"
            SQL += $" where A01={DB.sqlstr(strCodeTop4)}"
            dt1 = DB.GetDataTable(DB, SQL, errmsg)
            If dt1.Rows.Count <= 0 Then
                SQL = " insert into TBA140 (A01,C01,C02,C03,C04,C05) values("
                SQL += $"{DB.sqlstr(strCodeTop4)},"
                SQL += $"{DB.sqlstr(strAc_Name)},"
                SQL += $"{DB.sqlstr(Microsoft.VisualBasic.Left(strCodeTop4, 1))},"
                SQL += $"{DB.sqlstr("B")},"
                SQL += $"{DB.sqlstr("B")},"
                SQL += $"{DB.sqlstr("B")})"
                DB.objCmd.CommandText = SQL
                DB.objCmd.ExecuteNonQuery()
            Else
                '更新原始科目名稱
                If leupName = True And DB.PuC871 = "B" Then '可更新名稱
                    If Fun_Days.Trim(dt1.Rows(0)("C01")) <> strAc_Name.Trim Then '名稱不同要更新
                        SQL = $" update TBA140 set C01={DB.sqlstr(strAc_Name)}"
                        SQL += $" where A01={DB.sqlstr(strCodeTop4)}"
                        DB.objCmd.CommandText = SQL
                        DB.objCmd.ExecuteNonQuery()
                    End If
                End If
            End If
            dt1.Clear()

            '8.12碼
            If strAc_Code.Trim.Length > 4 Then
                SQL = " select A01,C01 from TBA140"
                SQL += $" where A01={DB.sqlstr(strAc_Code)}"
                dt1 = DB.GetDataTable(DB, SQL, errmsg)
                If dt1.Rows.Count <= 0 Then
                    SQL = " insert into TBA140 (A01,C01,C02,C03,C04,C05) values("
                    SQL += $"{DB.sqlstr(strAc_Code)},"
                    SQL += $"{DB.sqlstr(strAc_Name)},"
                    SQL += $"{DB.sqlstr(Microsoft.VisualBasic.Left(strAc_Code, 1))},"
                    SQL += $"{DB.sqlstr("B")},"
                    SQL += $"{DB.sqlstr("B")},"
                    SQL += $"{DB.sqlstr("B")})"
                    DB.objCmd.CommandText = SQL
                    DB.objCmd.ExecuteNonQuery()
                Else
                    '更新原始科目名稱
                    If leupName = True And DB.PuC871 = "B" Then '可更新名稱
                        If Fun_Days.Trim(dt1.Rows(0)("C01")) <> strAc_Name.Trim Then '名稱不同要更新
                            SQL = $" update TBA140 set C01={DB.sqlstr(strAc_Name)}"
                            SQL += $" where A01={DB.sqlstr(strAc_Code)}"
                            DB.objCmd.CommandText = SQL
                            DB.objCmd.ExecuteNonQuery()
                        End If
                    End If
                End If
                dt1.Clear()
            End If
        Catch ex As Exception
            errmsg = Err.Description
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' 銷售單號產生會計傳票 .給銷售使用.Api
    ''' 如果要程式跳出.可用err.raise(1)
    ''' </summary>
    ''' <param name="DB"></param>
    ''' <param name="by銷售單號"></param>
    ''' <param name="ref傳票編碼"></param>
    ''' <param name="errMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fun_傳票_營業收入_Add_API(ByRef DB As ClassDB, ByVal by銷售單號 As String, ByRef ref傳票編碼 As String, ByRef errMessage As String) As Boolean
        ' Builds the sales voucher for one TBB009 sale. The receipt-method accounts are refreshed
        ' and the cash account checked first. The header's derived amounts are read, a voucher
        ' header is created, and revenue, tax, stored-value and card lines are credited.
        ' Discounts, deposits, rebates, redemptions and each TBB009AR payment are debited. Lines
        ' are written with a running iIndex through fun_傳票明細_InUp.
        Dim SQL As String = ""
        Dim Tax, Tax1 As Double
        Dim i As Integer
        Dim dtR, dtG As New DataTable
        Dim ARWayN As String 'nvarchar(150) Unchecked
        Dim ARn As String = ""
        Dim Remark As String = ""
        Dim iIndex As Integer = 0
        Dim ARA01 As String = ""
        Tax = 0 : Tax1 = 0
        Dim dr4 As DataRow
        Dim dt4 As New DataTable
        Dim Remark1 As String = ""

        ref傳票編碼 = ""

        ' Same early exit as the other builders when DB.PuC836 is "B".
        If DB.PuC836 = "B" Then
            Return True
        End If

        Try
            '做傳票前強制更新現金會計科目
            If fun_收款方式_ACCODE_自動處理(DB, errMessage) = False Then
                Err.Description = errMessage
                Err.Raise(1)
            End If

            '現金,科目,返回Codename
            SQL = " Select C06 from TBB009AC "
            SQL += $" where A01={DB.sqlstr("00001")}"
            ARWayN = DB.GetData(DB, SQL, False)
            If ARWayN.Trim = "" Then
                Err.Description = "有設置啟用【會計系統】請先至" + vbCrLf + vbCrLf +
                    "【會計系統】【基本設定】【銷售收款方式 對應 會計科目】" + vbCrLf + vbCrLf +
                    "設定對應的會計科目。" + vbCrLf + vbCrLf +
                    "不使用可至" + vbCrLf + vbCrLf +
                    "【設定】【基礎設定】【功能使用】" + vbCrLf + vbCrLf +
                    "【會計系統】設為,不使用即可"
                Err.Raise(1)
            End If
            ' The amounts are derived in SQL. For example, C10 500 with card sales C30 100 gives
            ' 銷貨收入 400, and C35 30 gives a 折扣金額 of -30.
            SQL = " Select a.C01,a.C43"
            SQL += ",a.C30 as 卡券販售,a.C26+a.C47+a.C49 as 儲值金額"
            SQL += ",a.C10-a.C30 as 銷貨收入,a.C11 as 服務收入"
            SQL += ",-1*a.C35 as 折扣金額,a.C36 as 運費"
            SQL += ",a.C15-a.C30 as 營業收入,a.C51 as 支付運費"
            SQL += ",a.C14 as 卡券抵扣,a.C47 as 儲值回饋,a.C49 as 消費回饋"
            SQL += ",a.C25 as 抵扣儲值,a.C37 as 應收帳款,a.C31 as 未稅額,a.C32 as 稅額"
            SQL += "," & Ft_IIF_Isnull(DB.PubDBType, "b.C46", "0") & " as 訂金"
            SQL += ",a.C33 as 訂單單號,c.C02 as 顧客名稱,b.C86 as 平台說明"
            SQL += "," & Ft_IIF_Isnull(DB.PubDBType, "b.C93", "0") & " as 訂金稅額"
            SQL += "," & Ft_IIF_Isnull(DB.PubDBType, "a.C63", "0") & " as 折扣積點"
            SQL += " from ((TBB009 a left join TBB009L b on a.C33=b.A01)"
            SQL += " left join TBA037 c on a.C04=c.A01)"
            SQL += $" where a.A01={DB.sqlstr(by銷售單號)}"
            dtR = DB.GetDataTable(DB, SQL, errMessage)
            If errMessage.Trim <> "" Then
                Err.Description = errMessage
                Err.Raise(1)
            End If

            ' Rows(0) is read with no count check, so the sale must exist in TBB009.
            If Fun_Days.Trim(dtR.Rows(0)("顧客名稱")) <> "" Then Remark = " " & Fun_Days.Trim(dtR.Rows(0)("顧客名稱"))
            ' 設置變數.
            Tax = CDBL_X(dtR.Rows(0)("稅額"))
            Tax1 = CDBL_X(dtR.Rows(0)("訂金稅額"))
            '借方,應收帳款
            SQL = " Select a.A03,a.C01,"
            SQL += " a.C02 as 現金,b.C06 as 科目,"
            SQL += " b.C01 as CodeName,a.C01 as 應收款,a.A03 as 支付類型 from (TBB009AR a "
            SQL += " inner join TBB009AC b on a.A03=b.A01)"
            SQL += $" where a.A01={DB.sqlstr(by銷售單號)}"
            SQL += " order by a.C01 "
            dtG = DB.GetDataTable(DB, SQL, errMessage)
            If errMessage.Trim <> "" Then
                Err.Description = errMessage
                Err.Raise(1)
            End If

            Dim MSsql As String = ""
            MSsql = "銷售單號:" + by銷售單號
            ' The header takes the sale date C01 and C43; ARn receives the voucher number for all
            ' lines below.
            If fun_傳票主檔_InUp(DB, Fun_Days.Trim(dtR.Rows(0)("C01")), Fun_Days.Trim(dtR.Rows(0)("C43")), DB.puACC_InCode_銷售, by銷售單號, MSsql, ARn, errMessage) = False Then
                Err.Description = errMessage
                Err.Raise(1)
            End If
            Dim STR訂金1, STR訂金2, STR訂金A1 As String
            STR訂金1 = ""
            ' STR訂金1 names the one revenue account whose credit is reduced by the tax. It is set
            ' only when tax is nonzero and 營業收入 differs from 未稅額, and it takes the first nonzero
            ' of 銷貨收入, 服務收入 and 運費, falling back to 銷貨收入.
            If CDBL_X(dtR.Rows(0)("稅額")) = 0 Then '完全免稅直接用訂金金額即可
            Else
                '營業稅客戶.但訂單亦有收訂金的情況下
                If CDBL_X(dtR.Rows(0)("營業收入")) = CDBL_X(dtR.Rows(0)("未稅額")) Then
                Else
                    If CDBL_X(dtR.Rows(0)("銷貨收入")) <> 0 Then
                        STR訂金1 = DB.puAC_Ce_銷貨收入
                    ElseIf CDBL_X(dtR.Rows(0)("服務收入")) <> 0 Then
                        STR訂金1 = DB.puAC_Ce_服務收入
                    ElseIf CDBL_X(dtR.Rows(0)("運費")) <> 0 Then
                        STR訂金1 = DB.puAC_Ce_運費收入
                    Else
                        STR訂金1 = DB.puAC_Ce_銷貨收入
                    End If
                End If
            End If

            '銀行存款
            STR訂金A1 = ""
            STR訂金2 = ""
            If CDBL_X(dtR.Rows(0)("銷貨收入")) <> 0 Then
                STR訂金A1 = dtR.Rows(0)("銷貨收入") & ""
                If STR訂金1 = DB.puAC_Ce_銷貨收入 Then
                    ' Example: 銷貨收入 1050 with Tax 50 chosen above credits 1000, leaving the 50 to
                    ' the tax line.
                    STR訂金A1 = CDBL_X(dtR.Rows(0)("銷貨收入")) - Tax
                End If
                iIndex += 1
                Remark1 = "銷售單號:" + by銷售單號 + Remark
                If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_銷貨收入, DB.puACC_InCode_銷售, by銷售單號, CDBL_X(STR訂金A1).ToString, DB.puACC_貸, Remark1, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If

            If CDBL_X(dtR.Rows(0)("服務收入")) <> 0 Then
                STR訂金2 = dtR.Rows(0)("服務收入") & ""
                If STR訂金1 = DB.puAC_Ce_服務收入 Then
                    STR訂金2 = CDBL_X(dtR.Rows(0)("服務收入")) - Tax
                End If

                ' TBB010 lines with the bundle, pairing and difference item codes feed the memo
                ' only; their C03 sums do not change the service amount.
                dt4 = New DataTable
                SQL = " Select a.A01,a.A03,a.C01,a.C03 from TBB010 a "
                SQL += $" where a.A01={DB.sqlstr(by銷售單號)}"
                SQL += $" and a.C01 in({DB.sqlstr(Fun_Days.PuPOS配組折扣)},{DB.sqlstr(Fun_Days.PuPOS紅藍配)},{DB.sqlstr(Fun_Days.PuPOS差額項目)})"
                SQL += " order by a.C01 "
                dt4 = DB.GetDataTable(DB, SQL, errMessage)
                If errMessage.Trim <> "" Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If

                Dim str小數點調整 As String = ""
                Dim SoccerPrice2, SoccerPrice1 As Double
                SoccerPrice1 = 0 : SoccerPrice2 = 0
                For Each dr4 In dt4.Rows
                    Select Case Fun_Days.Trim(dr4("C01") & "")
                        Case Fun_Days.PuPOS配組折扣, Fun_Days.PuPOS紅藍配
                            SoccerPrice1 += CDBL_X(dr4("C03") & "")
                        Case Fun_Days.PuPOS差額項目
                            SoccerPrice2 += CDBL_X(dr4("C03") & "")
                    End Select
                Next
                ' Example: bundle sum -20 with no difference gives "配組折扣:-20"; both nonzero gives
                ' their combined total.
                If SoccerPrice1 = 0 And SoccerPrice2 = 0 Then
                Else
                    If SoccerPrice1 = 0 And Not SoccerPrice2 = 0 Then
                        str小數點調整 = "小數點調整:" & SoccerPrice2.ToString
                    ElseIf Not SoccerPrice1 = 0 And SoccerPrice2 = 0 Then
                        str小數點調整 = "配組折扣:" & SoccerPrice1.ToString
                    Else
                        str小數點調整 = "小數點調整/配組折扣:" & (SoccerPrice1 + SoccerPrice2).ToString
                    End If
                End If

                iIndex += 1
                Remark1 = "銷售單號:" + by銷售單號 & Remark & Space(2) & str小數點調整
                If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_服務收入, DB.puACC_InCode_銷售, by銷售單號, CDBL_X(STR訂金2).ToString, DB.puACC_貸, Remark1, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If

            Remark1 = "銷售單號:" + by銷售單號 & Remark
            If CDBL_X(dtR.Rows(0)("運費")) <> 0 Then
                Dim STR運費 As String = dtR.Rows(0)("運費") & ""
                If STR訂金1 = DB.puAC_Ce_運費收入 Then
                    STR運費 = CDBL_X(dtR.Rows(0)("運費")) - Tax
                End If
                iIndex += 1
                Remark1 = "銷售單號:" + by銷售單號 & Remark
                If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_運費收入, DB.puACC_InCode_銷售, by銷售單號, CDBL_X(STR運費).ToString, DB.puACC_貸, Remark1, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If

            Dim SoccerPrice As Double
            '即是返點掛折扣內,三者一起寫入傳票內,預存金可更新.
            If CDBL_X(dtR.Rows(0)("折扣金額")) <> 0 Then
                If DB.puC945 = "A" Then '明細
                    Dim dtCT, dtCT1 As New DataTable
                    Dim dr2 As DataRow
                    Dim iTotal As Double = 0


                    SQL = " select * from TBB009CT "
                    SQL += $" where A01={DB.sqlstr(by銷售單號)}"
                    dtCT = DB.GetDataTable(DB, SQL, errMessage)

                    For Each dr2 In dtCT.Rows
                        iTotal += CDBL_X(dr2("C02").ToString)
                    Next
                    If Not iTotal = CDBL_X(dtR.Rows(0)("折扣金額")) Then '檢查金額會有問題時. 依整單顯示
                        Dim DCTAl As Double
                        DCTAl = CDBL_X(dtR.Rows(0)("折扣金額"))
                        If Not CDBL_X(dtR.Rows(0)("折扣積點")) = 0 And CDBL_X(dtR.Rows(0)("折扣金額")) >= CDBL_X(dtR.Rows(0)("折扣積點")) Then '要減去可用積點,不然會虛低銷貨折扣
                            DCTAl = DCTAl - CDBL_X(dtR.Rows(0)("折扣積點"))
                            iIndex += 1
                            Remark1 = "銷售單號:" + by銷售單號 + Remark + " 抵扣積點"
                            If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_銷貨折扣_抵扣積點, DB.puACC_InCode_銷售, by銷售單號, CDBL_X(dtR.Rows(0)("折扣積點")).ToString, DB.puACC_借, Remark1, errMessage) = False Then
                                Err.Description = errMessage
                                Err.Raise(1)
                            End If
                        End If
                        If Not DCTAl = 0 Then
                            iIndex += 1
                            Remark1 = "銷售單號:" + by銷售單號 + Remark
                            If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_銷貨折扣, DB.puACC_InCode_銷售, by銷售單號, DCTAl.ToString, DB.puACC_借, Remark1, errMessage) = False Then
                                Err.Description = errMessage
                                Err.Raise(1)
                            End If
                        End If
                    Else
                        '明細
                        For Each dr2 In dtCT.Rows
                            If Not CDBL_X(dr2("C02")) = 0 Then
                                iIndex += 1
                                Remark1 = "銷售單號:" + by銷售單號 + Remark & " " & Fun_Days.Trim(dr2("C08").ToString)
                                If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, dr2("C01").ToString, DB.puACC_InCode_銷售, by銷售單號, CDBL_X(dr2("C02")).ToString, DB.puACC_借, Remark1, errMessage) = False Then
                                    Err.Description = errMessage
                                    Err.Raise(1)
                                End If
                            End If
                        Next
                    End If
                    dtCT.Clear()
                Else
                    '整單
                    SoccerPrice = CDBL_X(dtR.Rows(0)("折扣金額"))
                    If Not CDBL_X(dtR.Rows(0)("折扣積點")) = 0 And CDBL_X(dtR.Rows(0)("折扣金額")) >= CDBL_X(dtR.Rows(0)("折扣積點")) Then '要減去可用積點,不然會虛低銷貨折扣
                        SoccerPrice = SoccerPrice - CDBL_X(dtR.Rows(0)("折扣積點"))
                        iIndex += 1
                        Remark1 = "銷售單號:" + by銷售單號 + Remark + " 抵扣積點"
                        If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_銷貨折扣_抵扣積點, DB.puACC_InCode_銷售, by銷售單號, CDBL_X(dtR.Rows(0)("折扣積點")).ToString, DB.puACC_借, Remark1, errMessage) = False Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If
                    End If
                    If Not SoccerPrice = 0 Then
                        iIndex += 1
                        Remark1 = "銷售單號:" + by銷售單號 + Remark
                        If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_銷貨折扣, DB.puACC_InCode_銷售, by銷售單號, SoccerPrice.ToString, DB.puACC_借, Remark1, errMessage) = False Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If
                    End If
                End If
            End If

            ' Stored value (C26+C47+C49) is credited to the stored-value account; these memos join
            ' the customer name with no space.
            If CDBL_X(dtR.Rows(0)("儲值金額")) <> 0 Then '到貸,儲值金額
                iIndex += 1
                Remark1 = "銷售單號:" + by銷售單號 + "顧客:" + Fun_Days.Trim(dtR.Rows(0)("顧客名稱"))
                If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_儲值, DB.puACC_InCode_銷售, by銷售單號, CDBL_X(dtR.Rows(0)("儲值金額")).ToString, DB.puACC_貸, Remark1, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If
            If CDBL_X(dtR.Rows(0)("卡券販售")) <> 0 Then
                iIndex += 1
                Remark1 = "銷售單號:" + by銷售單號 + "顧客:" + Fun_Days.Trim(dtR.Rows(0)("顧客名稱"))
                If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_卡券, DB.puACC_InCode_銷售, by銷售單號, CDBL_X(dtR.Rows(0)("卡券販售")).ToString, DB.puACC_貸, Remark1, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If
            ' The tax credit excludes the tax already booked on the order's deposit. Example: Tax
            ' 80 and deposit tax 30 credit 50, and the memo cites the order and the 30.
            If Not Tax = 0 Then
                Remark1 = "銷售單號:" + by銷售單號 + Remark
                Tax = Tax - Tax1
                If Tax1 > 0 Then
                    Remark1 = "銷售單號:" + by銷售單號 & " 訂單單號:" & dtR.Rows(0)("訂單單號") & " 訂金已開立稅額:" & Tax1
                End If

                If CDBL_X(dtR.Rows(0)("營業收入")) = CDBL_X(dtR.Rows(0)("未稅額")) Then '完全免稅
                    iIndex += 1
                    If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_營業稅額, DB.puACC_InCode_銷售, by銷售單號, Tax.ToString, DB.puACC_貸, Remark1, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                Else
                    iIndex += 1
                    If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_營業稅額, DB.puACC_InCode_銷售, by銷售單號, Tax.ToString, DB.puACC_貸, Remark1, errMessage) = False Then
                        Err.Description = errMessage
                        Err.Raise(1)
                    End If
                End If

            End If
            '扣訂金
            '等於訂金,不一定會回寫銷售單號.但已收過整批訂金

            If CDBL_X(dtR.Rows(0)("訂金")) <> 0 Then
                ' The deposit is debited net of its already-booked tax: deposit 1050 with Tax1 50
                ' debits 1000.
                Dim STR訂金0 As Double
                STR訂金0 = CDBL_X(dtR.Rows(0)("訂金"))
                STR訂金0 = STR訂金0 - Tax1 '扣除已開立稅額
                iIndex += 1
                Remark1 = " 銷售單號:" + by銷售單號 + " 訂單單號:" & dtR.Rows(0)("訂單單號") & ",已收訂金."
                If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_訂金, DB.puACC_InCode_銷售, by銷售單號, STR訂金0.ToString, DB.puACC_借, Remark1, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If
            If CDBL_X(dtR.Rows(0)("儲值回饋")) <> 0 Then
                iIndex += 1
                Remark1 = "銷售單號:" + by銷售單號 + "顧客:" + Fun_Days.Trim(dtR.Rows(0)("顧客名稱"))
                If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_儲值回饋, DB.puACC_InCode_銷售, by銷售單號, CDBL_X(dtR.Rows(0)("儲值回饋")).ToString, DB.puACC_借, Remark1, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If
            If CDBL_X(dtR.Rows(0)("消費回饋")) <> 0 Then
                iIndex += 1
                Remark1 = "銷售單號:" + by銷售單號 + "顧客:" + Fun_Days.Trim(dtR.Rows(0)("顧客名稱"))
                If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_消費回饋, DB.puACC_InCode_銷售, by銷售單號, CDBL_X(dtR.Rows(0)("消費回饋")).ToString, DB.puACC_借, Remark1, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If
            If CDBL_X(dtR.Rows(0)("卡券抵扣")) <> 0 Then
                iIndex += 1
                Remark1 = "銷售單號:" + by銷售單號 + "顧客:" + Fun_Days.Trim(dtR.Rows(0)("顧客名稱"))
                If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_卡券, DB.puACC_InCode_銷售, by銷售單號, CDBL_X(dtR.Rows(0)("卡券抵扣")).ToString, DB.puACC_借, Remark1, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If
            If CDBL_X(dtR.Rows(0)("抵扣儲值")) <> 0 Then
                iIndex += 1
                Remark1 = "銷售單號:" + by銷售單號 + "顧客:" + Fun_Days.Trim(dtR.Rows(0)("顧客名稱"))
                If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_儲值, DB.puACC_InCode_銷售, by銷售單號, CDBL_X(dtR.Rows(0)("抵扣儲值")).ToString, DB.puACC_借, Remark1, errMessage) = False Then
                    Err.Description = errMessage
                    Err.Raise(1)
                End If
            End If

            ' Only positive payments are debited. Payment "00001" goes to DB.puAC_Ce_應收帳款; any
            ' other needs its mapped account, or the voucher stops with a setup error.
            For i = 0 To dtG.Rows.Count - 1
                If CDBL_X(dtG.Rows(i)("應收款")) > 0 Then
                    iIndex += 1
                    If Fun_Days.Trim(dtG.Rows(i)("支付類型")) = "00001" Then
                        Remark1 = "銷售單號:" + by銷售單號 & " " & Fun_Days.Trim(dtG.Rows(i)("CodeName")) & Remark
                        If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, DB.puAC_Ce_應收帳款, DB.puACC_InCode_銷售, by銷售單號, CDBL_X(dtG.Rows(i)("應收款")).ToString, DB.puACC_借, Remark1, errMessage) = False Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If
                    Else
                        If Fun_Days.Trim(dtG.Rows(i)("科目")) = "" Then
                            Err.Description = "請先設定【付款科目設定】"
                            Err.Raise(1)
                        End If
                        Remark1 = "銷售單號:" + by銷售單號 & " " & Fun_Days.Trim(dtG.Rows(i)("CodeName")) & Remark
                        If fun_傳票明細_InUp(DB, ARn, iIndex.ToString, dtG.Rows(i)("科目"), DB.puACC_InCode_銷售, by銷售單號, CDBL_X(dtG.Rows(i)("應收款")).ToString, DB.puACC_借, Remark1, errMessage) = False Then
                            Err.Description = errMessage
                            Err.Raise(1)
                        End If
                    End If
                End If
            Next
            ' The voucher number is returned only after every line has been written.
            ref傳票編碼 = ARn
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
        Return True
    End Function

End Class
