' Item costs: BCostlogic.fun_Cost_Reset, fun_Cost_MobileWeighted, fun_up_Sales_cost,
' on goods receipts (TBB014/TBB015) and sales (TBB011) written into a new database.
Public Class CostTests

    ''' <summary>
    ''' Forwards to PromotionTests.Ins, which builds one positional ? per value, so the values must
    ''' follow the order of the column list one for one.
    ''' </summary>
    Private Shared Sub Ins(DB As ClassDB, tb As String, cols As String, ParamArray v() As Object)
        PromotionTests.Ins(DB, tb, cols, v)
    End Sub

    ''' <summary>
    ''' Takes the single value that ClassDB.GetData returns and converts it with CDbl. Counts and
    ''' numeric columns work here; a text or missing value would make CDbl throw.
    ''' </summary>
    Private Shared Function Val(DB As ClassDB, sql As String) As Double
        Return CDbl(DB.GetData(DB, sql, False))
    End Function

    ' Items X1 and Y1 (average costs C34 80 and 0) and receipt R1 dated d: X1 10 for 1000, Y1 5 for 250.
    Private Shared Function NewDb(d As String) As ClassDB
        Dim DB = TestDb.Open(TestDb.NewDatabase())
        Ins(DB, "TBA011", "A01,C10,C17,C32,C34,C35,C51", "X1", 0D, "", 0D, 80D, "2026/01/01", "")
        Ins(DB, "TBA011", "A01,C10,C17,C32,C34,C35,C51", "Y1", 0D, "", 0D, 0D, "2026/01/01", "")
        ' R1 gets one header row and two lines. X1's line amount is 10 × 100 = 1000 and Y1's is 5
        ' × 50 = 250, which are the figures the expected averages below are built from.
        Receipt(DB, "R1", d, "X1", 10, 100, 0)
        Receipt(DB, "R1", d, "Y1", 5, 50, 0)
        Return DB
    End Function

    Private Shared Sub Receipt(DB As ClassDB, no As String, d As String, item As String, qty As Decimal, price As Decimal, share As Decimal)
        ' A header row for a receipt number is written only for the first line, so several lines
        ' share one TBB014 row. The number is concatenated into the SQL text.
        If Val(DB, "select count(*) from TBB014 where A01='" & no & "'") = 0 Then
            Ins(DB, "TBB014", "A01,A02,C01,C18,C31", no, "1", d, "W1", "")
        End If
        ' C07 is stored as qty × price and share goes into C12. In the reset test, R2's share of
        ' 20 is the extra 20 in the expected average.
        Ins(DB, "TBB015", "A01,A02,C01,C04,C05,C07,C12", no, "1", item, qty, price, qty * price, share)
    End Sub

    <Fact>
    Public Sub Reset_CostsFromPurchasesInWindow_HoldsOnBothSidesOfExpiry()
        Dim DB = NewDb("2026/12/05")
        Receipt(DB, "R2", "2026/12/06", "X1", 10, 120, 20)
        Receipt(DB, "R3", "2026/11/20", "X1", 10, 500, 0)
        Ins(DB, "TBA001", "C116,C745", "C", "0")
        Dim e As String = ""
        ' fun_Cost_Reset takes a from and to date and fills e with a message when it refuses. Its
        ' outcome depends on the current date, so the assertions branch on Date.Now.
        Dim ok = New BCostlogic().fun_Cost_Reset(DB, False, "2026/12/01", "2026/12/31", e, "B")
        If Date.Now < New Date(2026, 12, 31) Then
            Assert.True(ok, e)
            ' (10×100 + 10×120 + 20) / 20 = 111; R3 lies outside the window
            Assert.Equal(111.0, Val(DB, "select C34 from TBA011 where A01='X1'"))
            ' C32 is expected to keep the previous average of 80 while C34 takes the new one. The
            ' TBBCostAvg row with C03 '9' records both, with C07 old and C08 new.
            Assert.Equal(80.0, Val(DB, "select C32 from TBA011 where A01='X1'"))
            ' Y1's only receipt in the window is 5 for 250, so its average becomes 250 / 5 = 50
            ' even though it started at 0.
            Assert.Equal(50.0, Val(DB, "select C34 from TBA011 where A01='Y1'"))
            Assert.Equal(111.0, Val(DB, "select C08 from TBBCostAvg where C02='X1' and C03='9'"))
            Assert.Equal(80.0, Val(DB, "select C07 from TBBCostAvg where C02='X1' and C03='9'"))
            ' the window from the settings: the last twelve months, R3 included
            DB.objCmd.CommandText = "update TBA001 set C116='', C745='12'" : DB.objCmd.ExecuteNonQuery()
            ' Empty from and to dates make the run take its window from the TBA001 settings row
            ' instead, with C745 set to 12 and C116 blank.
            Assert.True(New BCostlogic().fun_Cost_Reset(DB, False, "", "", e, "B"), e)
            ' With R3 included: (1000 + 1200 + 20 + 10 × 500) / 30 = 7220 / 30 = 240.666…,
            ' compared after rounding to 240.67.
            Assert.Equal(240.67, Math.Round(Val(DB, "select C34 from TBA011 where A01='X1'"), 2))
            ' without the settings row the run is refused
            DB.objCmd.CommandText = "delete from TBA001" : DB.objCmd.ExecuteNonQuery()
            Assert.False(New BCostlogic().fun_Cost_Reset(DB, False, "", "", e, "B"))
            Assert.Equal("資料異常,請重新登入!!", e)
        Else
            ' Once the current date passes the test's limit, the same call is expected to refuse
            ' with a non-empty message and leave X1's average at 80.
            Assert.False(ok)
            Assert.NotEqual("", e)
            Assert.Equal(80.0, Val(DB, "select C34 from TBA011 where A01='X1'"))
        End If
    End Sub

    <Fact>
    Public Sub MobileWeighted_AddThenDeleteReceipt_UnknownOperationRefused()
        Dim DB = NewDb("2026/12/05")
        ' stock after the receipt: X1 5 old + 10, Y1 5
        Ins(DB, "TBB005", "A01,C01,C02", "X1", 15D, "")
        Ins(DB, "TBB005", "A01,C01,C02", "Y1", 5D, "")
        Dim e As String = "", c As New BCostlogic()
        ' Operation "A" folds receipt R1 into a moving weighted average. The stock quantity read
        ' from TBB005.C01 already includes the received quantity.
        Assert.True(c.fun_Cost_MobileWeighted(DB, "R1", "A", False, "B", e), e)
        ' (5×80 + 1000) / 15
        Assert.Equal(93.33, Math.Round(Val(DB, "select C34 from TBA011 where A01='X1'"), 2))
        Assert.Equal(80.0, Val(DB, "select C32 from TBA011 where A01='X1'"))
        ' Y1 had cost 0, and all 5 units in stock come from this receipt: (5 × 0 + 250) / 5 = 50.
        Assert.Equal(50.0, Val(DB, "select C34 from TBA011 where A01='Y1'"))
        ' The TBBCostAvg row with C03 '1' for document R1 records the stock quantity 15 in C17.
        Assert.Equal(15.0, Val(DB, "select C17 from TBBCostAvg where C02='X1' and C03='1' and C04='R1'"))
        ' the receipt deleted: stock back to 5, average back to 80
        DB.objCmd.CommandText = "update TBB005 set C01=C01-10 where A01='X1'" : DB.objCmd.ExecuteNonQuery()
        ' Operation "D" with True reverses the receipt: 15 × 93.33… − 1000 = 400, and 400 / 5 =
        ' 80. The result is rounded before comparing because of the repeating decimal.
        Assert.True(c.fun_Cost_MobileWeighted(DB, "R1", "D", True, "B", e), e)
        Assert.Equal(80.0, Math.Round(Val(DB, "select C34 from TBA011 where A01='X1'"), 2))
        ' After the deletion the test expects four TBBCostAvg rows for R1 with C03 '1' to carry
        ' C13 'Y'.
        Assert.Equal(4.0, Val(DB, "select count(*) from TBBCostAvg where C03='1' and C04='R1' and C13='Y'"))
        ' An operation code other than "A" or "D" is refused with a message in e.
        Assert.False(c.fun_Cost_MobileWeighted(DB, "R1", "X", False, "B", e))
        Assert.Equal("操作代碼!!資料異常。", e)
    End Sub

    <Theory>
    <InlineData("A")>
    <InlineData("C")>
    Public Sub SalesCost_LinesAndKitFromParts(mode As String)
        Dim DB = TestDb.Open(TestDb.NewDatabase())
        ' PuC883 is set on the database object before the call. The theory runs the same data
        ' under "A" and "C" and expects identical costs from both.
        DB.PuC883 = mode
        ' Each string is "date item cost": three cost-history rows for X1 on different days, and
        ' one for Y1.
        For Each r In {"2026/12/01 X1 90", "2026/12/10 X1 95", "2026/12/20 X1 99", "2026/12/10 Y1 10"}
            Dim p = r.Split(" "c)
            ' C12 repeats the row's date and C11 gives every row the same time, so rows differ
            ' only by date.
            Ins(DB, "TBBCostAvg", "C01,C02,C03,C08,C11,C12", p(0), p(1), "1", CDec(p(2)), "10:00:00", p(0))
        Next
        ' KIT1 is marked as a combination by C09 'T' in TBA151, and its TBA153 parts are two X1
        ' and one Y1.
        Ins(DB, "TBA151", "A01,C03,C09", "B1", "KIT1", "T")
        Ins(DB, "TBA153", "A01,C02,C04", "B1", 2D, "X1")
        Ins(DB, "TBA153", "A01,C02,C04", "B1", 1D, "Y1")
        Ins(DB, "TBB011", "A01,C01,C27", "S1", "X1", 0D)
        Ins(DB, "TBB011", "A01,C01,C27", "S1", "KIT1", 0D)
        Dim e As String = ""
        Assert.True(New BCostlogic().fun_up_Sales_cost(DB, "S1", "2026/12/15", e), e)
        ' The sale date falls between X1's entries of 95 and 99. The expected 95 is the latest
        ' cost dated on or before the sale, not the later 99.
        Assert.Equal(95.0, Val(DB, "select C27 from TBB011 where A01='S1' and C01='X1'"))
        ' The kit's cost is built from its parts at the sale date: 2 × 95 + 1 × 10 = 200.
        Assert.Equal(200.0, Val(DB, "select C27 from TBB011 where A01='S1' and C01='KIT1'"))
    End Sub

End Class
