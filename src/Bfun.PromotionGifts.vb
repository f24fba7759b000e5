' Applies promotion rules to a sale's item table. fun_折扣活動_處理 walks the eligible item rows and
' picks the promotion rows from refdtCost: whole-order rules come from its first row, and per-row
' rules match by category first, then by item code. It then dispatches on the calculation mode in
' column C03 to unit-price, total-price or gift handlers. The gift handlers tag matched item rows
' with DisType "E", put gift rows at the top of the gift table, and may set a lowest-price
' giveaway count that every handler shares by reference. After the loop that count is spent on the
' cheapest rows by DefAmt, splitting a row with fun_CopyRow when only part of its quantity is
' free, and the collected delete statements run as one batch; fun_低價贈品 repeats the giveaway step
' for a filter the caller gives.
Imports System.Text

Partial Public Class Bfun

#Region "折扣活動_贈品"
    '全部品項的贈品折扣
    Private Function fun_折扣活動_全部_贈品(ByRef DB As ClassDB, ByRef refdtCost As DataTable, ByRef refdtItem As DataTable, _
        ByRef refdt贈品 As DataTable, ByRef ref_int最低價品項 As Integer, ByRef ref_s最低價活動單號 As String, _
        ByRef errMessasge As String)

        ' Gives gifts for a whole-order promotion read from the first row of refdtCost. Every item
        ' row not yet tagged by another promotion is marked, and up to three gift codes (C05, C07,
        ' C09 with quantities C06, C08, C10) are added to refdt贈品. Returns False with the error
        ' text in errMessasge on failure, and True otherwise, including when no gift code is set.
        Dim dbl贈品數1 As Double, dbl贈品數2 As Double, dbl贈品數3 As Double
        Dim s計算方式 As String, s活動單號 As String, s數量 As String, s金額 As String
        Dim s贈品1 As String, s贈品2 As String, s贈品3 As String
        Dim s類別 As String = ""
        Dim s類別品代碼 As String = ""
        Dim s說明 As String = ""
        Dim s品名 As String = ""
        Dim s折扣類型 As String, s贈品說明 As String
        Dim i As Integer

        Try
            s折扣類型 = "數量"
            ' The description label reads 數量 only when DB.PuC957 is "B"; any other value gives 金額.
            If DB.PuC957 = "B" Then
                s折扣類型 = "數量"
            Else
                s折扣類型 = "金額"
            End If

            '最低價贈送
            If ref_int最低價品項 <= 0 AndAlso Fun_Days.Trim(refdtCost.Rows(0)("C17") & "") = "Y" Then
                ' Once the shared count is above zero, later calls leave it and the activity
                ' number unchanged. The count comes from C18 and the activity number from A01, and
                ' both are spent after the caller's item loop.
                ref_int最低價品項 = fun_App1.CINT_X(refdtCost.Rows(0)("C18") & "")
                ref_s最低價活動單號 = refdtCost.Rows(0)("A01") & ""
            End If

            s類別 = refdtCost.Rows(0)("類別") & ""
            s類別品代碼 = refdtCost.Rows(0)("類別品代碼") & ""
            s計算方式 = refdtCost.Rows(0)("C03") & ""
            s數量 = refdtCost.Rows(0)("C02") & ""
            s金額 = fun_App1.CDBL_X(refdtCost.Rows(0)("C04") & "")
            s活動單號 = refdtCost.Rows(0)("A01") & ""
            s贈品1 = Fun_Days.Trim(refdtCost.Rows(0)("C05") & "")
            s贈品2 = Fun_Days.Trim(refdtCost.Rows(0)("C07") & "")
            s贈品3 = Fun_Days.Trim(refdtCost.Rows(0)("C09") & "")
            dbl贈品數1 = fun_App1.CDBL_X(refdtCost.Rows(0)("C06") & "")
            dbl贈品數2 = fun_App1.CDBL_X(refdtCost.Rows(0)("C08") & "")
            dbl贈品數3 = fun_App1.CDBL_X(refdtCost.Rows(0)("C10") & "")

            ' Nothing is tagged or inserted unless at least one gift code is non-blank, but the
            ' lowest-price values above are recorded either way.
            If Not s贈品1.Trim = "" Or Not s贈品2.Trim = "" Or Not s贈品3.Trim = "" Then
                For i = 0 To refdtItem.Rows.Count - 1
                    ' Only rows not yet marked by another promotion are tagged, "E" as the item gift
                    ' handler does: the next reset deletes "F" rows.
                    If refdtItem.Rows(i)("DisType") = "" Then
                        s品名 = Fun_Days.Trim(refdtItem.Rows(i)("C01Name") & "")
                        s說明 = "【" & s折扣類型 & "折扣】(送贈品)" & s品名
                        refdtItem.Rows(i)("DisType") = "E"
                        refdtItem.Rows(i)("C11") = s說明 & "折扣編號:" & s活動單號
                    End If
                Next

                '加入贈品
                s贈品說明 = "【" & s折扣類型 & "折扣】(贈品) 折扣編號:" & s活動單號
                ' Each call inserts at index 0, so after the three calls the gift rows sit at the
                ' top in reverse order: gift 3, then gift 2, then gift 1. A blank code adds
                ' nothing.
                pri_InsertAt_dt_贈品(refdt贈品, s贈品1, dbl贈品數1, s贈品說明, errMessasge)
                pri_InsertAt_dt_贈品(refdt贈品, s贈品2, dbl贈品數2, s贈品說明, errMessasge)
                pri_InsertAt_dt_贈品(refdt贈品, s贈品3, dbl贈品數3, s贈品說明, errMessasge)

                ' Insert failures only write to errMessasge, so this check turns that text into an
                ' exception; the Catch then returns False. Item rows tagged above stay tagged.
                If errMessasge.Trim <> "" Then
                    Err.Description = errMessasge
                    Err.Raise(1)
                End If
            End If

        Catch ex As Exception
            ' Err.Description holds the text set before Err.Raise, so the caller receives the gift
            ' insert's message.
            errMessasge = Err.Description
            Return False
        End Try

        Return True
    End Function

    '單品的贈品折扣
    Private Function fun_折扣活動_單品_贈品(ByRef DB As ClassDB, ByRef refdtCost As DataTable, ByRef refdtItem As DataTable, _
        ByRef refdt贈品 As DataTable, ByRef ref_int最低價品項 As Integer, ByRef ref_s最低價活動單號 As String, _
        ByRef errMessasge As String)

        ' Same gift flow as the whole-order version, but only item rows matching the promotion's
        ' 類別品代碼 are tagged. The caller passes a filtered copy of refdtCost, so row 0 is the
        ' promotion matched to the current item.
        Dim dbl贈品數1 As Double, dbl贈品數2 As Double, dbl贈品數3 As Double
        Dim s活動單號 As String, s金額 As String
        Dim s贈品1 As String, s贈品2 As String, s贈品3 As String
        Dim s類別 As String = ""
        Dim s類別品代碼 As String = ""
        Dim s說明 As String = ""
        Dim s品名 As String = ""
        Dim s折扣類型 As String, s贈品說明 As String
        Dim i As Integer

        Try
            s折扣類型 = "數量"
            If DB.PuC957 = "B" Then
                s折扣類型 = "數量"
            Else
                s折扣類型 = "金額"
            End If

            '最低價贈送
            If ref_int最低價品項 <= 0 AndAlso Fun_Days.Trim(refdtCost.Rows(0)("C17") & "") = "Y" Then
                ' Same rule as the whole-order handler: the shared count is set only while it is
                ' still zero or below.
                ref_int最低價品項 = fun_App1.CINT_X(refdtCost.Rows(0)("C18") & "")
                ref_s最低價活動單號 = refdtCost.Rows(0)("A01") & ""
            End If

            s類別 = refdtCost.Rows(0)("類別") & ""
            s類別品代碼 = refdtCost.Rows(0)("類別品代碼") & ""
            s金額 = fun_App1.CDBL_X(refdtCost.Rows(0)("C04") & "")
            s活動單號 = refdtCost.Rows(0)("A01") & ""
            s贈品1 = Fun_Days.Trim(refdtCost.Rows(0)("C05") & "")
            s贈品2 = Fun_Days.Trim(refdtCost.Rows(0)("C07") & "")
            s贈品3 = Fun_Days.Trim(refdtCost.Rows(0)("C09") & "")
            dbl贈品數1 = fun_App1.CDBL_X(refdtCost.Rows(0)("C06") & "")
            dbl贈品數2 = fun_App1.CDBL_X(refdtCost.Rows(0)("C08") & "")
            dbl贈品數3 = fun_App1.CDBL_X(refdtCost.Rows(0)("C10") & "")

            If Not s贈品1.Trim = "" Or Not s贈品2.Trim = "" Or Not s贈品3.Trim = "" Then
                For i = 0 To refdtItem.Rows.Count - 1
                    If refdtItem.Rows(i)("DisType") = "" Then
                        ' When 類別 is "A" the match is on item code C01; any other 類別 matches on
                        ' kindid. Codes are compared trimmed and case-insensitive, so an item code
                        ' " ab01" matches a promotion code "AB01".
                        If s類別 = "A" Then
                            '依品項
                            If Fun_Days.Trim(refdtItem.Rows(i)("C01")).ToLower = Fun_Days.Trim(s類別品代碼).ToLower Then
                                s品名 = Fun_Days.Trim(refdtItem.Rows(i)("C01Name") & "")
                                s說明 = "【" & s折扣類型 & "折扣】" & s品名
                                ' These descriptions leave out the (送贈品) marker that the
                                ' whole-order handler uses.
                                refdtItem.Rows(i)("DisType") = "E"
                                refdtItem.Rows(i)("C11") = s說明 & "折扣編號:" & s活動單號
                            End If
                        ElseIf Fun_Days.Trim(refdtItem.Rows(i)("kindid")).ToLower = Fun_Days.Trim(s類別品代碼).ToLower Then
                            '依類別
                            s品名 = Fun_Days.Trim(refdtItem.Rows(i)("C01Name") & "")
                            s說明 = "【" & s折扣類型 & "折扣】" & s品名
                            refdtItem.Rows(i)("DisType") = "E"
                            refdtItem.Rows(i)("C11") = s說明 & "折扣編號:" & s活動單號
                        End If
                    End If
                Next

                '加入贈品
                s贈品說明 = "【" & s折扣類型 & "折扣】(贈品) 折扣編號:" & s活動單號
                ' The gifts are added even when no item row matched in the loop above.
                pri_InsertAt_dt_贈品(refdt贈品, s贈品1, dbl贈品數1, s贈品說明, errMessasge)
                pri_InsertAt_dt_贈品(refdt贈品, s贈品2, dbl贈品數2, s贈品說明, errMessasge)
                pri_InsertAt_dt_贈品(refdt贈品, s贈品3, dbl贈品數3, s贈品說明, errMessasge)

                If errMessasge.Trim <> "" Then
                    Err.Description = errMessasge
                    Err.Raise(1)
                End If
            End If

        Catch ex As Exception
            errMessasge = Err.Description
            Return False
        End Try

        Return True
    End Function

    '贈品插入到第一列
    Private Function pri_InsertAt_dt_贈品(ByRef refdt贈品 As DataTable, ByVal byItem As String, ByVal byItemQty As Double, _
        ByVal by說明 As String, ByRef errMessage As String) As Boolean

        ' Adds one gift row with code C01, quantity C02 and description C11, leaving G2Image
        ' empty. A blank code is skipped and still returns True. On error it sets errMessage and
        ' returns False; the callers here read only errMessage.
        Try
            If byItem.Trim <> "" Then
                Dim dr As DataRow = refdt贈品.NewRow
                dr("G2Image") = Nothing
                dr("C01") = Fun_Days.Trim(byItem)
                dr("C02") = fun_App1.CDBL_X(byItemQty)
                dr("C11") = Fun_Days.Trim(by說明)
                ' InsertAt with index 0 puts the newest gift first instead of appending it.
                refdt贈品.Rows.InsertAt(dr, 0)
            End If
        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try

        Return True
    End Function
