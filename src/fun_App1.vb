Imports System.Text

Module fun_App1

#Region "更新或寫入 會員卡購滿次數紀錄"
    ''' <summary>
    ''' Merges the caller-filled temp table CardCustorAdd into TBB147 on keys A01 to A04. Matched
    ''' rows get C03 and C04 added and C05 cleared, and unmatched rows are inserted. The temp table
    ''' is then dropped, and Exec_SqlMSAC runs all of this as one batch.
    ''' </summary>
    Sub funCardQty(ByRef DB As ClassDB, ByVal leAddEidt As Boolean)
        Dim SqlPub As String
        Dim objSbuf As New StringBuilder

        ' The update runs before the insert; in the reverse order, the newly inserted rows would
        ' match the join and get their counts added twice.
        SqlPub = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB147", fun_TQL.Ft_TableTemp(DB.PubDBType, "CardCustorAdd"), "a.C03=a.C03+b.C03,a.C04=a.C04+b.C04,a.C05=''", "a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03 and a.A04=b.A04")
        objSbuf.Length = 0
        objSbuf.AppendLine(SqlPub)
        '-----------------------------------------------------
        SqlPub = " insert into TBB147 (A01,A02,A03,A04,C01,C02,C03,C04,C05,C06,C07)"
        SqlPub &= " select a.A01,a.A02,a.A03,a.A04,a.C01,a.C02,a.C03,a.C04,a.C05,'',''"
        SqlPub &= " from " & fun_TQL.Ft_TableTemp(DB.PubDBType, "CardCustorAdd") & " a left join TBB147 b on a.A01=b.A01 and a.A02=b.A02 and a.A03=b.A03 and a.A04=b.A04"
        ' The left join with a null b.A01 keeps only the keys that have no TBB147 row yet.
        SqlPub &= " where b.A01 Is null"
        objSbuf.AppendLine(SqlPub)
        '----------------------------------------------
        SqlPub = " Drop Table " & fun_TQL.Ft_TableTemp(DB.PubDBType, "CardCustorAdd")
        objSbuf.AppendLine(SqlPub)

        fun_TQL.Exec_SqlMSAC(DB, objSbuf, False, Nothing)
    End Sub
#End Region

#Region "更新或寫入 會員卡滿額金紀錄"
    ''' <summary>
    ''' Totals CardCash per A01 and A02 from the temp table funCashCash, then either adds those
    ''' totals to TBB144.C02 or inserts new rows. It fills blank C01 values from TBA037 and drops
    ''' both temp tables, so each call uses up its input.
    ''' </summary>
    Sub funCardCash(ByRef DB As ClassDB)
        Dim SqlPub As String
        Dim objSbuf As New StringBuilder

        SqlPub = " select A01,A02," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "CardCash") & " as CardCash into " & fun_TQL.Ft_TableTemp(DB.PubDBType, "funCashCashTemp") & " from " & fun_TQL.Ft_TableTemp(DB.PubDBType, "funCashCash") & " Group by A01,A02"

        objSbuf.Length = 0
        objSbuf.AppendLine(SqlPub)
        '---
        SqlPub = " delete From " & fun_TQL.Ft_TableTemp(DB.PubDBType, "funCashCashTemp") & " where CardCash=0"
        objSbuf.AppendLine(SqlPub)
        '---
        SqlPub = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB144", fun_TQL.Ft_TableTemp(DB.PubDBType, "funCashCashTemp"), "a.C02=a.C02+b.CardCash,a.C04=''", "a.A01=b.A01 and a.A02=b.A02")
        objSbuf.AppendLine(SqlPub)
        '---
        SqlPub = " insert into TBB144 (A01,A02,C01,C02,C03,C04,C05,C06) "
        SqlPub &= " select a.A01,a.A02,'' as C01,a.CardCash as C02,'' as C03,'' as C04,0 as C05,'' as C06 "
        SqlPub &= " from " & fun_TQL.Ft_TableTemp(DB.PubDBType, "funCashCashTemp") & " a left join TBB144 b on a.A01=b.A01 and a.A02=b.A02"
        SqlPub &= " where b.A01 Is null"
        objSbuf.AppendLine(SqlPub)
        '----
        SqlPub = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBB144", "TBA037", "a.C01=b.C02", "a.A01=b.C01 and a.C01=''")
        objSbuf.AppendLine(SqlPub)
        '---
        SqlPub = " Drop Table " & fun_TQL.Ft_TableTemp(DB.PubDBType, "funCashCashTemp")
        objSbuf.AppendLine(SqlPub)

        SqlPub = " Drop Table " & fun_TQL.Ft_TableTemp(DB.PubDBType, "funCashCash")
        objSbuf.AppendLine(SqlPub)

        fun_TQL.Exec_SqlMSAC(DB, objSbuf, False, Nothing)

    End Sub

#End Region

