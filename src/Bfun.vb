' Provides standalone helper functions on the partial class Bfun: unit-count formatting,
' width-aware text wrapping, TinyURL short links, print-queue lookup through WMI, key-field
' character validation, Excel-to-PDF export through Office interop, and database checks for
' closing dates and periodic stock recalculation. The functions share no state with one another.
' The database routines work only through the ClassDB instance passed in, and they use its shared
' command object and connection for their transactions. Most functions return success as a Boolean
' and pass results or messages back through ByRef parameters. Several set Err.Description and call
' Err.Raise only to jump into their own Catch block.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Management


Imports System.Net
Imports System.Net.Mime.MediaTypeNames

Partial Public Class Bfun


    ''' <summary>
    ''' 單位轉換
    ''' </summary>
    ''' <param name="by數量">EX:84罐咖啡</param>
    ''' <param name="by換算數">EX:一箱24罐  by換算數 填入24</param>
    ''' <param name="by數量單位名稱">罐</param>
    ''' <param name="by換算數量單位名稱">箱</param>
    Public Function fun_Unit_Conversion(by數量 As Object, by換算數 As Object, _
                                        by數量單位名稱 As Object, by換算數量單位名稱 As Object, _
                                        ByRef ref單位數 As String, ByRef ref單位餘額數 As String) As String

        ' Returns a count as whole larger units plus leftover small units, e.g. 84 with factor 24,
        ' small unit 罐 and large unit 箱 gives "3箱12罐". The whole and leftover counts are also
        ' written to the two ByRef strings.
        fun_Unit_Conversion = ""

        Dim ls數量 As String
        Dim ls換算數 As String
        Dim ls數量單位名稱 As String
        Dim ls換算數量單位名稱 As String

        ls數量 = Fun_Days.Trim(by數量)
        ls換算數 = Fun_Days.Trim(by換算數)
        ls數量單位名稱 = Fun_Days.Trim(by數量單位名稱)
        ls換算數量單位名稱 = Fun_Days.Trim(by換算數量單位名稱)

        Try
            ' With no factor, or a factor of 0, the factor becomes 1 and the result is the plain
            ' quantity in the small unit (84 gives "84罐"). A zero quantity returns an empty
            ' string.
            If Trim(ls換算數) = "" Or fun_App1.CDBL_X(ls換算數) = 0 Then                        '沒有轉換數 
                ls換算數 = "1"
                ref單位數 = CInt(Fix(fun_App1.CDBL_X(ls數量) / fun_App1.CDBL_X(ls換算數)))
                ref單位餘額數 = "0"
                If fun_App1.CDBL_X(ref單位數) = 0 Then
                    Return ""                                                                   '數量0
                Else
                    Return String.Format("{0}" & ls數量單位名稱, ref單位數)                      '單位數
                End If
            Else
                Dim lDec數量 As Decimal = fun_App1.DEC_X(ls數量)
                Dim lDec單位餘額數 As Decimal = 0

                ' Fix truncates toward zero, so 84/24 = 3.5 gives 3 whole units. CInt then stores
                ' that number into the String parameter through implicit conversion.
                ref單位數 = CInt(Fix(fun_App1.CDBL_X(ls數量) / fun_App1.CDBL_X(ls換算數)))

                ' Under Option Strict Off the string factor is converted to a number for this
                ' comparison. Fractional factors take the Decimal branch: 1 with factor 0.3 gives
                ' 3 units and a remainder of 1 - 0.9 = 0.1 exactly, where a Double Mod would leave
                ' binary rounding noise.
                If ls換算數 < 1 Then

                    lDec單位餘額數 = lDec數量 - (fun_App1.DEC_X(ref單位數) * fun_App1.DEC_X(ls換算數))
                    ref單位餘額數 = lDec單位餘額數.ToString()

                Else
                    ' For factors of 1 or more the leftover is Double Mod, e.g. 84 Mod 24 = 12.
                    ref單位餘額數 = fun_App1.CDBL_X(ls數量) Mod fun_App1.CDBL_X(ls換算數)
                End If


                ' With an exact split the leftover part is left out, so 48 with factor 24 gives
                ' "2箱" rather than "2箱0罐".
                If fun_App1.CDBL_X(ref單位餘額數) = 0 Then
                    Return String.Format("{0}" & ls換算數量單位名稱.Trim, ref單位數)                      '單位數
                Else

                    Return String.Format("{0}" & ls換算數量單位名稱.Trim & "{1}" & ls數量單位名稱, ref單位數, ref單位餘額數)
                End If


            End If
        Catch ex As Exception
            ' On any exception the raw quantity is passed back as the unit count, the leftover is
            ' 0, and the display text is empty.
            ref單位數 = ls數量
            ref單位餘額數 = "0"
            Return ""
        End Try
        Return fun_Unit_Conversion


    End Function

    ''' <summary>
    ''' Raises the Jet 4.0 MaxLocksPerFile registry value to 95000 in both the native and the
    ''' Wow6432Node hive. Each hive is touched only when the value already exists there, and only
    ''' when the current value is lower (10000 becomes 95000, 120000 is left alone). Returns False
    ''' with the error text in referrMessage if either write fails.
    ''' </summary>
    Public Function fun_accessregeditUp(ByRef referrMessage As String) As Boolean
        '	access 註冊機編寫，Microsoft Access數據庫引擎無法打開或寫入該文件。它已經被其他用戶以獨占方式打開，或者你需要訪問權限
        '	HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Jet\4.0\Engines\Jet 4.0
        '	"MaxLocksPerFile"=dword:00002710 Access默認鎖定記錄到達1萬行鎖定記錄。
        '	電腦安裝Microsoft Visual Fox Pro時默認將MaxLocksPerFile設置為  95000

        Dim lDec As Decimal = 0
        fun_accessregeditUp = True
        Try
            referrMessage = ""
            If My.Computer.Registry.GetValue( _
                                             "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Jet\4.0\Engines\Jet 4.0", _
                                             "MaxLocksPerFile", Nothing) IsNot Nothing Then

                Try
                    lDec = fun_App1.DEC_X(My.Computer.Registry.GetValue(
                                                           "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Jet\4.0\Engines\Jet 4.0", _
                                        "MaxLocksPerFile", Nothing))

                    If lDec < 95000 Then
                        My.Computer.Registry.SetValue( _
                         "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Jet\4.0\Engines\Jet 4.0", _
                         "MaxLocksPerFile", 95000)
                    End If
                Catch ex As Exception
                    ' An error in one hive is recorded without stopping the other hive. If both
                    ' fail, the second message overwrites the first.
                    referrMessage = Err.Description
                End Try
            End If
            If My.Computer.Registry.GetValue( _
                                             "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Jet\4.0\Engines\Jet 4.0", _
                                             "MaxLocksPerFile", Nothing) IsNot Nothing Then

                Try
                    lDec = fun_App1.DEC_X(My.Computer.Registry.GetValue( _
                                                          "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Jet\4.0\Engines\Jet 4.0", _
                                                          "MaxLocksPerFile", Nothing))
                    If lDec < 95000 Then
                        My.Computer.Registry.SetValue( _
                           "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Jet\4.0\Engines\Jet 4.0", _
                           "MaxLocksPerFile", 95000)
                    End If
                Catch ex As Exception
                    referrMessage = Err.Description
                End Try
            End If

            ' Any recorded error is re-raised here so that the outer Catch sets the False result.
            ' The message text stays in referrMessage.
            If Fun_Days.Trim(referrMessage & "") <> "" Then
                Err.Description = referrMessage
                Err.Raise(1)
            End If


            Return True
        Catch ex As Exception
            referrMessage = Err.Description
            fun_accessregeditUp = False
        End Try

    End Function

    ''' <summary>
    ''' Wraps text into lines of at most byColLen display columns, counting characters that
    ''' Fun_Days.CLEN reports as longer than 1 as two columns. Each line is indented by byleftSpace
    ''' spaces and padded by Fun_Days.PrnStr to a common width. A width of 0 or less returns the
    ''' input unchanged.
    ''' </summary>
    Public Function fun_FlagNewline_V(ByVal strFlag As String, _
                                      ByVal byColLen As Integer, ByVal byleftSpace As Integer) As String

        Dim liColMaxLen As Integer = 20
        Dim lColLen As Integer = 20

        lColLen = 20
        liColMaxLen = 20

        If byColLen <= 0 Then
            Return strFlag
        Else
            lColLen = byColLen
            liColMaxLen = byColLen
        End If

        ' Existing CRLF pairs become spaces, so line breaks come only from the width rule.
        strFlag = strFlag.ToString.Replace(vbCrLf, " ")

        Dim lStrFlag As String = ""
        Dim lstrRt As String = ""
        Dim lLen As Integer = 0
        Dim lstrLeftSpace As String
        Try
            lstrLeftSpace = ""
            If byleftSpace > 0 Then
                lstrLeftSpace = Space(byleftSpace)
            End If

            For i As Integer = 0 To strFlag.Length - 1
                lStrFlag = strFlag.Substring(i, 1)
                If Fun_Days.CLEN(lStrFlag) > 1 Then
                    lLen += 2
                Else
                    lLen += 1
                End If

                ' The break happens after the character that reaches the width. With width 4,
                ' "ab中c" counts 1, 2, 4 and breaks after 中, giving "ab中" and "c". A double-width
                ' character can overshoot, e.g. from 3 to 5. The overshoot widens liColMaxLen so
                ' that every line pads to the widest line.
                If lLen >= lColLen Then
                    If lLen > lColLen Then
                        liColMaxLen = lLen
                    End If

                    lLen = 0
                    lstrRt += lStrFlag & vbCrLf
                Else
                    lstrRt += lStrFlag
                End If
            Next

            Dim lAryFlag() As String = Split(lstrRt, vbCrLf)
            lstrRt = ""
            For i As Integer = 0 To UBound(lAryFlag)
                ' Blank segments are dropped, including the empty one left after a break on the
                ' last character.
                If Fun_Days.Trim(lAryFlag(i)) <> "" Then
                    lstrRt = lstrRt & lstrLeftSpace & Fun_Days.PrnStr(liColMaxLen, lAryFlag(i), False) & vbCrLf
                End If
            Next

            If lstrRt.Trim <> "" Then
                ' Removes the final two-character vbCrLf, so the result has no trailing newline.
                ' Any exception returns whatever had been built so far.
                lstrRt = Left(lstrRt, lstrRt.Length - 2)
            End If

        Catch ex As Exception

        End Try
        Return lstrRt
    End Function
    ''' <summary>
    ''' 使用tinyUrl單號網址
    ''' </summary>
    ''' <param name="byEzUserID">用戶編號裡面會有分割號符號</param>
    ''' <param name="byOrderID">單號</param>
    ''' <param name="refUrl">Out參數 產生出的 tinyUrl 網址</param>
    ''' <returns>true/false 成功/失敗</returns>
    Public Function fun_tinyUrl_OrderSelect(ByVal byEzUserID As String, ByVal byOrderID As String, ByRef refUrl As String) As Boolean
        ' refUrl is cleared first, so it is empty on every path except a response that contains
        ' "tinyurl".
        refUrl = ""
        Try
            Dim strDate As String
            ' The customer and order IDs pass through fun_App1.EnCode and then, together with the
            ' whole lookup address, through Uri.EscapeDataString as the url query parameter of the
            ' TinyURL create endpoint.
            Dim WebUrl As String = String.Format("http://orders.example/Search.aspx?CID={0}&OID={1}&VI=1",
                                                 fun_App1.EnCode(byEzUserID), fun_App1.EnCode(byOrderID))
            Dim tinyURL As String = My.Settings.TinyUrlBase & "api-create.php?url=" & Uri.EscapeDataString(WebUrl)

            Dim request As WebRequest = WebRequest.Create(tinyURL)
            Dim response As WebResponse = request.GetResponse()
            System.Threading.Thread.Sleep(500)

            ' The response body is read as text in the system default encoding. On success the
            ' whole body becomes the short link.
            Dim reader As New StreamReader(response.GetResponseStream(), System.Text.Encoding.Default)
            strDate = reader.ReadToEnd() & ""
            reader.Close()

            response.Close()

            If strDate.Trim <> "" Then
                ' A non-empty body without "tinyurl" still returns True with an empty refUrl.
                ' Callers must test refUrl, because False means only that an exception occurred,
                ' such as a network failure.
                If InStr(strDate.ToLower, "tinyurl".ToLower) > 0 Then
                    refUrl = strDate
                Else
                    refUrl = ""
                End If
            Else
                refUrl = ""
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' 使用tinyUrl
    ''' </summary>
    ''' <param name="byUrl">輸入 網址</param>
    ''' <param name="refUrl">Out參數 產生出的 tinyUrl 網址</param>
    ''' <returns>true/false 成功/失敗</returns>
    Public Function fun_tinyUrl(ByVal byUrl As String, ByRef refUrl As String) As Boolean
        ' Same request flow as fun_tinyUrl_OrderSelect, but shortens any caller-supplied address.
        refUrl = ""
        Try
            ' A blank address is raised into the Catch and returns False. A Nothing address also
            ' ends there, because Trim throws on it.
            If byUrl.Trim = "" Then
                Err.Description = "網址請輸入!!"
                Err.Raise(1)
            End If
            Dim strDate As String
            Dim WebUrl As String = byUrl
            Dim tinyURL As String = My.Settings.TinyUrlBase & "api-create.php?url=" & Uri.EscapeDataString(WebUrl)

            Dim request As WebRequest = WebRequest.Create(tinyURL)
            Dim response As WebResponse = request.GetResponse()
            System.Threading.Thread.Sleep(500)

            Dim reader As New StreamReader(response.GetResponseStream(), System.Text.Encoding.Default)
            strDate = reader.ReadToEnd() & ""
            reader.Close()

            response.Close()

            If strDate.Trim <> "" Then
                If InStr(strDate.ToLower, "tinyurl".ToLower) > 0 Then
                    refUrl = strDate
                Else
                    refUrl = ""
                End If
            Else
                refUrl = ""
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' 檢查打印傳列中是否有傳列文件
    ''' </summary>
    Public Function CheckPrintQueue(ByVal file As String) As Boolean
        ' Queries WMI Win32_PrintJob and returns True when any job's Document name matches the
        ' file name after trimming, ignoring case.
        Try
            ' Create a wmi query object and scope it to win32_printJob
            Dim query As ManagementObjectSearcher
            Dim lstrQuery As String = "SELECT * FROM Win32_PrintJob"
            query = New ManagementObjectSearcher(lstrQuery)
            Dim lstrID As String = ""
            Dim info As ManagementObject
            For Each info In query.Get()
                If info.Properties("Document").Value.ToString.Trim().ToLower() = file.Trim.ToLower() Then
                    Return True
                End If
            Next info

            query.Dispose()

        Catch ex As Exception
            ' A WMI failure also returns False, which callers cannot tell apart from an empty
            ' queue or no match.
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Validates a key field and returns False when any forbidden character is present. errMessage
    ''' collects one line per rule that matched, each passed through Fun_Days.fw with byLang. Blank
    ''' input returns True and leaves errMessage as the caller passed it.
    ''' </summary>
    Public Function ChackData_KeyID_IsItLegal(ByVal rData As String, ByVal rColName As String, ByVal byLang As String, ByRef errMessage As String) As Boolean
        Try
            If Fun_Days.Trim(rData) <> "" Then
                rData = Fun_Days.Trim(rData)
                errMessage = ""

                '15.禁止輸入全形數字:０ -> 0
                For i As Integer = 1 To rData.Length
                    ' Char.IsDigit is true for full-width digits such as ０, so together with the
                    ' two-column check only full-width digits are caught here. One message is
                    ' added however many of them appear.
                    If Fun_Days.CLEN(Mid(rData.Trim, i, 1)) = 2 Then    '全形 
                        If Char.IsDigit(Mid(rData.Trim, i, 1)) Then
                            errMessage += Fun_Days.fw("「" & rColName & "」，不可輸入全形數字。" & vbCrLf, byLang)
                            Exit For
                        End If
                    End If
                Next

                ' These checks reject characters such as * | \ : " < > ? / #, along with tab, line
                ' breaks and several control characters.
                If rData.IndexOf("*") >= 0 Or rData.IndexOf("|") >= 0 Or
                   rData.IndexOf("\") >= 0 Or rData.IndexOf(":") >= 0 Then
                    errMessage += Fun_Days.fw("「" & rColName & "」，不可輸入，星號，垂直線，反斜線，冒號" & vbCrLf, byLang)
                End If

                If rData.IndexOf(Chr(34)) >= 0 Or rData.IndexOf("<") >= 0 Or
                   rData.IndexOf(">") >= 0 Or rData.IndexOf("?") >= 0 Then '34 = "
                    errMessage += Fun_Days.fw("「" & rColName & "」，不可輸入，雙引號，小於，大於，問號" & vbCrLf, byLang)
                End If

                If rData.IndexOf("/") >= 0 Or rData.IndexOf("#") >= 0 Then
                    errMessage += Fun_Days.fw("「" & rColName & "」，不可輸入，正斜線，井字" & vbCrLf, byLang)
                End If

                If rData.IndexOf(Chr(9)) >= 0 Then                  'chr(9)=tab
                    errMessage += Fun_Days.fw("「" & rColName & "」，不可輸入，Tab" & vbCrLf, byLang)
                End If

                If rData.IndexOf(Chr(10)) >= 0 Or rData.IndexOf(Chr(12)) >= 0 Or
                   rData.IndexOf(Chr(13)) >= 0 Then     '10換行 12換頁 13Enter
                    errMessage += Fun_Days.fw("「" & rColName & "」，不可輸入，換行，換頁，Enter" & vbCrLf, byLang)
                End If

                If rData.IndexOf(Chr(0)) >= 0 Or rData.IndexOf(Chr(8)) >= 0 Then
                    errMessage += Fun_Days.fw("「" & rColName & "」，不可輸入，特殊字元" & vbCrLf, byLang)
                End If

                If rData.IndexOf(Chr(22)) >= 0 Or rData.IndexOf(Chr(26)) >= 0 Or
                   rData.IndexOf(Chr(27)) >= 0 Or rData.IndexOf(Chr(28)) >= 0 Then
                    errMessage += Fun_Days.fw("「" & rColName & "」，不可輸入，特殊字元" & vbCrLf, byLang)
                End If

                If rData.IndexOf(Chr(29)) >= 0 Or rData.IndexOf(Chr(30)) >= 0 Or
                   rData.IndexOf(Chr(31)) >= 0 Then
                    errMessage += Fun_Days.fw("「" & rColName & "」，不可輸入，特殊字元" & vbCrLf, byLang)
                End If

                If rData.IndexOf(Chr(63)) >= 0 Then
                    errMessage += Fun_Days.fw("「" & rColName & "」，不可輸入，特殊字元" & vbCrLf, byLang)
                End If

                ' All rules run before this point, so the caller receives every violation at once
                ' rather than only the first.
                If errMessage.Trim <> "" Then
                    Return False
                End If

            End If

            Return True
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts an Excel workbook to PDF through Excel interop, after
    ''' fun_App7.pub_chack_Certification passes. Returns True once ExportAsFixedFormat completes.
    ''' Any exception returns False with Err.Description in errMessage.
    ''' </summary>
    Public Function GetExcelToPDF(ByVal byfileNameExcel As String, ByVal byfileNamePDF As String, ByRef errMessage As String) As Boolean
        '檔案格式Excel轉PDF 
        Dim lo_app As Excel.Application = Nothing

        Try
            If Not fun_App7.pub_chack_Certification(errMessage) Then
                Err.Description = errMessage
                Err.Raise(1)
            End If

            '確認檔案是否存在
            If My.Computer.FileSystem.FileExists(byfileNameExcel) Then
                ' Setting only the Archive attribute clears read-only and other attributes before
                ' Excel opens the file.
                File.SetAttributes(byfileNameExcel, FileAttributes.Archive)
            Else
                Err.Description = "Excel 檔案不存在."
            End If


            ' A new Excel instance is started for each call and is shut down in Finally.
            lo_app = New Excel.Application

            Dim lbook As Object = lo_app.Workbooks.Open(byfileNameExcel)

            '將wb：物件或來源工作簿匯出成為PDF檔案格式；
            lbook.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, byfileNamePDF)

        Catch ex As Exception
            errMessage = Err.Description
            Return False
        Finally
            ' Excel is closed on the failure path too, so no hidden instance stays running.
            If lo_app IsNot Nothing Then
                lo_app.Workbooks.Close()
                lo_app.Quit()
            End If
        End Try

        Return True
    End Function


    ''' <summary>檢查關帳日
    ''' 
    ''' </summary>
    ''' <param name="sWH">庫號</param>
    ''' <param name="sDate">日期</param>
    ''' <param name="byLanguage">0正常</param>
    ''' <param name="errHandFlag">擷取自己的訊息</param>
    Public Function CheckCloseDate(ByRef DB As ClassDB, ByVal sWH As String, ByVal sDate As String, ByVal byLanguage As String, ByRef errMessage As String, Optional errHandFlag As String = "") As Boolean
        ' Returns False when the warehouse's closing date, read from C282 of the TBA001WHM row
        ' with C280='A', is on or after the document date. A document dated on the closing day
        ' itself is therefore rejected. A blank or unparsable date on either side passes.
        Dim lstrSql As String
        Dim strSt As String = ""
        Dim lsCloseDate As String = ""

        Try
            errMessage = ""

            lstrSql = String.Format(" select C282 from TBA001WHM Where C280='A' and A01={0}", DB.sqlstr(sWH, False))
            lsCloseDate = DB.GetData(DB, lstrSql, False)

            If lsCloseDate.Trim = "" Then
                Return True
            ElseIf IsDate(lsCloseDate) And IsDate(sDate) Then
                ' The message lists both dates and where to change the closing date. A non-blank
                ' errHandFlag is placed first with a blank line after it. The whole text is passed
                ' through Fun_Days.fw with byLanguage.
                If Convert.ToDateTime(lsCloseDate) >= Convert.ToDateTime(sDate) Then      '關帳日>=單據日
                    If errHandFlag.Trim <> "" Then
                        errMessage = errHandFlag & vbCrLf & vbCrLf
                    Else
                        errMessage = ""
                    End If
                    errMessage = errMessage & String.Format("關帳日:{0}", lsCloseDate) & vbCrLf
                    errMessage = errMessage & String.Format("單據日:{0}", sDate) & vbCrLf
                    errMessage = errMessage & "單據日已關帳,不可新增,編輯,刪除." & vbCrLf & vbCrLf
                    errMessage = errMessage & "如需異動請至" & vbCrLf
                    errMessage = errMessage & "【設定】【基礎設定】【基本資料】下方修改關帳日"
                    errMessage = Fun_Days.fw(errMessage, byLanguage)
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Runs periodic recalculations and stamps their dates in TBA021. C13 records the card-balance
    ''' recalculation and C14 the inventory recalculation. Each runs in its own transaction on DB's
    ''' shared command. A recalculation is due when its stamp is blank, not a date, or at least 15
    ''' days from today in either direction.
    ''' </summary>
    Public Function CheckDataAI(ByRef DB As ClassDB) As Boolean
        Dim lstrSql As String
        Dim strMessage As String = ""
        Try
            Dim lblnChack As Boolean
            Dim ls卡片重算日期 As String = ""
            Dim ls庫存重算日期 As String = ""
            Dim lds As DataTable = New DataTable

            lblnChack = False

            lstrSql = " select C13,C14 from TBA021"
            lds = DB.GetDataTable(DB, lstrSql, strMessage)

            ' Only the first row of TBA021 is read. An empty table throws into the outer Catch,
            ' which returns False.
            ls卡片重算日期 = Fun_Days.Trim(lds.Rows(0)("C13") & "")
            ls庫存重算日期 = Fun_Days.Trim(lds.Rows(0)("C14") & "")
            ' The card-balance recalculation runs only when DB.PuC22 is "A". The inventory
            ' recalculation below runs in every case.
            If DB.PuC22 = "A" Then
                lblnChack = False
                If ls卡片重算日期.Trim = "" Then
                    lblnChack = True
                ElseIf (IsDate(ls卡片重算日期)) Then     '查看時間相差至少15天
                    If Math.Abs(DateDiff(DateInterval.Day, CDate(ls卡片重算日期), CDate(Fun_Days.getDay_yyyy_MM_dd))) >= 15 Then
                        lblnChack = True
                    End If
                Else
                    lblnChack = True
                End If
                If lblnChack Then              '現在時間-上傳時間>15 需要檢查資料

                    Try
                        DB.objCmd.Transaction = DB.Cn.BeginTransaction()

                        ' The date stamp is written inside the same transaction as the
                        ' recalculation. A failed recalculation raises, rolls back, and leaves the
                        ' old stamp, so the next call tries again.
                        If fun_App7.fun_CardBalanceRecalculateUp(DB) Then
                            lstrSql = String.Format(" Update TBA021 set C13={0}", DB.sqlstr(Fun_Days.getDay_yyyy_MM_dd, False))
                            DB.objCmd.CommandText = lstrSql
                            DB.objCmd.ExecuteNonQuery()
                        Else
                            Err.Raise(1)
                        End If

                        DB.objCmd.Transaction.Commit()
                    Catch ex As Exception
                        ' A rollback here is swallowed, and the function still returns True, so a
                        ' True result does not mean the recalculation succeeded.
                        DB.objCmd.Transaction.Rollback()
                    End Try
                End If

            End If

            lblnChack = False
            If ls庫存重算日期.Trim = "" Then
                lblnChack = True
            ElseIf (IsDate(ls庫存重算日期)) Then     '查看時間相差至少15天
                If Math.Abs(DateDiff(DateInterval.Day, CDate(ls庫存重算日期), CDate(Fun_Days.getDay_yyyy_MM_dd))) >= 15 Then
                    lblnChack = True
                End If
            Else
                lblnChack = True
            End If
            If lblnChack Then              '現在時間-上傳時間>15 需要檢查資料

                Try
                    DB.objCmd.Transaction = DB.Cn.BeginTransaction()

                    ' An empty item code is passed here. CheckDataItemAI passes a specific item
                    ' code to the same routine.
                    If fun_App7.fun_InvRecalculateUp(DB, "") Then
                        lstrSql = String.Format(" Update TBA021 set C14={0}", DB.sqlstr(Fun_Days.getDay_yyyy_MM_dd, False))
                        DB.objCmd.CommandText = lstrSql
                        DB.objCmd.ExecuteNonQuery()
                    Else
                        Err.Raise(1)
                    End If
                    DB.objCmd.Transaction.Commit()
                Catch ex As Exception
                    DB.objCmd.Transaction.Rollback()
                End Try
            End If

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' 檢查庫存正確性
    ''' </summary>
    Public Function CheckDataItemAI(ByRef DB As ClassDB, ByVal byItemCode As String) As Boolean
        ' Recalculates inventory for one item in its own transaction on DB's shared command. It
        ' returns True even when the recalculation fails and is rolled back, because the inner
        ' Catch absorbs the error.
        Dim strMessage As String = ""
        Try

            Try
                DB.objCmd.Transaction = DB.Cn.BeginTransaction()

                If fun_App7.fun_InvRecalculateUp(DB, byItemCode) Then

                Else
                    Err.Raise(1)
                End If
                DB.objCmd.Transaction.Commit()
            Catch ex As Exception
                DB.objCmd.Transaction.Rollback()
            End Try
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
End Class
