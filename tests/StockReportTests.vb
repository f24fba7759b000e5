' Stock reports on the documents of StockDb.Docs, each run from its public call.
Public Class StockReportTests
    ''' <summary>
    ''' Adds an employee, unit, warehouse and two items using unit U1 over the shared documents, so
    ''' reports can show names for codes.
    ''' </summary>
    Private Shared Function ReportDb() As ClassDB
        Dim db = NewDb()
        Docs(db)
        Row(db, "TBA007", "A01,C02", "E1", "Amy")
        Row(db, "TBA105", "A01,C01", "U1", "pcs")
        Row(db, "TBA106", "A01,C01", "W1", "Main")
        Row(db, "TBA011", "A01,C01,C04,C07", "X1", "Bolt", "K1", "U1")
        Row(db, "TBA011", "A01,C01,C04,C07", "X2", "Nut", "K2", "U1")
        Return db
    End Function

    ' Date, quantity, balance and person of each row.
    Private Shared Function Lines(dt As DataTable) As String
        ' CDbl prints 10.00 as 10; a null person becomes empty, leaving the trailing space seen in
        ' the expected strings.
        Return String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Format("{0} {1} {2} {3}",
            r("日期"), CDbl(r("異動量")), CDbl(r("異動後庫存")), Trim(r("人員") & ""))))
    End Function

    <Fact>
    Public Sub ChangeLists_RunningBalanceFromTheOpeningRow()
        Dim db = ReportDb()
        Dim bl As New Bislogic, dt As New DataTable, msg = ""
        ' From 2026/01/10 the first row is the opening balance of 10, with no person, and each
        ' later row adds its quantity to the balance.
        Assert.True(bl.fun_QuestStockChangeList(db, "2026/01/10", "2026/01/31", "A", "X1", "", "", dt, msg), msg)
        ' Opening 10, sale -4, sales return +1, stock-in +6, the transfer out of W1 and into W2, receipt +4.
        Assert.Equal("2026/01/10 10 10 |2026/01/10 -4 6 Amy|2026/01/11 1 7 |2026/01/12 6 13 Amy|" &
                     "2026/01/15 -2 11 |2026/01/15 2 13 |2026/01/20 4 17 Amy", Lines(dt))
        ' The unit name comes through the item's C07 code U1.
        Assert.Equal("pcs", dt.Rows(0)("單位"))
        Assert.Equal("Main", dt.Rows(1)("據點"))
        ' Filtered by "A1", two documents remain and the balance starts at 0 without an opening
        ' row: -4, then -4 + 1 = -3.
        Assert.True(bl.fun_QuestStockList(db, "2026/01/01", "2026/01/31", "A", "X1", "", "A1", "", dt, msg), msg)
        Assert.Equal("2026/01/10 -4 -4 Amy|2026/01/11 1 -3 ", Lines(dt))
        ' For lot L1 the opening is 8 and the return and last receipt are absent: 8 - 4 + 6 - 2 +
        ' 2 = 10.
        Assert.True(bl.fun_QuestStockChangeList_GS(db, "2026/01/10", "2026/01/31", "A", "X1", "", "L1", "2027/01/01", "", dt, msg), msg)
        Assert.Equal("2026/01/10 8 8 |2026/01/10 -4 4 |2026/01/12 6 10 Amy|2026/01/15 -2 8 |2026/01/15 2 10 ", Lines(dt))
        ' Passing Nothing for the table makes the call return False.
        Assert.False(bl.fun_QuestStockChangeList(db, "2026/01/10", "2026/01/31", "A", "X1", "", "", Nothing, msg))
    End Sub

    <Fact>
    Public Sub PrintLists_MasterAndDetail()
        Dim db = ReportDb()
        Dim bl As New Bislogic, m As New DataTable, d As New DataTable, msg = ""
        ' m holds one row per item with code, name and unit; d the detail lines, the same seven
        ' quantities including the opening 10.
        Assert.True(bl.fun_prnStockChangeList(db, "2026/01/10", "2026/01/31", "A", "X1", "", "", m, d, msg), msg)
        Assert.Equal("X1 Bolt pcs", Table(m))
        Assert.Equal("X1", m.Rows(0)("item"))
        Assert.Equal(7, d.Rows.Count)
        Assert.Equal("10 -4 1 6 -2 2 4", String.Join(" ", d.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Qty")))))
        Assert.Equal("Amy", d.Rows(6)("EmpName"))
        Assert.True(bl.fun_prnStockList(db, "2026/01/01", "2026/01/31", "A", "X1", "", "D1", "", m, d, msg), msg)
        Assert.Equal("G1 6 Main", String.Join(" ", d.Rows(0)("SN"), CDbl(d.Rows(0)("Qty")), d.Rows(0)("WhName")))
        Assert.Equal(1, d.Rows.Count)
        Assert.Equal("X1", m.Rows(0)("item"))
    End Sub

    <Fact>
    Public Sub UniteCostList_SumsEachTickedBox()
        Dim db = ReportDb()
        Dim bl As New Bislogic, f = False, msg = ""
        Dim sums = "select Item,sum(SaleQty),sum(RSaleQty),sum(InvtryC),sum(UnInvtryC),sum(調出數量),sum(調入數量),sum(進貨數量),sum(盤點數量)" &
                   " from #prnItemSaleMoth group by store,Item order by Item"
        ' Every flag off but the last; X1 sums sales 4, returns 1, purchases 12 and count 6, X2
        ' only purchases 5.
        Assert.True(bl.fun_stockUniteCostList(db, "2026/01/01", "2026/01/31", "", "", "", f, f, f, f, f, f, f, f, f, f, f, True, ""))
        Assert.Equal("X1 4 1 1 3 2 2 12 6|X2 0 0 0 0 0 0 5 0", Table(db, sums))
        ' The table stays for the caller: a second call on it fails, with its message, until it is dropped.
        Assert.False(bl.fun_stockUniteCostList(db, "2026/01/01", "2026/01/31", "", "", "", f, f, f, f, f, f, True, f, f, f, f, f, msg))
        Assert.NotEqual("", msg)
        Exec(db, "drop table #prnItemSaleMoth")
        ' Filters K1, W1 and "Bo" leave only X1; with these flags ticked the InvtryC, UnInvtryC,
        ' transfer and count sums are 0 while sales, returns and purchases stay.
        Assert.True(bl.fun_stockUniteCostList(db, "2026/01/01", "2026/01/31", "K1", "W1", "Bo", f, f, f, f, f, f, True, f, True, f, f, f, ""))
        Assert.Equal("X1 4 1 0 0 0 0 12 0", Table(db, sums))
    End Sub

    <Fact>
    Public Sub ReorderPoint_FromSalesOfTheLastPeriods()
        Dim db = NewDb()
        ' Monthly, 3 periods, the largest month, factors 1, no add-ons; C13 never set (null).
        Row(db, "TBA110", "C01,C02,C03,C04,C05,C06,C07,C08,C09,C10,C11,C12,C13", "B", "3", "A", "1", "0", "0", "0", "", 0, "1", "0", "", DBNull.Value)
        For Each i In {({"X1", "Y"}), ({"X2", "Y"}), ({"X3", "D"})}
            Row(db, "TBA011", "A01,C01,C04,C07,C17,C27,C38,C48,C51,C56", i(0), i(0), "K1", "U1", "", "N", "", i(1), "N", "N")
        Next
        Row(db, "TBB005", "A01,A02,A03,C01,C02,C03,C04,C05", "X1", "A", "W1", 2, "", 0, 0, 0)
        Row(db, "TBB005", "A01,A02,A03,C01,C02,C03,C04,C05", "X2", "A", "W1", 5, "", 0, 0, 0)
        Row(db, "TBB005", "A01,A02,A03,C01,C02,C03,C04,C05", "X3", "A", "W1", 0, "", 0, 0, 0)
        ' S4 in August falls before the three monthly periods ending 2026/11/30, so its 50 is left
        ' out.
        For Each s In {({"S1", "2026/11/05", "X1", 6}), ({"S2", "2026/10/05", "X1", 3}), ({"S3", "2026/09/05", "X1", 9}),
                       ({"S4", "2026/08/05", "X1", 50}), ({"S5", "2026/11/20", "X2", 3})}
            Row(db, "TBB009", "A01,A02,C01,C43", s(0), "A", s(1), "W1")
            Row(db, "TBB011", "A01,A02,A03,C01,C02,C10", s(0), "A", 1, s(2), s(3), "")
        Next
        Dim bl As New Bislogic, msg = "", c08 = "", c09 = ""
        Assert.True(bl.pub_Up_Pr_ITEMC36C37(db, False, "", "2026/12/15", "", "", "", "", True, True, "", "", msg, c08, c09), msg)
        ' X1: months 9, 3, 6 -> reorder point 9, safety stock 18/3 = 6; X2: 3 -> 3 and 1. X3 (no stock left) is stopped.
        Assert.Equal("X1 6 9 6 18|X2 1 3 1 3", Table(db, "select A01,C36,C37,C49,C50 from TBA011 where A01<>'X3' order by A01"))
        Assert.Equal("Y", Cell(db, "select C27 from TBA011 where A01='X3'"))
        Assert.Equal("1", c09)
        Assert.Equal(c08, Cell(db, "select C08 from TBA110"))
        Dim m As New DataTable, d As New DataTable, from = "", upto = ""
        Assert.True(bl.pub_Up_Pr_ITEMC36C37(db, False, "", "2026/12/15", "", "", "", "", True, False, "", "", msg, c08, c09, m, d, from, upto), msg)
        ' from holds the later date, 2026/11/30, and upto the earlier, 2025/12/01.
        Assert.Equal("2026/11/30 2025/12/01", from & " " & upto)
        Assert.Equal("X1 4|X2 0", String.Join("|", m.Rows.Cast(Of DataRow).OrderBy(Function(r) r("A01")).Select(Function(r) r("A01") & " " & CDbl(r("建議採購量")))))
        ' A method and interval passed by the caller (weekly, 6 weeks) also set the day span of the usable-stock days.
        m = New DataTable
        Assert.True(bl.pub_Up_Pr_ITEMC36C37(db, False, "", "2026/12/15", "", "", "", "", True, False, "", "", msg, c08, c09, m, d, from, upto, 0, "A", "6"), msg)
        Assert.Equal("X1 14", String.Join("|", m.Rows.Cast(Of DataRow).Where(Function(r) r("A01") = "X1").Select(Function(r) r("A01") & " " & CDbl(r("庫存可用")))))
        Exec(db, "update TBA110 set C03='X'")
        ' With an unknown C03 and no method passed, the call returns False.
        Assert.False(bl.pub_Up_Pr_ITEMC36C37(db, False, "", "2026/12/15", "", "", "", "", True, False, "", "", msg, c08, c09))
    End Sub

    <Fact>
    Public Sub PurchaseMinPrice_LowestPositivePrice()
        Dim db = NewDb()
        Row(db, "TBA011", "A01,C01", "X1", "Bolt")
        ' S3's price of 0 is skipped, so S2's 9 beats S1's 12.
        For Each s In {({"S1", 12}), ({"S2", 9}), ({"S3", 0})}
            Row(db, "TBA006", "A01,C01,C02", s(0), "Supplier " & s(0), s(0) & "co")
            Row(db, "TBA006Item", "A01,A02,C01", s(0), "X1", s(1))
        Next
        Dim bl As New Bislogic, p = "", c = "", n = "", msg = ""
        Assert.True(bl.get_PurchaseMinPrice(db, "X1", p, c, n, msg), msg)
        Assert.Equal("9 S2 S2co", String.Join(" ", p, c, n))
        Assert.True(bl.get_PurchaseMinPrice(db, "X9", p, c, n, msg), msg)
        ' An item no supplier lists still returns True, with price "0" and empty code and name.
        Assert.Equal("0  ", String.Join(" ", p, c, n))
    End Sub
End Class