#End Region

#Region "折扣活動_處理"
    Private Function fun_折扣活動_處理(ByRef DB As ClassDB, ByVal leAll As Boolean, ByRef refdtCost As DataTable, _
        ByRef refdtItem As DataTable, ByRef refdt贈品 As DataTable, ByVal byLang As String, _
        ByRef errMessage As String) As Boolean

        ' Runs every promotion that applies to the item rows, then the lowest-price giveaway. When
        ' leAll is set, whole-order rules come from refdtCost row 0; otherwise each row is matched
        ' to its own promotion. Returns True on success; on failure errMessage holds the text and
        ' the delete batch is not run.
        Dim dt活動 As DataTable
        Dim int最低價品項 As Integer
        Dim s最低價活動單號 As String
        Dim sbSql As StringBuilder
        Dim s計算方式 As String, s數量 As String
        Dim i As Integer
        Dim dtFilter As DataTable
        Dim sFilter As String
        Dim int分離數量 As Integer, int剩餘數 As Integer
        Dim dtCopy As DataTable
        Dim dr As DataRow, drCopy As DataRow
        Dim j As Integer

        Try
            sbSql = New StringBuilder
            ' The giveaway count and activity number start empty and are shared by reference with
            ' every handler the loop calls; the first handler to set a positive count keeps it.
            int最低價品項 = 0
            s最低價活動單號 = ""

            dt活動 = New DataTable
            dt活動.Columns.Add("活動單號", GetType(String))
            dt活動.Columns.Add("數量", GetType(String))

            For i = 0 To refdtItem.Rows.Count - 1
                ' Only rows with a blank C07 are considered. Rows with a non-blank C17, or whose
                ' C11 contains the add-on, gift or manual-discount marker for byLang, are left
                ' alone.
                If Fun_Days.Trim(refdtItem.Rows(i)("C07") & "") = "" Then

                    '加購品、贈品、手動折扣不處理
                    If Not Fun_Days.Trim(refdtItem.Rows(i)("C17") & "") = "" _
                        Or Fun_Days.InStr_fw(refdtItem.Rows(i)("C11").ToString.Trim, Fun_Days.pub_加購品, byLang) <> 0 _
                        Or Fun_Days.InStr_fw(refdtItem.Rows(i)("C11").ToString.Trim, Fun_Days.pub_贈品, byLang) <> 0 _
                        Or Fun_Days.InStr_fw(refdtItem.Rows(i)("C11").ToString.Trim, Fun_Days.pub_手動折扣, byLang) <> 0 Then
                        Continue For
                    End If

                    ' A row already tagged, by an earlier handler call in this loop or before it,
                    ' is skipped. A whole-order gift handler tags every blank row at once, so it
                    ' runs only for the first eligible row unless it had no gifts to give.
                    If Fun_Days.Trim(refdtItem.Rows(i)("DisType")) = "" Then
                        If leAll Then
                            '全部品項
                            s計算方式 = refdtCost.Rows(0)("C03") & ""
                            s數量 = refdtCost.Rows(0)("C02") & ""

                            Select Case s計算方式
                                Case "A"
                                    If Not fun_折扣活動_全部_單價(DB, refdtCost, refdtItem, refdt贈品, i, int最低價品項, s最低價活動單號, errMessage) Then
                                        Err.Description = errMessage
                                        Err.Raise(1)
                                    End If
                                Case "C"
                                    If Not fun_折扣活動_全部_總價(DB, refdtCost, refdtItem, refdt贈品, int最低價品項, s最低價活動單號, errMessage) Then
                                        Err.Description = errMessage
                                        Err.Raise(1)
                                    End If
                                Case Else
                                    If Not fun_折扣活動_全部_贈品(DB, refdtCost, refdtItem, refdt贈品, int最低價品項, s最低價活動單號, errMessage) Then
                                        Err.Description = errMessage
                                        Err.Raise(1)
                                    End If
                            End Select
                        Else
                            '先找類別
                            dtFilter = New DataTable
                            ' Category promotions (類別 'B', keyed by kindid) are tried first; the
                            ' item-code match (類別 'A', keyed by C01) is used only when no category
                            ' row exists. The RowFilter is cleared right after ToTable so
                            ' refdtCost.DefaultView stays unfiltered for other code.
                            sFilter = String.Format(" 類別='B' AND 類別品代碼='{0}'", refdtItem.Rows(i)("kindid"))
                            refdtCost.DefaultView.RowFilter = sFilter
                            dtFilter = refdtCost.DefaultView.ToTable
                            refdtCost.DefaultView.RowFilter = ""

                            If dtFilter.Rows.Count > 0 Then
                                ' Each match queues a delete on Item_2529, keyed by C01 for a
                                ' category or by A01 for an item. The statements build up in sbSql
                                ' and run once after the loop.
                                sbSql.AppendLine(String.Format("delete from {0} where C01={1}", fun_TQL.Ft_Tb(DB.PubDBType, "Item_2529"), DB.sqlstr(refdtItem.Rows(i)("kindid"), False)))
                            Else
                                '再找品項
                                dtFilter.Clear()
                                sFilter = String.Format(" 類別='A' AND 類別品代碼='{0}'", refdtItem.Rows(i)("C01"))
                                refdtCost.DefaultView.RowFilter = sFilter
                                dtFilter = refdtCost.DefaultView.ToTable
                                refdtCost.DefaultView.RowFilter = ""

                                If dtFilter.Rows.Count > 0 Then
                                    sbSql.AppendLine(String.Format("delete from {0} where A01={1}", fun_TQL.Ft_Tb(DB.PubDBType, "Item_2529"), DB.sqlstr(refdtItem.Rows(i)("C01"), False)))
                                End If
                            End If

                            If dtFilter.Rows.Count > 0 Then
                                ' Only the first matching promotion row decides the mode, but the
                                ' handler receives the whole filtered table.
                                s計算方式 = Fun_Days.Trim(dtFilter.Rows(0)("C03") & "")
                                s數量 = Fun_Days.Trim(dtFilter.Rows(0)("C02") & "")

                                Select Case s計算方式
                                    Case "A"
                                        If Not fun_折扣活動_單品_單價(DB, dtFilter, refdtItem, refdt贈品, int最低價品項, s最低價活動單號, errMessage) Then
                                            Err.Description = errMessage
                                            Err.Raise(1)
                                        End If
                                    Case "C"
                                        If Not fun_折扣活動_單品_總價(DB, dtFilter, refdtItem, refdt贈品, int最低價品項, s最低價活動單號, errMessage) Then
                                            Err.Description = errMessage
                                            Err.Raise(1)
                                        End If
                                    Case Else
                                        If Not fun_折扣活動_單品_贈品(DB, dtFilter, refdtItem, refdt贈品, int最低價品項, s最低價活動單號, errMessage) Then
                                            Err.Description = errMessage
                                            Err.Raise(1)
                                        End If
                                End Select
                            End If
                        End If
                    End If
                End If
            Next

            '最低價贈送
            If DB.PuC791 <> "C" AndAlso int最低價品項 >= 1 Then
                ' The giveaway runs when DB.PuC791 is not "C" and a handler has set a positive
                ' count. Rows are taken in ascending DefAmt order, including rows tagged by other
                ' promotions. Example: with a count of 3 and rows with C02 = 2 then 5, the first
                ' row becomes free and 1 remains; the second is split into a copy of 4 that keeps
                ' its price and a free row of 1.
                dtCopy = New DataTable
                dtCopy = refdtItem.Clone
                int剩餘數 = int最低價品項
                int分離數量 = 0

                ' Select returns an array, so the split copies gathered in dtCopy are never
                ' visited by this loop; they are imported afterwards.
                For Each dr In refdtItem.Select("", "DefAmt")
                    If int剩餘數 = 0 Then
                        Exit For
                    End If

                    If fun_App1.CDBL_X(dr("C02")) > int剩餘數 Then
                        '數量大於贈送數，分離成兩筆
                        int分離數量 = CInt(fun_App1.CDBL_X(dr("C02")) - int剩餘數)
                        fun_CopyRow(DB, dr, int分離數量, dtCopy)
                        dr("DisType") = "E"
                        dr("C02") = int剩餘數
                        dr("C04") = 0
                        dr("C06") = 0
                        ' Free rows get C04 and C06 zeroed and a note with the full count and the
                        ' activity number.
                        dr("C11") = "最低價為贈送,贈送數:" & int最低價品項.ToString & ",活動編號:" & s最低價活動單號
                        int剩餘數 = 0
                    Else
                        dr("DisType") = "E"
                        dr("C04") = 0
                        dr("C06") = 0
                        dr("C11") = "最低價為贈送,贈送數:" & int最低價品項.ToString & ",活動編號:" & s最低價活動單號
                        ' CInt rounds a fractional result, so fractional quantities can end the
                        ' giveaway early; for example, 3 - 2.6 = 0.4 becomes 0.
                        int剩餘數 = CInt(int剩餘數 - fun_App1.CDBL_X(dr("C02")))
                    End If
                Next

                For j = 0 To dtCopy.Rows.Count - 1
                    drCopy = dtCopy.Rows(j)
                    ' ImportRow copies each split row into refdtItem, after the existing rows.
                    refdtItem.ImportRow(drCopy)
                Next
            End If

            ' The queued deletes run only here, after every handler has succeeded; an exception
            ' earlier jumps to Catch and skips them.
            If sbSql.Length > 0 Then
                fun_TQL.Exec_SqlMSAC(DB, sbSql, False, Nothing)
            End If

            fun_折扣活動_處理 = True

        Catch ex As Exception
            errMessage = Err.Description
            fun_折扣活動_處理 = False
        End Try

    End Function
