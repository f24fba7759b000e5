' Posts one stock-changing document against the database and then hands off to the shared stock
' update. Each document kind named by strType gets its own branch. A branch stamps the header's
' first and latest confirmation time and user. It also builds a work table named subInventoryQty
' that holds signed quantities keyed by A01, A02 and A03. Some stamps and checks run at once
' through DB.objCmd, while the rest are queued in a StringBuilder and sent together through
' Exec_SqlMSAC. fun_stockUpdate runs only after that batch, and fun_sqlInList turns a comma list
' of document numbers into quoted SQL values for the one branch that handles several documents.
Imports System.Text
Imports System.Collections.Generic

Partial Public Class Bislogic

    ''' <summary>
    ''' Returns True when every step succeeds and False otherwise, with the reason in ErrMessage.
    ''' strType selects the branch. strTable names the detail table read by the branches that do not
    ''' hard-code one. intpn is multiplied into the summed quantities, so 1 and -1 post and reverse
    ''' the same document. str單號 is matched against A01 in every branch. str登入者 is written into the
    ''' user stamp columns.
    ''' </summary>
    Public Function fun_stockEdit(ByRef DB As ClassDB, strType As String, strTable As String,
                                  leInto As Boolean, intpn As Integer, str單號 As String, str店號 As String,
                                  str登入者 As String,
                                  ByRef ErrMessage As String) As Boolean
        Dim strSQL As String = "", strSQLTemp1 As String
        ' Reused by each branch for every statement it queues, so each piece is appended to sb
        ' before the variable is overwritten.
        Dim strSQL_subInventoryQty As String = ""
        Dim sb As New StringBuilder
        ' ctime12 is the only timestamp written to the header stamp columns and is also passed to
        ' fun_stockUpdate. ctime8 is its last eight characters and is written only by the TBB007
        ' branch.
        Dim ctime12 As String = Fun_Days.ctime5 '取伺服器日期
        Dim ctime8 As String = Right(ctime12, 8) '實際異動時間
        ' The incoming value is discarded, so every A02 filter below (TBB023CN, TBB023UN, TBB015D,
        ' TBB015U) compares against "A" whatever the caller passed.
        str店號 = "A"
        sb.Clear()


        Try

            ' Runs before any SQL, so a failed check leaves the database untouched and returns
            ' False with the check's message.
            If pub_chack_Certification(ErrMessage) = False Then
                Err.Description = ErrMessage
                Err.Raise(1)
            End If

            ' Every branch below appends at least one statement and creates subInventoryQty with
            ' the columns A01, A02, A03, C01, C02, C03, C04 and C05. The branches differ in which
            ' of C01, C03, C04 or C05 carries the quantity. A strType that matches no branch
            ' leaves sb empty, and the check after the Select turns that into an error.
            Select Case strType
                Case "TBB011" '進貨
                    '09 採購單
                    If str單號.Trim <> "" Then
                        ' Stamps come in pairs. The first UPDATE fills C56 and C58 only while C56
                        ' still reads as empty through Ft_IIF_Isnull, and the second always
                        ' overwrites C57 and C59. Confirming the same document twice therefore
                        ' keeps the first time and user in C56/C58 and puts the latest ones in
                        ' C57/C59.
                        strSQL = String.Format(" Update TBB009 set C56={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C58={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C56", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        ' These two updates execute immediately instead of joining the batch, so
                        ' they have already run when Exec_SqlMSAC is called.
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()

                        strSQL = String.Format(" Update TBB009 set C57={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C59={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()
                    End If
                    'strSQL_subInventoryQty 寫入可庫存數量 (最後どIN)
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C43 as A03," &
                        " sum(a.C02 * " & intpn & ") as C01," &
                        " ' ' as C02," &
                        " 0 as C03,0 as C04,0 as C05 "
                    ' SELECT INTO creates subInventoryQty, so the table must not exist yet when
                    ' the batch runs. Rows are grouped by detail C01 (as A01), A02 and header C43
                    ' (as A03). For example, two lines of the same key with C02 of 5 and 3 and
                    ' intpn -1 give one row with C01 = -8.
                    strSQL_subInventoryQty &=
                        " into " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") &
                        " from " & strTable & " a " &
                        " inner join TBB009 b on a.A01=b.A01 and a.A02=b.A02"
                    ' Filters on b.A01 while the other branches filter on a.A01; the join on A01
                    ' makes the two equivalent.
                    strSQL_subInventoryQty &= String.Format(" where b.A01={0}", DB.sqlstr(str單號, False))
                    strSQL_subInventoryQty &= " Group by a.C01,a.A02,b.C43"
                    sb.AppendLine(strSQL_subInventoryQty)

                ' Unlike TBB011, this branch queues its header stamps in sb, after the work-table
                ' statement, so they run inside the batch.
                Case "TBB011R" '進貨退貨
                    'strSQL_subInventoryQty 寫入可庫存數量 (最後どIN)
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C43 as A03," &
                        " sum(a.C02 * " & intpn & ") as C01," &
                        " ' ' as C02,0 as C03,0 as C04,0 as C05 "
                    strSQL_subInventoryQty &=
                        " into " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") &
                        " From " & strTable & " a " &
                        " inner join TBB009R b on a.A01=b.A01 and a.A02=b.A02 " &
                        String.Format(" where a.A01={0}", DB.sqlstr(str單號, False)) &
                        " Group by a.C01,a.A02,b.C43"
                    sb.AppendLine(strSQL_subInventoryQty)

                    '09 採購單
                    If str單號.Trim <> "" Then
                        ' Same first-time/latest-time stamp pair as in TBB011, applied to TBB009R
                        ' and sent with the batch.
                        strSQL = String.Format(" Update TBB009R set C56={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C58={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C56", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                        strSQL = String.Format(" Update TBB009R set C57={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C59={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                    End If

                ' Detail columns differ here: C02 is the item key and C04 the quantity. The
                ' location comes from TBB018.C11.
                Case "TBB019" '加工
                    'strSQL_subInventoryQty 寫入可庫存數量 (最後どIN)
                    strSQL_subInventoryQty =
                        " Select a.C02 as A01,a.A02,b.C11 as A03," &
                        " sum(a.C04 * " & intpn & ") as C01," &
                        " ' ' as C02,0 as C03,0 as C04,0 as C05 "
                    strSQL_subInventoryQty &=
                        " into " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") &
                        " From " & strTable & " a " &
                        " inner join TBB018 b on a.A01=b.A01 and a.A02=b.A02" &
                        String.Format(" where a.A01={0}", DB.sqlstr(str單號, False)) &
                        " Group by a.C02,a.A02,b.C11"
                    sb.AppendLine(strSQL_subInventoryQty)

                    '09 採購單
                    If str單號.Trim <> "" Then
                        ' First-time pair C12/C14 is set only while C12 is empty; the latest pair
                        ' C13/C15 is rewritten on every call.
                        strSQL = String.Format(" Update TBB018 set C12={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C14={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C12", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                        strSQL = String.Format(" Update TBB018 set C13={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C15={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                    End If

                ' Same shape as TBB019, with TBB020.C10 as the location and the stamp pairs
                ' C11/C13 (first) and C12/C14 (latest).
                Case "TBB021" '裁剪
                    'strSQL_subInventoryQty 寫入可庫存數量 (最後どIN)
                    strSQL_subInventoryQty =
                        " Select a.C02 as A01,a.A02,b.C10 as A03," &
                        " sum(a.C04 * " & intpn & ") as C01," &
                        " ' ' as C02,0 as C03,0 as C04,0 as C05 "
                    strSQL_subInventoryQty &=
                        " into " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") &
                        " From " & strTable & " a " &
                        " inner join TBB020 b on a.A01=b.A01 and a.A02=b.A02" &
                        String.Format(" where a.A01={0}", DB.sqlstr(str單號, False)) &
                        " Group by a.C02,a.A02,b.C10"
                    sb.AppendLine(strSQL_subInventoryQty)

                    '09 採購單
                    If str單號.Trim <> "" Then
                        strSQL = String.Format(" Update TBB020 set C11={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C13={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C11", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                        strSQL = String.Format(" Update TBB020 set C12={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C14={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                    End If

                ' The location comes from TBB006.C13, and quantities are detail C02 times intpn.
                Case "TBB007" '掃仓
                    'strSQL_subInventoryQty 寫入可庫存數量 (最後どIN)
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C13 as A03," &
                        " sum(a.C02 * " & intpn & ") as C01," &
                        "' ' as C02," &
                        "0 as C03,0 as C04,0 as C05 "
                    strSQL_subInventoryQty &=
                        " into " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") &
                        " From " & strTable & " a " &
                        " inner join TBB006 b on a.A01=b.A01 and a.A02=b.A02" &
                        String.Format(" where a.A01={0}", DB.sqlstr(str單號, False)) &
                        " Group by a.C01,a.A02,b.C13"
                    sb.AppendLine(strSQL_subInventoryQty)

                    '09 採購單
                    If str單號.Trim <> "" Then
                        ' Both stamp updates also write ctime8 into C14. C14 therefore always
                        ' holds the latest call's value, even when C17/C19 keep their first-time
                        ' values.
                        strSQL = String.Format(" Update TBB006 set C17={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C14={0},", DB.sqlstr(ctime8, False))
                        strSQL &= String.Format(" C19={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C17", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                        strSQL = String.Format(" Update TBB006 set C18={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C14={0},", DB.sqlstr(ctime8, False))
                        strSQL &= String.Format(" C20={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                    End If

                Case "TBB108" '抓貨維修
                    ' Opposite sign of intpn, used for the second row set below so that each
                    ' grouped item appears once with each sign.
                    Dim intQTY As Integer = intpn * -1
                    'strSQL_subInventoryQty 寫入可庫存數量 (最後どIN)
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01," &
                        String.Format(" {0} as A02,", DB.sqlstr("A", False)) &
                        " b.C02 as A03," &
                        " sum(a.C02 * " & intpn & ") as C01," &
                        "' ' as C02,0 as C03,0 as C04,0 as C05 "
                    ' Joined to TBB107 on A01 only, and A02 is forced to the literal "A" in the
                    ' output. This row set places the intpn-signed quantity at location b.C02.
                    strSQL_subInventoryQty &=
                        " into " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") &
                        " from " & strTable & " a " &
                        " inner join TBB107 b on a.A01=b.A01 " &
                        String.Format(" where a.A01={0}", DB.sqlstr(str單號, False)) &
                        " Group by a.C01,a.A02,b.C02"
                    sb.AppendLine(strSQL_subInventoryQty)

                    ' Inserts into the table just created above, so it must run after that SELECT
                    ' INTO. With intpn 1 and a summed C02 of 4, the rows are +4 at b.C02 and -4 at
                    ' b.C03.
                    strSQL_subInventoryQty =
                        " insert into " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") &
                        " (A01,A02,A03,C01,C02,C03,C04,C05) " &
                        " Select a.C01 as A01," &
                        String.Format(" {0} as A02,", DB.sqlstr("A", False)) &
                        " b.C03 as A03," &
                        " sum(a.C02 * " & intQTY & ") as C01," &
                        " ' ' as C02,0 as C03,0 as C04,0 as C05 "
                    strSQL_subInventoryQty &=
                        " From " & strTable & " a " &
                        " inner join TBB107 b on a.A01=b.A01 " &
                        String.Format(" where a.A01={0}", DB.sqlstr(str單號, False)) &
                        " Group by a.C01,a.A02,b.C03"
                    sb.AppendLine(strSQL_subInventoryQty)

                    '09 採購單
                    If str單號.Trim <> "" Then
                        ' First-time pair C08/C10 only while C08 is empty; latest pair C09/C11 on
                        ' every call.
                        strSQL = String.Format(" Update TBB107 set C08={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C10={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C08", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                        strSQL = String.Format(" Update TBB107 set C09={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C11={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                    End If

                Case "TBB011L" '進貨
                    'strSQL_subInventoryQty 寫入可庫存數量 (最後どIN)
                    If str單號.Trim <> "" Then
                        ' Runs immediately on DB.objCmd: C81/C83 are set once, and C82/C84 on
                        ' every call.
                        strSQL = String.Format(" Update TBB009L set C81={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C83={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C81", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()

                        strSQL = String.Format(" Update TBB009L set C82={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C84={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()
                    End If
                    ' The quantity goes into C03 and C01 is 0, unlike TBB011, which fills C01 from
                    ' the same columns.
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C63 as A03,0 as C01," &
                        " ' ' as C02," &
                        " sum(a.C02 * " & intpn & ") as C03," &
                        " 0 as C04,0 as C05 "
                    strSQL_subInventoryQty &=
                        " into " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") &
                        " from " & strTable & " a" &
                        " inner join TBB009L b on a.A01=b.A01 and a.A02=b.A02" &
                        String.Format(" where a.A01={0} ", DB.sqlstr(str單號, False)) &
                        " Group by a.C01,a.A02,b.C63"
                    sb.AppendLine(strSQL_subInventoryQty)

                Case "TBB023" '報廢單確認
                    'strSQL_subInventoryQty 寫入可庫存數量 (最後どIN)
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C09 as A03,0 as C01," &
                        " ' ' as C02 ,0 as C03,sum(a.C03 * " & intpn & ") as C04,0 as C05"
                    strSQL_subInventoryQty &=
                        " into " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") &
                        " From " & strTable & " a " &
                        " inner join TBB022 b on a.A01=b.A01 and a.A02=b.A02" &
                        String.Format(" where a.A01={0}", DB.sqlstr(str單號, False)) &
                        " Group by a.C01,a.A02,b.C09"
                    sb.AppendLine(strSQL_subInventoryQty)

                    '07 庫存調整單
                    If str單號.Trim <> "" Then
                        strSQL = String.Format(" Update TBB022 set C16={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C18={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C16", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                        strSQL = String.Format(" Update TBB022 set C17={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C19={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                    End If

                Case "TBB023IN" '報廢單確認
                    ' str單號 holds a comma list here, so every statement in this branch uses IN
                    ' (...) instead of equality.
                    Dim strInList As String = fun_sqlInList(DB, str單號)
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C09 as A03,0 as C01," &
                        " ' ' as C02 ,0 as C03,sum(a.C03 * " & intpn & ") as C04,0 as C05"
                    strSQL_subInventoryQty &=
                        " into " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") &
                        " From " & strTable & " a " &
                        " inner join TBB022 b on a.A01=b.A01 and a.A02=b.A02" &
                        String.Format(" where a.A01 in({0})", strInList) &
                        " Group by a.C01,a.A02,b.C09"
                    sb.AppendLine(strSQL_subInventoryQty)

                    '07 庫存調整單
                    If str單號.Trim <> "" Then
                        strSQL = String.Format(" Update TBB022 set C16={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C18={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C16", "''") & "=''"
                        ' Both stamp updates apply to every listed document, and each one keeps
                        ' its own first-time values.
                        strSQL &= String.Format(" and A01 in({0})", strInList)
                        sb.AppendLine(strSQL)
                        strSQL = String.Format(" Update TBB022 set C17={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C19={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01 in({0})", strInList)
                        sb.AppendLine(strSQL)
                    End If
                Case "TBB017" '盤點盈虧單
                    'strSQL_subInventoryQty 寫入可庫存數量 (最後どIN)
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C13 as A03," &
                        " sum(a.C03 * " & intpn & ") as C01," &
                        " ' ' as C02,0 as C03,0 as C04,0 as C05 "
                    strSQL_subInventoryQty &=
                        " into " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") &
                        " From " & strTable & " a " &
                        " inner join TBB016 b on a.A01=b.A01 and a.A02=b.A02" &
                        String.Format(" where a.A01={0}", DB.sqlstr(str單號, False)) &
                        " Group by a.C01,a.A02,b.C13"
                    sb.AppendLine(strSQL_subInventoryQty)


                    '07 庫存調整單
                    If str單號.Trim <> "" Then
                        strSQL = String.Format(" Update TBB016 set C16={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C18={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C16", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                        strSQL = String.Format(" Update TBB016 set C17={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C19={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                    End If

                ' Reads TBB023 directly and ignores strTable and intpn; the sign is fixed to
                ' negative.
                Case "TBB023CN" '報廢單反確認(N)
                    '這段程式是專用
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C09 as A03,0 as C01," &
                        " ' ' as C02 ,0 as C03,-sum(a.C03 - a.C06) as C04,0 as C05"
                    strSQL_subInventoryQty &=
                        " into " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") & " From TBB023 a "
                    strSQL_subInventoryQty &= " inner join TBB022 b on a.A01=b.A01 and a.A02=b.A02"
                    ' {0} and {1} are filled at the next String.Format with the document number
                    ' and "A". For a line with C03 = 10 and C06 = 4, this branch writes C04 = -6.
                    strSQL_subInventoryQty &= " where a.A01={0} and a.A02={1}"
                    ' Lines with nothing left (C03 - C06 <= 0) are excluded, so they add no row
                    ' rather than a zero or negative one.
                    strSQL_subInventoryQty &= " and a.C03 - a.C06 > 0"
                    strSQL_subInventoryQty &= " Group by a.C01,a.A02,b.C09"
                    strSQL_subInventoryQty =
                        String.Format(strSQL_subInventoryQty, DB.sqlstr(str單號, False), DB.sqlstr(str店號, False))
                    sb.AppendLine(strSQL_subInventoryQty)


                    '07 庫存調整單
                    If str單號.Trim <> "" Then
                        strSQL = String.Format(" Update TBB022 set C16={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C18={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C16", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                        strSQL = String.Format(" Update TBB022 set C17={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C19={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                    End If

                ' Mirror of TBB023CN with a positive sign: the same line with C03 = 10 and C06 = 4
                ' gives C04 = +6.
                Case "TBB023UN" '報廢單反確認(Y)
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C09 as A03,0 as C01," &
                        " ' ' as C02 ,0 as C03,sum(a.C03-a.C06) as C04,0 as C05"
                    strSQL_subInventoryQty &=
                        " into " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") & " From TBB023 a "
                    strSQL_subInventoryQty &= " inner join TBB022 b on a.A01=b.A01 and a.A02=b.A02"
                    strSQL_subInventoryQty &= " where a.A01={0} and a.A02={1}"
                    strSQL_subInventoryQty &= " and a.C03-a.C06>0"
                    strSQL_subInventoryQty &= " Group by a.C01,a.A02,b.C09"
                    strSQL_subInventoryQty =
                        String.Format(strSQL_subInventoryQty, DB.sqlstr(str單號, False), DB.sqlstr(str店號, False))
                    sb.AppendLine(strSQL_subInventoryQty)


                    '07 庫存調整單
                    If str單號.Trim <> "" Then
                        strSQL = String.Format(" Update TBB022 set C16={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C18={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C16", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                        strSQL = String.Format(" Update TBB022 set C17={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C19={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        sb.AppendLine(strSQL)
                    End If

                ' Posts the same signed sum into both C01 and C03, and names the work table
                ' through Ft_Tb rather than Ft_TableTemp.
                Case "TBB011L9" '進貨
                    If str單號.Trim <> "" Then
                        ' Same TBB009 stamp pair as TBB011 (C56/C58 first, C57/C59 latest),
                        ' executed immediately.
                        strSQL = String.Format(" Update TBB009 set C56={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C58={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C56", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()

                        strSQL = String.Format(" Update TBB009 set C57={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C59={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()
                    End If
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C43 as A03," &
                        "sum(a.C02 * " & intpn &
                        ") as C01," &
                        " ' ' as C02," &
                        "sum(a.C02 * " & intpn &
                        ") as C03,0 as C04,0 as C05 "
                    strSQL_subInventoryQty &=
                        " into " & Ft_Tb(DB.PubDBType, "subInventoryQty") &
                        " from " & strTable & " a " &
                        " inner join TBB009 b on a.A01=b.A01 and a.A02=b.A02" &
                        String.Format(" where a.A01={0}", DB.sqlstr(str單號, False)) &
                        " Group by a.C01,a.A02,b.C43"
                    sb.AppendLine(strSQL_subInventoryQty)

                Case "TBB015D"  '報廢退貨
                    If str單號.Trim <> "" Then
                        ' Runs immediately: C26/C28 are stamped once, and C27/C29 on every call.
                        strSQL = String.Format(" Update TBB014 set C26={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C28={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C26", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()

                        strSQL = String.Format(" Update TBB014 set C27={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C29={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()
                    End If
                    '寫入庫存資料
                    '會有造庫存的情況 如果已經不足 請財務人員要小心處理
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C18 as A03,sum(-a.C04) as C01," &
                        " ' ' as C02 ,0 as C03,0 as C04,0 as C05"
                    ' Reads TBB015 directly and negates C04 regardless of intpn.
                    strSQL_subInventoryQty &=
                        " into " & Ft_Tb(DB.PubDBType, "subInventoryQty") & " From TBB015 a "
                    strSQL_subInventoryQty &= " inner join TBB014 b on a.A01=b.A01 and a.A02=b.A02"
                    strSQL_subInventoryQty &= " where a.A01={0}"
                    strSQL_subInventoryQty &= " Group by a.C01,a.A02,b.C18"
                    strSQL_subInventoryQty = String.Format(strSQL_subInventoryQty, DB.sqlstr(str單號, False))
                    sb.AppendLine(strSQL_subInventoryQty)

                    '組合退回來源
                    strSQL_subInventoryQty =
                          " Select distinct a.C08,a.C09,a.C10 into " &
                          Ft_Tb(DB.PubDBType, "TBB015distinctTemp") &
                          " from TBB015 a"
                    ' Only lines with a non-empty C08 point back to a TBB023 row. DISTINCT keeps
                    ' one entry per referenced row, so the remaining-quantity inserts below count
                    ' each TBB023 row once.
                    strSQL_subInventoryQty &= " where a.C08<>''"
                    strSQL_subInventoryQty &= " and a.A01={0} and a.A02={1}"
                    strSQL_subInventoryQty =
                        String.Format(strSQL_subInventoryQty, DB.sqlstr(str單號, False), DB.sqlstr(str店號, False))
                    sb.AppendLine(strSQL_subInventoryQty)
                    '使用異動單退回原先單號
                    strSQL_subInventoryQty =
                          "insert into " & Ft_Tb(DB.PubDBType, "subInventoryQty") &
                          " (A01,A02,A03,C01,C02,C03,C04,C05) " & " " &
                          " Select b.C01 as A01,b.A02,c.C09 as A03," &
                          " 0 as C01,0 as C02," &
                          " 0 as C03,-(b.C03-b.C06) as C04," &
                          " 0 as C05"
                    ' Removes each referenced TBB023 row's current remainder (C03 - C06) before
                    ' C06 changes. The matching insert after the update adds back the new
                    ' remainder, so the pair leaves only the difference.
                    strSQL_subInventoryQty &=
                          " from ((" & Ft_Tb(DB.PubDBType, "TBB015distinctTemp") & " a " &
                          " inner join TBB023 b on a.C08=b.A01 and a.C09=b.A02 and a.C10=b.A03)" &
                          " inner join TBB022 c on b.A01=c.A01 and b.A02=c.A02)"
                    ' Fully used rows (C06 >= C03) add nothing here. A row that drops below C03
                    ' after the update still contributes to the insert that follows it.
                    strSQL_subInventoryQty &= " where b.C06<b.C03"
                    ' TBB022 headers whose C06 is 'Y' are left out of both remainder inserts.
                    strSQL_subInventoryQty &= " and c.C06<>'Y'"
                    sb.AppendLine(strSQL_subInventoryQty)
                    '回寫使用量 第1部
                    strSQL_subInventoryQty =
                          " Select C08 as A01,C09 as A02,C10 as A03,C01,sum(C04) as C06 "
                    ' Totals the returned C04 per TBB023 key (C08, C09, C10 and C01) for this
                    ' document, so the update below changes each TBB023 row once.
                    strSQL_subInventoryQty &=
                          " into " & Ft_Tb(DB.PubDBType, "TBB023Temp") & " from TBB015 "
                    strSQL_subInventoryQty &=
                          " where A01={0} and A02={1} "
                    strSQL_subInventoryQty &= " and C08<>''"
                    strSQL_subInventoryQty &= "group by C08,C09,C10,C01"
                    strSQL_subInventoryQty =
                        String.Format(strSQL_subInventoryQty, DB.sqlstr(str單號, False), DB.sqlstr(str店號, False))
                    sb.AppendLine(strSQL_subInventoryQty)
                    ' Subtracts the returned totals from TBB023.C06. It must sit between the
                    ' negative and the positive remainder inserts for the net change to come out
                    ' right.
                    strSQL_subInventoryQty =
                          Ft_Update_Join(DB.PubDBType, "TBB023", Ft_Tb(DB.PubDBType, "TBB023Temp"),
                                "a.C06=a.C06-b.C06", "a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03 and a.C01=b.C01")
                    sb.AppendLine(strSQL_subInventoryQty)
                    ' Dropped inside the batch, so the next call can create it again with SELECT
                    ' INTO.
                    strSQL_subInventoryQty =
                          " Drop Table " & Ft_Tb(DB.PubDBType, "TBB023Temp")
                    sb.AppendLine(strSQL_subInventoryQty)

                    '重建庫存資料
                    strSQL_subInventoryQty =
                          "insert into " & Ft_Tb(DB.PubDBType, "subInventoryQty") &
                          " (A01,A02,A03,C01,C02,C03,C04,C05) " & " " &
                          " Select b.C01 as A01,b.A02,c.C09 as A03," &
                          " 0 as C01,0 as C02," &
                          " 0 as C03,(b.C03-b.C06) as C04," &
                          " 0 as C05"
                    ' Worked example: a TBB023 row with C03 = 10 and C06 = 6 first gets -4. With 2
                    ' returned, C06 becomes 4, and this insert gives +6, for a net C04 of +2.
                    strSQL_subInventoryQty &=
                          " from ((" & Ft_Tb(DB.PubDBType, "TBB015distinctTemp") & " a " &
                          " inner join TBB023 b on a.C08=b.A01 and a.C09=b.A02 and a.C10=b.A03)" &
                          " inner join TBB022 c on b.A01=c.A01 and b.A02=c.A02)"
                    strSQL_subInventoryQty &= " where b.C06<b.C03"
                    strSQL_subInventoryQty &= " and c.C06<>'Y'"
                    sb.AppendLine(strSQL_subInventoryQty)

                    ' The distinct table is no longer needed once both remainder inserts have read
                    ' it.
                    strSQL_subInventoryQty =
                    " Drop Table " & Ft_Tb(DB.PubDBType, "TBB015distinctTemp")
                    sb.AppendLine(strSQL_subInventoryQty)

                Case "TBB015U"
                    If str單號.Trim <> "" Then
                        ' Same TBB014 stamp pair as TBB015D, run immediately before any check
                        ' below.
                        strSQL = String.Format(" Update TBB014 set C26={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C28={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C26", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()

                        strSQL = String.Format(" Update TBB014 set C27={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C29={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()
                    End If

                    ' The header must have a non-empty C18 for this document and A02 "A".
                    ' Otherwise the branch stops with an error before touching TBB015 or TBB023.
                    strSQL = "select C18 from TBB014 where A01={0} and A02={1}"
                    strSQL = String.Format(strSQL, DB.sqlstr(str單號, False), DB.sqlstr(str店號, False))
                    strSQLTemp1 = DB.GetData(DB, strSQL, False).Trim
                    If strSQLTemp1.Trim = "" Then
                        Err.Description = "進貨單發生異常,請重新查詢."
                        Err.Raise(1)
                    End If
                    ' A work table left by a call that failed before its drop is dropped first.
                    Exec_Sql(DB, New StringBuilder(" Drop Table " & Ft_Tb(DB.PubDBType, "TBB023Temp")), 0, False, "")
                    '先調出更改前的資料
                    strSQL = " Select C08 as A01,C09 as A02,C10 as A03,C01,sum(C04) as C06 "
                    ' Totals by TBB023 key are taken from TBB015Temp, which must already exist
                    ' with the new lines when this branch runs. The SELECT INTO executes
                    ' immediately, unlike the statements queued below.
                    strSQL &= " into " & Ft_Tb(DB.PubDBType, "TBB023Temp")
                    strSQL &= " from " & Ft_Tb(DB.PubDBType, "TBB015Temp")
                    strSQL &= " where C08<>'' group by C08,C09,C10,C01"
                    DB.objCmd.CommandText = strSQL
                    DB.objCmd.ExecuteNonQuery()
                    ' Any total whose key has no TBB023 row stops the call with an error, before
                    ' the new lines are inserted or any C06 is changed.
                    strSQL = " select a.A01 from " & Ft_Tb(DB.PubDBType, "TBB023Temp") & " a "
                    strSQL &= " left join TBB023 b on a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03 and a.C01=b.C01"
                    strSQL &= " where b.A01 is null"
                    If DB.GetData(DB, strSQL, False).Trim <> "" Then
                        Err.Description = "採購單發生異常,請取消在編輯."
                        Err.Raise(1)
                    End If
                    ' The branch starts its batch from an empty builder at this point.
                    sb.Clear()
                    '先處理源頭資料 還沒加庫存
                    strSQL = " insert into TBB015 "
                    ' SELECT * relies on TBB015Temp having the same columns in the same order as
                    ' TBB015.
                    strSQL &= " Select * from " & Ft_Tb(DB.PubDBType, "TBB015Temp")
                    sb.AppendLine(strSQL)

                    '組合退回來源
                    strSQL_subInventoryQty =
                          " Select distinct a.C08,a.C09,a.C10 into " &
                          Ft_Tb(DB.PubDBType, "TBB015distinctTemp")
                    ' Reads TBB015 after the insert above, so the new lines' C08, C09 and C10
                    ' references are included.
                    strSQL_subInventoryQty &= " from TBB015 a"
                    strSQL_subInventoryQty &= " where a.C08<>''"
                    strSQL_subInventoryQty &= " and a.A01={0} and a.A02={1}"
                    strSQL_subInventoryQty =
                        String.Format(strSQL_subInventoryQty, DB.sqlstr(str單號, False), DB.sqlstr(str店號, False))
                    sb.AppendLine(strSQL_subInventoryQty)

                    '寫入庫存資料
                    '會有造庫存的情況 如果已經不足 請財務人員要小心處理
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C18 as A03,sum(a.C04) as C01," &
                        " ' ' as C02,0 as C03,0 as C04,0 as C05 "
                    ' Positive C04 without intpn, the opposite of TBB015D's -C04.
                    strSQL_subInventoryQty &=
                        " into " & Ft_Tb(DB.PubDBType, "subInventoryQty") & "  From TBB015 a "
                    strSQL_subInventoryQty &= " inner join TBB014 b on a.A01=b.A01 and a.A02=b.A02"
                    strSQL_subInventoryQty &= " where a.A01={0} Group by a.C01,a.A02,b.C18"
                    strSQL_subInventoryQty = String.Format(strSQL_subInventoryQty, DB.sqlstr(str單號, False))
                    sb.AppendLine(strSQL_subInventoryQty)


                    ' Removes each referenced row's remainder before the C06 increase below. The
                    ' later insert adds the new remainder, so the net effect follows the change in
                    ' C06.
                    strSQL_subInventoryQty =
                          "insert into " & Ft_Tb(DB.PubDBType, "subInventoryQty") &
                          " (A01,A02,A03,C01,C02,C03,C04,C05) " &
                          " Select b.C01 as A01,b.A02,c.C09 as A03," &
                          " 0 as C01,0 as C02," &
                          " 0 as C03,-(b.C03-b.C06) as C04," &
                          " 0 as C05"
                    strSQL_subInventoryQty &=
                          " from ((" & Ft_Tb(DB.PubDBType, "TBB015distinctTemp") & " a " &
                          " inner join TBB023 b on a.C08=b.A01 and a.C09=b.A02 and a.C10=b.A03)" &
                          " inner join TBB022 c on b.A01=c.A01 and b.A02=c.A02)"
                    strSQL_subInventoryQty &= " where b.C06<b.C03"
                    strSQL_subInventoryQty &= " and c.C06<>'Y'"
                    sb.AppendLine(strSQL_subInventoryQty)

                    '更新資料
                    strSQL = Ft_Update_Join(DB.PubDBType, "TBB023", Ft_Tb(DB.PubDBType, "TBB023Temp"),
                                            "a.C06=a.C06+b.C06", "a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03 and a.C01=b.C01")
                    ' Adds the new lines' totals to TBB023.C06. Example: C03 = 10 and C06 = 4 give
                    ' -6 first; with 3 added, C06 becomes 7 and the next insert gives +4, for a
                    ' net of -2.
                    sb.AppendLine(strSQL)
                    ' Dropped here so the next call, and the pre-drop earlier in this branch,
                    ' start without it.
                    strSQL_subInventoryQty =
                          " Drop Table " & Ft_Tb(DB.PubDBType, "TBB023Temp")
                    sb.AppendLine(strSQL_subInventoryQty)

                    '重建庫存資料
                    strSQL_subInventoryQty =
                          "insert into " & Ft_Tb(DB.PubDBType, "subInventoryQty") &
                          " (A01,A02,A03,C01,C02,C03,C04,C05) " &
                          " Select b.C01 as A01,b.A02,c.C09 as A03," &
                          " 0 as C01,0 as C02," &
                          " 0 as C03,(b.C03-b.C06) as C04," &
                          " 0 as C05"
                    ' Same filters as the negative insert, but evaluated after C06 has changed.
                    strSQL_subInventoryQty &=
                          " from ((" & Ft_Tb(DB.PubDBType, "TBB015distinctTemp") & " a " &
                          " inner join TBB023 b on a.C08=b.A01 and a.C09=b.A02 and a.C10=b.A03)" &
                          " inner join TBB022 c on b.A01=c.A01 and b.A02=c.A02)"
                    strSQL_subInventoryQty &= " where b.C06<b.C03"
                    strSQL_subInventoryQty &= " and c.C06<>'Y'"
                    sb.AppendLine(strSQL_subInventoryQty)

                    ' Last statement of the branch's batch; subInventoryQty itself is not dropped
                    ' here.
                    strSQL_subInventoryQty =
                    " Drop Table " & Ft_Tb(DB.PubDBType, "TBB015distinctTemp")
                    sb.AppendLine(strSQL_subInventoryQty)

                Case "TBB015BOM" '進貨確認
                    'strSQL_subInventoryQty 寫入可庫存數量 (最後どIN)
                    If str單號.Trim <> "" Then
                        ' Same immediate TBB014 stamp pair as TBB015D and TBB015U.
                        strSQL = String.Format(" Update TBB014 set C26={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C28={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C26", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()

                        strSQL = String.Format(" Update TBB014 set C27={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C29={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()
                    End If
                    ' C01 and C05 get opposite signs. intpn * -1 is computed in Visual Basic
                    ' before being concatenated, so with intpn 1 and C04 of 5 the row has C01 = +5
                    ' and C05 = -5.
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C18 as A03,sum(a.C04 * " & intpn & ") as C01," &
                        " ' ' as C02,0 as C03,0 as C04,sum(a.C04 * " & intpn * -1 & ") as C05 "
                    strSQL_subInventoryQty &=
                        " into " & Ft_Tb(DB.PubDBType, "subInventoryQty") & "  From TBB015 a "
                    strSQL_subInventoryQty &= " inner join TBB014 b on a.A01=b.A01 and a.A02=b.A02"
                    strSQL_subInventoryQty &= " where a.A01={0} Group by a.C01,a.A02,b.C18"
                    strSQL_subInventoryQty = String.Format(strSQL_subInventoryQty, DB.sqlstr(str單號, False))
                    sb.AppendLine(strSQL_subInventoryQty)

                Case "TBB163" '盤點表確認
                    If str單號.Trim <> "" Then
                        ' Stamps TBB163 itself: C16/C18 are set once, and C17/C19 on every call,
                        ' both immediately.
                        strSQL = String.Format(" Update TBB163 set C16={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C18={0}", DB.sqlstr(str登入者, False))
                        strSQL &= " where " & Ft_IIF_Isnull(DB.PubDBType, "C16", "''") & "=''"
                        strSQL &= String.Format(" and A01={0}", DB.sqlstr(str單號, False))
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()

                        strSQL = String.Format(" Update TBB163 set C17={0},", DB.sqlstr(ctime12, False))
                        strSQL &= String.Format(" C19={0}", DB.sqlstr(str登入者, False))
                        strSQL &= String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                        DB.objCmd.CommandText = strSQL
                        DB.objCmd.ExecuteNonQuery()
                    End If
                    ' Reads TBB164 lines against TBB163 headers and puts C03 times intpn into C05
                    ' only, with every other quantity column 0.
                    strSQL_subInventoryQty =
                        " Select a.C01 as A01,a.A02,b.C32 as A03,0 as C01," &
                        " ' ' as C02,0 as C03,0 as C04,sum(a.C03 * " & intpn & ") as C05 "
                    strSQL_subInventoryQty &=
                        " into " & Ft_Tb(DB.PubDBType, "subInventoryQty") & "  From TBB164 a "
                    strSQL_subInventoryQty &= " inner join TBB163 b on a.A01=b.A01 and a.A02=b.A02"
                    strSQL_subInventoryQty &= " where a.A01={0} Group by a.C01,a.A02,b.C32"
                    strSQL_subInventoryQty = String.Format(strSQL_subInventoryQty, DB.sqlstr(str單號, False))
                    sb.AppendLine(strSQL_subInventoryQty)

            End Select

            ' Reached only when strType matched no branch, since every branch appends to sb.
            If sb.Length = 0 Then
                Err.Description = "參數送入異常!!"
                Err.Raise(1)
            End If

            ' Sends every queued statement in one call. The statements depend on one another, so
            ' they must run in the order they were appended.
            Exec_SqlMSAC(DB, sb, False, Nothing)

            ' Runs only after the batch has built subInventoryQty. It receives the same ctime12
            ' that was used for the header stamps.
            If fun_stockUpdate(DB, ctime12, ErrMessage) = False Then
                Err.Description = ErrMessage
                Err.Raise(1)
            End If

        Catch ex As Exception
            ' In Visual Basic the Err object reflects the caught exception. ErrMessage therefore
            ' gets either the text set before Err.Raise or the message of a database or runtime
            ' exception.
            ErrMessage = Err.Description
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into SQL values joined by commas for an IN clause. Each item is
    ''' trimmed and loses one pair of surrounding single quotes, with doubled quotes inside reduced
    ''' to one. It is then quoted again through DB.sqlstr, so quoted and unquoted input give the
    ''' same value: for example, "a, 'b'" yields the two values a and b.
    ''' </summary>
    Private Function fun_sqlInList(ByRef DB As ClassDB, strList As String) As String
        Dim items As New List(Of String)
        For Each s As String In strList.Split(","c)
            Dim v As String = s.Trim
            ' The length check keeps a lone "'" from reaching Substring(1, -1), which would throw.
            ' Such an item is kept as it is.
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2).Replace("''", "'")
            End If
            ' Empty items, such as those from ",," or a trailing comma, are dropped.
            If v <> "" Then items.Add(DB.sqlstr(v, False))
        Next
        ' Returns an empty string when every item was empty.
        Return String.Join(",", items)
    End Function

End Class
