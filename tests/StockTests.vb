' Stock posting and balances: documents written into a new database, each job run from its public call.
Public Class StockTests
    ' fun_stockEdit and fun_stockTBB007TempQtyEdit refuse every call from the licence's end day on.
    Friend Shared ReadOnly Licensed As Boolean = Date.Now < New Date(2026, 12, 31)

    ''' <summary>
    ''' Each row gives the kind passed to fun_stockEdit, the header table, its warehouse column, the
    ''' line table, the line's item and quantity columns, the balance columns to check
    ''' (space-separated, a leading '-' flips the sign) and the header column that receives the
    ''' first-confirm time.
    ''' </summary>
    <Theory>
    <InlineData("TBB011", "TBB009", "C43", "TBB011", "C01", "C02", "C01", "C56")>
    <InlineData("TBB011R", "TBB009R", "C43", "TBB011R", "C01", "C02", "C01", "C56")>
    <InlineData("TBB019", "TBB018", "C11", "TBB019", "C02", "C04", "C01", "C12")>
    <InlineData("TBB021", "TBB020", "C10", "TBB021", "C02", "C04", "C01", "C11")>
    <InlineData("TBB007", "TBB006", "C13", "TBB007", "C01", "C02", "C01", "C17")>
    <InlineData("TBB011L", "TBB009L", "C63", "TBB011L", "C01", "C02", "C03", "C81")>
    <InlineData("TBB023", "TBB022", "C09", "TBB023", "C01", "C03", "C04", "C16")>
    <InlineData("TBB017", "TBB016", "C13", "TBB017", "C01", "C03", "C01", "C16")>
    <InlineData("TBB011L9", "TBB009", "C43", "TBB011", "C01", "C02", "C01 C03", "C56")>
    <InlineData("TBB015BOM", "TBB014", "C18", "TBB015", "C01", "C04", "C01 -C05", "C26")>
    <InlineData("TBB163", "TBB163", "C32", "TBB164", "C01", "C03", "C05", "C16")>
    Public Sub StockEdit_PostsEachKind(kind As String, head As String, whCol As String, lines As String,
                                       itemCol As String, qtyCol As String, targets As String, stamp As String)
        ' Each case gets its own database, so balances left by one row of data cannot leak into
        ' another.
        Dim db = NewDb()
        ' X1 starts at 10 in C01, C03, C04 and C05 of warehouse W1, which makes any move in a
        ' column visible against the unchanged ones.
        Row(db, "TBB005", "A01,A02,A03,C01,C02,C03,C04,C05", "X1", "A", "W1", 10, "", 10, 10, 10)
        Row(db, head, "A01,A02," & whCol, "D1", "A", "W1")
        ' Lines carry item l(1) and quantity l(2): X1 totals 2 + 3 = 5 and X2 has 4; X2 has no
        ' balance row beforehand.
        For Each l In {({1, "X1", 2}), ({2, "X1", 3}), ({3, "X2", 4})}
            Row(db, lines, "A01,A02," & itemCol & "," & qtyCol, "D1", "A", l(1), l(2))
        Next
        Dim msg = ""
        ' A page number of -1 and document D1 posted by user U1; msg is filled only on refusal.
        Dim ok = New Bislogic().fun_stockEdit(db, kind, lines, True, -1, "D1", "", "U1", msg)
        ' Without a licence the call must fail with a message and leave X1's balance at 10.
        If Not Licensed Then
            Assert.False(ok) : Assert.NotEqual("", msg) : Assert.Equal(10.0, Qty(db, "X1", "W1"))
            Return
        End If
        Assert.True(ok, msg)
        ' Each target column moves by the lines times -1 (times +1 where marked -); the others stay.
        For Each col In {"C01", "C03", "C04", "C05"}
            ' For targets "C01 -C05", column C05 matches "-C05" and gets sign -1, so X1 reads 10 +
            ' 5 = 15 and X2 reads +4. C01 gets +1, so X1 reads 5 and X2 reads -4. C03 and C04 get
            ' 0 and stay at 10 and 0; a missing X2 row also reads 0 through Qty.
            Dim t = targets.Split(" "c).FirstOrDefault(Function(x) x.TrimStart("-"c) = col)
            Dim sign = If(t Is Nothing, 0, If(t.StartsWith("-"), -1, 1))
            Assert.Equal(10 - 5 * sign, Qty(db, "X1", "W1", col))
            Assert.Equal(-4 * sign, Qty(db, "X2", "W1", col))
        Next
        ' The first-confirm time and, two columns on, its user.
        Assert.NotEqual("", Cell(db, "select " & stamp & " from " & head))
        ' For stamp "C56", CInt("56") + 2 gives C58, which must hold U1.
        Assert.Equal("U1", Cell(db, "select C" & (CInt(stamp.Substring(1)) + 2) & " from " & head))
    End Sub

    <Fact>
    Public Sub StockEdit_TransfersScrapAndReturns()
        Dim db = NewDb()
        ' X1 in W1 has C01 = 10 and C04 = 10, with C03 and C05 at 0.
        Row(db, "TBB005", "A01,A02,A03,C01,C02,C03,C04,C05", "X1", "A", "W1", 10, "", 0, 10, 0)
        ' Transfer T1 moves from W1 (C02) to W2 (C03); its single line takes 3 of X1.
        Row(db, "TBB107", "A01,C02,C03", "T1", "W1", "W2")
        Row(db, "TBB108", "A01,A02,C01,C02", "T1", 1, "X1", 3)
        Row(db, "TBB022", "A01,A02,C06,C09", "S1", "A", "N", "W1")
        Row(db, "TBB022", "A01,A02,C06,C09", "S2", "A", "N", "W1")
        ' Scrap line S1 holds 10 of X1 with 6 already used (C06); S2 holds 2 of X2 with none used.
        Row(db, "TBB023", "A01,A02,A03,C01,C03,C06", "S1", "A", 1, "X1", 10, 6)
        Row(db, "TBB023", "A01,A02,A03,C01,C03,C06", "S2", "A", 1, "X2", 2, 0)
        Row(db, "TBB014", "A01,A02,C18", "R1", "A", "W1")
        ' The helper asserts that each call succeeds exactly when Licensed is true, and returns
        ' the result so the test can stop after the first refusal.
        Dim post = Function(kind As String, table As String, pn As Integer, no As String) As Boolean
                       Dim msg = ""
                       Dim ok = New Bislogic().fun_stockEdit(db, kind, table, True, pn, no, "", "U1", msg)
                       Assert.True(ok = Licensed, msg)
                       Return ok
                   End Function
        ' The transfer leaves 10 - 3 = 7 in W1 and creates 3 in W2.
        If Not post("TBB108", "TBB108", -1, "T1") Then Return
        Assert.Equal(7.0, Qty(db, "X1", "W1"))
        Assert.Equal(3.0, Qty(db, "X1", "W2"))
        ' Both scrap documents go in one call through a quoted list, so X1's C04 rises 10 + 10 =
        ' 20 and X2's C04 becomes 2.
        post("TBB023IN", "TBB023", 1, "S1, 'S2'")
        Assert.Equal(20.0, Qty(db, "X1", "W1", "C04"))
        Assert.Equal(2.0, Qty(db, "X2", "W1", "C04"))
        ' Cancelling S1 lowers C04 by 4, the 10 scrapped less the 6 already used, and undoing the
        ' cancel restores 20.
        post("TBB023CN", "", 1, "S1")
        Assert.Equal(16.0, Qty(db, "X1", "W1", "C04"))
        post("TBB023UN", "", 1, "S1")
        Assert.Equal(20.0, Qty(db, "X1", "W1", "C04"))
        ' A return of 4 drawn from scrap line S1 (10 scrapped, 6 used): staged, confirmed, then reversed.
        Exec(db, "select * into #TBB015Temp from TBB015 where 1=0")
        Row(db, "#TBB015Temp", "A01,A02,A03,C01,C04,C08,C09,C10", "R1", "A", 1, "X1", 4, "S1", "A", "1")
        ' Confirming writes one TBB015 row and moves X1 in W1 from 7 to 11. C04 drops from 20 to
        ' 16, and S1's used quantity rises from 6 to 10.
        post("TBB015U", "", 1, "R1")
        Assert.Equal("1", Cell(db, "select count(*) from TBB015"))
        Assert.Equal(11.0, Qty(db, "X1", "W1"))
        Assert.Equal(16.0, Qty(db, "X1", "W1", "C04"))
        Assert.Equal(10.0, Val(Cell(db, "select C06 from TBB023 where A01='S1'")))
        ' The reversal brings all three back: 7 in W1, 20 in C04 and 6 used on S1.
        post("TBB015D", "", 1, "R1")
        Assert.Equal(7.0, Qty(db, "X1", "W1"))
        Assert.Equal(20.0, Qty(db, "X1", "W1", "C04"))
        Assert.Equal(6.0, Val(Cell(db, "select C06 from TBB023 where A01='S1'")))
    End Sub

    <Fact>
    Public Sub StockEdit_StampsOnceAndRefusesUnknownKinds()
        Dim db = NewDb()
        ' The warehouse row starts with C28 empty, so a later non-blank C28 shows that posting
        ' wrote it.
        Row(db, "TBA001WH", "A01,C28", "W1", "")
        Row(db, "TBB009", "A01,A02,C43", "D1", "A", "W1")
        ' With a page number of 1, each post adds this line's 2, so two posts of the same document
        ' leave X1 at 4.
        Row(db, "TBB011", "A01,A02,A03,C01,C02", "D1", "A", 1, "X1", 2)
        Row(db, "TBB014", "A01,A02,C18", "R1", "A", "")
        Row(db, "TBB014", "A01,A02,C18", "R2", "A", "W1")
        Exec(db, "select * into #TBB015Temp from TBB015 where 1=0")
        ' This staged line points at scrap line S9, which has no TBB023 row.
        Row(db, "#TBB015Temp", "A01,A02,A03,C01,C04,C08,C09,C10", "R2", "A", 1, "X1", 4, "S9", "A", "1")
        Dim bl As New Bislogic, m1 = "", m2 = "", m3 = "", m4 = "", m5 = "", m6 = ""
        Dim ok1 = bl.fun_stockEdit(db, "TBB011", "TBB011", True, 1, "D1", "", "U1", m1)
        ' The first-confirm time is kept to show that the second post does not overwrite it.
        Dim first = Cell(db, "select C56 from TBB009")
        Dim ok2 = bl.fun_stockEdit(db, "TBB011", "TBB011", True, 1, "D1", "", "U2", m2)
        Dim ok3 = bl.fun_stockEdit(db, "TBB099", "TBB011", True, 1, "D1", "", "U3", m3)
        Dim ok4 = bl.fun_stockEdit(db, "TBB015U", "", True, 1, "R1", "", "U4", m4)
        Dim ok5 = bl.fun_stockEdit(db, "TBB015U", "", True, 1, "R2", "", "U5", m5)
        If Not Licensed Then
            ' The refusal message for a known kind equals the one for an unknown kind, and no
            ' stamp is written.
            Assert.False(ok1 Or ok2 Or ok3 Or ok4 Or ok5) : Assert.Equal(m1, m3) : Assert.Equal("", Cell(db, "select C56 from TBB009"))
            Return
        End If
        Assert.True(ok1 And ok2, m1 & m2)
        Assert.Equal(4.0, Qty(db, "X1", "W1"))
        ' C56 keeps the first post's time and C58 its user, while C59 takes the latest user.
        Assert.Equal(first, Cell(db, "select C56 from TBB009"))
        Assert.Equal("U1", Cell(db, "select C58 from TBB009"))
        Assert.Equal("U2", Cell(db, "select C59 from TBB009"))
        Assert.NotEqual("", Cell(db, "select C28 from TBA001WH"))
        ' An unknown kind is refused with a fixed message rather than posting anything.
        Assert.False(ok3) : Assert.Equal("參數送入異常!!", m3)
        ' A return whose header names no warehouse is stopped.
        Assert.False(ok4) : Assert.Equal("進貨單發生異常,請重新查詢.", m4)
        ' A staged line drawn from a scrap line that does not exist is stopped before anything is posted.
        Assert.False(ok5) : Assert.Equal("採購單發生異常,請取消在編輯.", m5)
        ' Its work table does not stay behind: the same call is refused again for the same reason.
        Assert.False(bl.fun_stockEdit(db, "TBB015U", "", True, 1, "R2", "", "U6", m6)) : Assert.Equal(m5, m6)
        ' Neither return reached TBB015.
        Assert.Equal("0", Cell(db, "select count(*) from TBB015"))
    End Sub

    <Fact>
    Public Sub InventoryQty_MergesWorkTable()
        Dim db = NewDb()
        Row(db, "TBA001WH", "A01,C28", "W1", "")
        ' X1 starts at 10 in W1 with C02 = "x" and at 1 in W2.
        Row(db, "TBB005", "A01,A02,A03,C01,C02,C03,C04,C05", "X1", "A", "W1", 10, "x", 0, 0, 0)
        Row(db, "TBB005", "A01,A02,A03,C01,C02,C03,C04,C05", "X1", "A", "W2", 1, "x", 0, 0, 0)
        ' The work rows add 3 to C01 and 1 to C03 for X1 in W1 and set C02 to a blank. They also
        ' bring an X2 row with C01 = 4 and C05 = 2.
        Dim work = "select 'X1' as A01,'A' as A02,'W1' as A03,3 as C01,' ' as C02,1 as C03,0 as C04,0 as C05 into #subInventoryQty" &
                   " union all select 'X2','A','W1',4,' ',0,0,2"
        Dim bl As New Bislogic
        ' After the merge, X1 in W1 has 10 + 3 = 13. Its C02 reads "" because Cell trims the
        ' blank, and X2 gains a row with C05 = 2.
        Exec(db, work) : bl.InventoryQty(db)
        Assert.Equal(13.0, Qty(db, "X1", "W1")) : Assert.Equal(1.0, Qty(db, "X1", "W1", "C03"))
        Assert.Equal("", Cell(db, "select C02 from TBB005 where A01='X1' and A03='W1'"))
        Assert.Equal(2.0, Qty(db, "X2", "W1", "C05"))
        Assert.NotEqual("", Cell(db, "select C28 from TBA001WH"))
        ' The warehouse-blind merge adds to every warehouse row of the item.
        Exec(db, work) : bl.InventoryQtyDiff(db)
        Assert.Equal(16.0, Qty(db, "X1", "W1")) : Assert.Equal(4.0, Qty(db, "X1", "W2"))
    End Sub

    <Theory>
    <InlineData("TBB007GS", "C01")> <InlineData("TBB011GS", "C01")> <InlineData("TBB011RGS", "C01")>
    <InlineData("TBB015GS", "C01")> <InlineData("TBB017GS", "C01")> <InlineData("TBB019GS", "C01")>
    <InlineData("TBB021GS", "C01")> <InlineData("TBB011LGS", "C03")>
    Public Sub StockEditGS_PostsLots(kind As String, col As String)
        Dim db = NewDb()
        ' Lot L1 of X1 in W1 starts at 10 in C01, C03, C04 and C05, with its own value in C07.
        Row(db, "TBB005GS", "A01,A02,A03,A04,A05,A06,A07,C01,C02,C03,C04,C05,C06,C07,C08",
            "X1", "A", "W1", "L1", "2027/01/01", "", "", 10, "", 10, 10, 10, "", "2026/01/01", "")
        ' The lines give line number l(0), lot l(1) and quantity l(2): L1 totals 2 + 3 = 5 and L2
        ' has 4 with no lot row beforehand.
        For Each l In {({1, "L1", 2}), ({2, "L1", 3}), ({3, "L2", 4})}
            Row(db, kind, "A01,A02,A03,C01,C02,C03,C04,C05,C06,C07", "D1", "A", l(0), "X1", "W1", l(1), "2027/01/01", "", "", l(2))
        Next
        Dim msg = ""
        Assert.True(New Bislogic().fun_stockEdit_GS(db, kind, "", "2026/12/01", -1, "D1", "U1", msg), msg)
        For Each c In {"C01", "C03", "C04", "C05"}
            ' Only the kind's column moves: L1 goes 10 - 5 = 5 and L2 is created at -4, while the
            ' other columns stay at 10 and 0.
            Assert.Equal(If(c = col, 5.0, 10.0), Lot(db, "W1", "L1", c))
            Assert.Equal(If(c = col, -4.0, 0.0), Lot(db, "W1", "L2", c))
        Next
        ' An existing lot row keeps its C07, and a newly created one takes the posting date passed
        ' to the call.
        Assert.Equal("2026/01/01", Cell(db, "select C07 from TBB005GS where A04='L1'"))
        Assert.Equal("2026/12/01", Cell(db, "select C07 from TBB005GS where A04='L2'"))
    End Sub

    <Fact>
    Public Sub StockEditGS_TransferAndRefusals()
        Dim db = NewDb()
        Row(db, "TBB108GS", "A01,A02,C01,C02,C03,C04,C05,C06,C07,C09", "T1", 2, "X1", "W1", "L1", "2027/01/01", "", "", 3, "W2")
        ' A work table left by an earlier failed posting is dropped first.
        Exec(db, "select 1 as x into #InvQty_Gy_220928")
        Dim bl As New Bislogic, msg = ""
        Assert.True(bl.fun_stockEdit_GS(db, "TBB108GS", "", "2026/12/01", -1, "T1", "U1", msg), msg)
        ' With no lot rows beforehand, W1 goes to -3 and W2 to +3.
        Assert.Equal(-3.0, Lot(db, "W1", "L1"))
        Assert.Equal(3.0, Lot(db, "W2", "L1"))
        Assert.Equal("A", Cell(db, "select max(A02) from TBB005GS"))
        ' A page number of 2 is refused with a fixed message.
        Assert.False(bl.fun_stockEdit_GS(db, "TBB108GS", "", "2026/12/01", 2, "T1", "U1", msg))
        Assert.Equal("資料發生異常!!請重新在執行一次。", msg)
        ' An unknown lot kind throws instead of returning False, and the balance posted earlier
        ' stays at -3.
        Assert.ThrowsAny(Of Exception)(Function() bl.fun_stockEdit_GS(db, "TBB099GS", "", "2026/12/01", 1, "T1", "U1", msg))
        Assert.Equal(-3.0, Lot(db, "W1", "L1"))
    End Sub

    <Fact>
    Public Sub Recount_RebuildsBalancesFromDocuments()
        Dim db = NewDb()
        Docs(db)
        ' The starting 99 and the X3 row have no documents behind them; the recount replaces them,
        ' while C03's 7 is kept.
        Row(db, "TBB005", "A01,A02,A03,C01,C02,C03,C04,C05", "X1", "A", "W1", 99, "", 7, 0, 0)
        Row(db, "TBB005", "A01,A02,A03,C01,C02,C03,C04,C05", "X3", "A", "W1", 5, "", 0, 0, 0)
        Row(db, "TBB005GS", "A01,A02,A03,A04,A05,A06,A07,C01,C02,C03,C04,C05,C06,C07,C08",
            "X1", "A", "W1", "L1", "2027/01/01", "", "", 99, "", 0, 0, 0, "", "", "")
        ' Work tables left by an earlier failed run are dropped first.
        Exec(db, "select 1 as x into #TBB005_20161029 select 1 as x into #TBB005GS_23919")
        Dim bl As New Bislogic, msg = ""
        Assert.True(bl.fun_stockRecount(db, msg), msg)
        ' X1 in W1 comes to 10 - 2 - 1 + 3 - 4 + 1 + 6 + 4 - 2 = 15 from R1, K1, M1, N1, P1, Q1,
        ' G1, R2 and the transfer; W2 gets the transfer's 2.
        Assert.Equal(15.0, Qty(db, "X1", "W1")) : Assert.Equal(7.0, Qty(db, "X1", "W1", "C03"))
        Assert.Equal(2.0, Qty(db, "X1", "W2")) : Assert.Equal(5.0, Qty(db, "X2", "W1"))
        Assert.Equal(0.0, Qty(db, "X3", "W1"))
        Assert.True(bl.fun_stockRecount_GS(db, msg), msg)
        ' Lot L1 in W1 comes to 10 - 2 - 4 + 6 - 2 = 8 and W2 to 2; lot L2 comes only from R1's 3.
        Assert.Equal(8.0, Lot(db, "W1", "L1")) : Assert.Equal(2.0, Lot(db, "W2", "L1"))
        Assert.Equal(3.0, Lot(db, "W1", "L2"))
    End Sub

    <Fact>
    Public Sub Beginning_SumsDocumentsBeforeTheDay()
        Dim db = NewDb()
        Docs(db)
        Dim bl As New Bislogic, q As Double, msg = ""
        ' Only documents dated before the given day count here: R1, K1, M1 and N1 give 10 - 2 - 1
        ' + 3 = 10.
        Assert.True(bl.fun_stockBeginning(db, "", "2026/01/10", "X1", q, msg), msg) : Assert.Equal(10.0, q)
        ' W2 holds only the transfer's 2.
        Assert.True(bl.fun_stockBeginning(db, "W2", "2026/02/01", "X1", q, msg), msg) : Assert.Equal(2.0, q)
        Assert.True(bl.fun_stockBeginning(db, "W1", "2026/02/01", "X1", q, msg), msg) : Assert.Equal(15.0, q)
        ' Lot L1 before the day counts R1, K1 and P1: 10 - 2 - 4 = 4.
        Assert.True(bl.fun_stockBeginning_GS(db, "", "2026/01/11", "X1", "L1", "2027/01/01", q, msg), msg) : Assert.Equal(4.0, q)
        Assert.True(bl.fun_stockBeginning_GS(db, "W1", "2026/02/01", "X1", "L2", "2027/01/01", q, msg), msg) : Assert.Equal(3.0, q)
    End Sub

    <Fact>
    Public Sub DayStop_LeavesClosingStockPerWarehouse()
        Dim db = NewDb()
        Docs(db)
        Dim bl As New Bislogic, msg = ""
        ' The stock-take G1, dated on the given day, is not counted: X1 ends at 10 - 4 + 1 = 7 and
        ' X2 at 5.
        Assert.True(bl.fun_stockDayStop(db, "2026/01/12", "", "", msg), msg)
        ' The result stays in this work table on the same connection, which is why it can be read
        ' after the call.
        Dim rows = "select WhID,ItemID,Qty from #ItemInvTb_200912 order by WhID,ItemID"
        Assert.Equal("W1 X1 7|W1 X2 5", Table(db, rows))
        ' A second run drops the previous result first; the warehouse filter keeps the transfer's target only.
        Assert.True(bl.fun_stockDayStop(db, "2026/02/01", "W2", "", msg), msg)
        Assert.Equal("W2 X1 2", Table(db, rows))
    End Sub

    <Fact>
    Public Sub TempQtyEdit_WritesBookQuantitiesToTheSlip()
        Dim db = NewDb()
        ' The book quantity of X1 in W1 is 15.
        Row(db, "TBB005", "A01,A02,A03,C01,C02,C03,C04,C05", "X1", "A", "W1", 15, "", 0, 0, 0)
        ' G8 is of type 001 and G9 of type 002, both in warehouse W1.
        Row(db, "TBB006", "A01,A02,C03,C13", "G8", "A", "001", "W1")
        Row(db, "TBB006", "A01,A02,C03,C13", "G9", "A", "002", "W1")
        ' C02 is the adjustment, C06 the book quantity and C07 the counted quantity.
        Exec(db, "create table #Slip (A01 varchar(20), C01 varchar(20), C02 decimal(16,2), C06 decimal(16,2), C07 decimal(16,2))")
        ' G8 counts 17 of X1 and 3 of X4, which has no stock row; G9 adjusts X1 by 2.
        Row(db, "#Slip", "A01,C01,C02,C07", "G8", "X1", 0, 17)
        Row(db, "#Slip", "A01,C01,C02,C07", "G8", "X4", 0, 3)
        Row(db, "#Slip", "A01,C01,C02,C07", "G9", "X1", 2, 0)
        Dim bl As New Bislogic, m1 = "", m2 = "", m3 = ""
        Dim ok1 = bl.fun_stockTBB007TempQtyEdit(db, "G8", "A", "#Slip", m1)
        Dim ok2 = bl.fun_stockTBB007TempQtyEdit(db, "G9", "A", "#Slip", m2)
        ' G7 has no TBB006 header, so it is refused.
        Dim ok3 = bl.fun_stockTBB007TempQtyEdit(db, "G7", "A", "#Slip", m3)
        Assert.False(ok3)
        If Not Licensed Then
            ' The unlicensed refusal message equals the one for a missing slip, and no X4 stock
            ' row is created.
            Assert.False(ok1 Or ok2) : Assert.Equal(m1, m3) : Assert.Equal("", Cell(db, "select A01 from TBB005 where A01='X4'"))
            Return
        End If
        Assert.True(ok1 And ok2, m1 & m2)
        Assert.Equal("工程師注意!!送入調整單號不存在!!", m3)
        ' In (001): adjustment = counted - book; out (002): counted = book + adjustment; both keep the book quantity.
        Assert.Equal("G8 X1 2 15 17|G8 X4 3 0 3|G9 X1 2 15 17", Table(db, "select A01,C01,C02,C06,C07 from #Slip order by A01,C01"))
        ' Only the slip changes; X4 still reads 0 and X1 stays at 15.
        Assert.Equal(0.0, Qty(db, "X4", "W1"))
        Assert.Equal(15.0, Qty(db, "X1", "W1"))
    End Sub
