' Item-related helpers that run SQL through a ClassDB. They check that an API code is unique,
' write an item's first average-cost record, assign size short codes, log a price change and
' validate a key code. Values are quoted with DB.sqlstr and run through DB.objCmd, DB.GetData or
' DB.GetDataTable. The functions with a Try block report errors by setting Err.Description and
' calling Err.Raise, then copy that text into their ByRef message and return False. subTBBCostAvg
' and up_short have no handler, so their database errors reach the caller.
Partial Public Class Bfun

#Region "技術媽"
    ''' <summary>
    ''' Returns True only when no other item (A01 different from byItemCode) already has byAPICode
    ''' in C66. Rows with a blank C66 never count as a match.
    ''' </summary>
    Public Function fun_chack_APIItemCode(ByRef DB As ClassDB, ByVal cName As String, ByVal byItemCode As String, ByVal byAPICode As String, ByRef errMessage As String) As Boolean
        Dim strSQL As String
        Dim IsOk As Boolean = False
        Dim DT As New DataTable
        Dim R As String = ""

        Try
            errMessage = ""
            strSQL = " select A01,C27 from TBA011 where C66<>'' and C66={0} and A01<>{1}"
            strSQL = String.Format(strSQL, DB.sqlstr(byAPICode, False), DB.sqlstr(byItemCode, False))

            DT = DB.GetDataTable(DB, strSQL, R)
            ' A non-empty R means GetDataTable failed; raising here routes that text into
            ' errMessage through the Catch.
            If R.Trim <> "" Then
                Err.Description = R : Err.Raise(1)
            End If

            If DT.Rows.Count > 0 Then '檢查技術媽 有一樣的
                Dim IsDisable As String = ""

                ' Only the first conflicting row is reported. A C27 of "Y" adds the disabled-item
                ' label to the message.
                If Fun_Days.Trim(DT.Rows(0).Item("C27")) = "Y" Then
                    IsDisable = " 失效商品"
                End If
                Err.Description = cName & IsDisable & "[" & Fun_Days.Trim(DT.Rows(0).Item("A01")) & "]已使用 API代碼:" & byAPICode
                Err.Raise(1)
            End If

            DT.Clear()
            DT.Reset()
            IsOk = True

        Catch ex As Exception
            errMessage = Err.Description
            IsOk = False
        Finally
        End Try

        Return IsOk
    End Function
#End Region

#Region "平均成本記錄"

    ''' <summary>
    ''' Writes a product's first average-cost row at most once. A zero cost, or any existing row
    ''' whose C02 equals the trimmed product code, makes it do nothing.
    ''' </summary>
    Public Sub subTBBCostAvg(ByRef DB As ClassDB, ByVal strPID As String, ByVal intCost As Double)

        Dim strSQL As String = ""
        Dim strTmp As String = ""

        If intCost = 0 Then Exit Sub
        '防呆 - - 若已有資料 先 不新增

        strSQL = "select top 1 C01 from TBBCostAvg where C02 =" & DB.sqlstr(strPID.Trim, False)
        strTmp = DB.GetData(DB, strSQL, False).Trim

        If strTmp = "" Then
            ' The new row stores the cost in both C06 and C08, with the current day and time from
            ' Fun_Days in C01, C11 and C12.
            strSQL = "insert into TBBCostAvg (C01,C02,C03,C04,C05,C06,C07,C08,C09,C10,C11,C12,C13,C14,C15,C16,C17) " & _
                     "values ( '" & Fun_Days.Cdays & "'," & DB.sqlstr(strPID.Trim, False) & ",'8','商品新增',0," & intCost.ToString & ",0," & intCost.ToString & ",0,'A','" & Fun_Days.Ctime & "','" & Fun_Days.Cdays & "','','','','',0)"

            DB.objCmd.CommandText = strSQL
            DB.objCmd.ExecuteNonQuery()
        End If
    End Sub

#End Region