#Region "更新會員等級 OK"
    Sub VipAmtEdit(ByRef DB As ClassDB)
        Dim SqlPub As String
        Dim objSbuf As New StringBuilder

        ' Matches TBA037 to the temp table VipAmtEdit on A01. It copies C33, adds to C35, clears
        ' C34, and stamps C60 with one timestamp string built before the batch runs.
        SqlPub = fun_TQL.Ft_Update_Join(DB.PubDBType, "TBA037", fun_TQL.Ft_TableTemp(DB.PubDBType, "VipAmtEdit"), "a.C34='',a.C33=b.C33,a.C35=a.C35+b.C35,C60='" & Fun_Days.getDayyyyyMMddHHmmssfff() & "'", "a.A01=b.A01")
        objSbuf.Length = 0
        objSbuf.AppendLine(SqlPub)

        SqlPub = "Drop Table " & fun_TQL.Ft_TableTemp(DB.PubDBType, "VipAmtEdit")
        objSbuf.AppendLine(SqlPub)

        fun_TQL.Exec_SqlMSAC(DB, objSbuf, False, Nothing)
    End Sub
#End Region

    ''' <summary>
    ''' 轉Double 不抓錯誤0
    ''' </summary>
    ''' <param name="INSER">物件</param>
    ''' <returns>Double</returns>
    ''' <remarks></remarks>
    Public Function CDBL_X(ByVal INSER As Object) As Double
        Try
            INSER &= ""
            ' Appending "" turns Nothing into an empty string so Trim can run. Padded input such
            ' as " 12.5 " gives 12.5, while empty or non-numeric input gives 0, just like a real
            ' zero.
            If IsNumeric(INSER.Trim) Then
                Return Convert.ToDouble(INSER.Trim)
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function DEC_X(ByVal INSER As Object) As Decimal
        ' Follows the same rules as CDBL_X but returns a Decimal.
        Try
            INSER &= ""
            If IsNumeric(INSER.Trim) Then
                Return Convert.ToDecimal(INSER.Trim)
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function CINT_X(ByVal INSER As Object) As Integer
        Try
            INSER &= ""
            If IsNumeric(INSER.Trim) Then
                ' Rounds half away from zero, so "2.5" gives 3 and "-2.5" gives -3. A value
                ' outside the Integer range throws in CInt and is caught, giving 0.
                Return CInt(Math.Round(Convert.ToDecimal(INSER.Trim), 0, MidpointRounding.AwayFromZero))
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    '''  寫入 成本平均異動檔 (負數異常代表兩種單都有)  
    ''' </summary>
    ''' <param name="DB">資料庫系統物件</param>
    ''' <param name="id1">表頭資料</param>
    ''' <param name="msgx">ByRef msgx</param>
    ''' <returns>True寫入成功</returns>
    ''' <remarks></remarks>
    Public Function TBB014_DEL_PRO(ByRef DB As ClassDB, ByVal id1 As String, ByRef msgx As String) As Boolean
        ' Sets C13 to 'Y' on TBBCostAvg rows where C03 is '1' and C04 equals id1, with quotes in
        ' id1 doubled. It returns True even when no row matches, and returns False with msgx set
        ' if the command throws.
        Dim SqlPub As String
        Try
            '成本平均
            SqlPub = " update TBBCostAvg set C13='Y' "
            SqlPub = SqlPub & " where C03 = '" & "1" & "' and C04 = '" & Replace(id1, "'", "''") & "'"
            DB.objCmd.CommandText = SqlPub
            DB.objCmd.ExecuteNonQuery()
        Catch ex As Exception
            msgx = Err.Description
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' 依庫房代號 傳出 庫房名稱
    ''' </summary>
    ''' <param name="DB">資料庫系統物件</param>
    ''' <param name="o_house">庫房代號</param>
    ''' <returns>庫房名稱</returns>
    ''' <remarks></remarks>
    Public Function get_house_name(ByRef DB As ClassDB, ByVal o_house As String) As String
        Dim SqlPub As String = ""
        Dim re_explain_name As String = ""
        ' Returns C01 of the first TBA106 row whose A01 equals o_house. An empty result and any
        ' exception both yield "", so an unknown code looks the same as a failed query.
        Try
            SqlPub = "select top 1 C01 from TBA106 where A01 = '" & Replace(o_house, "'", "''") & "'"
            re_explain_name = DB.GetData(DB, SqlPub, False) & ""
        Catch ex As Exception
            Return ""
        End Try

        Return re_explain_name
    End Function

    ''' <summary>
    ''' Encrypts the UTF-8 bytes of EnString with DES, using the first eight ASCII characters of
    ''' passkey as both key and IV. It returns uppercase hex, two characters per byte. With the
    ''' default CBC mode and PKCS7 padding, a 5-byte input gives 16 characters and an 8-byte input
    ''' gives 32.
    ''' </summary>
    Public Function EnCode(ByVal EnString As Object) As String
        Dim ret As StringBuilder
        Dim inputByteArray As Byte()
        Dim i As Short
        Dim passkey As String = "CHANGEME"
        Dim outBytes As Byte()
        Dim DES As New System.Security.Cryptography.DESCryptoServiceProvider()
        DES.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(passkey.Substring(0, 8))
        DES.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(passkey.Substring(0, 8))
        inputByteArray = Encoding.UTF8.GetBytes(EnString)
        Dim mStream As New System.IO.MemoryStream()
        Dim cStream As New System.Security.Cryptography.CryptoStream(mStream, DES.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
        cStream.Write(inputByteArray, 0, inputByteArray.Length)
        cStream.FlushFinalBlock()

        ret = New StringBuilder()

        outBytes = mStream.ToArray()
        For i = 0 To outBytes.Length - 1
            ret.AppendFormat("{0:X2}", outBytes(i))
        Next
        mStream.Close()

        Return ret.ToString()
    End Function


End Module