End Class

' Test data written through the stand-in with parameters, and read back.
Friend Module StockDb
    ''' <summary>
    ''' Each call creates a database under a unique name, loads the schema into it and opens it.
    ''' </summary>
    Function NewDb() As ClassDB
        Return TestDb.Open(TestDb.NewDatabase())
    End Function

    Sub Exec(db As ClassDB, sql As String, ParamArray v() As Object)
        db.objCmd.CommandText = sql
        ' Every value is added under the same name "p"; with OLE DB's positional "?" markers, only
        ' the order of the values matters.
        For Each x In v : db.objCmd.Parameters.AddWithValue("p", x) : Next
        Try
            db.objCmd.ExecuteNonQuery()
        Finally
            ' Clearing in Finally keeps a failing statement from leaving parameters on the shared
            ' command for the next call.
            db.objCmd.Parameters.Clear()
        End Try
    End Sub

    Sub Row(db As ClassDB, table As String, cols As String, ParamArray v() As Object)
        ' One "?" is written per value, so cols must name exactly as many columns as values are
        ' given.
        Exec(db, "insert into " & table & " (" & cols & ") values (" & String.Join(",", v.Select(Function(x) "?")) & ")", v)
    End Sub

    Function Cell(db As ClassDB, sql As String) As String
        db.objCmd.CommandText = sql
        ' Appending "" turns Nothing and DBNull into an empty string, so a missing row and a blank
        ' value both read "".
        Return Trim(db.objCmd.ExecuteScalar & "")
    End Function

    ' Rows as "a b c|d e f", numbers without trailing zeros.
    Function Table(db As ClassDB, sql As String) As String
        Dim msg = ""
        Dim dt = db.GetDataTable(db, sql, msg)
        ' Any message from GetDataTable fails the test at once.
        Assert.Equal("", msg)
        Return Table(dt)
    End Function

    Function Table(dt As DataTable) As String
        Return String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ",
            r.ItemArray.Select(Function(x) If(TypeOf x Is String OrElse IsDBNull(x), Trim(x & ""), CDbl(x).ToString())))))
    End Function

    Function Qty(db As ClassDB, item As String, wh As String, Optional col As String = "C01") As Double
        ' Val("") is 0, so an item with no row in that warehouse reads as zero.
        Return Val(Cell(db, "select " & col & " from TBB005 where A01='" & item & "' and A03='" & wh & "'"))
    End Function

    Function Lot(db As ClassDB, wh As String, lotNo As String, Optional col As String = "C01") As Double
        ' The item is always X1; only the warehouse and lot vary.
        Return Val(Cell(db, "select " & col & " from TBB005GS where A01='X1' and A03='" & wh & "' and A04='" & lotNo & "'"))
    End Function

    ' One document of each kind in January 2026, store A, warehouse W1 (a transfer W1 -> W2), with lot lines
    ' (X1, lots L1 and L2) on the same headers. Item X1 nets 15 in W1 and 2 in W2, X2 5 in W1.
    Sub Docs(db As ClassDB)
        ' Receipt R1 brings 10 of X1 and 5 of X2 into W1.
        Row(db, "TBB014", "A01,A02,C01,C18,C11,C31,C26", "R1", "A", "2026/01/05", "W1", "E1", "", "")
        Row(db, "TBB015", "A01,A02,A03,C01,C04", "R1", "A", 1, "X1", 10)
        Row(db, "TBB015", "A01,A02,A03,C01,C04", "R1", "A", 2, "X2", 5)
        Row(db, "TBB016", "A01,A02,C01,C13,C10", "K1", "A", "2026/01/06", "W1", "E1")
        Row(db, "TBB017", "A01,A02,A03,C01,C03", "K1", "A", 1, "X1", 2)
        Row(db, "TBB018", "A01,A02,C01,C11,C08", "M1", "A", "2026/01/07", "W1", "1")
        Row(db, "TBB019", "A01,A02,A03,C02,C04,C08", "M1", "A", 1, "X1", 1, "")
        Row(db, "TBB020", "A01,A02,C01,C10,C08", "N1", "A", "2026/01/08", "W1", "1")
        Row(db, "TBB021", "A01,A02,A03,C02,C04,C08", "N1", "A", 1, "X1", 3, "")
        Row(db, "TBB009", "A01,A02,C01,C43,C56", "P1", "A", "2026/01/10", "W1", "")
        Row(db, "TBB011", "A01,A02,A03,C01,C02,C05,C10", "P1", "A", 1, "X1", 4, "E1", "")
        Row(db, "TBB009R", "A01,A02,C01,C43", "Q1", "A", "2026/01/11", "W1")
        Row(db, "TBB011R", "A01,A02,A03,C01,C02", "Q1", "A", 1, "X1", 1)
        ' Stock-take G1 is of type 001 and adds its 6 in the balances checked above.
        Row(db, "TBB006", "A01,A02,C01,C13,C03,C09", "G1", "A", "2026/01/12", "W1", "001", "E1")
        Row(db, "TBB007", "A01,A02,A03,C01,C02", "G1", "A", 1, "X1", 6)
        ' Another store's stock-take under the same number, with no lines of its own.
        Row(db, "TBB006", "A01,A02,C01,C13,C03,C09", "G1", "B", "2026/01/12", "W1", "001", "E1")
        ' Transfer T1 from W1 to W2 carries store A in C07.
        Row(db, "TBB107", "A01,C01,C02,C03,C07", "T1", "2026/01/15", "W1", "W2", "A")
        Row(db, "TBB108", "A01,A02,C01,C02", "T1", 1, "X1", 2)
        Row(db, "TBB014", "A01,A02,C01,C18,C11,C31,C26", "R2", "A", "2026/01/20", "W1", "E1", "", "")
        Row(db, "TBB015", "A01,A02,A03,C01,C04", "R2", "A", 1, "X1", 4)
        ' Lot lines repeat X1's quantities on the same headers: R1 splits into L1 = 10 and L2 = 3,
        ' and K1, P1 and G1 all use L1.
        For Each l In {({"TBB015GS", "R1", "L1", 10}), ({"TBB015GS", "R1", "L2", 3}), ({"TBB017GS", "K1", "L1", 2}),
                       ({"TBB011GS", "P1", "L1", 4}), ({"TBB007GS", "G1", "L1", 6})}
            Row(db, l(0), "A01,A02,A03,C01,C02,C03,C04,C05,C06,C07", l(1), "A", 1, "X1", "W1", l(2), "2027/01/01", "", "", l(3))
        Next
        ' The lot transfer moves 2 of L1 from W1 to W2, matching TBB108's line.
        Row(db, "TBB108GS", "A01,A02,C01,C02,C03,C04,C05,C06,C07,C09", "T1", 1, "X1", "W1", "L1", "2027/01/01", "", "", 2, "W2")
    End Sub
End Module