#Region "UP_短碼"

    ''' <summary>
    ''' Sets each TBA011 item's C43 and C46 from the TBA011SIZE row whose A01 appears in the item's
    ''' C01 or A01 after a '-' or '_'. Returns False with no changes when a single product is
    ''' requested and DB.PuC708 is "B", or when TBA011SIZE is empty.
    ''' </summary>
    Public Function up_short(ByRef DB As ClassDB, ByVal ALL_UPDATE As Boolean, Optional ByVal proid As String = "") As Boolean

        If proid <> "" AndAlso DB.PuC708 = "B" Then Return False

        Dim sbSQL As New System.Text.StringBuilder()
        Dim DT As New DataTable
        Dim strSQL As String = "", WHERE_1 As String = "", WHERE_2 As String = ""
        Dim intI As Integer = 0
        Dim Result1 As String = ""

        strSQL = "select * from TBA011SIZE "
        DT = DB.GetDataTable(DB, strSQL, Result1)
        ' There is no Try here, so the raised error propagates to the caller.
        If Result1.Trim <> "" Then
            Err.Description = Result1 : Err.Raise(1)
        End If

        If DT.Rows.Count = 0 Then Return False


        If proid = "" Then
            WHERE_1 = ""
        Else
            WHERE_1 = " and a.A01=" & DB.sqlstr(proid, False)
        End If

        If ALL_UPDATE Then
            WHERE_2 = ""
        Else
            ' Without ALL_UPDATE, only items whose C43 is still blank are touched. A code that is
            ' already assigned, including one set by an earlier statement in this batch, is kept.
            WHERE_2 = " and rtrim(a.C43) = ''"
        End If

        sbSQL.Length = 0
        strSQL = ""
        strSQL = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBA011", "TBA011SIZE", "a.C43=b.A01,a.C46=b.C01", "1=1", _
                                        "" & _
                                        fun_TQL.Ft_Instr(DB.PubDBType, "a.C01", "'-'+b.A01") & " <> 0 " & _
                                        WHERE_1 & _
                                        WHERE_2)
        ' The four statements are queued in this order: C01 with '-', C01 with '_', A01 with '-',
        ' A01 with '_'. Exec_Sql then sends them together.
        sbSQL.AppendLine(strSQL)
        strSQL = ""
        strSQL = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBA011", "TBA011SIZE", "a.C43=b.A01,a.C46=b.C01", "1=1", _
                                        "" & _
                                        fun_TQL.Ft_Instr(DB.PubDBType, "a.C01", "'_'+b.A01") & " <> 0 " & _
                                        WHERE_1 & _
                                        WHERE_2)
        sbSQL.AppendLine(strSQL)
        strSQL = ""
        strSQL = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBA011", "TBA011SIZE", "a.C43=b.A01,a.C46=b.C01", "1=1", _
                                        "" & _
                                        fun_TQL.Ft_Instr(DB.PubDBType, "a.A01", "'-'+b.A01") & " <> 0 " & _
                                        WHERE_1 & _
                                        WHERE_2)
        sbSQL.AppendLine(strSQL)
        strSQL = ""
        strSQL = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBA011", "TBA011SIZE", "a.C43=b.A01,a.C46=b.C01", "1=1", _
                                        "" & _
                                        fun_TQL.Ft_Instr(DB.PubDBType, "a.A01", "'_'+b.A01") & " <> 0 " & _
                                        WHERE_1 & _
                                        WHERE_2)
        sbSQL.AppendLine(strSQL)


        fun_TQL.Exec_Sql(DB, sbSQL, 0, True, "")
        sbSQL.Clear()
        Return True
    End Function
#End Region

#Region "共用檢查"

    Public Function fun_商品售價異動(ByRef DB As ClassDB, ByVal by商品代號 As String, ByRef referrMessage As String) As Boolean

        Dim strSql As String = ""
        Dim IsOk As Boolean
        Dim strA01 As String = ""

        ' A blank product code counts as success, and nothing is logged.
        If Fun_Days.Trim(by商品代號) = "" Then Return True
        Try
            strA01 = DB.GetData(DB, "select max(A01) from TBC100 ", False)
            ' The next A01 is one above the current maximum, or 1 on an empty table. For example,
            ' a maximum of 57 gives 58.
            If strA01.Trim = "" Then
                strA01 = "1"
            Else
                strA01 = CDBL_X(strA01) + 1
            End If

            Dim nn As String = System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)

            strSql = " insert into TBC100 (A01,C01,C02,C03,C04,C05,C06) "
            ' The insert copies A01, C09 and C06 from TBA011, along with the invariant-culture
            ' timestamp and the tag WebAPI. If the product is not in TBA011, no row is inserted,
            ' yet True is still returned.
            strSql = strSql & String.Format(" select {0},A01,C09,{1},{2},'',C06 from TBA011 ", DB.sqlstr(strA01, True), DB.sqlstr(nn, False), DB.sqlstr("WebAPI", False))
            strSql = strSql & String.Format(" where A01={0}", DB.sqlstr(by商品代號, False))
            DB.objCmd.CommandText = strSql
            DB.objCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            referrMessage = Err.Description
            Return False
        Finally
        End Try
    End Function
#End Region

#Region "檢查代號是否合法"

    ''' <summary>
    ''' Returns an empty string when the value is blank, when rDataFlag is not 1, or when
    ''' ChackData_KeyID_IsItLegal accepts it with type "B". Otherwise it returns that check's error
    ''' message.
    ''' </summary>
    Public Function ChackDatafineName(ByVal rData As String _
                                      , ByVal rColName As String _
                                      , ByVal rDataFlag As Integer) As String

        If Fun_Days.Trim(rData) <> "" And (rDataFlag = 1) Then
            Dim erroMsg As String = ""
            If Not ChackData_KeyID_IsItLegal(rData, rColName, "B", erroMsg) Then
                Return erroMsg
            End If
        End If

        Return ""
    End Function

#End Region

End Class
