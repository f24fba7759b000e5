' Computes opening stock for one item, batch and expiry date, and copies stock-adjustment lines
' into TBB005 before working out adjustment quantities. fun_stockBeginning_GS adds up signed C07
' quantities from eight document queries dated before a given day, in one SQL statement on MSSQL
' and as separate queries elsewhere. fun_stockTBB007TempQtyEdit reads the TBB006 header and adds
' any missing TBB005 rows through a staging table. It then stamps those rows and updates the line
' table from TBB005 C01, with a different formula for each header C03 code. Both return False with
' a message instead of throwing, and both share DB's command, adapter and DB type.
Partial Public Class Bislogic

    ''' <summary>
    ''' 庫存初期值=0
    ''' </summary>
    ''' <param name="bleQty">期初庫存量</param>
    ''' <remarks>客製</remarks>
    Public Function fun_stockBeginning_GS(ByRef DB As ClassDB, ByVal strWh As String, ByVal strDay As String, ByVal strItem As String, ByVal str批號 As String, ByVal str有效日 As String, ByRef bleQty As Double, ByRef referrmsg As String) As Boolean
        ' Each query sums detail C07 for rows whose detail C01 equals the item, C03 the batch and
        ' C04 the expiry date, and whose header C01 is strictly before strDay. Quantities dated on
        ' strDay itself are therefore left out. Receipt-type tables add and issue-type tables
        ' subtract, and the sign is written into the summed expression, so every partial result is
        ' added. A blank warehouse drops the warehouse filter, so all warehouses are counted.
        Dim strsql As String
        Dim stb As New System.Text.StringBuilder
        referrmsg = ""
        Try
            ' MSSQL gets the eight subqueries joined into one scalar expression and runs one round
            ' trip; any other DB type runs them one at a time and adds them in code.
            If DB.PubDBType = "MSSQL" Then
                stb.Clear()
                ' The builder ends up as "Select" followed by eight parenthesised subqueries
                ' joined with "+". Each subquery must therefore return one scalar row.
                stb.AppendLine("Select ")
                strsql = " select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C07") & " from TBB014 a  "
                strsql &= " inner join TBB015GS b on a.A01=b.A01 "
                ' {0} and {1} are left open here and filled only after the batch, expiry and
                ' warehouse conditions are appended, so that Format sees the whole text.
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                ' Each document table keeps its warehouse in a different header column (C18, C13,
                ' C11, C10, C43, C02 or C03), so the filter column changes from block to block.
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C18={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                stb.AppendLine("(" & strsql & ")+")

                ' The minus sign inside the summed expression makes these rows lower the stock,
                ' while the "+" joining the subqueries stays unchanged.
                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C07") & " from TBB016 a  "
                strsql &= " inner join TBB017GS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C13={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                stb.AppendLine("(" & strsql & ")+")


                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C07") & " from TBB018 a  "
                strsql &= " inner join TBB019GS b on a.A01=b.A01"
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C11={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                stb.AppendLine("(" & strsql & ")+")

                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C07") & " from TBB020 a  "
                strsql &= " inner join TBB021GS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C10={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                stb.AppendLine("(" & strsql & ")+")

                ' TBB009 subtracts and TBB009R adds, and both filter the warehouse on header C43.
                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C07") & " from TBB009 a  "
                strsql &= " inner join TBB011GS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C43={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                stb.AppendLine("(" & strsql & ")+")

                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C07") & " from TBB009R a  "
                strsql &= " inner join TBB011RGS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C43={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                stb.AppendLine("(" & strsql & ")+")

                ' TBB006 joins its detail on both A01 and A02, unlike the other tables, which join
                ' on A01 only.
                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C07") & " from TBB006 a  "
                strsql &= " inner join TBB007GS b on a.A01=b.A01 and a.A02=b.A02 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C13={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                stb.AppendLine("(" & strsql & ")+")

                ' TBB107/TBB108GS is counted twice: subtracted when the warehouse matches C02 and
                ' added when it matches C03. With a blank warehouse both terms have the same
                ' conditions and cancel, for example -5 + 5 = 0.
                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C07") & " from TBB107 a  "
                strsql &= " inner join TBB108GS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C02={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                stb.AppendLine("(" & strsql & ")+")

                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C07") & " from TBB107 a  "
                strsql &= " inner join TBB108GS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C03={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                ' The last subquery has no trailing "+", so the expression stays valid.
                stb.AppendLine("(" & strsql & ")")

                ' The scalar from GetData becomes the opening quantity in one assignment.
                bleQty = DB.GetData(DB, stb.ToString)
            Else
                strsql = " select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C07") & " from TBB014 a  "
                strsql &= " inner join TBB015GS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C18={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                ' This first "=" replaces whatever the caller passed in bleQty; every later block
                ' adds with "+=". If a later query fails, bleQty keeps the partial sum built so
                ' far.
                bleQty = DB.GetData(DB, strsql)


                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C07") & " from TBB016 a  "
                strsql &= " inner join TBB017GS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C13={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                bleQty += DB.GetData(DB, strsql)


                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C07") & " from TBB018 a  "
                strsql &= " inner join TBB019GS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C11={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                bleQty += DB.GetData(DB, strsql)


                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C07") & " from TBB020 a  "
                strsql &= " inner join TBB021GS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C10={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                bleQty += DB.GetData(DB, strsql)

                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C07") & " from TBB009 a  "
                strsql &= " inner join TBB011GS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C43={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                bleQty += DB.GetData(DB, strsql)

                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C07") & " from TBB009R a  "
                strsql &= " inner join TBB011RGS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C43={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                bleQty += DB.GetData(DB, strsql)

                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C07") & " from TBB006 a  "
                strsql &= " inner join TBB007GS b on a.A01=b.A01 and a.A02=b.A02 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C13={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                bleQty += DB.GetData(DB, strsql)


                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C07") & " from TBB107 a  "
                strsql &= " inner join TBB108GS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C02={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                bleQty += DB.GetData(DB, strsql)

                strsql = "select " & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C07") & " from TBB107 a  "
                strsql &= " inner join TBB108GS b on a.A01=b.A01 "
                strsql &= " where a.C01 < {0} and b.C01={1}"
                strsql &= String.Format(" and b.C03={0}", DB.sqlstr(str批號))
                strsql &= String.Format(" and b.C04={0}", DB.sqlstr(str有效日))
                If Trim(strWh) <> "" Then
                    strsql &= String.Format(" and a.C03={0} ", DB.sqlstr(strWh))
                End If
                strsql = String.Format(strsql, DB.sqlstr(strDay), DB.sqlstr(strItem))
                bleQty += DB.GetData(DB, strsql)
            End If
        Catch ex As Exception
            ' Any failure comes back as False with the error text in referrmsg, and the True
            ' result is skipped.
            referrmsg = Err.Description
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' 將TBB007資料轉入Temp
    ''' </summary>
    ''' <remarks>客製</remarks>
    Public Function fun_stockTBB007TempQtyEdit(ByRef DB As ClassDB, ByVal str單號 As String, ByVal str店代號 As String, ByVal strTableName As String, ByRef ErrMessage As String) As Boolean
        ' Uses header C03 to choose the formula and C13 as the adjustment category (TBB005 A03).
        ' Lines come from strTableName rows whose A01 is the document number, and each line's C01
        ' is matched to TBB005 A01. The order is fixed: TBB005 rows must exist and be stamped
        ' before the line table reads their C01.
        Dim strsql As String
        Dim dt_tb6 As New DataTable
        Dim str入庫否 As String
        Dim str調整類別 As String
        Dim sqlwhere As String
        Try

            ' A failed certification check raises with the returned message as the description, so
            ' the Catch passes it back through ErrMessage.
            If Not fun_App7.pub_chack_Certification(ErrMessage) Then
                Err.Description = ErrMessage
                Err.Raise(1)
            End If
            strsql = " select A01,C03,C13 from TBB006 "
            strsql &= String.Format(" where A01={0}", DB.sqlstr(str單號))
            DB.objCmd.CommandText = strsql
            DB.objAdapt.SelectCommand = DB.objCmd
            DB.objAdapt.Fill(dt_tb6)
            ' With no header row there are no flags to read, so processing stops with an error
            ' before any table is written.
            If dt_tb6.Rows.Count <= 0 Then
                Err.Description = "工程師注意!!送入調整單號不存在!!"
                Err.Raise(1)
            End If
            ' C03 selects the update formula below, and C13 becomes A03 of the TBB005 rows and
            ' filters every later update.
            str入庫否 = dt_tb6.Rows(0).Item("C03").ToString
            str調整類別 = dt_tb6.Rows(0).Item("C13").ToString

            ' A staging table left by a run that failed before its drop is dropped first.
            Exec_Sql(DB, New System.Text.StringBuilder(" drop table " & Ft_Tb(DB.PubDBType, "TBB005Temp170817")), 0, False, "")

            ' Builds one staging row per line, keyed by the line's C01 with A02 fixed to "A" and
            ' A03 set to the category. C01, C03, C04 and C05 start at zero and C02 starts as a
            ' single space.
            strsql = " select C01 as A01,"
            strsql &= String.Format("{0} as A02,", DB.sqlstr("A"))
            strsql &= String.Format("{0} as A03,", DB.sqlstr(str調整類別))
            strsql &= String.Format("{0} as C01,", DB.sqlstr("0", True))
            strsql &= String.Format("{0} as C02,", DB.sqlstr(" "))
            strsql &= String.Format("{0} as C03,", DB.sqlstr("0", True))
            strsql &= String.Format("{0} as C04,", DB.sqlstr("0", True))
            strsql &= String.Format("{0} as C05", DB.sqlstr("0", True))
            strsql &= " into " & Ft_Tb(DB.PubDBType, "TBB005Temp170817")
            strsql &= " from " & strTableName
            strsql &= String.Format(" where A01={0}", DB.sqlstr(str單號))
            DB.objCmd.CommandText = strsql
            DB.objCmd.ExecuteNonQuery()

            ' The left join with "b.a01 is null" inserts only keys (A01, A02, A03) not yet in
            ' TBB005, so running the same document again adds no duplicates and keeps existing C01
            ' values.
            strsql = " Insert into TBB005(A01,A02,A03,C01,C02,C03,C04,C05)"
            strsql &= " select a.A01,a.A02,a.A03,a.C01,a.C02,a.C03,a.C04,a.C05 "
            strsql &= " from " & Ft_Tb(DB.PubDBType, "TBB005Temp170817") & " a left join TBB005 b "
            strsql &= " on a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03"
            strsql &= " Where b.a01 is null "
            DB.objCmd.CommandText = strsql
            DB.objCmd.ExecuteNonQuery()

            ' The staging table is dropped straight away, so the next call can create it again
            ' with the same name.
            strsql = " drop table " & Ft_Tb(DB.PubDBType, "TBB005Temp170817")
            DB.objCmd.CommandText = strsql
            DB.objCmd.ExecuteNonQuery()

            ' Every TBB005 row for this document's items and category gets C02 set to the current
            ' timestamp text, including rows that already existed.
            sqlwhere = String.Format(" b.A01={0}", DB.sqlstr(str單號))
            sqlwhere &= String.Format(" and a.A03={0}", DB.sqlstr(str調整類別))
            strsql = Ft_Update_Join(DB.PubDBType, "TBB005", strTableName, _
                            "a.C02='" & Fun_Days.getDayyyyyMMddHHmmssfff & "'", "a.A01=b.C01", sqlwhere)
            DB.objCmd.CommandText = strsql
            DB.objCmd.ExecuteNonQuery()

            ' Only codes "001" and "002" are accepted, and any other value raises an error. The
            ' TBB005 rows inserted and stamped above are not rolled back by this code.
            Select Case str入庫否
                Case "001" '盤入，實盤量-系統賬面量=調整量，第三、四階段回寫團層C04實盤量
                    sqlwhere = String.Format(" a.A01={0}", DB.sqlstr(str單號))
                    sqlwhere &= String.Format(" and b.A03={0}", DB.sqlstr(str調整類別))
                    ' C02 becomes line C07 minus TBB005 C01, and C06 keeps the TBB005 value. For
                    ' example, C07 = 10 and C01 = 7 give C02 = 3 and C06 = 7. For a row just
                    ' inserted, C01 is 0, so C02 equals C07.
                    strsql = Ft_Update_Join(DB.PubDBType, strTableName, "TBB005", _
                                "a.C02=a.C07-b.C01,a.C06=b.C01", "a.C01=b.A01", sqlwhere)
                    DB.objCmd.CommandText = strsql
                    DB.objCmd.ExecuteNonQuery()
                Case "002" '盤出，盤出量-實扣量(系統賬面量-實盤量)=調整量，第三、四階段回寫團層C04實盤量
                    sqlwhere = String.Format(" a.A01={0}", DB.sqlstr(str單號))
                    sqlwhere &= String.Format(" and b.A03={0}", DB.sqlstr(str調整類別))
                    ' This works the other way: C07 is rebuilt as TBB005 C01 plus line C02. For
                    ' example, C01 = 7 and C02 = 3 give C07 = 10 and C06 = 7.
                    strsql = Ft_Update_Join(DB.PubDBType, strTableName, "TBB005", _
                                "a.C07=b.C01+a.C02,a.C06=b.C01", "a.C01=b.A01", sqlwhere)
                    DB.objCmd.CommandText = strsql
                    DB.objCmd.ExecuteNonQuery()
                Case Else
                    Err.Description = "工程師注意!!主單參數錯誤!!"
                    Err.Raise(1)
            End Select
        Catch ex As Exception
            ' Err.Description was set before each Raise, so the specific message reaches the
            ' caller.
            ErrMessage = Err.Description
            Return False
        End Try
        Return True
    End Function


End Class