#End Region

#Region "低價贈品"
    Private Function fun_低價贈品(ByRef DB As ClassDB, ByRef refdtItem As DataTable, ByVal int_低價贈品品項數 As Integer, _
        ByVal by_活動單號 As String, ByVal bys_SQL As String, ByRef referrmsg As String) As Boolean

        ' Applies the lowest-price giveaway on its own. The bys_SQL filter picks the candidate
        ' rows, ordered by DefAmt, and int_低價贈品品項數 units among them become free, with by_活動單號 in
        ' the note. Unlike the same step in fun_折扣活動_處理, it does not check DB.PuC791. A count
        ' below 1 changes nothing and returns True.
        Dim int分離數量 As Integer, int剩餘數 As Integer
        Dim dtCopy As DataTable
        Dim dr As DataRow, drCopy As DataRow
        Dim j As Integer

        Try
            If int_低價贈品品項數 >= 1 Then
                dtCopy = New DataTable
                dtCopy = refdtItem.Clone
                int剩餘數 = int_低價贈品品項數
                int分離數量 = 0

                ' An empty filter string selects every row.
                For Each dr In refdtItem.Select(bys_SQL, "DefAmt")
                    If int剩餘數 = 0 Then
                        Exit For
                    End If

                    If fun_App1.CDBL_X(dr("C02")) > int剩餘數 Then
                        '數量大於贈送數，分離成兩筆
                        int分離數量 = CInt(fun_App1.CDBL_X(dr("C02")) - int剩餘數)
                        fun_CopyRow(DB, dr, int分離數量, dtCopy)
                        dr("DisType") = "E"
                        dr("C02") = int剩餘數
                        dr("C04") = 0
                        dr("C06") = 0
                        dr("C11") = "最低價為贈送,贈送數:" & int_低價贈品品項數.ToString & ",活動編號:" & by_活動單號
                        int剩餘數 = 0
                    Else
                        dr("DisType") = "E"
                        dr("C04") = 0
                        dr("C06") = 0
                        dr("C11") = "最低價為贈送,贈送數:" & int_低價贈品品項數.ToString & ",活動編號:" & by_活動單號
                        int剩餘數 = CInt(int剩餘數 - fun_App1.CDBL_X(dr("C02")))
                    End If
                Next

                For j = 0 To dtCopy.Rows.Count - 1
                    drCopy = dtCopy.Rows(j)
                    refdtItem.ImportRow(drCopy)
                Next
            End If

        Catch ex As Exception
            referrmsg = Err.Description
            Return False
        End Try

        Return True
    End Function

    '複製一列，數量改為分離數量，並重算金額
    Private Function fun_CopyRow(ByRef DB As ClassDB, ByVal Row As DataRow, ByVal dec分離數量 As Double, _
        ByRef refdtCopy As DataTable) As Boolean

        ' Builds a copy of Row in refdtCopy, with C02 set to dec分離數量 and C04 repriced as C03 ×
        ' quantity × C06 / 100, rounded by Fun_Days.RoundS with DB.intRound_金額. Every other column
        ' is copied by position, so refdtCopy must share Row's column layout, as a Clone of its
        ' table does. Example: C03 = 100, quantity 4 and C06 = 90 give C04 = 360.
        Dim drNew As DataRow = refdtCopy.NewRow

        For i As Integer = 0 To refdtCopy.Columns.Count - 1
            Select Case Fun_Days.Trim(refdtCopy.Columns(i).ColumnName)
                Case "C02"
                    drNew(i) = dec分離數量
                Case "C04"
                    drNew(i) = Fun_Days.RoundS(fun_App1.CDBL_X(Row("C03")) * dec分離數量 * (fun_App1.CDBL_X(Row("C06")) / 100), DB.intRound_金額)
                Case Else
                    drNew(i) = Row(i)
            End Select
        Next

        ' The row is added to refdtCopy, not to Row's table, and the caller imports it later. The
        ' function always returns True.
        refdtCopy.Rows.Add(drNew)
        Return True
    End Function
#End Region

End Class
