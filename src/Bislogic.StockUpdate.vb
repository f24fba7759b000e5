' Applies stock movements from document detail tables to running inventory totals held in TBB005
' and TBB005GS. fun_stockEdit_GS checks the sign multiplier, copies one document's rows into the
' work table InvQty_220928 with signed quantities, and then calls fun_stockUpdate_GS.
' fun_stockUpdate_GS groups that table by seven keys, stamps and adds to matching TBB005GS rows,
' inserts keys that are missing, and drops both work tables. fun_stockUpdate, InventoryQty and
' InventoryQtyDiff do the same merge into TBB005 from subInventoryQty, which the caller must fill
' first. fun_stockRecount instead rebuilds TBB005.C01 from the document tables.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Math
Partial Public Class Bislogic

    ''' <summary>
    ''' Returns False only when intpn is outside -1..1, with referrmsg set. An unknown strType, or a
    ''' False result from fun_stockUpdate_GS, is raised through Err.Raise rather than returned.
    ''' </summary>
    Public Function fun_stockEdit_GS(ByRef DB As ClassDB, ByVal strType As String, ByVal strTable As String, ByVal s單據日期 As String, _
                         ByVal intpn As Integer, ByVal str單號 As String, ByVal str登入者 As String, ByRef referrmsg As String) As Boolean
        referrmsg = ""
        Dim mySql As String = ""
        Dim reccnt As Integer
        Dim sqlstring As New StringBuilder

        ' MaxDay is passed whole to fun_stockUpdate_GS, which stores it in C08 of new TBB005GS
        ' rows. Its last eight characters go to TBB006.C14 in the TBB007GS case.
        Dim MaxDay As String = ctime5()
        Dim sEdieDayHms As String = Right(MaxDay, 8)
        ' Both TBB108GS row sets use this fixed A02 value instead of a per-row A02 column.
        Dim WH_A01_Other As String = "A"

        'strType=庫存異動來源
        'strTable=單頭主Key
        'intpn=庫存動態值
        If intpn >= -1 And intpn <= 1 Then
        Else
            ' Only -1, 0 and 1 get past the check. For example, intpn=2 stops here before anything
            ' is written. With 0 the rows carry zero quantity, yet the merge still stamps C02 and
            ' inserts any missing keys.
            referrmsg = "資料發生異常!!請重新在執行一次。"
            Return False
        End If
        ' Each branch below creates InvQty_220928 with SELECT ... INTO, which needs the name to be
        ' free, so any leftover copy is dropped first.
        sqlstring.AppendLine(" drop table " & Ft_Tb(DB.PubDBType, "InvQty_220928"))
        Exec_Sql(DB, sqlstring, 0, False, "")

        ' The match ignores case. Each branch copies the rows whose A01 equals 單號 from the table
        ' named by strType. Detail C01 becomes key A01, C02..C06 become A03..A07, and C07 times
        ' intpn becomes the quantity.
        Select Case strType.ToUpper
            Case "TBB007GS".ToUpper
                '更新庫存資料庫
                If str單號.Trim() <> "" Then
                    ' Only the TBB007GS branch touches a header: when 單號 is not blank, the TBB006
                    ' row with that A01 gets the eight-character time in C14.
                    mySql = " Update TBB006 set "
                    mySql += String.Format(" C14={0}", DB.sqlstr(sEdieDayHms, False))
                    mySql += String.Format(" where A01={0}", DB.sqlstr(str單號, False))
                    DB.objCmd.CommandText = mySql
                    reccnt = DB.objCmd.ExecuteNonQuery()
                End If
                mySql = " select a.C01 as A01,a.A02 as A02,a.C02 as A03"
                mySql += ",a.C03 as A04,a.C04 as A05,a.C05 as A06,a.C06 as A07"
                ' intpn is joined in as integer text. Example: C07=5 with intpn=-1 gives C01=-5,
                ' so the merge subtracts 5 from TBB005GS.C01.
                mySql += ",(a.C07 * " & intpn & ") as C01"
                ' C03..C05 are zero, so for these sources the merge adds nothing to those columns.
                mySql += ",0 as C03,0 as C04,0 as C05"
                mySql += " into " & Ft_Tb(DB.PubDBType, "InvQty_220928") & " from TBB007GS a"
                mySql += String.Format(" where a.A01={0}", DB.sqlstr(str單號, False))
                DB.objCmd.CommandText = mySql
                reccnt = DB.objCmd.ExecuteNonQuery()
            ' Same column mapping as TBB007GS, with no header update. The next several cases
            ' differ only in their source table.
            Case "TBB011GS".ToUpper
                mySql = " select a.C01 as A01,a.A02 as A02,a.C02 as A03"
                mySql += ",a.C03 as A04,a.C04 as A05,a.C05 as A06,a.C06 as A07"
                mySql += ",(a.C07 * " & intpn & ") as C01"
                mySql += ",0 as C03,0 as C04,0 as C05"
                mySql += " into " & Ft_Tb(DB.PubDBType, "InvQty_220928") & " from TBB011GS a"
                mySql += String.Format(" where a.A01={0}", DB.sqlstr(str單號, False))
                DB.objCmd.CommandText = mySql
                reccnt = DB.objCmd.ExecuteNonQuery()
            Case "TBB011RGS".ToUpper
                mySql = " select a.C01 as A01,a.A02 as A02,a.C02 as A03"
                mySql += ",a.C03 as A04,a.C04 as A05,a.C05 as A06,a.C06 as A07"
                mySql += ",(a.C07 * " & intpn & ") as C01"
                mySql += ",0 as C03,0 as C04,0 as C05"
                mySql += " into " & Ft_Tb(DB.PubDBType, "InvQty_220928") & " from TBB011RGS a"
                mySql += String.Format(" where a.A01={0}", DB.sqlstr(str單號, False))
                DB.objCmd.CommandText = mySql
                reccnt = DB.objCmd.ExecuteNonQuery()
            Case "TBB015GS".ToUpper
                mySql = " select a.C01 as A01,a.A02 as A02,a.C02 as A03"
                mySql += ",a.C03 as A04,a.C04 as A05,a.C05 as A06,a.C06 as A07"
                mySql += ",(a.C07 * " & intpn & ") as C01"
                mySql += ",0 as C03,0 as C04,0 as C05"
                mySql += " into " & Ft_Tb(DB.PubDBType, "InvQty_220928") & " from TBB015GS a"
                mySql += String.Format(" where a.A01={0}", DB.sqlstr(str單號, False))
                DB.objCmd.CommandText = mySql
                reccnt = DB.objCmd.ExecuteNonQuery()
            Case "TBB017GS".ToUpper
                mySql = " select a.C01 as A01,a.A02 as A02,a.C02 as A03"
                mySql += ",a.C03 as A04,a.C04 as A05,a.C05 as A06,a.C06 as A07"
                mySql += ",(a.C07 * " & intpn & ") as C01"
                mySql += ",0 as C03,0 as C04,0 as C05"
                mySql += " into " & Ft_Tb(DB.PubDBType, "InvQty_220928") & " from TBB017GS a"
                mySql += String.Format(" where a.A01={0}", DB.sqlstr(str單號, False))
                DB.objCmd.CommandText = mySql
                reccnt = DB.objCmd.ExecuteNonQuery()
            Case "TBB108GS".ToUpper
                'TBB108請參考TBB007GS
                Dim iPN2 As Integer = intpn * -1
                ' TBB108GS yields two rows per detail line, both under A02 "A". For example, with
                ' intpn=1, C07=3, C02=W1 and C09=W2, A03 W1 gets +3 and A03 W2 gets -3.
                mySql = " select a.C01 as A01,'" & WH_A01_Other & "' as A02,a.C02 as A03"
                mySql += ",a.C03 as A04,a.C04 as A05,a.C05 as A06,a.C06 as A07"
                mySql += ",(a.C07 * " & intpn & ") as C01"
                mySql += ",0 as C03,0 as C04,0 as C05"
                mySql += " into " & Ft_Tb(DB.PubDBType, "InvQty_220928") & " from TBB108GS a"
                mySql += String.Format(" where a.A01={0}", DB.sqlstr(str單號, False))
                DB.objCmd.CommandText = mySql
                reccnt = DB.objCmd.ExecuteNonQuery()

                ' The table already exists from the statement above, so this second set is
                ' appended with INSERT instead of SELECT INTO.
                mySql = " insert into " & Ft_Tb(DB.PubDBType, "InvQty_220928") & " (A01,A02,A03,A04,A05,A06,A07,C01,C03,C04,C05) "
                mySql += " select a.C01 as A01,'" & WH_A01_Other & "' as A02,a.C09 as A03"
                mySql += ",a.C03 as A04,a.C04 as A05,a.C05 as A06,a.C06 as A07"
                mySql += ",(a.C07 * " & iPN2 & ") as C01"
                mySql += ",0 as C03,0 as C04,0 as C05"
                mySql += " from TBB108GS a"
                mySql += String.Format(" where a.A01={0}", DB.sqlstr(str單號, False))
                DB.objCmd.CommandText = mySql
                reccnt = DB.objCmd.ExecuteNonQuery()
            Case "TBB019GS".ToUpper
                mySql = " select a.C01 as A01,a.A02 as A02,a.C02 as A03"
                mySql += ",a.C03 as A04,a.C04 as A05,a.C05 as A06,a.C06 as A07"
                mySql += ",(a.C07 * " & intpn & ") as C01"
                mySql += ",0 as C03,0 as C04,0 as C05"
                mySql += " into " & Ft_Tb(DB.PubDBType, "InvQty_220928") & " from TBB019GS a"
                mySql += String.Format(" where a.A01={0}", DB.sqlstr(str單號, False))
                DB.objCmd.CommandText = mySql
                reccnt = DB.objCmd.ExecuteNonQuery()
            Case "TBB021GS".ToUpper
                mySql = " select a.C01 as A01,a.A02 as A02,a.C02 as A03"
                mySql += ",a.C03 as A04,a.C04 as A05,a.C05 as A06,a.C06 as A07"
                mySql += ",(a.C07 * " & intpn & ") as C01"
                mySql += ",0 as C03,0 as C04,0 as C05"
                mySql += " into " & Ft_Tb(DB.PubDBType, "InvQty_220928") & " from TBB021GS a"
                mySql += String.Format(" where a.A01={0}", DB.sqlstr(str單號, False))
                DB.objCmd.CommandText = mySql
                reccnt = DB.objCmd.ExecuteNonQuery()
            ' TBB011LGS puts the signed quantity in C03 and leaves C01 at zero, so only
            ' TBB005GS.C03 changes for these rows.
            Case "TBB011LGS".ToUpper
                mySql = " select a.C01 as A01,a.A02 as A02,a.C02 as A03"
                mySql += ",a.C03 as A04,a.C04 as A05,a.C05 as A06,a.C06 as A07"
                mySql += ",0 as C01"
                mySql += ",(a.C07 * " & intpn & ") as C03"
                mySql += ",0 as C04,0 as C05"
                mySql += " into " & Ft_Tb(DB.PubDBType, "InvQty_220928") & " from TBB011LGS a"
                mySql += String.Format(" where a.A01={0}", DB.sqlstr(str單號, False))
                DB.objCmd.CommandText = mySql
                reccnt = DB.objCmd.ExecuteNonQuery()
            Case Else
                ' Any other strType raises error 1 here, before fun_stockUpdate_GS runs. The work
                ' table was just dropped and is not recreated.
                Err.Description = "參數送入異常!!"
                Err.Raise(1, , )
        End Select
        ' InvQty_220928 is the hand-off between the two methods. A False result is turned into a
        ' raised error that carries referrmsg.
        If fun_stockUpdate_GS(DB, s單據日期, MaxDay, referrmsg) = False Then
            Err.Description = referrmsg
            Err.Raise(1, , )
        End If
        Return True
    End Function
    ''' <summary>
    ''' The caller must fill the temp table subInventoryQty (A01, A02, A03, C01, C03..C05) before
    ''' calling. Any exception ends in False, with the message taken from the VB Err object.
    ''' </summary>
    Public Function fun_stockUpdate(ByRef DB As ClassDB, ByVal strEdieDayHms As String, ByRef ErrMessage As String) As Boolean
        Dim mySql As String
        Dim reccnt As Integer
        Dim sqlstring As New StringBuilder
        Dim strWH_T As String = ""
        Try
            ' One A03 value is read with no ORDER BY. When the rows hold several A03 values, only
            ' one TBA001WH row gets the C28 stamp.
            mySql = "select top 1 A03 from " & Ft_TableTemp(DB.PubDBType, "subInventoryQty")
            strWH_T = DB.GetData(DB, mySql, False)
            ' When GetData gives an empty string, the warehouse stamp is skipped.
            If strWH_T <> "" Then
                mySql = " update TBA001WH set C28 ='" & strEdieDayHms.Replace("'", "''") & "' where A01='" & strWH_T.Replace("'", "''") & "'"
                DB.objCmd.CommandText = mySql
                reccnt = DB.objCmd.ExecuteNonQuery()
            End If
            ' Grouping merges duplicate keys into one row. For example, two rows for the same
            ' A01/A02/A03 with C01 4 and -1 become one row with 3. The C02 value here is used only
            ' by rows inserted further down.
            mySql = " select A01,A02,A03,sum(C01) as C01,'" & getDayyyyyMMddHHmmssfff() & "' as C02,sum(C03) as C03,sum(C04) as C04,sum(C05) as C05 Into " & Ft_TableTemp(DB.PubDBType, "subInventoryQtyTemp")
            mySql += " from " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") & " Group by A01,A02,A03"
            DB.objCmd.CommandText = mySql
            reccnt = DB.objCmd.ExecuteNonQuery()

            ' Target aliases are a (TBB005) and b (the grouped temp table). This first pass only
            ' stamps C02 on rows whose key already exists.
            mySql = Ft_Update_Join(DB.PubDBType, "TBB005", Ft_TableTemp(DB.PubDBType, "subInventoryQtyTemp"), "a.C02='" & getDayyyyyMMddHHmmssfff() & "'", _
                                                        "a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03")
            DB.objCmd.CommandText = mySql
            reccnt = DB.objCmd.ExecuteNonQuery()

            ' This pass must run before the insert below. Otherwise the newly inserted rows would
            ' also match the join and get their amounts added a second time.
            mySql = Ft_Update_Join(DB.PubDBType, "TBB005", Ft_TableTemp(DB.PubDBType, "subInventoryQtyTemp"), "a.C01=a.C01 + b.C01,a.C03=a.C03 + b.C03,a.C04=a.C04 + b.C04,a.C05=a.C05 + b.C05", _
                                                        "a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03")
            DB.objCmd.CommandText = mySql
            reccnt = DB.objCmd.ExecuteNonQuery()
            '--塞入新的
            mySql = " Insert into TBB005(A01,A02,A03,C01,C02,C03,C04,C05)"
            ' The left join with b.a01 null keeps only keys not yet in TBB005. Their grouped sums
            ' become the starting values.
            mySql += " select a.A01,a.A02,a.A03,a.C01,a.C02,a.C03,a.C04,a.C05 from " & Ft_TableTemp(DB.PubDBType, "subInventoryQtyTemp") & " a left join TBB005 b "
            mySql += " on a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03"
            mySql += " Where b.a01 is null "
            DB.objCmd.CommandText = mySql
            reccnt = DB.objCmd.ExecuteNonQuery()

            sqlstring.Clear()
            mySql = " Drop Table " & Ft_TableTemp(DB.PubDBType, "subInventoryQtyTemp")
            sqlstring.AppendLine(mySql)
            mySql = " Drop Table " & Ft_TableTemp(DB.PubDBType, "subInventoryQty")
            sqlstring.AppendLine(mySql)
            ' Both temp tables are dropped, so the next call can recreate subInventoryQtyTemp. It
            ' also means the caller must refill subInventoryQty before each call.
            Exec_SqlMSAC(DB, sqlstring, False, Nothing)
        Catch ex As Exception
            ErrMessage = Err.Description
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Works like fun_stockUpdate but against TBB005GS, keyed on A01..A07, reading InvQty_220928 as
    ''' filled by fun_stockEdit_GS. sDay and strEdieDayHms go into C07 and C08 only on inserted
    ''' rows, since neither update pass sets them.
    ''' </summary>
    Public Function fun_stockUpdate_GS(ByRef DB As ClassDB, ByVal sDay As String, ByVal strEdieDayHms As String, ByRef referrmsg As String) As Boolean
        Dim mySql As String
        Dim reccnt As Integer
        Dim sqlstring As New StringBuilder
        Dim strWH_T As String = ""
        Try
            ' Clears any leftover grouping table so the SELECT INTO below can create it.
            sqlstring.AppendLine(" drop table " & Ft_Tb(DB.PubDBType, "InvQty_Gy_220928"))
            Exec_Sql(DB, sqlstring, 0, False, "")
            sqlstring.Clear()
            ' For example, two work rows with identical A01..A07 keys and C01 of -5 and 2 become
            ' one row with C01=-3. C06 is set to an empty string.
            mySql = " select A01,A02,A03,A04,A05,A06,A07,sum(C01) as C01,'" & getDayyyyyMMddHHmmssfff() & "' as C02"
            mySql += ",sum(C03) as C03,sum(C04) as C04,sum(C05) as C05"
            mySql += ",'' as C06"
            mySql += ",'" & sDay.Replace("'", "''") & "' as C07"
            mySql += ",'" & strEdieDayHms.Replace("'", "''") & "' as C08"
            mySql += " Into " & Ft_Tb(DB.PubDBType, "InvQty_Gy_220928")
            mySql += " from " & Ft_Tb(DB.PubDBType, "InvQty_220928") & " Group by A01,A02,A03,A04,A05,A06,A07"
            DB.objCmd.CommandText = mySql
            reccnt = DB.objCmd.ExecuteNonQuery()

            ' Stamps C02 on existing TBB005GS rows that match all seven keys. Rows differing in
            ' any key are left for the insert below.
            mySql = Ft_Update_Join(DB.PubDBType, "TBB005GS", Ft_Tb(DB.PubDBType, "InvQty_Gy_220928"), "a.C02='" & getDayyyyyMMddHHmmssfff() & "'", _
                                                        "a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03 and a.A04=b.A04 and a.A05=b.A05 and a.A06=b.A06 and a.A07=b.A07")
            DB.objCmd.CommandText = mySql
            reccnt = DB.objCmd.ExecuteNonQuery()

            ' Adds the grouped sums before the insert, for the same reason as in fun_stockUpdate:
            ' new rows must not be summed twice.
            mySql = Ft_Update_Join(DB.PubDBType, "TBB005GS", Ft_Tb(DB.PubDBType, "InvQty_Gy_220928"), "a.C01=a.C01+b.C01,a.C03=a.C03+b.C03,a.C04=a.C04+b.C04,a.C05=a.C05+b.C05", _
                                                        "a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03 and a.A04=b.A04 and a.A05=b.A05 and a.A06=b.A06 and a.A07=b.A07")
            DB.objCmd.CommandText = mySql
            reccnt = DB.objCmd.ExecuteNonQuery()
            '--塞入新的
            mySql = " Insert into TBB005GS(A01,A02,A03,A04,A05,A06,A07,C01,C02,C03,C04,C05,C06,C07,C08)"
            ' Only keys absent from TBB005GS are inserted, carrying the C06..C08 values set in the
            ' grouping step.
            mySql += " select a.A01,a.A02,a.A03,a.A04,a.A05,a.A06,a.A07,a.C01,a.C02,a.C03,a.C04,a.C05,a.C06,a.C07,a.C08 from " & Ft_Tb(DB.PubDBType, "InvQty_Gy_220928") & " a left join TBB005GS b "
            mySql += " on a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03 and a.A04=b.A04 and a.A05=b.A05 and a.A06=b.A06 and a.A07=b.A07"
            mySql += " Where b.a01 is null "
            DB.objCmd.CommandText = mySql
            reccnt = DB.objCmd.ExecuteNonQuery()

            sqlstring.Clear()
            mySql = " Drop Table " & Ft_Tb(DB.PubDBType, "InvQty_Gy_220928")
            sqlstring.AppendLine(mySql)
            mySql = " Drop Table " & Ft_Tb(DB.PubDBType, "InvQty_220928")
            sqlstring.AppendLine(mySql)
            ' InvQty_220928 is dropped here, so fun_stockEdit_GS must rebuild it on every call.
            Exec_SqlMSAC(DB, sqlstring, False, Nothing)
        Catch ex As Exception
            referrmsg = Err.Description
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' All statements are collected into one string and sent in a single Exec_SqlMSAC call. There
    ''' is no Try, so failures reach the caller.
    ''' </summary>
    Public Sub InventoryQty(ByRef DB As ClassDB)
        Dim mySql As String
        Dim sqlstring As New StringBuilder
        Dim strWH_T As String = ""
        ' A03 is read now because the batch below drops subInventoryQty before the stamp statement
        ' runs.
        mySql = "select top 1 A03 from " & Ft_TableTemp(DB.PubDBType, "subInventoryQty")
        strWH_T = DB.GetData(DB, mySql, False)
        ' The grouped C02 is a single space, so inserted rows get ' ' while updated rows get ''
        ' from the SET list below.
        mySql = " select A01,A02,A03,sum(C01) as C01,' ' as C02,sum(C03) as C03,sum(C04) as C04,sum(C05) as C05 Into " & Ft_TableTemp(DB.PubDBType, "subInventoryQtyTemp")
        mySql += " from " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") & " Group by A01,A02,A03"
        sqlstring.Length = 0
        sqlstring.AppendLine(mySql)
        ' C02 is cleared and the sums are added in one statement, unlike the two passes in
        ' fun_stockUpdate. Because it comes before the insert, new rows are not added twice.
        mySql = Ft_Update_Join(DB.PubDBType, "TBB005", Ft_TableTemp(DB.PubDBType, "subInventoryQtyTemp"), "a.C01=a.C01+b.C01,a.C02='',a.C03=a.C03+b.C03,a.C04=a.C04+b.C04,a.C05=a.C05+b.C05", _
                                                    "a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03")
        sqlstring.AppendLine(mySql)
        '--塞入新的
        mySql = " Insert into TBB005(A01,A02,A03,C01,C02,C03,C04,C05)"
        mySql += " select a.A01,a.A02,a.A03,a.C01,a.C02,a.C03,a.C04,a.C05 from " & Ft_TableTemp(DB.PubDBType, "subInventoryQtyTemp") & " a left join TBB005 b "
        mySql += " on a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03"
        mySql += " Where b.a01 is null "
        sqlstring.AppendLine(mySql)
        mySql = " Drop Table " & Ft_TableTemp(DB.PubDBType, "subInventoryQtyTemp")
        sqlstring.AppendLine(mySql)
        mySql = " Drop Table " & Ft_TableTemp(DB.PubDBType, "subInventoryQty")
        sqlstring.AppendLine(mySql)
        ' The stamp uses ctime5 at build time, not a value passed in. It is appended last, after
        ' the drops in the same batch.
        If strWH_T <> "" Then
            mySql = " update TBA001WH set C28 ='" & ctime5() & "' where A01='" & strWH_T.Replace("'", "''") & "'"
            sqlstring.AppendLine(mySql)
        End If
        Exec_SqlMSAC(DB, sqlstring, False, Nothing)
    End Sub
    ''' <summary>
    ''' Groups by A01 and A02 only, so subInventoryQty's A03 is ignored. For example, if TBB005
    ''' holds (X,A,W1) and (X,A,W2) and the grouped C01 is 5, both rows gain 5.
    ''' </summary>
    Public Sub InventoryQtyDiff(ByRef DB As ClassDB)
        Dim mySql As String
        Dim sqlstring As New StringBuilder
        mySql = " select A01,A02,sum(C01) as C01,' ' as C02,sum(C03) as C03,sum(C04) as C04,sum(C05) as C05 Into " & Ft_TableTemp(DB.PubDBType, "subInventoryQtyTemp")
        mySql += " from " & Ft_TableTemp(DB.PubDBType, "subInventoryQty") & " Group by A01,A02"
        sqlstring.Length = 0
        sqlstring.AppendLine(mySql)
        mySql = Ft_Update_Join(DB.PubDBType, "TBB005", Ft_TableTemp(DB.PubDBType, "subInventoryQtyTemp"), "a.C01=a.C01+b.C01,a.C02='',a.C03=a.C03+b.C03,a.C04=a.C04+b.C04,a.C05=a.C05+b.C05", _
                                                    "a.A01=b.A01 and a.A02=b.A02 ")
        sqlstring.AppendLine(mySql)
        '--塞入新的
        mySql = " Insert into TBB005(A01,A02,C01,C02,C03,C04,C05)"
        mySql += " select a.A01,a.A02,a.C01,a.C02,a.C03,a.C04,a.C05 from " & Ft_TableTemp(DB.PubDBType, "subInventoryQtyTemp") & " a left join TBB005 b "
        mySql += " on a.A01=b.A01 and a.A02=b.A02 "
        mySql += " Where b.a01 is null "
        sqlstring.AppendLine(mySql)
        mySql = " Drop Table " & Ft_TableTemp(DB.PubDBType, "subInventoryQtyTemp")
        sqlstring.AppendLine(mySql)
        mySql = " Drop Table " & Ft_TableTemp(DB.PubDBType, "subInventoryQty")
        sqlstring.AppendLine(mySql)
        Exec_SqlMSAC(DB, sqlstring, False, Nothing)
    End Sub
    ''' <summary>
    ''' Sets TBB005.C01 to totals recomputed from document tables. The steps are: drop leftovers,
    ''' collect signed sums per source, regroup by warehouse and item, zero C01, insert missing
    ''' keys, then overwrite C01. C03..C05 are never changed.
    ''' </summary>
    Public Function fun_stockRecount(ByRef DB As ClassDB, ByRef ErrMessage As String) As Boolean
        Dim mySql As String
        Dim sqlstring As New StringBuilder

        Try
            sqlstring.Clear()
            mySql = String.Format(" Drop Table {0}", Ft_Tb(DB.PubDBType, "TBB005_20161029"))
            sqlstring.AppendLine(mySql)
            mySql = String.Format(" Drop Table {0}", Ft_Tb(DB.PubDBType, "TBB005Up_20161029"))
            sqlstring.AppendLine(mySql)
            ' Clears tables left by an earlier run so the SELECT INTO statements in the next batch
            ' can create them.
            Exec_Sql(DB, sqlstring, 0, False, "")
            sqlstring.Clear()
            ' The first source creates TBB005_20161029, and later sources append to it. A leading
            ' minus in the expression passed to Ft_IIF_ISnull_Sum makes that source reduce stock.
            mySql = " select a.C18 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & " as Qty "
            mySql += String.Format(" into {0} from TBB014 a ", Ft_TableTemp(DB.PubDBType, "TBB005_20161029"))
            mySql += " inner join TBB015 b on a.A01=b.A01 and a.A02=b.A02 "
            mySql += " Group by a.C18,b.C01"
            sqlstring.AppendLine(mySql)
            mySql = String.Format(" insert into {0}", Ft_TableTemp(DB.PubDBType, "TBB005_20161029"))
            mySql += " select a.C13 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C03") & " as Qty from TBB016 a  "
            mySql += " inner join TBB017 b on a.A01=b.A01 and a.A02=b.A02"
            mySql += " Group by a.C13,b.C01"
            sqlstring.AppendLine(mySql)
            mySql = String.Format(" insert into {0}", Ft_TableTemp(DB.PubDBType, "TBB005_20161029"))
            mySql += " select a.C11 as WhID,b.C02 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C04") & " as Qty  from TBB018 a  "
            mySql += " inner join TBB019 b on a.A01=b.A01 and a.A02=b.A02"
            mySql += " Group by a.C11,b.C02"
            sqlstring.AppendLine(mySql)
            mySql = String.Format(" insert into {0}", Ft_TableTemp(DB.PubDBType, "TBB005_20161029"))
            mySql += " select a.C10 as WhID,b.C02 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & " as Qty  from TBB020 a  "
            mySql += " inner join TBB021 b on a.A01=b.A01 and a.A02=b.A02"
            mySql += " Group by a.C10,b.C02"
            sqlstring.AppendLine(mySql)
            mySql = String.Format(" insert into {0}", Ft_TableTemp(DB.PubDBType, "TBB005_20161029"))
            mySql += " select a.C43 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C02") & " as Qty  from TBB009 a  "
            mySql += " inner join TBB011 b on a.A01=b.A01 and a.A02=b.A02"
            mySql += " Group by a.C43,b.C01"
            sqlstring.AppendLine(mySql)
            mySql = String.Format(" insert into {0}", Ft_TableTemp(DB.PubDBType, "TBB005_20161029"))
            mySql += " select a.C43 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as Qty  from TBB009R a  "
            mySql += " inner join TBB011R b on a.A01=b.A01 and a.A02=b.A02"
            mySql += " Group by a.C43,b.C01"
            sqlstring.AppendLine(mySql)
            mySql = String.Format(" insert into {0}", Ft_TableTemp(DB.PubDBType, "TBB005_20161029"))
            mySql += " select a.C13 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as Qty  from TBB006 a  "
            mySql += " inner join TBB007 b on a.A01=b.A01 and a.A02=b.A02"
            mySql += " Group by a.C13,b.C01"
            sqlstring.AppendLine(mySql)
            'Other 調庫
            'A01
            mySql = String.Format(" insert into {0}", Ft_TableTemp(DB.PubDBType, "TBB005_20161029"))
            ' TBB107/TBB108 lines join on A01 alone and count twice: negative under header C02
            ' here, positive under header C03 below. For example, a line with C02=4 gives -4 and
            ' +4.
            mySql += " select a.C02 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "-b.C02") & " as Qty  from TBB107 a  "
            mySql += " inner join TBB108 b on a.A01=b.A01 "
            mySql += " Group by a.C02,b.C01"
            sqlstring.AppendLine(mySql)
            'A02
            mySql = String.Format(" insert into {0}", Ft_TableTemp(DB.PubDBType, "TBB005_20161029"))
            mySql += " select a.C03 as WhID,b.C01 as ItemID," & Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as Qty  from TBB107 a  "
            mySql += " inner join TBB108 b on a.A01=b.A01 "
            mySql += " Group by a.C03,b.C01"
            sqlstring.AppendLine(mySql)
            ' Sources are combined per key. For example, item X in WhID W1 with +10 from TBB015
            ' and -3 from TBB017 totals 7.
            mySql = " select WhID,ItemID,SUM(Qty) as Qty "
            mySql += String.Format("into {0} from {1} ", Ft_TableTemp(DB.PubDBType, "TBB005Up_20161029"), Ft_TableTemp(DB.PubDBType, "TBB005_20161029"))
            mySql += " Group by WhID,ItemID"
            sqlstring.AppendLine(mySql)
            '維度一庫存建立
            mySql = " Update TBB005 SET C01=0 "
            sqlstring.AppendLine(mySql)
            ' There is no column list, so values are matched to TBB005's columns by position in
            ' the order A01, A02, A03, C01, C02, C03, C04, C05.
            mySql = " insert into TBB005 "
            mySql += " select a.ItemID as A01, "
            mySql += String.Format(" {0} as A02,", DB.sqlstr("A", False))
            mySql += " a.WhID as A03 ,a.Qty as C01,'" & getDayyyyyMMddHHmmssfff() & "' as C02,0 as C03,0 as C04,0 as C05"
            mySql += String.Format(" from {0} a ", Ft_Tb(DB.PubDBType, "TBB005Up_20161029"))
            ' The join ignores A02, so an existing row with any A02 for that item and WhID counts
            ' as present and is not inserted.
            mySql += " left join TBB005 b on a.ItemID=b.A01 and a.WhID = b.A03"
            mySql += " where b.A01 is null"
            sqlstring.AppendLine(mySql)
            ' Runs after the insert, so both old and new rows matching item and WhID get the
            ' total. Old rows with any A02 value receive it.
            mySql = Ft_Update_Join(DB.PubDBType, "TBB005", Ft_Tb(DB.PubDBType, "TBB005Up_20161029"), "a.C01=b.Qty", "a.A01=b.ItemID and a.A03=b.WhID")
            sqlstring.AppendLine(mySql)

            Exec_SqlMSAC(DB, sqlstring, False, Nothing)

            sqlstring.Clear()
            mySql = String.Format(" Drop Table {0}", Ft_Tb(DB.PubDBType, "TBB005_20161029"))
            sqlstring.AppendLine(mySql)
            mySql = String.Format(" Drop Table {0}", Ft_Tb(DB.PubDBType, "TBB005Up_20161029"))
            sqlstring.AppendLine(mySql)

            ' The drops are sent as a separate batch after the rebuild, so they run only if the
            ' first call returned without raising.
            Exec_SqlMSAC(DB, sqlstring, False, Nothing)

        Catch ex As Exception
            ErrMessage = Err.Description
            Return False
        End Try
        Return True
    End Function

End Class
