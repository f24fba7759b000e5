' Builds the SQL that expands combination products on a detail table into their component rows,
' and checks that a list of item codes holds no combination product. The check parses a quoted,
' comma-separated code list with the private splitter, re-quotes each code through DB.sqlstr and
' looks for a TBA011 row with a filled C51. The expand routine reads TBA011 and the component
' tables TBA011GRSA and TBA011GRIT through DB's command and adapter. It does not run its INSERT
' statements; it only appends them to a caller-supplied StringBuilder. Row counters for the two
' component tables are passed ByRef, so numbering carries on across calls.
Imports System.Collections.Generic

Module fun_App5
    ''' <summary>
    ''' Comma-joined column names, in order, for the TBB009L, TBB010L, TBB011L and TBB011LGR tables.
    ''' The TBB011 lists match the column list of the TBB011 inserts below, and the TBB010L list
    ''' matches the TBB010 inserts.
    ''' </summary>
    Public Const pubTBB009L_Hand As String = "A01,A02,C01,C02,C03,C04,C05,C10,C11,C12,C13,C14,C15,C23,C24,C25,C26,C27,C30,C31,C32,C33,C34,C35,C36,C37,C38,C39,C40,C41,C42,C43,C44,C45,C46,C47,C48,C49,C50,C51,C52,C53,C54,C55,C56,C57,C58,C59,C60,C61,C62,C63,C64,C65,C66,C67,C68,C69,C70,C71,C72,C73,C74,C75,C76,C77,C78,C79,C80,C81,C82,C83,C84,C85,C86,C87,C88,C89,C90,C91,C92,C93"
    Public Const pubTBB010L_Hand As String = "A01,A02,A03,C01,C02,C03,C04,C05,C07,C09,C10,C11,C12,C13,C14,C15,C17,C18,C19,C20,C21,C22,C23,C24"
    Public Const pubTBB011L_Hand As String = "A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C10,C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,C23,C24,C25"
    Public Const pubTBB011LGR_Hand As String = "A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C10,C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,C23,C24,C25"
    '--------------------------------------------------------------------------------
    '--組合商品明細 商品不可以有組合商品
    '          A01               A02               A03              C01               C02
    '商品編號 TEXT NOT NULL 組合商品編號 TEXT NOT NULL 序號 INT NOT NULL 明細商品編號 TEXT 數量  NUMBER 
    'C03                 C04              C05               C06               C07                 C08
    '售價 NUMBER 金額 NUMBER 固定金額 TEXT Y 是N否 Null 組合判斷 TEXT  參考其他售價 TEXT N 0不可 1為售價 空白不動 Null Null 
    'C09                   C10                C11                C12                C13               C14
    'Null 贈送方式  TEXT 0 無 1 額滿贈送 2疊次贈送 順序0無 1起始次 2持續次 3不計次 功能扣回 TEXT 0 1 起始  2持續 3不計 Null Null 是否為組合商品判斷(Y/N) Null Null 
    'C15                C16                C17                C18              C19               C20                C21                  C22
    'Null Null 促銷數量 NUMBER 折次太多 Null 0咖啡 1飲品 Null 販賣單位(1.包、2.個、3.瓶) 按KEY方式(0.鍵盤 1.掃描) Null 
    'C23                 C24                C25
    'Null 是否為贈品 TEXT 0 不可點贈 1可點贈 可退換贈 Null Null 
    '--------------------------------------------------------------------------------
    Public Function fun_chackItemNotGRItem(ByRef DB As ClassDB, ByVal ByValue As String) As String
        ' Returns an empty string when no code in ByValue belongs to a TBA011 product with a
        ' non-blank C51. Otherwise it returns an error message ending in that product's A01 and
        ' C01. Blank input, and input that parses to no codes, skips the query and returns empty.
        Dim cSql, cR As String
        Try
            '檢查商品是否已建立組合做為主商品
            If ByValue.Trim <> "" Then
                Dim lstIn As New List(Of String)
                ' Codes may arrive quoted or bare. For example, N'A01', B02 parses to A01 and B02,
                ' and each is quoted again by DB.sqlstr before it joins the IN list.
                For Each cItem As String In fun_SplitInList(ByValue)
                    lstIn.Add(DB.sqlstr(cItem, False))
                Next
                If lstIn.Count > 0 Then
                    ' TOP 1 is enough because only the first offending product is reported, as its
                    ' A01 and C01 joined by a space.
                    cSql = " Select TOP 1 A01+' '+C01 from TBA011 where C51<>'' "
                    cSql &= " and A01 in (" & String.Join(",", lstIn.ToArray()) & ")"
                    cR = DB.GetData(DB, cSql, False).Trim
                    If cR.Trim <> "" Then
                        ' The message is set before raising so the Catch can hand it back. Any
                        ' other exception in the Try, such as a failing query, also ends in the
                        ' Catch.
                        Err.Description = "商品不可有組合商品,無法處理更新。" & vbCrLf & vbCrLf & cR
                        Err.Raise(1)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Callers can tell success from failure only by whether this string is empty.
            fun_chackItemNotGRItem = Err.Description
            Exit Function
        End Try
        Return "" '正確則不傳回任何值
    End Function
    ''' <summary>
    ''' Splits a comma list whose items may be SQL-style literals. For example, N'A''1', B2 ,,''
    ''' yields A'1, B2 and an empty string. The empty entry between the two commas is dropped
    ''' because nothing opened a value there.
    ''' </summary>
    Private Function fun_SplitInList(ByVal cList As String) As List(Of String)
        Dim lst As New List(Of String)
        Dim sbV As New Text.StringBuilder
        Dim inQ As Boolean = False
        Dim hasV As Boolean = False
        Dim i As Integer = 0
        ' Walks the string one character at a time, because a quote pair may consume two
        ' characters in one step.
        Do While i < cList.Length
            Dim ch As Char = cList(i)
            If inQ Then
                If ch = "'"c Then
                    ' A doubled quote inside a quoted value stands for one literal quote, and the
                    ' extra character is skipped.
                    If i + 1 < cList.Length AndAlso cList(i + 1) = "'"c Then
                        sbV.Append("'"c)
                        i += 1
                    Else
                        ' A single quote ends the quoted part, but the value stays open until the
                        ' next comma or the end of the string.
                        inQ = False
                    End If
                Else
                    sbV.Append(ch)
                End If
            ElseIf ch = "'"c Then
                ' hasV is set on the opening quote, so an empty quoted item still produces an
                ' entry.
                inQ = True
                hasV = True
            ElseIf ch = ","c Then
                ' A comma closes the current value. Runs of commas with no characters between them
                ' add nothing.
                If hasV Then lst.Add(sbV.ToString())
                sbV.Length = 0
                hasV = False
            ElseIf Char.IsWhiteSpace(ch) Then
            ElseIf (ch = "N"c OrElse ch = "n"c) AndAlso Not hasV AndAlso i + 1 < cList.Length AndAlso cList(i + 1) = "'"c Then
            Else
                ' Whitespace outside quotes is dropped, even in the middle of a bare value. An N
                ' or n directly before an opening quote, at the start of a value, is skipped as a
                ' prefix. Every other character joins the value.
                sbV.Append(ch)
                hasV = True
            End If
            i += 1
        Loop
        ' Emits the last value. An unterminated quote keeps everything after it as part of that
        ' value.
        If hasV Then lst.Add(sbV.ToString())
        Return lst
    End Function
    '-------------------------------
    '---組合商品----[採購細項]
    Public Sub OrderIn_DtillUpdate_mydt4_ALL_TEST(ByRef DB As ClassDB, ByVal cTxA01 As String, ByVal cTxA02 As String, ByVal cTableGR As String, ByVal cTable10 As String, ByVal cTable11 As String, ByRef leUpData As Boolean, ByRef intSRow As Integer, ByRef intIRow As Integer, ByRef mydt4 As DataTable, ByRef sb As Text.StringBuilder)
        ' For each combination-product row of mydt4 (C01 code, C02 quantity, C04 amount), appends
        ' one header INSERT and INSERTs for every component. Amounts are scaled by quantity, or
        ' the amount is shared out over the components. leUpData becomes True once any row is
        ' expanded.
        Dim cSql, cA02, cA03, cA04, cA05 As String
        Dim nC02, nC04, nC04_2, nC02_2 As Double
        ' dt7 receives TBA011GRSA components and dt8 receives TBA011GRIT components, each filled
        ' fresh for every mydt4 row.
        Dim dt7, dt8 As New DataTable
        Dim dt11N As DataTable = New DataTable
        Dim TBB011GR, TBB011GRtmp, TBB011N, TBB011Ntmp, TBB010, TBB010tmp As String
        ' Table names are the fixed prefixes plus the caller's suffixes. Only the Temp names are
        ' written here, and each passes through fun_TQL.Ft_Tb for DB.PubDBType.
        TBB011GR = "TBB011" & cTableGR
        TBB011GRtmp = "TBB011" & cTableGR & "Temp"
        TBB011N = "TBB011" & cTable11
        TBB011Ntmp = "TBB011" & cTable11 & "Temp"
        TBB010 = "TBB010" & cTable10

        TBB010tmp = "TBB010" & cTable10 & "Temp"

        ' Header rows are numbered from 1 in each call, while intSRow and intIRow continue from
        ' the caller's values.
        Dim intIA03 As Integer = 1
        Dim I As Integer
        Dim R As Integer
        Dim J As Integer
        With mydt4
            For I = 0 To .Rows.Count - 1
                '判斷是否為組合商品[不為Y不作動]
                If Fun_Days.Trim(.Rows(I)("C01") & "") = "" Then GoTo No_GRItem2
                '判斷數量為0 不作動
                If Not IsNumeric(.Rows(I)("C02") & "") Then GoTo No_GRItem2
                ' Rows with a blank C01, or a C02 quantity that is non-numeric or not above zero,
                ' jump to the end of the loop without inserting or advancing any counter.
                If Convert.ToDouble(.Rows(I)("C02") & "") <= 0 Then GoTo No_GRItem2

                ' The header row keeps the row's quantity, amounts and C13 and C18 as given. The
                ' flags C14 to C16, C24 and C25 are forced to zero.
                cSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, TBB011GRtmp) & " (A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C10,C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,C23,C24,C25) values ("
                cSql &= DB.sqlstr(cTxA01, False) & ","
                cSql &= DB.sqlstr(cTxA02, False) & ","
                cSql &= DB.sqlstr(intIA03, True) & "," 'A03
                cSql &= DB.sqlstr(.Rows(I)("C01") & "", False) & ","
                cSql &= DB.sqlstr(.Rows(I)("C02") & "", True) & ","
                cSql &= DB.sqlstr(.Rows(I)("C03") & "", True) & ","
                cSql &= DB.sqlstr(.Rows(I)("C04") & "", True) & ","
                cSql &= DB.sqlstr(.Rows(I)("C05") & "", False) & ","
                cSql &= DB.sqlstr(.Rows(I)("C06") & "", True) & ","
                cSql &= DB.sqlstr("", False) & "," 'C07
                cSql &= DB.sqlstr("", False) & "," 'C08
                cSql &= DB.sqlstr("", False) & "," 'C10
                cSql &= DB.sqlstr("", False) & "," 'C11
                cSql &= DB.sqlstr("", False) & "," 'C12
                cSql &= DB.sqlstr(.Rows(I)("C13") & "", False) & ","
                cSql &= DB.sqlstr("0", True) & "," 'C14
                cSql &= DB.sqlstr("0", True) & "," 'C15
                cSql &= DB.sqlstr("0", True) & "," 'C16
                ' C17 repeats the combination code so the header can be matched to the component
                ' rows, which carry the same code in C24 and C17.
                cSql &= DB.sqlstr(.Rows(I)("C01") & "", False) & "," 'C17
                cSql &= String.Format("{0},", DB.sqlstr(.Rows(I)("C18") & "", False)) 'C18
                cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C19
                cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C20
                cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C21
                ' C22 is copied only when mydt4 has such a column; otherwise it is written blank.
                If mydt4.Columns.IndexOf("C22") > 0 Then
                    cSql &= String.Format("{0},", DB.sqlstr(.Rows(I)("C22") & "", False)) 'C22
                Else
                    cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C22
                End If
                cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C23
                cSql &= String.Format("{0},", DB.sqlstr("0", True)) 'C24
                cSql &= String.Format("{0})", DB.sqlstr("0", True)) 'C25
                ' Statements are collected in sb for the caller to run; nothing is inserted here.
                sb.AppendLine(cSql)
                ' cA02 is the combination code, nC02 the quantity, cA03 the row amount, and cA05
                ' the row's C05 flag copied into every component.
                cA02 = .Rows(I)("C01") & "" '組合商品來源
                nC02 = Convert.ToDouble(.Rows(I)("C02") & "")
                cA03 = .Rows(I)("C04") & ""
                cA05 = .Rows(I)("C05")
                '取處理的數量 1-
                cSql = " select C01,C09 from TBA011 where 1=1 "
                cSql &= String.Format(" and A01={0}", DB.sqlstr(cA02, False))
                ' Reads C09 of the combination product from TBA011. Row 0 is read directly, so the
                ' code must exist there.
                DB.objCmd.CommandText = cSql
                DB.objAdapt.SelectCommand = DB.objCmd
                DB.objAdapt.Fill(dt11N)
                ' A non-numeric C09 is treated as 0, which later sends the row to the zero-price
                ' allocation.
                If Not IsNumeric(dt11N.Rows(0)("C09")) Then
                    cA04 = "0"
                Else
                    cA04 = dt11N.Rows(0)("C09")
                End If
                If Not IsNumeric(cA03) Then cA03 = "0"
                ' Only the rows are cleared. The two-column schema is reused on the next pass.
                dt11N.Clear()
                '相等直接
                If cA04 = cA03 / nC02 Then
                    ' Components listed in TBA011GRSA become TBB010 temp rows.
                    cSql = " Select b.A01 as Code,b.C01 as DillCode,"
                    cSql &= " b.C02 as Qty,b.C03 as QAmt ,b.C04 as Amt "
                    cSql &= " from TBA011 a "
                    cSql &= " inner join TBA011GRSA b on a.A01=b.A01 "
                    cSql &= " where a.C51='Y'"
                    cSql &= String.Format(" and a.A01={0}", DB.sqlstr(cA02, False))
                    DB.objCmd.CommandText = cSql
                    DB.objAdapt.SelectCommand = DB.objCmd
                    DB.objAdapt.Fill(dt7)
                    For R = 0 To dt7.Rows.Count - 1
                        '組合細項資料
                        cSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, TBB010tmp) & " (A01,A02,A03,C01,C02,C03,C04,C05,C07,C09,C10,C11,C12,C13,C14,C15,C17,C18,C19,C20,C21,C22,C23,C24 ) values ("
                        cSql &= DB.sqlstr(cTxA01, False) & ","
                        cSql &= DB.sqlstr(cTxA02, False) & ","
                        ' Each component line takes the next value of the shared intSRow counter.
                        cSql &= DB.sqlstr(intSRow, True) & ","
                        cSql &= DB.sqlstr(dt7.Rows(R)("DillCode") & "", False) & ","
                        cSql &= DB.sqlstr(dt7.Rows(R)("QAmt") & "", True) & ","
                        '---組合商品明細內的售價計算[買一送一]
                        cSql &= DB.sqlstr(Fun_Days.RoundS(dt7.Rows(R)("Amt") * nC02, DB.intRound), True) & ","  'C03
                        cSql &= DB.sqlstr(cA05, False) & "," 'C04 (Y固定售價，只能出現在主商品)
                        cSql &= DB.sqlstr("", False) & "," 'C05
                        cSql &= DB.sqlstr(mydt4.Rows(I)("C06"), True) & "," 'C07
                        cSql &= DB.sqlstr("", False) & "," 'C09
                        cSql &= DB.sqlstr("", False) & "," 'C10 折次帶入贈送次數
                        cSql &= DB.sqlstr("", False) & "," 'C11 順序
                        cSql &= DB.sqlstr("", False) & "," 'C12
                        cSql &= DB.sqlstr("", False) & "," 'C13
                        cSql &= DB.sqlstr("", False) & "," 'C14
                        cSql &= DB.sqlstr("", False) & "," 'C15
                        cSql &= DB.sqlstr("", False) & "," 'C17
                        cSql &= DB.sqlstr("", False) & "," 'C18
                        cSql &= DB.sqlstr("", False) & "," 'C19
                        cSql &= DB.sqlstr(mydt4.Rows(I)("C13") & "", False) & "," 'C20
                        cSql &= DB.sqlstr("0", True) & "," 'C21
                        ' Component quantity per combination times the ordered quantity. For
                        ' example, 2 per set times 3 sets gives 6.
                        cSql &= DB.sqlstr(Fun_Days.RoundS(dt7.Rows(R)("Qty") * nC02, DB.intRound), True) & "," 'C22
                        cSql &= DB.sqlstr("0", True) & "," 'C23
                        ' C24 records which combination the component came from.
                        cSql &= String.Format("{0})", DB.sqlstr(cA02, False)) 'C24
                        intSRow = intSRow + 1
                        sb.AppendLine(cSql)
                    Next
                    ' Reset also drops the schema, so the next Fill into dt7 builds its columns
                    ' anew from the second query.
                    dt7.Clear() : dt7.Reset()
                    cSql = " Select b.A01 as Code,b.C01 as DillCode,"
                    cSql &= "b.C02 as Qty,b.C03 as QAmt,b.C04 as Amt "
                    cSql &= " from TBA011 a"
                    ' Components listed in TBA011GRIT become TBB011 temp rows, numbered by
                    ' intIRow.
                    cSql &= " inner join TBA011GRIT b on a.A01=b.A01 "
                    cSql &= " where a.C51='Y'"
                    cSql &= String.Format(" and a.A01={0}", DB.sqlstr(cA02, False))
                    DB.objCmd.CommandText = cSql
                    DB.objAdapt.SelectCommand = DB.objCmd
                    DB.objAdapt.Fill(dt7)
                    For R = 0 To dt7.Rows.Count - 1
                        '組合細項資料
                        cSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, TBB011Ntmp) & " (A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C10,C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,C23,C24,C25 ) values ("
                        cSql &= DB.sqlstr(cTxA01, False) & ","
                        cSql &= DB.sqlstr(cTxA02, False) & ","
                        cSql &= DB.sqlstr(intIRow, True) & "," 'A03
                        cSql &= DB.sqlstr(dt7.Rows(R)("DillCode") & "", False) & ","
                        ' Quantity is scaled by the ordered quantity here, and so is C04 below.
                        ' C03 is copied unchanged.
                        cSql &= DB.sqlstr(Fun_Days.RoundS(dt7.Rows(R)("Qty") * nC02, DB.intRound), True) & "," 'C02  y 數量 * c02
                        cSql &= DB.sqlstr(dt7.Rows(R)("QAmt"), True) & "," 'C03
                        cSql &= DB.sqlstr(Fun_Days.RoundS(dt7.Rows(R)("Amt") * nC02, DB.intRound), True) & "," 'C04   y 數量 * C04  
                        cSql &= DB.sqlstr(cA05, False) & "," 'C05
                        cSql &= DB.sqlstr(mydt4.Rows(I)("C06"), True) & "," 'C06
                        cSql &= DB.sqlstr("", False) & "," 'C07
                        cSql &= DB.sqlstr("", False) & "," 'C08
                        cSql &= DB.sqlstr("", False) & "," 'C10
                        cSql &= DB.sqlstr("", False) & "," 'C11
                        cSql &= DB.sqlstr("", False) & "," 'C12
                        cSql &= DB.sqlstr(mydt4.Rows(I)("C13"), False) & "," 'C13
                        cSql &= DB.sqlstr("0", True) & "," 'C14
                        cSql &= DB.sqlstr("0", True) & "," 'C15
                        cSql &= DB.sqlstr("0", True) & "," 'C16
                        ' C17 holds the source combination code for these rows.
                        cSql &= String.Format("{0},", DB.sqlstr(cA02, False)) 'C17
                        cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C18
                        cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C19
                        cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C20
                        cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C21
                        cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C22
                        cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C23
                        cSql &= String.Format("{0},", DB.sqlstr("0", True)) 'C24
                        cSql &= String.Format("{0})", DB.sqlstr("0", True)) 'C25
                        sb.AppendLine(cSql)
                        intIRow = intIRow + 1
                    Next
                    dt7.Clear() : dt7.Reset()
                    ' Only an expanded row advances the header number and marks that data was
                    ' produced.
                    intIA03 = intIA03 + 1
                    leUpData = True
                Else
                    '用比例
                    nC04 = 0
                    nC04_2 = 0
                    nC02_2 = 0

                    ' nC04 holds the part of the row amount cA03 not yet given to any component.
                    ' It starts at the full amount.
                    nC04 = cA03
                    cSql = " Select b.A01 as Code,b.C01 as DillCode,"
                    cSql &= " b.C02 as Qty,"
                    cSql &= " b.C03 as QAmt,"
                    cSql &= " b.C04 as Amt "
                    cSql &= " from TBA011 a "
                    cSql &= " inner join TBA011GRSA b on a.A01=b.A01 "
                    cSql &= " where a.C51='Y'"
                    cSql &= String.Format(" and a.A01={0}", DB.sqlstr(cA02, False))
                    DB.objCmd.CommandText = cSql
                    DB.objAdapt.SelectCommand = DB.objCmd
                    ' Both component sets are loaded before allocating, because the remainder of
                    ' the amount is shared across dt7 and dt8 together.
                    DB.objAdapt.Fill(dt7)

                    cSql = " Select b.A01 as Code,b.C01 as DillCode,"
                    cSql &= " b.C02 as Qty,"
                    cSql &= " b.C03 as QAmt,"
                    cSql &= " b.C04 as Amt "
                    cSql &= " from TBA011 a"
                    cSql &= " inner join TBA011GRIT b on a.A01=b.A01 "
                    cSql &= " where a.C51='Y'"
                    cSql &= String.Format(" and a.A01={0}", DB.sqlstr(cA02, False))
                    DB.objCmd.CommandText = cSql
                    DB.objAdapt.SelectCommand = DB.objCmd
                    DB.objAdapt.Fill(dt8)

                    ' With a zero list price there is no ratio to use. The whole amount goes to
                    ' the first dt8 row, or to the first dt7 row when dt8 is empty, and every
                    ' other component gets 0. For example, amount 100 with two GRIT rows gives 100
                    ' and 0.
                    If cA04 = 0 Then
                        For J = 0 To dt8.Rows.Count - 1
                            If nC04 = 0 Then
                                dt8.Rows(J)("Amt") = 0
                                dt8.Rows(J)("Qty") = Fun_Days.RoundS(dt8.Rows(J)("Qty") * nC02, DB.intRound)
                            Else
                                dt8.Rows(J)("Amt") = nC04
                                nC04 = 0
                                dt8.Rows(J)("Qty") = Fun_Days.RoundS(dt8.Rows(J)("Qty") * nC02, DB.intRound)
                            End If
                        Next
                        For J = 0 To dt7.Rows.Count - 1
                            If nC04 = 0 Then
                                dt7.Rows(J)("Amt") = 0
                                dt7.Rows(J)("Qty") = Fun_Days.RoundS(dt7.Rows(J)("Qty") * nC02, DB.intRound)
                            Else
                                dt7.Rows(J)("Amt") = nC04
                                nC04 = 0
                                dt7.Rows(J)("Qty") = Fun_Days.RoundS(dt7.Rows(J)("Qty") * nC02, DB.intRound)
                            End If
                        Next
                    Else
                        ' Each component's share is its Amt divided by the list price, times the
                        ' row amount. For example, Amt 30 of a 90 list price, with amount 100,
                        ' gives 33.33 before rounding.
                        For J = 0 To dt7.Rows.Count - 1
                            nC04_2 = dt7.Rows(J)("Amt") / cA04
                            ' Shares are rounded with RoundS to 0 places, so their sum can miss
                            ' cA03 by the rounding.
                            nC02_2 = Fun_Days.RoundS(cA03 * nC04_2, 0)
                            dt7.Rows(J)("Amt") = nC02_2
                            dt7.Rows(J)("Qty") = Fun_Days.RoundS(dt7.Rows(J)("Qty") * nC02, DB.intRound)
                        Next
                        For J = 0 To dt8.Rows.Count - 1
                            nC04_2 = dt8.Rows(J)("Amt") / cA04
                            nC02_2 = Fun_Days.RoundS(cA03 * nC04_2, 0)
                            dt8.Rows(J)("Amt") = nC02_2
                            dt8.Rows(J)("Qty") = Fun_Days.RoundS(dt8.Rows(J)("Qty") * nC02, DB.intRound)
                        Next
                        ' Subtracts each dt7 share from the remaining amount. The last dt7 row
                        ' takes whatever is left only when dt8 is empty. For example, three shares
                        ' of 10/30 of 100 give 33, 33 and then 100-66 = 34.
                        For J = 0 To dt7.Rows.Count - 1
                            If J = dt7.Rows.Count - 1 Then
                                If dt8.Rows.Count = 0 Then
                                    dt7.Rows(J)("Amt") = nC04
                                    nC04 = 0
                                Else
                                    nC04 = nC04 - CDbl(dt7.Rows(J)("Amt"))
                                End If
                            Else
                                nC04 = nC04 - CDbl(dt7.Rows(J)("Amt"))
                            End If
                        Next
                        ' Otherwise the last dt8 row absorbs the remainder, so the inserted
                        ' amounts always add up to cA03.
                        For J = 0 To dt8.Rows.Count - 1
                            If J = dt8.Rows.Count - 1 Then
                                dt8.Rows(J)("Amt") = nC04
                                nC04 = 0
                            Else
                                nC04 = nC04 - CDbl(dt8.Rows(J)("Amt"))
                            End If
                        Next
                    End If
                    ' In this branch Amt and Qty were already adjusted in dt7, so they are written
                    ' as stored.
                    For J = 0 To dt7.Rows.Count - 1
                        '組合細項資料
                        cSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, TBB010tmp) & " (A01,A02,A03,C01,C02,C03,C04,C05,C07,C09,C10,C11,C12,C13,C14,C15,C17,C18,C19,C20,C21,C22,C23,C24 ) values ("
                        cSql &= DB.sqlstr(cTxA01, False) & ","
                        cSql &= DB.sqlstr(cTxA02, False) & ","
                        cSql &= DB.sqlstr(intSRow, True) & "," 'A03
                        cSql &= DB.sqlstr(dt7.Rows(J)("DillCode") & "", False) & "," 'C01
                        ' QAmt goes into C02 unscaled, as in the direct branch.
                        cSql &= DB.sqlstr(dt7.Rows(J)("QAmt") & "", True) & "," 'C02
                        cSql &= DB.sqlstr(dt7.Rows(J)("Amt"), True) & "," 'C03
                        cSql &= DB.sqlstr(cA05, False) & "," 'C04 (Y固定售價，只能出現在主商品)
                        cSql &= DB.sqlstr("", False) & "," 'C05
                        cSql &= DB.sqlstr(mydt4.Rows(I)("C06"), True) & "," 'C07
                        cSql &= DB.sqlstr("", False) & "," 'C09
                        cSql &= DB.sqlstr("", False) & "," 'C10 折次帶入贈送次數
                        cSql &= DB.sqlstr("", False) & "," 'C11 順序
                        cSql &= DB.sqlstr("", False) & "," 'C12
                        cSql &= DB.sqlstr("", False) & "," 'C13
                        cSql &= DB.sqlstr("", False) & "," 'C14
                        cSql &= DB.sqlstr("", False) & "," 'C15
                        cSql &= DB.sqlstr("", False) & "," 'C17
                        cSql &= DB.sqlstr("", False) & "," 'C18
                        cSql &= DB.sqlstr("", False) & "," 'C19
                        cSql &= DB.sqlstr(mydt4.Rows(I)("C13") & "", False) & "," 'C20
                        cSql &= DB.sqlstr("0", True) & "," 'C21
                        cSql &= DB.sqlstr(dt7.Rows(J)("Qty"), True) & "," 'C22
                        cSql &= DB.sqlstr("0", True) & "," 'C23
                        cSql &= String.Format("{0})", DB.sqlstr(cA02, False)) 'C24
                        intSRow = intSRow + 1
                        sb.AppendLine(cSql)
                    Next
                    ' dt7 is reset as in the direct branch, so the next row's Fill starts from an
                    ' empty table.
                    dt7.Clear() : dt7.Reset()
                    ' The adjusted TBB011 components, using the same column layout as the direct
                    ' branch.
                    For J = 0 To dt8.Rows.Count - 1
                        '組合細項資料
                        cSql = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, TBB011Ntmp) & " (A01,A02,A03,C01,C02,C03,C04,C05,C06,C07,C08,C10,C11,C12,C13,C14,C15,C16,C17,C18,C19,C20,C21,C22,C23,C24,C25 ) values ("
                        cSql &= DB.sqlstr(cTxA01, False) & ","
                        cSql &= DB.sqlstr(cTxA02, False) & ","
                        cSql &= DB.sqlstr(intIRow, True) & "," 'A03
                        cSql &= DB.sqlstr(dt8.Rows(J)("DillCode") & "", False) & "," 'C01
                        cSql &= DB.sqlstr(dt8.Rows(J)("Qty"), True) & "," 'C02
                        cSql &= DB.sqlstr(dt8.Rows(J)("QAmt"), True) & "," 'C03
                        cSql &= DB.sqlstr(dt8.Rows(J)("Amt"), True) & "," 'C04
                        cSql &= DB.sqlstr(cA05, False) & "," 'C05
                        cSql &= DB.sqlstr(mydt4.Rows(I)("C06"), True) & "," 'C06
                        cSql &= DB.sqlstr("", False) & "," 'C07
                        cSql &= DB.sqlstr("", False) & "," 'C08
                        cSql &= DB.sqlstr("", False) & "," 'C10
                        cSql &= DB.sqlstr("", False) & "," 'C11
                        cSql &= DB.sqlstr("", False) & "," 'C12
                        cSql &= DB.sqlstr(mydt4.Rows(I)("C13"), False) & "," 'C13
                        cSql &= DB.sqlstr("0", True) & "," 'C14
                        cSql &= DB.sqlstr("0", True) & "," 'C15
                        cSql &= DB.sqlstr("0", True) & "," 'C16
                        cSql &= String.Format("{0},", DB.sqlstr(cA02, False)) 'C17
                        cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C18
                        cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C19
                        cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C20
                        cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C21
                        cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C22
                        cSql &= String.Format("{0},", DB.sqlstr("", False)) 'C23
                        cSql &= String.Format("{0},", DB.sqlstr("0", True)) 'C24
                        cSql &= String.Format("{0})", DB.sqlstr("0", True)) 'C25
                        sb.AppendLine(cSql)
                        intIRow = intIRow + 1
                    Next
                    ' dt8 is filled only in this branch, so it is reset here before the next row.
                    dt8.Clear() : dt8.Reset()
                    ' Advances the header number once the row is fully expanded.
                    intIA03 = intIA03 + 1
                    leUpData = True
                End If
' Target for skipped rows; moving on from here changes no counters or flags.
No_GRItem2:
            Next I
        End With
    End Sub
End Module
