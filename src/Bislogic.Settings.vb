' Loads the system settings row from table TBA110 into this partial class's private fields, and
' looks up an item's lowest positive purchase price with its supplier. The loader keeps only the
' first row and puts "0" in the numeric settings that don't parse. The price lookup joins item
' prices with the supplier and item tables, returns its results through ByRef parameters, and
' reports failure by returning False with errMessage set.
Imports System

Partial Public Class Bislogic
#Region "◢ 宣告 TBA 參數設定 ◣"
    '單號年限
    '單號自動取號
    '單據追蹤碼
    '幣別代號  
    '幣別匯率
    '記錄作業日期開始倒數年
    '記錄作業日期基準
    '資料庫別代號
    '廠商費用筆數
    '單身筆數
    '單頭筆數
#End Region  '----------------------------------------------------------------------------------------------

#Region " ◢ 系統參數設定Fucntion ◣ "
    ''' <summary>
    ''' Only row 0 is read; if TBA110 is empty, every field keeps its previous value. The query runs
    ''' through DB's shared command and adapter, so their CommandText and SelectCommand are
    ''' overwritten here.
    ''' </summary>
    Private Sub pri_sub_load_TBA110(ByRef DB As ClassDB)
        Dim strSQL As String = ""
        Dim PubDataTable As New DataTable
        strSQL = " Select * from TBA110 "
        DB.objCmd.CommandText = strSQL
        DB.objAdapt.SelectCommand = DB.objCmd
        DB.objAdapt.Fill(PubDataTable)
        If PubDataTable.Rows.Count > 0 Then
            Pri_TBA110C01 = Convert.ToString(PubDataTable.Rows(0).Item("C01"))
            Pri_TBA110C02 = Convert.ToString(PubDataTable.Rows(0).Item("C02"))
            Pri_TBA110C03 = Convert.ToString(PubDataTable.Rows(0).Item("C03"))
            Pri_TBA110C04 = Convert.ToString(PubDataTable.Rows(0).Item("C04"))
            Pri_TBA110C05 = Convert.ToString(PubDataTable.Rows(0).Item("C05"))
            Pri_TBA110C06 = Convert.ToString(PubDataTable.Rows(0).Item("C06"))
            Pri_TBA110C07 = Convert.ToString(PubDataTable.Rows(0).Item("C07"))
            Pri_TBA110C08 = Convert.ToString(PubDataTable.Rows(0).Item("C08"))
            Pri_TBA110C09 = Convert.ToString(PubDataTable.Rows(0).Item("C09"))
            Pri_TBA110C10 = Convert.ToString(PubDataTable.Rows(0).Item("C10"))
            Pri_TBA110C11 = Convert.ToString(PubDataTable.Rows(0).Item("C11"))
            Pri_TBA110C12 = Convert.ToString(PubDataTable.Rows(0).Item("C12"))
            Pri_TBA110C13 = Convert.ToString(PubDataTable.Rows(0).Item("C13"))
            ' A DBNull column becomes an empty string, and IsNumeric("") is False, so a missing
            ' C05 gets "0"; C08, C12 and C13 are not checked this way.
            If IsNumeric(Pri_TBA110C05) = False Then Pri_TBA110C05 = "0"
            If IsNumeric(Pri_TBA110C06) = False Then Pri_TBA110C06 = "0"
            If IsNumeric(Pri_TBA110C07) = False Then Pri_TBA110C07 = "0"
            If IsNumeric(Pri_TBA110C09) = False Then Pri_TBA110C09 = "0"
            If IsNumeric(Pri_TBA110C10) = False Then Pri_TBA110C10 = "0"
            If IsNumeric(Pri_TBA110C11) = False Then Pri_TBA110C11 = "0"
        End If
    End Sub
#End Region  '----------------------------------------------------------------------------------------------

#Region "GET Function Property"

    Public Function get_PurchaseMinPrice(ByRef DB As ClassDB, ByVal byItemCode As String _
                                          , ByRef refPrice As String, ByRef refSupplierCode As String _
                                          , ByRef refSupplierName As String, ByRef errMessage As String) As Boolean
        ' These defaults are what callers get when no row matches, and the function still returns
        ' True.
        refPrice = "0" : refSupplierCode = "" : refSupplierName = ""
        Dim StrSQLStr AS String
        Dim pubDatatable as DataTable
        try
            pubDatatable = New DataTable
            StrSQLStr = " select top 1 a.A01 as 廠商代碼,a.A02 as 商品代碼,c.C01 as 商品名稱,"
            StrSQLStr = StrSQLStr + "b.C01 as 廠商名稱,b.C02 as 廠商簡稱,a.C01 as 進貨價"
            StrSQLStr = StrSQLStr + " from ((TBA006item a inner join TBA006 b on a.A01=b.A01)"
            StrSQLStr = StrSQLStr + " inner join TBA011 c  on a.A02=c.A01) "
            StrSQLStr = StrSQLStr + " Where 1=1 "
            ' Doubling single quotes keeps the item code inside the SQL string literal.
            StrSQLStr = StrSQLStr & " and A.A02 = '" & Replace(byItemCode, "'", "''") & "'"
            ' Excluding zero or negative prices, then sorting ascending with top 1, picks the
            ' cheapest; for prices 0, 12 and 9, the result is 9.
            StrSQLStr = StrSQLStr + " and a.C01>0"
            StrSQLStr = StrSQLStr + " order by a.C01"
            pubDatatable = DB.GetDataTable(DB, StrSQLStr, errMessage)
            ' A query error from GetDataTable is raised so that it reaches the Catch block and the
            ' function returns False.
            If errMessage.Trim <> "" Then Err.Description = errMessage : Err.Raise(1)
            If pubDatatable.Rows.Count > 0 Then
                refPrice = fun_App1.CDBL_X(pubDatatable.Rows(0).Item("進貨價")).ToString
                refSupplierCode = Fun_Days.Trim(pubDatatable.Rows(0).Item("廠商代碼"))
                ' The supplier name returned is the short name, not the full name column.
                refSupplierName = Fun_Days.Trim(pubDatatable.Rows(0).Item("廠商簡稱"))
            End If
            pubDatatable.Clear()

        Catch ex As Exception
            errMessage = Err.Description
            Return False
        End Try
        Return True
    End Function

#End Region  '---------------------------------------------------------------------------------------------

End Class
