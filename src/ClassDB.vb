' Wraps one OleDb connection, command and adapter together with application settings that are
' loaded once when the connection opens. The constructor only stores the connection string. Open
' applies it, opens the connection, binds the command and then calls sub_OpenMain, which fills the
' public setting and account-code fields from the first row of TBA001 and TBA001M. The query
' helpers run SQL through the command and adapter of the instance passed in, so one query's text
' replaces the previous one's. The numbering helpers read the current highest code, add one and
' pass the result to AddZero; sqlstr turns values into SQL literals according to PubDBType.
Imports System.Data.OleDb
Public Class ClassDB
    ''' <summary>
    ''' Shared by every query helper. Each call overwrites objCmd.CommandText, so queries on one
    ''' instance run one after another.
    ''' </summary>
    Public Cn As New OleDbConnection
    Public objCmd As New OleDbCommand
    Public objAdapt As New OleDbDataAdapter
    ''' <summary>
    ''' Holds the constructor's connection string until Open assigns it to Cn.
    ''' </summary>
    Private strConnTemp As String
    ''' <summary>
    ''' Raw text of TBA001.C11; sub_OpenMain parses it into intRound.
    ''' </summary>
    Private PuC11 As String = "0"
    ''' <summary>
    ''' Set by sub_OpenMain from fun_get_dbType. sqlstr only handles "ACCESS" and "MSSQL"; for any
    ''' other value it returns "" for text input.
    ''' </summary>
    Public PubDBType As String
    ''' <summary>
    ''' Number of decimals sqlstr rounds numeric values to. Stays 0 when C11 is missing or not
    ''' numeric.
    ''' </summary>
    Public intRound As Integer = 0
    ''' <summary>
    ''' Taken from TBA001M.C950 when it is numeric, otherwise copied from intRound. Stays 0 if
    ''' TBA001M returns no row.
    ''' </summary>
    Public intRound_金額 As Integer = 0

    ''' <summary>
    ''' These initial values survive only when TBA001 returns no row. When a row exists, each field
    ''' is overwritten even by a blank or NULL column, because &amp; "" turns DBNull into "".
    ''' </summary>
    Public PuC15 As String = "A" '去殼價格 A 優先,之後在判斷 B 成本,C零售
    Public PuC19 As String = "B" '消費回饋比率 A:以單價計算B:以總價(含稅)計算C:以總價(未稅)計算D:以單價計算(最後的標價不是單價有提供四捨五入時使用)
    Public PuC20 As String = "0.05" '消費回饋比率預設值
    Public PuC21 As String = "A" '用“A”表示，未專案設定時的顯示會員等級預設值，以“,”做間隔，ex：”A,B,C,D,E..
    Public PuC22 As String = "B" ' 促銷設定項目=A，一般售價B=A.會員「單價A*打X折(折數)=單價B」；當X=0，「單價B=單價A」，售價以單價B為準C=A.會員「單價A-金額X(折數)=單價B」；當X=0，「單價B=單價A」，售價以單價B為準
    '重新定義促銷設定項目為強制改為空白，可單店經由取得施行，讓客戶進行過渡
    Public PuC24 As String = "B" '顯示會員單價設定=A，為由  總公司設定之會員價格  顯示各會員單價B，為由  各營業所自行設定  之會員價格
    Public PuC36 As String = "B" '明細資料輸入方式設定=A，為檔案清單統編代號輸入；在明細資料輸入時，只須輸入「檔案清單統編代號」，欄位不會顯示檔案清單「名稱」欄位；當「檔案清單統編代號」是未註冊者，才須輸入「名稱」欄位B，檔案清單統編代號與其名稱一起輸入；在明細資料輸入時，必需同時輸入「檔案清單統編代號」及「名稱」欄位
    Public PuC12 As String = "Y" '銷售單位是否可不同
    Public PuC46 As String = "B" '明細資料採購-輸入方式設定=A，為檔案清單統編代號輸入；在明細資料輸入時，只須輸入「檔案清單統編代號」，欄位不會顯示檔案清單「名稱」欄位；當「檔案清單統編代號」是未註冊者，才須輸入「名稱」欄位B，檔案清單統編代號與其名稱一起輸入；在明細資料輸入時，必需同時輸入「檔案清單統編代號」及「名稱」欄位
    Public PuC60 As String = "B" '明細資料採購-輸入方式設定=A，為檔案清單統編代號輸入；在明細資料輸入時，只須輸入「檔案清單統編代號」，欄位不會顯示檔案清單「名稱」欄位；當「檔案清單統編代號」是未註冊者，才須輸入「名稱」欄位B，檔案清單統編代號與其名稱一起輸入；在明細資料輸入時，必需同時輸入「檔案清單統編代號」及「名稱」欄位
    Public PuC701 As String = "A" '帳款不足處理設定=A，不可多次沖銷 / 刪除，因不可多次沖銷 / 刪除，在沖銷金額輸入時，若輸入金額加上之前沖銷累計的金額超過總金額，則視為帳款不足B，可多次沖銷 / 刪除，信用卡分期扣款只能第一期須付現，其餘期數可以多次沖銷 ; 但取消沖銷，是由最後一筆取消，不可以先取消第一期。C，只須付現一次 ( 第一期 )，後面期數不可付現沖銷 ; 當取消第一期時，後面期數也會一起取消

    Public PuC703 As String = "B" '帳款沖銷-金額輸入方式設定=A，自動產生B，手動輸入
    Public PuC708 As String = "B" '付現設定=A，為只要輸入「支票號碼」、「到期日」，不須再輸入入帳日及銀行別等欄位B，除輸入「支票號碼」、「到期日」之外，還要輸入入帳日及銀行別等欄位
    Public PuC714 As String = "A" '銷貨 / 服務 / 零售 / 外帶收款方式設定=A，總額收款B，逐筆收款(第一期須付現，其餘期數可沖銷)
    ''' <summary>
    ''' C719 to C724 are all overwritten from TBA001 when a row exists.
    ''' </summary>
    Public PuC719 As String = ""  '1已讀記錄,2僅存移轉資料->有設定限制,才需清理
    Public PuC720 As String = ""  '1已讀記錄,2僅存移轉資料->有設定限制,才需清理
    Public PuC721 As String = ""  '1已讀記錄,2僅存移轉資料->有設定限制,才需清理
    Public PuC722 As String = ""  '1已讀記錄,2僅存移轉資料->有設定限制,才需清理
    Public PuC723 As String = ""  '1已讀記錄,2僅存移轉資料->有設定限制,才需清理
    Public PuC724 As String = ""  '1已讀記錄,2僅存移轉資料->有設定限制,才需清理
    ''' <summary>
    ''' Get_ItemNumber uses this as the digit width for item codes. sub_OpenMain replaces it with a
    ''' measured length when CDBL_X returns 0 for it.
    ''' </summary>
    Public PuC730 As String = ""  '消費停頓==>選擇帳款自動產生的起算日期
    Public PuC762 As String = "B" '預設促銷設定
    Public PuC791 As String = "B" '折扣率是否輸入設定
    Public PuC836 As String = "B" '產生總帳後是否回寫可開狀況 A,會計帳產生後,提款狀況改為1已開立 B,產生總帳後,不用回寫提款狀況
    Public PuC841 As String = "B" '手續費 CD計算基礎
    Public PuC842 As String = "B" '手續費(MD000)設定
    ''' <summary>
    ''' Only ever set to True in this class, when C841 or C842 equals "A".
    ''' </summary>
    Public PubleB5GS As Boolean = False '記銀行存款扣項
    Public PuC845 As String = "B" '期初資料導入執行後自動設定
    Public PuC871 As String = "B" '同業往來專案名稱
    Public PuC879 As String = "B" '單店經營使用BTOB
    Public PuC883 As String = "B" '發票上的單位設定可單獨贈送B或不可單獨贈送
    Public puC950 As String = "0" '匯率之小數點
    Public puC945 As String = "B" '匯率操作模式-新台幣總匯模式
    Public PuC957 As String = "B" '輸入稅代碼後,稅率自動帶入 
    ''' <summary>
    ''' The puAC_Ce_ account codes below are filled, trimmed, from TBA001M columns C821 to C870 and
    ''' C933 to C935. They stay "" when TBA001M has no row.
    ''' </summary>
    Public puAC_Ce_銷貨退回 As String = ""
    Public puAC_Ce_銷貨收入 As String = ""
    Public puAC_Ce_服務收入 As String = ""
    Public puAC_Ce_運費收入 As String = ""
    Public puAC_Ce_銷貨折扣 As String = ""
    Public puAC_Ce_銷貨折扣_抵扣積點 As String = ""
    Public puAC_Ce_銷貨運費 As String = ""
    Public puAC_Ce_銷退運費 As String = ""
    Public puAC_Ce_營業稅額 As String = ""
    Public puAC_Ce_儲值 As String = ""
    Public puAC_Ce_卡券 As String = ""
    Public puAC_Ce_訂金 As String = ""
    Public puAC_Ce_儲值回饋 As String = ""
    Public puAC_Ce_消費回饋 As String = ""
    Public puAC_Ce_現金 As String = ""
    Public puAC_Ce_零用金 As String = ""
    Public puAC_Ce_應收帳款 As String = ""
    Public puAC_Ce_應付帳款 As String = ""
    Public puAC_Ce_應付費用 As String = ""
    Public puAC_Ce_採購預付 As String = ""
    Public puAC_Ce_進貨費用 As String = ""
    Public puAC_Ce_進貨退回 As String = ""
    Public puAC_Ce_進貨折讓 As String = ""
    Public puAC_Ce_進貨其他費用 As String = ""
    Public puAC_Ce_進項稅額 As String = ""
    Public puAC_Ce_進貨折扣 As String = ""
    Public puAC_Ce_整批收款_認列營業支出 As String = ""
    Public puAC_Ce_整批付款_認列其他收入 As String = ""
    Public puAC_Ce_整批付款_匯款手續費 As String = ""
    Public puAC_Ce_產品出庫費用C866 As String = ""
    Public puAC_Ce_產品出庫費用C867 As String = ""
    Public puAC_Ce_產品出庫費用C868 As String = ""
    Public puAC_Ce_應收票據 As String = ""
    Public puAC_Ce_應付票據 As String = ""
    ''' <summary>
    ''' sub_OpenMain does not read these two fields from the database, so they keep their initial
    ''' values.
    ''' </summary>
    Public puAC_Ce_本期損益 As String = "3353"
    Public puAC_Ce_累計盈虧 As String = "3102"
    Public puAC_Ce_預收貨款 As String = ""
    Public puAC_Ce_預付貨款 As String = ""
    Public puAC_Ce_租借單押金 As String = ""              '未收租單費結轉入租借單押金(nvarchar10)<--TBA001M.C933
    Public puAC_Ce_租借單押金折抵 As String = ""          '還租單費結轉由租借單押金折抵(nvarchar10)<--TBA001M.C934
    ''' <summary>
    ''' The document-type codes below are fixed in code and are not read from the database.
    ''' </summary>
    Public puACC_InCode_訂單 As String = "S09L"
    Public puACC_InCode_銷售 As String = "S090"
    Public puACC_InCode_銷售退回 As String = "S09R"
    Public puACC_InCode_採購單 As String = "S22_"
    Public puACC_InCode_進貨 As String = "S14_"
    Public puACC_InCode_進貨退回 As String = "S16_"
    Public puACC_InCode_其他收入支出 As String = "S12_"
    Public puACC_InCode_整批收款 As String = "S100"
    Public puACC_InCode_整批付款 As String = "S100AP"
    Public puACC_InCode_銀行往來 As String = "S159"
    Public puACC_InCode_應收票據 As String = "S160"
    Public puACC_InCode_應付票據 As String = "S161"
    Public puACC_InCode_應收票據兌現 As String = "X160"
    Public puACC_InCode_應付票據支付 As String = "X161"
    Public puACC_InCode_零用金申請單 As String = "S169"
    Public puACC_InCode_請款單 As String = "S167"
    Public puACC_InCode_其他收入 As String = "S171"
    Public puACC_InCode_期初導入 As String = "ZZZ"
    Public puACC_InCode_傳票 As String = "X154"
    Public puACC_InCode_商品出庫 As String = "S018"
    Public puACC_InCode_預收貨款單 As String = "S187"  '預收貨款單  <- 由銷貨退回單->選擇==>未結案訂單退訂
    Public puACC_InCode_預付貨款單 As String = "S183"  '預付貨款單  <- 由退貨單轉採購單結案
    Public puACC_InCode_預收貨款單_退款顧客 As String = "X187"   '由系統自動產生,於新增輸入時顯示進行退訂
    Public puACC_InCode_預付貨款單_廠商退款 As String = "X183"   '由系統自動產生,於新增輸入時顯示進行退訂
    ''' <summary>
    ''' ReadOnly one-letter codes. Each of the sixteen letters is different, so the letter alone
    ''' identifies the document kind.
    ''' </summary>
    Public ReadOnly Pu_TBB012訂單 As String = "Y"    '訂單
    Public ReadOnly Pu_TBB012銷單 As String = "S"    '銷貨
    Public ReadOnly Pu_TBB012銷退 As String = "U"    '銷退
    Public ReadOnly Pu_TBB012發票 As String = "V"    '發票
    Public ReadOnly Pu_TBB012領料 As String = "A"    '領料
    Public ReadOnly Pu_TBB012進貨 As String = "I"    '進貨
    Public ReadOnly Pu_TBB012退貨 As String = "R"    '退貨
    Public ReadOnly Pu_TBB012整批收款 As String = "X"    '整批收款
    Public ReadOnly Pu_TBB012整批付款 As String = "W"    '整批付款
    Public ReadOnly Pu_TBB012_零用金 As String = "B"    '零用金
    Public ReadOnly Pu_TBB012_請款單 As String = "C"
    Public ReadOnly Pu_TBB012_其他收入 As String = "D"
    Public ReadOnly Pu_TBB012_預付貨款 As String = "M"
    Public ReadOnly Pu_TBB012_預收貨款 As String = "N"
    Public ReadOnly Pu_TBB012_預付貨款_廠商退款 As String = "O"
    Public ReadOnly Pu_TBB012_預收貨款_退款顧客 As String = "P"
    Public Pu_TBB012_收入碼 As String = "1"
    Public Pu_TBB012_支出碼 As String = "0"
    ''' <summary>
    ''' Markers "a" and "b" stand for the debit and credit sides.
    ''' </summary>
    Public puACC_借 As String = "a"
    Public puACC_貸 As String = "b"
    ''' <summary>
    ''' Already written as quoted, comma-separated literals, which is the form of a SQL IN list.
    ''' </summary>
    Public puOutItemType As String = "'1','2','3'"
    Public puInItemType As String = "'1','2','3'"
    ''' <summary>
    ''' The income codes and the expense codes reuse the letters A to D, so a letter only has a
    ''' meaning together with the set it comes from.
    ''' </summary>
    Public puAllPay_InCode_銷貨收入 As String = "A" '銷貨
    Public puAllPay_InCode_進貨退回 As String = "B" '進貨退回
    Public puAllPay_InCode_訂單訂金 As String = "C" '訂單訂金
    Public puAllPay_InCode_其他收入 As String = "D" '其他收入
    Public puAllPay_OutCode_進貨支出 As String = "A" '進貨
    Public puAllPay_OutCode_銷售退回 As String = "B" '銷售退回
    Public puAllPay_OutCode_採購訂金 As String = "C" '採購訂金
    Public puAllPay_OutCode_請款單 As String = "D" '請款單
    Public pu_GAflagType_訂單 As String = "TBB009L"
    Public pu_GAflagType_銷售 As String = "TBB009"
    Public pu_GAflagType_進貨 As String = "TBB014"
    Public pu_GAflagType_採購 As String = "TBB022"
    ''' <summary>
    ''' Disposes the adapter and the command, which refer to the connection, before closing and
    ''' disposing the connection itself. It always returns "".
    ''' </summary>
    Function Close()
        objAdapt.Dispose()
        objCmd.Dispose()
        Cn.Close()
        Cn.Dispose()
        Return ""
    End Function

    ''' <summary>
    ''' Only stores the string; nothing connects until Open is called.
    ''' </summary>
    Sub New(ByVal rDataBase As String)
        strConnTemp = rDataBase
    End Sub

    ''' <summary>
    ''' On success it returns True and leaves rMsg as it was. Errors raised inside sub_OpenMain are
    ''' caught there, so they do not make Open return False.
    ''' </summary>
    Function Open(ByRef rMsg As String) As Boolean
        Try
            Cn.ConnectionString = strConnTemp
            Cn.Open()
            objCmd.Connection = Cn
            ' The 600-second timeout applies to every later query, because all of them go through
            ' this shared command.
            objCmd.CommandTimeout = 600
            '執行Open動作
            sub_OpenMain()

            Return True      ' Return True:連接成功

        Catch ex As Exception                               ' catch error message
            ' Inside the Catch, Err.Description holds the message of the caught exception.
            rMsg = Err.Description                          ' 得到 Error Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets PubDBType first, because sqlstr depends on it. It then reads one settings row from
    ''' TBA001 and one from TBA001M, reusing a single DataTable.
    ''' </summary>
    Sub sub_OpenMain()
        Dim objTable As New DataTable
        Dim SelectStr As String
        PubDBType = fun_get_dbType(Cn.ConnectionString)
        Try
            ' The first query takes only the first row; the fields it would fill keep their
            ' defaults if TBA001 is empty.
            SelectStr = " select C11,C15,C19,C20,C21,C22,C24,C36"
            SelectStr = SelectStr & ",C701,C703,C708" '不足處理,帳收沖銷輸入,付現設定
            SelectStr = SelectStr & ",C714,C719" '銷貨提款設定
            SelectStr = SelectStr & ",C720,C721,C722,C723,C724,C730" '消費停頓
            SelectStr = SelectStr & ",C762 from TBA001 "
            objCmd.CommandText = SelectStr
            objAdapt.SelectCommand = objCmd
            objAdapt.Fill(objTable)
            If objTable.Rows.Count > 0 Then
                PuC11 = objTable.Rows(0)("C11") & ""
                ' Example: C11 = "2" gives intRound = 2; a blank or non-numeric C11 gives 0.
                If IsNumeric(PuC11) Then
                    intRound = Convert.ToInt32(PuC11)
                Else
                    intRound = 0
                End If
                PuC15 = objTable.Rows(0)("C15") & ""
                PuC19 = objTable.Rows(0)("C19") & ""
                PuC20 = objTable.Rows(0)("C20") & ""
                PuC21 = objTable.Rows(0)("C21") & ""
                PuC22 = objTable.Rows(0)("C22") & ""
                PuC24 = objTable.Rows(0)("C24") & ""
                PuC36 = objTable.Rows(0)("C36") & ""
                PuC701 = objTable.Rows(0)("C701") & ""
                PuC703 = objTable.Rows(0)("C703") & ""
                PuC708 = objTable.Rows(0)("C708") & ""
                PuC714 = objTable.Rows(0)("C714") & ""
                PuC719 = objTable.Rows(0)("C719") & ""
                PuC720 = objTable.Rows(0)("C720") & ""
                PuC721 = objTable.Rows(0)("C721") & ""
                PuC722 = objTable.Rows(0)("C722") & ""
                PuC723 = objTable.Rows(0)("C723") & ""
                PuC724 = objTable.Rows(0)("C724") & ""
                PuC730 = objTable.Rows(0)("C730") & ""
                PuC762 = objTable.Rows(0)("C762") & ""
            End If
            objTable.Clear()
            ' Reset removes the TBA001 columns as well as the rows, so the later Fill of TBA001M
            ' builds its own schema in the same table.
            objTable.Reset()
            ' When the stored width counts as zero, it is derived from the code of the first row
            ' in TBA011.
            If CDBL_X(PuC730) = 0 Then
                Dim sbSelectStr As String
                Dim s_str As String = ""
                sbSelectStr = ""
                s_str = "select top 1 A01 from TBA011"
                objCmd.CommandText = s_str
                ' ExecuteScalar returns Nothing when there is no row; & "" turns that into "",
                ' which gives a width of 0.
                sbSelectStr = Trim(objCmd.ExecuteScalar & "")
                ' Example: a first A01 of "0000123" sets PuC730 to "7", because the Integer length
                ' is stored as text.
                PuC730 = sbSelectStr.Length
            End If

            ' The second query loads the TBA001M settings and account codes; only the first row is
            ' used.
            SelectStr = " select C791,"
            SelectStr = SelectStr & "C820,C821,C822,C823,C824,C825,C826,C827,C828,C829,"
            SelectStr = SelectStr & "C830,C831,C832,C833,C834,C835,C836,C837,C838,C839,"
            SelectStr = SelectStr & "C840,C841,C842,C845,"
            SelectStr = SelectStr & "C850,C851,C852,C853,C854,C855,C856,C857,C858,C859,"
            SelectStr = SelectStr & "C860"
            SelectStr = SelectStr & ",C861,C862,C863,C864,C865,C866,C867,C868,C869"
            SelectStr = SelectStr & ",C870,C871"
            SelectStr = SelectStr & ",C883"
            SelectStr = SelectStr & ",C933,C934,C935"
            SelectStr = SelectStr & ",C950"
            SelectStr = SelectStr & ",C945"
            SelectStr = SelectStr & ",C957"
            SelectStr = SelectStr & " from TBA001M "
            objCmd.CommandText = SelectStr
            objAdapt.SelectCommand = objCmd
            objAdapt.Fill(objTable)
            If objTable.Rows.Count > 0 Then
                ' Unlike the TBA001 block, every value here is trimmed before it is stored.
                PuC791 = Trim(objTable.Rows(0)("C791") & "")
                puAC_Ce_銷貨收入 = Trim(objTable.Rows(0)("C821") & "")  'TBA001M.C821(nvarchar 5)
                puAC_Ce_營業稅額 = Trim(objTable.Rows(0)("C822") & "")  'TBA001M.C822(nvarchar 5)
                puAC_Ce_儲值 = Trim(objTable.Rows(0)("C823") & "")  'TBA001M.C823(nvarchar 5)
                puAC_Ce_卡券 = Trim(objTable.Rows(0)("C824") & "")  'TBA001M.C824(nvarchar 5)
                puAC_Ce_儲值回饋 = Trim(objTable.Rows(0)("C825") & "")  'TBA001M.C825(nvarchar 5)
                puAC_Ce_消費回饋 = Trim(objTable.Rows(0)("C826") & "")   'TBA001M.C826(nvarchar 5)
                puAC_Ce_訂金 = Trim(objTable.Rows(0)("C827") & "")   'TBA001M.C827(nvarchar 5)
                puAC_Ce_銷貨退回 = Trim(objTable.Rows(0)("C828") & "") 'TBA001M.C828(nvarchar 5)
                puAC_Ce_服務收入 = Trim(objTable.Rows(0)("C829") & "") 'TBA001M.C829(nvarchar 5)
                puAC_Ce_運費收入 = Trim(objTable.Rows(0)("C830") & "") 'TBA001M.C830(nvarchar 5)
                puAC_Ce_銷貨折扣 = Trim(objTable.Rows(0)("C831") & "")   'TBA001M.C831(nvarchar 5)
                puAC_Ce_應收帳款 = Trim(objTable.Rows(0)("C832") & "")   'TBA001M.C832(nvarchar 5)
                puAC_Ce_應付帳款 = Trim(objTable.Rows(0)("C833") & "")   'TBA001M.C833(nvarchar 5)
                puAC_Ce_進貨費用 = Trim(objTable.Rows(0)("C834") & "")   'TBA001M.C834(nvarchar 5)
                puAC_Ce_進貨其他費用 = Trim(objTable.Rows(0)("C835") & "")   'TBA001M.C835(nvarchar 5)
                puAC_Ce_進項稅額 = Trim(objTable.Rows(0)("C851") & "")  'TBA001M.C851(nvarchar 5)
                puAC_Ce_進貨折扣 = Trim(objTable.Rows(0)("C852") & "") 'TBA001M.C852(nvarchar 5)
                puAC_Ce_進貨退回 = Trim(objTable.Rows(0)("C853") & "") 'TBA001M.C853(nvarchar 5)
                puAC_Ce_進貨折讓 = Trim(objTable.Rows(0)("C854") & "") 'TBA001M.C854(nvarchar 5)
                puAC_Ce_銷貨運費 = Trim(objTable.Rows(0)("C855") & "") 'TBA001M.C855(nvarchar 5)
                puAC_Ce_整批收款_認列營業支出 = Trim(objTable.Rows(0)("C856") & "") 'TBA001M.C856(nvarchar 5)
                puAC_Ce_整批付款_認列其他收入 = Trim(objTable.Rows(0)("C857") & "") 'TBA001M.C857(nvarchar 5)
                puAC_Ce_應收票據 = Trim(objTable.Rows(0)("C858") & "")    'TBA001M.C858(nvarchar 5)
                puAC_Ce_應付票據 = Trim(objTable.Rows(0)("C859") & "")    'TBA001M.C859(nvarchar 5)
                puAC_Ce_採購預付 = Trim(objTable.Rows(0)("C860") & "")    'TBA001M.C860(nvarchar 5)
                puAC_Ce_銷退運費 = Trim(objTable.Rows(0)("C861") & "")    'TBA001M.C861(nvarchar 5)
                puAC_Ce_現金 = Trim(objTable.Rows(0)("C862") & "")
                puAC_Ce_零用金 = Trim(objTable.Rows(0)("C863") & "")
                puAC_Ce_應付費用 = Trim(objTable.Rows(0)("C864") & "")    'TBA001M.C864(nvarchar 5)
                puAC_Ce_整批付款_匯款手續費 = Trim(objTable.Rows(0)("C865") & "")   'TBA001M.C865(nvarchar 5)
                puAC_Ce_產品出庫費用C866 = Trim(objTable.Rows(0)("C866") & "")   'TBA001M.C866(nvarchar 5)
                puAC_Ce_產品出庫費用C867 = Trim(objTable.Rows(0)("C867") & "")   'TBA001M.C867(nvarchar 5)
                puAC_Ce_產品出庫費用C868 = Trim(objTable.Rows(0)("C868") & "")   'TBA001M.C868(nvarchar 5)
                puAC_Ce_預付貨款 = Trim(objTable.Rows(0)("C869") & "")  'TBA001M.C869(nvarchar 5)
                puAC_Ce_預收貨款 = Trim(objTable.Rows(0)("C870") & "")  'TBA001M.C870(nvarchar 5)
                puAC_Ce_租借單押金 = Trim(objTable.Rows(0)("C933") & "") 'TBA001M.C933(nvarchar 5)
                puAC_Ce_租借單押金折抵 = Trim(objTable.Rows(0)("C934") & "") 'TBA001M.C934(nvarchar 5)
                puAC_Ce_銷貨折扣_抵扣積點 = Trim(objTable.Rows(0)("C935") & "")
                PuC836 = Trim(objTable.Rows(0)("C836") & "")   'TBA001M.C836(nvarchar  1)
                PuC845 = Trim(objTable.Rows(0)("C845") & "")   'TBA001M.C845(nvarchar  1)
                PuC871 = Trim(objTable.Rows(0)("C871") & "")   'TBA001M.C871(nvarchar  1)
                PuC871 = "A"
                PuC841 = Trim(objTable.Rows(0)("C841") & "")   'TBA001M.C841(nvarchar  1)'手續費 C~D計算基礎
                PuC842 = Trim(objTable.Rows(0)("C842") & "")   'TBA001M.C842(nvarchar  1)'手續費(MD000)設定
                ' Either setting equal to "A" is enough to turn the flag on.
                If PuC841 = "A" Or PuC842 = "A" Then
                    PubleB5GS = True
                End If
                PuC883 = Trim(objTable.Rows(0)("C883") & "")
                ' C950 is not trimmed here; IsNumeric still accepts a number with surrounding
                ' spaces.
                puC950 = objTable.Rows(0)("C950") & ""
                If IsNumeric(puC950) Then
                    ' Example: C950 = "2" gives 2. If C950 is blank, the amount rounding falls
                    ' back to the value taken from C11.
                    intRound_金額 = Convert.ToInt32(puC950)
                Else
                    intRound_金額 = intRound
                End If
                puC945 = Trim(objTable.Rows(0)("C945") & "")
                PuC957 = Trim(objTable.Rows(0)("C957") & "")
            End If
            objTable.Clear()
            objTable.Reset()
        Catch ex As Exception ' catch error message
        Finally
            ' Runs after both the normal path and the swallowed-exception path, so the table is
            ' always released.
            objTable.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Works through the command and adapter of DB, not those of this instance. A table is always
    ''' returned, possibly empty. Success is shown only by ErrMessage staying "".
    ''' </summary>
    Function GetDataTable(ByRef DB As ClassDB, ByVal byTSQL As String, ByRef ErrMessage As String) As DataTable
        Dim DbTemp As New DataTable
        ErrMessage = ""
        Try
            DB.objCmd.CommandText = byTSQL
            DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(DbTemp)
        Catch ex As Exception
            ErrMessage = Err.Description  '錯誤訊息
        End Try
        Return DbTemp
    End Function


    ''' <summary>
    ''' For ACCESS, it first tries ExecuteScalar; if that throws, it retries through GetDataTable
    ''' and takes the first column of the first row. Any failure on that path yields "". For other
    ''' database types, exceptions reach the caller.
    ''' </summary>
    Function GetData(ByRef DB As ClassDB, ByVal rStr As String, Optional ByVal sleep1 As Boolean = False) As String
        Dim rtnStr As String = ""
        If fun_get_dbType(DB.Cn.ConnectionString) = "ACCESS" Then
            Try
                DB.objCmd.CommandText = rStr
                ' & "" turns a Nothing or DBNull result into "". This path does not trim, while
                ' the fallback path does.
                rtnStr = DB.objCmd.ExecuteScalar & ""
            Catch ex As Exception
                Dim rMsg As String = ""
                Dim objTable As New DataTable
                objTable = DB.GetDataTable(DB, rStr, rMsg)
                If rMsg.Trim = "" Then
                    If objTable.Rows.Count > 0 Then
                        ' Example: if the fallback returns a first cell of " 12 ", the result is
                        ' "12".
                        rtnStr = Trim(objTable.Rows(0).Item(0) & "")
                    Else
                        rtnStr = ""
                    End If
                Else
                    rtnStr = ""
                End If
            End Try
        Else
            DB.objCmd.CommandText = rStr
            rtnStr = DB.objCmd.ExecuteScalar & ""
        End If
        If rtnStr Is Nothing Then
            rtnStr = ""
        End If
        Return rtnStr
    End Function
    ''' <summary>
    ''' Has the same result as the non-ACCESS branch of GetData for every type: any exception goes
    ''' straight to the caller.
    ''' </summary>
    Function GetDataNotTry(ByRef DB As ClassDB, ByVal rStr As String) As String
        Dim rtnStr As String = ""
        If fun_get_dbType(DB.Cn.ConnectionString) = "ACCESS" Then
            DB.objCmd.CommandText = rStr
            rtnStr = DB.objCmd.ExecuteScalar & ""
        Else
            DB.objCmd.CommandText = rStr
            rtnStr = DB.objCmd.ExecuteScalar & ""
        End If
        If rtnStr Is Nothing Then
            rtnStr += ""
        End If
        Return rtnStr
    End Function
    ''' <summary>
    ''' Numeric mode returns RoundS of the value to intRound decimals without quotes, or "0" when
    ''' the value is not numeric. Text mode replaces single quotes with spaces, trims the value and
    ''' wraps it in quotes, adding an N prefix for MSSQL when Sqlchack_NCHAR returns True. Example:
    ''' "O'Neil " becomes 'O Neil'.
    ''' </summary>
    Function sqlstr(ByVal cRValue As Object, Optional ByVal BooIsnumeric As Boolean = False)
        Dim [cStr] As String = ""
        ' Turns Nothing into "" so the late-bound Trim calls below have a string to work on.
        cRValue = cRValue & ""
        If BooIsnumeric Then
            If IsNumeric(Trim(cRValue)) Then
                [cStr] = RoundS(cRValue, intRound)
            Else
                [cStr] = "0"
            End If
        Else
            If cRValue.Trim <> "" Then
                cRValue = Replace(Trim(cRValue), "'", " ")
            End If
            Select Case PubDBType
                Case "ACCESS"
                    [cStr] = "'" & Trim(cRValue) & "'"
                Case "MSSQL"
                    If Sqlchack_NCHAR(cRValue) = True Then
                        [cStr] = "N'" & Trim(cRValue) & "'"
                    Else
                        [cStr] = "'" & Trim(cRValue) & "'"
                    End If
            End Select
        End If

        Return [cStr]
    End Function

    ''' <summary>
    ''' Wraps Fun_Days.NumberMY. It returns True with refNumber set, or False with referrmsg filled.
    ''' A blank number counts as a failure.
    ''' </summary>
    Function Get_NumberMY(ByRef DB As ClassDB, ByVal pTable As String, ByVal pField As String, ByRef refNumber As String, ByRef referrmsg As String, Optional s_OpDay As String = "", Optional s_OpCode6 As Boolean = False) As Boolean
        refNumber = ""
        referrmsg = ""
        Dim s_Number As String = ""
        Try
            s_Number = Fun_Days.NumberMY(DB, pTable, pField, s_OpDay, s_OpCode6)
            If s_Number.Trim = "" Then
                Err.Description = "單號取得錯誤!!請重新執行!!"
                ' Raising jumps to the Catch, which passes Err.Description back through referrmsg.
                Err.Raise(1)
            Else
                refNumber = s_Number
            End If
            Return True
        Catch ex As Exception
            referrmsg = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Produces the next customer code from TBA037. If no code is found it starts at "00001".
    ''' Otherwise it takes up to the last 12 characters, adds one and calls AddZero with the
    ''' original length. Example: "00042" gives 43, which is passed with width 5.
    ''' </summary>
    Function Get_CuestNumber(ByRef DB As ClassDB, ByRef ref_s_cuid As String, ByRef referrmsg As String) As Boolean
        Dim iSQL As String = ""
        Dim s As String = ""
        ref_s_cuid = ""
        referrmsg = ""
        Try
            iSQL = "select Top 1 A01 from TBA037 where 1=1 and " & fun_TQL.Ft_Isnumeric(DB, "A01", True)
            ' Left-pads the last 12 characters with zeros so that text order matches numeric
            ' order. Example: "9" becomes 000000000009 and "10" becomes 000000000010, so "10"
            ' ranks higher.
            iSQL = iSQL & " order by right('000000000000'+rtrim(right(A01,12)),12) desc"
            s = DB.GetData(DB, iSQL)
            If s.Trim = "" Then
                s = "00001"
            Else
                Dim M_LNG_NUMBER As Integer
                Dim LI_LEN As Integer = 12
                Dim LI_REDUCE As Integer = 0
                M_LNG_NUMBER = s.Trim.Length
                ' CDbl throws on text that is not numeric. The Catch then returns False with the
                ' message in referrmsg.
                s = Fun_Days.AddZero(CStr(CDbl(Microsoft.VisualBasic.Right(s.Trim, LI_LEN - LI_REDUCE)) + 1), M_LNG_NUMBER - LI_REDUCE)
            End If
            ref_s_cuid = s
            Return True
        Catch ex As Exception
            referrmsg = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same scheme as Get_CuestNumber, applied to TBA011 rows where C17 is blank and using PuC730
    ''' as the width. If no code is found it starts at "0000001". CInt of a PuC730 that is not
    ''' numeric throws and is reported through referrmsg.
    ''' </summary>
    Function Get_ItemNumber(ByRef DB As ClassDB, ByRef ref_s_ItemNumber As String, ByRef referrmsg As String) As Boolean
        Dim iSQL As String
        Dim s2 As String
        Dim s3 As String
        Try
            referrmsg = ""
            ref_s_ItemNumber = ""
            iSQL = ""
            s2 = ""
            s3 = ""
            iSQL = " select Top 1 A01 from TBA011 where C17='' and  " & fun_TQL.Ft_Isnumeric(DB, "A01", True)
            ' Sorts on the last PuC730 characters, left-padded to that width, so the numerically
            ' highest code comes first.
            iSQL = iSQL + " order by right('" + Fun_Print.SpaceFlag(CInt(DB.PuC730), 0, "0") + "'+rtrim(right(A01," + CStr(CInt(DB.PuC730)) + "))," + CStr(CInt(DB.PuC730)) + ") desc"
            s2 = DB.GetData(DB, iSQL)
            If s2.Trim = "" Then
                s3 = "0000001"
            Else
                Dim M_LNG_NUMBER As Integer
                Dim LI_LEN As Integer = CInt(DB.PuC730)
                Dim LI_REDUCE As Integer = 0
                M_LNG_NUMBER = s2.Trim.Length
                ' Example: with PuC730 = "7" and a top code of "0000123", Right gives 123, plus
                ' one is 124, and AddZero receives width 7.
                s3 = (Fun_Days.AddZero(CStr(CDbl(Microsoft.VisualBasic.Right(s2.Trim, LI_LEN - LI_REDUCE)) + 1), M_LNG_NUMBER - LI_REDUCE)).ToString
            End If
            ' A blank result is turned into an error with a message, so callers never get True
            ' with an empty code.
            If Trim(s3) = "" Then
                Err.Description = "商品代碼,自動編碼失敗。"
                Err.Raise(1)
            End If
            ref_s_ItemNumber = Trim(s3)
            Return True
        Catch ex As Exception
            referrmsg = Err.Description
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A general next-number helper. It reads the highest value of colname, adds one using Int64
    ''' when the value is numeric, and calls AddZero with strcount. A blank or non-numeric top value
    ''' restarts at "1". Errors return "" and set referrmsg.
    ''' </summary>
    Function Get_Number(ByVal tbname As String, ByVal colname As String, ByVal strcount As Integer, ByRef DB As ClassDB, ByRef referrmsg As String) As String
        Dim sbSelectStr As String = ""
        Dim s_str As String = ""
        Dim retStr As String = ""
        referrmsg = ""
        Try
            ' On a text column the descending sort compares characters, so "9" ranks above "10"
            ' unless all values have the same length.
            sbSelectStr = "select top 1 " & colname & " from " & tbname & " order by " & colname & " desc"
            'GetData 執行Select 指令...
            s_str = DB.GetData(DB, sbSelectStr)
            If s_str = "" Then
                retStr = AddZero("1", strcount)
            ElseIf IsNumeric(s_str) Then
                ' Example: a top value of "0099" with strcount 4 gives 100, which is passed to
                ' AddZero as "100".
                Dim s_lng As Long = Convert.ToInt64(s_str) + 1
                retStr = AddZero(s_lng.ToString, strcount)
            Else
                retStr = AddZero("1", strcount)
            End If
            Return retStr
        Catch ex As Exception
            referrmsg = Err.Description
            Return ""
        End Try
    End Function
End Class
