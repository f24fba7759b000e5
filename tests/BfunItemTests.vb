' Item and price utilities and the recalculations on the SQL Server stand-in, each on a
' new database with the data the test writes.
Public Class BfunItemTests

    ''' <summary>
    ''' Runs each statement in order on the connection's single shared command object, so a failing
    ''' statement throws and the statements after it are not run.
    ''' </summary>
    Private Shared Sub Exec(db As ClassDB, ParamArray sqls As String())
        For Each s In sqls
            db.objCmd.CommandText = s
            db.objCmd.ExecuteNonQuery()
        Next
    End Sub

    ''' <summary>
    ''' Seeds a fresh database, then closes it and opens it again, because opening is when ClassDB
    ''' reads its settings from TBA001 and related tables; seeding an already open connection would
    ''' leave the old defaults in place.
    ''' </summary>
    Private Shared Function NewDb(ParamArray sqls As String()) As ClassDB
        Dim cs = TestDb.NewDatabase()
        Dim db = TestDb.Open(cs)
        Exec(db, sqls)
        db.Close()
        Return TestDb.Open(cs)
    End Function

    <Fact>
    Public Sub NewItemCode_NextNumberOrTypedCodeChecked()
        ' C15 'A' selects automatic numbering and C730 gives a seven-character width. 0000900 is
        ' skipped because its C17 is not blank, and ABC is not a number, so the highest usable
        ' code is 0000123 and the next one is 0000124.
        Dim db = NewDb("insert into TBA001 (C15,C730) values ('A','7')",
                       "insert into TBA011 (A01,C17) values ('0000123','')",
                       "insert into TBA011 (A01,C17) values ('0000045','')",
                       "insert into TBA011 (A01,C17) values ('0000900','X')",
                       "insert into TBA011 (A01,C17) values ('ABC','')")
        ' The value "typed" is what the call must overwrite while C15 is 'A'.
        Dim b As New Bfun, code As String = "typed", msg As String = ""
        Assert.True(b.fun_newItem_CodeGet(db, "商品代碼", code, msg), msg)
        Assert.Equal("0000124", code)
        ' sub_OpenMain reloads the settings on the open connection. In mode 'B' the code the
        ' caller passes is kept and validated instead of replaced.
        Exec(db, "update TBA001 set C15='B'")
        db.sub_OpenMain()
        code = "A0001"
        Assert.True(b.fun_newItem_CodeGet(db, "商品代碼", code, msg), msg)
        Assert.Equal("A0001", code)
        ' A seven-digit code passes. "12e34" also passes, although a five-digit code of plain
        ' digits is refused on the next check.
        Assert.True(b.fun_newItem_CodeGet(db, "商品代碼", "0012345", msg), msg)
        Assert.True(b.fun_newItem_CodeGet(db, "商品代碼", "12e34", msg), msg)
        Assert.False(b.fun_newItem_CodeGet(db, "商品代碼", "12345", msg))
        Assert.Contains("小於6位數", msg)
        ' " AB " is four characters but is reported as under three, so the value is trimmed before
        ' its length is counted.
        Assert.False(b.fun_newItem_CodeGet(db, "商品代碼", " AB ", msg))
        Assert.Contains("小於三碼", msg)
        Assert.False(b.fun_newItem_CodeGet(db, "商品代碼", "", msg))
        Assert.Contains("必須有值", msg)
        db.Close()
    End Sub

    <Fact>
    Public Sub Barcodes_UsedElsewhereAreRefusedWithOwner()
        ' P1 owns barcode 4710001 and API code API-1. K1 has C27 'Y' and C51 'P1', and owns
        ' 4710002 and API-2. PX1 in the pairing-discount table owns 4710003. TBA176 lists 4710004
        ' as an extra barcode of P1. P3 owns nothing.
        Dim db = NewDb("insert into TBA011 (A01,C27,C30,C51,C66) values ('P1','','4710001','','API-1')",
                       "insert into TBA011 (A01,C27,C30,C51,C66) values ('K1','Y','4710002','P1','API-2')",
                       "insert into TBA011 (A01,C27,C30,C51,C66) values ('P3','','','','')",
                       "insert into TBA011PrTyX (A01,C05) values ('PX1','4710003')",
                       "insert into TBA176 (A01,C01) values ('P1','4710004')")
        Dim b As New Bfun, msg As String = ""
        ' Each refusal names the owner and the table it was found in. The K1 row is reported with
        ' a different label because its C27 is 'Y'.
        Assert.False(b.fun_chack_ItemBarcode(db, "商品", "P3", "4710001", msg))
        Assert.Equal("商品代碼[P1]已使用條碼:4710001", msg)
        Assert.False(b.fun_chack_ItemBarcode(db, "商品", "P3", "4710002", msg))
        Assert.Equal("組合代碼 失效商品[K1]已使用條碼:4710002", msg)
        Assert.False(b.fun_chack_ItemBarcode(db, "商品", "P3", "4710003", msg))
        Assert.Equal("配對折扣代碼[PX1]已使用條碼:4710003", msg)
        Assert.False(b.fun_chack_ItemBarcode(db, "商品", "P3", "4710004", msg))
        Assert.Equal("商品代碼[P1]已使用在(商品多條碼):4710004", msg)
        ' an item's own barcodes, and a new one
        Assert.True(b.fun_chack_ItemBarcode(db, "商品", "P1", "4710001", msg), msg)
        ' The extra barcode in TBA176 belongs to P1 and passes only when P1 is also given as the
        ' last argument.
        Assert.True(b.fun_chack_ItemBarcode(db, "商品", "P1", "4710004", msg, "", "P1"), msg)
        Assert.True(b.fun_chack_ItemBarcode(db, "商品", "P3", "4710009", msg), msg)
        ' The message shows a refusal based on the first six characters of the barcode, a separate
        ' check from the ownership lookups.
        Assert.False(b.fun_chack_ItemBarcode(db, "商品", "P3", "eztool0001", msg))
        Assert.StartsWith("條碼前六碼不可使用", msg)
        Assert.False(b.fun_chack_ItemBarcode(db, "商品", "P3", "47$$01", msg))

        ' API codes are checked against TBA011 in the same way as barcodes, including the separate
        ' label for the C27 'Y' row.
        Assert.False(b.fun_chack_APIItemCode(db, "商品", "P3", "API-1", msg))
        Assert.Equal("商品[P1]已使用 API代碼:API-1", msg)
        Assert.False(b.fun_chack_APIItemCode(db, "商品", "P3", "API-2", msg))
        Assert.Equal("商品 失效商品[K1]已使用 API代碼:API-2", msg)
        Assert.True(b.fun_chack_APIItemCode(db, "商品", "P1", "API-1", msg), msg)
        ' A blank API code is accepted without any lookup result.
        Assert.True(b.fun_chack_APIItemCode(db, "商品", "P3", "", msg), msg)
        db.Close()
    End Sub

    <Fact>
    Public Sub CloseDate_RefusesDatesOnOrBeforeIt()
        ' The two warehouses share the same close date and differ only in C280.
        Dim db = NewDb("insert into TBA001WHM (A01,C280,C282) values ('W1','A','2026/11/30')",
                       "insert into TBA001WHM (A01,C280,C282) values ('W2','B','2026/11/30')")
        Dim b As New Bfun, msg As String = ""
        ' A document date equal to the close date is refused, not only earlier ones. The message
        ' starts with the caller's title, a blank line, then the close date and the document date.
        Assert.False(b.CheckCloseDate(db, "W1", "2026/11/30", "B", msg, "銷貨單"))
        Assert.StartsWith("銷貨單" & vbCrLf & vbCrLf & "關帳日:2026/11/30" & vbCrLf & "單據日:2026/11/30", msg)
        ' Language 'A' produces the Simplified Chinese wording, and with no title the message
        ' starts directly with the close date.
        Assert.False(b.CheckCloseDate(db, "W1", "2026/10/01", "A", msg))
        Assert.StartsWith("关帐日:2026/11/30", msg)
        Assert.True(b.CheckCloseDate(db, "W1", "2026/12/01", "B", msg))
        ' W2 accepts a date before its close date, so the check applies only to W1, whose C280 is
        ' 'A'.
        Assert.True(b.CheckCloseDate(db, "W2", "2026/10/01", "B", msg))
        ' A blank document date is accepted.
        Assert.True(b.CheckCloseDate(db, "W1", "", "B", msg))
        db.Close()
    End Sub

    ''' <summary>
    ''' The fixture data sets up the following rebuild. Receipt I1 brings 10 of P1 and 4 of P2 into
    ''' W1, and sale S1 takes 3 of P1. Orders O1 (C45 '1', P1 6) and O2 (C45 '2', P1 9) cover open
    ''' orders. The stock rows start at 999 so that any rebuilt value stands out. Cards start at 0
    ''' against sales with C26 and C25 of 100 and 30, and of 0 and 50.
    ''' </summary>
    Private Shared ReadOnly StockData As String() = {
        "insert into TBA001 (C22) values ('A')",
        "insert into TBB014 (A01,A02,C18) values ('I1','1','W1')",
        "insert into TBB015 (A01,A02,C01,C04) values ('I1','1','P1',10)",
        "insert into TBB015 (A01,A02,C01,C04) values ('I1','1','P2',4)",
        "insert into TBB009 (A01,A02,C01,C02,C24,C25,C26,C43,C47,C49) values ('S1','1','2026/12/01','10:00','CARD1',30,100,'W1',0,0)",
        "insert into TBB009 (A01,A02,C01,C02,C24,C25,C26,C43,C47,C49) values ('S2','1','2026/12/02','10:00','CARD2',50,0,'W1',0,0)",
        "insert into TBB011 (A01,A02,C01,C02) values ('S1','1','P1',3)",
        "insert into TBB009L (A01,A02,C45,C63) values ('O1','1','1','W1')",
        "insert into TBB009L (A01,A02,C45,C63) values ('O2','1','2','W1')",
        "insert into TBB011L (A01,A02,C01,C02) values ('O1','1','P1',6)",
        "insert into TBB011L (A01,A02,C01,C02) values ('O2','1','P1',9)",
        "insert into TBB005 (A01,A03,C01,C03) values ('P1','W1',999,999)",
        "insert into TBB005 (A01,A03,C01,C03) values ('P2','W1',999,999)",
        "insert into TBB144 (A01,C02) values ('CARD1',0)",
        "insert into TBB144 (A01,C02) values ('CARD2',0)"}

    ''' <summary>
    ''' Reads one TBB005 column for an item in warehouse W1, by building the query text around the
    ''' item code.
    ''' </summary>
    Private Shared Function Stock(db As ClassDB, item As String, col As String) As Decimal
        Return CDec(db.GetData(db, "select " & col & " from TBB005 where A03='W1' and A01='" & item & "'", False))
    End Function

    <Fact>
    Public Sub DataAI_RebuildsStockAndCardsEvery15Days()
        ' A TBA021 row whose C14 is long past makes the 15-day rebuild due on the first call.
        Dim db = NewDb(StockData.Concat({"insert into TBA021 (C13,C14) values ('','2026/01/01')"}).ToArray)
        ' The date is formatted the same way the rebuild stamps TBA021, so the two strings can be
        ' compared.
        Dim b As New Bfun, today = Date.Now.ToString("yyyy/MM/dd")
        Assert.True(b.CheckDataAI(db))
        ' P1 is 10 received minus 3 sold, giving 7. P2 is its 4 received. CARD1 is C26 100 minus
        ' C25 30, giving 70.
        Assert.Equal(7D, Stock(db, "P1", "C01")) : Assert.Equal(4D, Stock(db, "P2", "C01"))
        Assert.Equal(70D, CDec(db.GetData(db, "select C02 from TBB144 where A01='CARD1'", False)))
        ' a negative card is set to 0 with an offsetting TBB146 row
        Assert.Equal(0D, CDec(db.GetData(db, "select C02 from TBB144 where A01='CARD2'", False)))
        Assert.Equal(-50D, CDec(db.GetData(db, "select C04 from TBB146 where C03='CARD2'", False)))
        ' After a run, both C13 and C14 hold today's date, and C14 is what keeps the next call
        ' within the 15 days.
        Assert.Equal(today & "|" & today, db.GetData(db, "select C13+'|'+C14 from TBA021", False))
        ' within 15 days nothing is rebuilt
        Exec(db, "update TBB005 set C01=999")
        Assert.True(b.CheckDataAI(db))
        Assert.Equal(999D, Stock(db, "P1", "C01"))
        ' one item only
        Assert.True(b.CheckDataItemAI(db, "P2"))
        Assert.Equal(999D, Stock(db, "P1", "C01")) : Assert.Equal(4D, Stock(db, "P2", "C01"))
        Exec(db, "delete from TBA021")
        ' Without a TBA021 row the rebuild reports failure.
        Assert.False(b.CheckDataAI(db))
        db.Close()
    End Sub

    <Fact>
    Public Sub DataAI_S1_RebuildsStockAndOpenOrders()
        ' No TBA021 row is seeded, and this variant still succeeds.
        Dim db = NewDb(StockData)
        Assert.True(New Bfun().CheckDataAI_S1(db))
        ' The open-order column C03 is 6 for P1, from O1 alone. O2, whose C45 is '2', is not
        ' counted.
        Assert.Equal(7D, Stock(db, "P1", "C01")) : Assert.Equal(6D, Stock(db, "P1", "C03"))
        Assert.Equal(4D, Stock(db, "P2", "C01")) : Assert.Equal(0D, Stock(db, "P2", "C03"))
        db.Close()
    End Sub

    <Fact>
    Public Sub CostAvg_FirstRowOfNewItemOnly()
        ' Starts from empty tables, so the first call creates the only row.
        Dim db = NewDb()
        Dim b As New Bfun
        ' " P1 " is stored as P1. The second P1 call adds nothing because a row already exists,
        ' and the P2 call with cost 0 adds nothing either.
        b.subTBBCostAvg(db, " P1 ", 12.5)
        b.subTBBCostAvg(db, "P1", 20)
        b.subTBBCostAvg(db, "P2", 0)
        Dim dt = db.GetDataTable(db, "select C02,C03,C04,C06,C08,C10 from TBBCostAvg", "")
        Assert.Equal(1, dt.Rows.Count)
        Dim r = dt.Rows(0)
        Assert.Equal("P1|8|商品新增|12.5|12.5|A", String.Format("{0}|{1}|{2}|{3:0.##}|{4:0.##}|{5}", r(0), r(1), r(2), CDec(r(3)), CDec(r(4)), r(5)))
        db.Close()
    End Sub

    <Fact>
    Public Sub ShortCode_SizeFromItemCode()
        ' C708 'A' enables the size lookup. The items cover a size only in C01 (T01), a size only
        ' in A01 (PANT_M), a size already filled in (COAT-M), and no size at all (HAT).
        Dim db = NewDb("insert into TBA001 (C708) values ('A')",
                       "insert into TBA011SIZE (A01,C01) values ('XL','特大')",
                       "insert into TBA011SIZE (A01,C01) values ('M','中')",
                       "insert into TBA011 (A01,C01,C43,C46) values ('T01','SHIRT-XL','','')",
                       "insert into TBA011 (A01,C01,C43,C46) values ('PANT_M','Pant','','')",
                       "insert into TBA011 (A01,C01,C43,C46) values ('COAT-M','Coat','S','小')",
                       "insert into TBA011 (A01,C01,C43,C46) values ('HAT','Hat','','')")
        Dim b As New Bfun
        Dim sizes = Function() String.Join(",", db.GetDataTable(db, "select A01,C43,C46 from TBA011 order by A01", "").AsEnumerable.Select(Function(r) r("A01").ToString.Trim & ":" & r("C43").ToString.Trim & r("C46").ToString.Trim))
        ' Without the force flag, COAT-M keeps its existing S 小. T01 takes XL from its C01 ending,
        ' and PANT_M takes M from its A01 ending.
        Assert.True(b.up_short(db, False))
        Assert.Equal("COAT-M:S小,HAT:,PANT_M:M中,T01:XL特大", sizes())
        ' With the flag and an item code, COAT-M's existing size is overwritten with the M found
        ' in its code.
        Assert.True(b.up_short(db, True, "COAT-M"))
        Assert.Equal("COAT-M:M中,HAT:,PANT_M:M中,T01:XL特大", sizes())
        Exec(db, "update TBA001 set C708='B'")
        db.sub_OpenMain()
        ' With C708 'B' the update reports failure.
        Assert.False(b.up_short(db, True, "COAT-M"))
        Exec(db, "delete from TBA011SIZE")
        ' An empty TBA011SIZE also makes it report failure.
        Assert.False(b.up_short(db, True))
        db.Close()
    End Sub

    <Fact>
    Public Sub PriceChange_LogsCurrentPrices()
        ' C09 and C06 are the two prices that each log row copies.
        Dim db = NewDb("insert into TBA011 (A01,C06,C09) values ('P1',90,100)",
                       "insert into TBA011 (A01,C06,C09) values ('P2',45,50)")
        ' One second is taken off because the stamp is stored without fractions of a second, so a
        ' truncated stamp could otherwise fall before the start time.
        Dim b As New Bfun, msg As String = "", before = Date.Now.AddSeconds(-1)
        Assert.True(b.fun_商品售價異動(db, "P1", msg), msg)
        Assert.True(b.fun_商品售價異動(db, "P2", msg), msg)
        ' A missing item and a blank code both report success but write no log row.
        Assert.True(b.fun_商品售價異動(db, "NONE", msg), msg)
        Assert.True(b.fun_商品售價異動(db, " ", msg), msg)
        Dim dt = db.GetDataTable(db, "select A01,C01,C02,C04,C06 from TBC100 order by A01", "")
        ' Each row gets the next number in A01, the item in C01, C09 in C02, the fixed source
        ' "WebAPI" in C04, and C06 in C06.
        Assert.Equal({"1|P1|100|WebAPI|90", "2|P2|50|WebAPI|45"}, dt.AsEnumerable.Select(Function(r) String.Format("{0:0}|{1}|{2:0}|{3}|{4:0}", CDec(r(0)), r(1), CDec(r(2)), r(3), CDec(r(4)))).ToArray)
        ' Past 9 the numbers go on (10, 11); the stamp is on the 24-hour clock.
        For i = 3 To 11
            Assert.True(b.fun_商品售價異動(db, "P1", msg), msg)
        Next
        ' Two earlier rows plus nine in the loop give eleven distinct numbers.
        Assert.Equal("11", db.GetData(db, "select count(distinct A01) from TBC100", False))
        Dim stamp = Date.ParseExact(db.GetData(db, "select C03 from TBC100 where A01=11", False), "yyyy/MM/dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Assert.InRange(stamp, before, Date.Now)
        db.Close()
    End Sub

End Class
