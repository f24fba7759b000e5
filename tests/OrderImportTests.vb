' Marketplace order import (BAPI): OrderIn, AddCuID_API and OrderIn_DtillUpdate, called as the order screen
' calls them, on a new database from TestDb.
Public Class OrderImportTests

    ' Runs one statement with ? parameters; a select comes back as a table.
    Friend Shared Function Q(db As ClassDB, sql As String, ParamArray v() As Object) As DataTable
        ' Every value is added under the name "?" in order, matching positional placeholders.
        ' Finally clears them so the shared objCmd starts empty on the next call even after an
        ' exception.
        Dim t As New DataTable
        db.objCmd.CommandText = sql
        For Each x In v : db.objCmd.Parameters.AddWithValue("?", x) : Next
        Try
            ' Only text starting with select fills the table through objAdapt. Any other statement
            ' runs with ExecuteNonQuery, and an empty table is returned.
            If sql.TrimStart.StartsWith("select", StringComparison.OrdinalIgnoreCase) Then
                db.objAdapt.SelectCommand = db.objCmd : db.objAdapt.Fill(t)
            Else
                db.objCmd.ExecuteNonQuery()
            End If
        Finally
            db.objCmd.Parameters.Clear()
        End Try
        Return t
    End Function

    Friend Shared Function V(db As ClassDB, sql As String, ParamArray p() As Object) As String
        Dim t = Q(db, sql, p)
        ' Returns the first cell of the first row, joined with "" so DBNull becomes empty and then
        ' trimmed. A result with no rows gives "".
        Return If(t.Rows.Count = 0, "", Trim(t.Rows(0)(0) & ""))
    End Function

    ' Columns given as "C01,C02,..", each row as "v1|v2|.." in that order.
    Private Shared Function Tbl(cols As String, ParamArray rows() As String) As DataTable
        Dim t As New DataTable
        For Each c In cols.Split(","c) : t.Columns.Add(c) : Next
        ' Every column is an untyped string column. A row with fewer fields leaves the rest null,
        ' and a row with more fields than columns makes Rows.Add throw.
        For Each r In rows : t.Rows.Add(r.Split("|"c)) : Next
        Return t
    End Function

    Private Shared Function NewDb() As ClassDB
        Dim db = TestDb.Open(TestDb.NewDatabase())
        ' Warehouse W1 has C173 '30', matching the header test's expectation that C68 is today
        ' plus 30 days.
        Q(db, "insert into TBA001WH (A01,C173,C28) values (?,?,?)", "W1", "30", "")
        Q(db, "insert into TBA037 (A01,C02,C08,C20,C40) values (?,?,?,?,?)", "00007", "王小明", "0912345678", "", "")
        ' Each entry is "code|name|C09|C51". G1 is flagged with C51 'Y', and its two TBA011GRIT
        ' rows list one P1 and two P2.
        For Each it In {"P1|item one|100|", "P2|item two|100|", "G1|gift box|300|Y"}
            Dim f = it.Split("|"c)
            Q(db, "insert into TBA011 (A01,C01,C09,C51) values (?,?,?,?)", f(0), f(1), f(2), f(3))
        Next
        Q(db, "insert into TBA011GRIT (A01,C01,C02,C03,C04) values (?,?,?,?,?)", "G1", "P1", 1D, "100", 100D)
        Q(db, "insert into TBA011GRIT (A01,C01,C02,C03,C04) values (?,?,?,?,?)", "G1", "P2", 2D, "100", 200D)
        Return db
    End Function

    Private Shared Function Order(c89 As String, Optional src As String = "shopee_API") As cs_ordersave
        Dim f As New cs_ordersave
        ' Fills the fields the import reads: order date, A02 'A', warehouse W1, and 10 in C35. C86
        ' is the source platform and C89 the platform's order number.
        f.TxtC01 = "2026/12/15" : f.ComboA02 = "A" : f.ComboC63 = "W1" : f.TxtC35 = 10
        f.TxtC86 = src : f.TxtC89 = c89 : f.TxtC49 = "陳大文" : f.TxtC50 = "+886911222333" : f.TxtC51 = "台北市中山路1號"
        Return f
    End Function

    Private Shared Function OrderIn(db As ClassDB, f As cs_ordersave, ByRef msg As String) As Boolean
        ' cNo receives the number of the saved order. It is copied into TxtA01 so the later calls
        ' in each test act on that order.
        Dim flag As Int16 = 1, cNo = "", add1 = "", no = ""
        Dim ok = New BAPI().OrderIn(f, db, flag, cNo, add1, no, "tester", msg)
        f.TxtA01 = cNo
        Return ok
    End Function

    <Fact>
    Public Sub OrderIn_WritesHeader_AndRefusesSecondImportOfShopeeOrder()
        Dim db = NewDb(), msg = ""
        Dim f = Order("SP100")
        Assert.True(OrderIn(db, f, msg), msg)
        ' The expected number is the order date as yyyyMMdd followed by a four-digit running
        ' number, here 0001.
        Assert.Equal("202612150001", f.TxtA01)
        Dim h = Q(db, "select A02,C63,C68,C86,C89 from TBB009L where A01=?", f.TxtA01).Rows(0)
        Assert.Equal("A", h("A02") & "")
        Assert.Equal(Date.Today.AddDays(30).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture), h("C68") & "")
        Assert.Equal("SP100", h("C89") & "")

        ' Source "shopee" is refused for an order number first imported under "shopee_API". The
        ' message carries the platform number.
        Assert.False(OrderIn(db, Order("SP100", "shopee"), msg))
        Assert.Equal("編號:SP100 已建立。", msg)
        ' An order first taken from another platform is no duplicate.
        Assert.True(OrderIn(db, Order("M1", "momo"), msg), msg)
        Assert.True(OrderIn(db, Order("M1", "momo"), msg), msg)
        ' Three headers exist: SP100 once and M1 twice, since "momo" accepts the same number
        ' again.
        Assert.Equal("3", V(db, "select count(*) from TBB009L"))
    End Sub

    <Fact>
    Public Sub AddCuID_API_CreatesOrFindsCustomer_AndLinksOrder()
        Dim db = NewDb(), msg = "", api As New BAPI
        ' New platform account: a customer after the highest number, the phone made local.
        Dim f = Order("SP1") : f.txtPS = "蝦皮【chen88】" : f.txtPS1 = "leave at door"
        Assert.True(OrderIn(db, f, msg), msg)
        ' Expected result: a new customer 00008, one past the highest existing number 00007. The
        ' phone is stored as 0911222333 with +886 read as a leading 0, C20 holds the tag, C32 is
        ' 'Y' and C40 holds the remark, and the order header's C04 links to the customer.
        Assert.True(api.AddCuID_API("shopee_API", db, f, False, "蝦皮", "chen88", "", "tester", msg), msg)
        Dim c = Q(db, "select C02,C07,C08,C20,C32,C40 from TBA037 where A01='00008'").Rows(0)
        Assert.Equal("陳大文|台北市中山路1號|0911222333|蝦皮【chen88】|Y|leave at door",
                     String.Join("|", c.ItemArray.Select(Function(x) Trim(x & ""))))
        Assert.Equal("00008", V(db, "select C04 from TBB009L where A01=?", f.TxtA01))
        ' The same account again is found by its tag.
        Dim g = Order("SP2") : Assert.True(OrderIn(db, g, msg), msg)
        ' A second order from the same account links to 00008 again, found by the tag in C20,
        ' instead of creating another customer.
        Assert.True(api.AddCuID_API("shopee_API", db, g, True, "蝦皮", "chen88", "", "tester", msg), msg)
        Assert.Equal("00008", V(db, "select C04 from TBB009L where A01=?", g.TxtA01))
        ' Without a platform account: by name and phone, +886 read as a local number.
        Dim k = Order("SP3") : k.TxtC49 = "王小明" : k.TxtC50 = "+886912345678" : Assert.True(OrderIn(db, k, msg), msg)
        Assert.True(api.AddCuID_API("shopee_API", db, k, True, "", "", "", "tester", msg), msg)
        Assert.Equal("00007", V(db, "select C04 from TBB009L where A01=?", k.TxtA01))
        ' Only 00007 and 00008 exist, so neither the second nor the third order created a
        ' customer.
        Assert.Equal("2", V(db, "select count(*) from TBA037"))
    End Sub

    ''' <summary>
    ''' Column orders for the three tables passed to OrderIn_DtillUpdate as d2, d3 and d4. Rows
    ''' built with Tbl must follow them field by field.
    ''' </summary>
    Private Const L2 = "C01,C02,C03,C04,C07,C09,C10,G1Flag,C15,C17,C18,C19,C20,C21,C22,C23"
    Private Const L3 = "C01,C17,C02,C03,C04,C05,C06,C07,C08,C10,C11,C12,C13,C14,C15,C16,G2Flag,C19,C20,C21,C22,C23,C24,C25"
    Private Const L4 = "C01,C02,C03,C04,C05,C06,C13,C18"

    <Fact>
    Public Sub OrderIn_DtillUpdate_SavesItemsBundleStockAndTotals()
        Dim db = NewDb(), msg = "", api As New BAPI
        Dim f = Order("SP9")
        Assert.True(OrderIn(db, f, msg), msg)
        Assert.True(api.AddCuID_API("shopee_API", db, f, True, "蝦皮", "chen88", "", "tester", msg), msg)
        Dim d2 = Tbl(L2, "S9|1|60"), d4 = Tbl(L4)
        ' P1 3 at 50 is 150, and bundle G1 2 at 300 is 600. The G1 row repeats its code in C17.
        Dim d3 = Tbl(L3, "P1||3|50|150|||", "G1|G1|2|300|600|||")
        Dim ok = api.OrderIn_DtillUpdate(f, db, d2, d3, d4, "tester", msg)
        ' The result of the save depends on the current date, so the assertions branch on
        ' Date.Now.
        If Date.Now < New Date(2026, 12, 31) Then
            Assert.True(ok, msg)
            ' P1: 3 direct plus 1 per G1 × 2 = 5. P2: 2 per G1 × 2 = 4. G1 itself is expected in
            ' TBB011LGR rather than among the lines.
            Assert.Equal("P1:5|P2:4", String.Join("|", Q(db, "select C01,sum(C02) from TBB011L where A01=? group by C01 order by C01", f.TxtA01).Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & CDbl(r(1)))))
            Assert.Equal("G1", V(db, "select C01 from TBB011LGR where A01=?", f.TxtA01))
            Assert.Equal(60, CDbl(V(db, "select sum(C03) from TBB010L where A01=?", f.TxtA01)))
            Dim h = Q(db, "select C04,C10,C11,C15 from TBB009L where A01=?", f.TxtA01).Rows(0)
            ' The header links customer 00008. C10 is 150 + 600 = 750, C11 is 60 from the d2 row,
            ' and C15 matches 750 + 60 + 10, where 10 is TxtC35 from Order.
            Assert.Equal("00008|750|60|820", String.Join("|", h.ItemArray.Select(Function(x) If(TypeOf x Is Decimal, CDbl(x).ToString, x & ""))))
            ' TBB005 for warehouse W1 follows the component quantities 5 and 4, not the bundle.
            Assert.Equal("P1:5|P2:4", String.Join("|", Q(db, "select A01,C03 from TBB005 where A02='A' and A03='W1' order by A01").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & CDbl(r(1)))))
        Else
            ' Once the current date passes the test's limit the save is refused with a message and
            ' writes no lines.
            Assert.False(ok)
            Assert.NotEqual("", msg)
            Assert.Equal("0", V(db, "select count(*) from TBB011L"))
        End If
    End Sub

    <Fact>
    Public Sub OrderIn_DtillUpdate_RefusesEmptyOrBundleAsItem_ThenSavesCustomerRemarks()
        Dim db = NewDb(), msg = "", api As New BAPI
        Dim f = Order("SP5") : f.TxtC04 = "00007" : f.txtPS = "VIP" : f.txtPS1 = "call first"
        Assert.True(OrderIn(db, f, msg), msg)
        ' With no lines in any table the save is refused with a fixed message.
        Assert.False(api.OrderIn_DtillUpdate(f, db, Tbl(L2), Tbl(L3), Tbl(L4), "tester", msg))
        Assert.Equal("錯誤!!無任何明細資料，無法存檔!!", msg)
        ' Unlike the earlier test, this G1 line leaves C17 blank, and it is refused with a message
        ' of its own.
        Assert.False(api.OrderIn_DtillUpdate(f, db, Tbl(L2), Tbl(L3, "G1||1|300|300"), Tbl(L4), "tester", msg))
        Assert.StartsWith("商品不可有組合商品", msg)
        ' A plain line is accepted before the date limit and copies txtPS and txtPS1 into customer
        ' 00007's C20 and C40. After the limit, neither is written.
        Dim ok = api.OrderIn_DtillUpdate(f, db, Tbl(L2), Tbl(L3, "P2||1|100|100"), Tbl(L4), "tester", msg)
        Dim c = Q(db, "select C20,C40 from TBA037 where A01='00007'").Rows(0)
        If Date.Now < New Date(2026, 12, 31) Then
            Assert.True(ok, msg)
            Assert.Equal("VIP|call first", c(0) & "|" & c(1))
        Else
            Assert.False(ok)
            Assert.Equal("|", c(0) & "|" & c(1))
        End If
    End Sub
End Class
