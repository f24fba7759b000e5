' Sales jobs of Business, run from their public calls on documents written into a new database.
Public Class SalesTests

    ''' <summary>
    ''' Invariant culture, so the defaults parsed in Put and the numbers and dates formatted in
    ''' Lines and Day give the same text on any machine locale.
    ''' </summary>
    Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    ' Stock posting sits behind pub_chack_Certification, which ends on 2026/12/31.
    Private Shared ReadOnly Licensed As Boolean = Date.Now < New Date(2026, 12, 31)

    ' A new company database: accounting on (C836), deposit tax on (C845), 5% tax included (C19/C21),
    ' warehouses W1 and W2 and the payment kinds with their accounts.
    Private Shared Function NewDb(Optional decimals As String = "0", Optional c703 As String = "B", Optional c762 As String = "B") As ClassDB
        ' Each call builds its own new database, so tests share no rows; the optional arguments go
        ' into TBA001 C11, C703 and C762, which some tests vary.
        Dim db = TestDb.Open(TestDb.NewDatabase())
        Put(db, "TBA001", "C11=" & decimals, "C19=A", "C20=0.05", "C21=A", "C24=B", "C36=B", "C701=A", "C703=" & c703, "C762=" & c762)
        Put(db, "TBA001M", "C836=A", "C845=A", "C822=2204", "C827=2131", "C832=1191")
        Put(db, "TBA021")
        ' sub_OpenMain runs once the settings rows exist; tests that need another setting later
        ' change db.PuC845 or db.PuC703 on the object rather than the rows.
        db.sub_OpenMain()
        Put(db, "TBA106", "A01=W1", "C01=Store1")
        Put(db, "TBA106", "A01=W2", "C01=Store2")
        ' C06 gives each payment kind its ledger account (1101, 1102, 1191); the expected vouchers
        ' below are written in these accounts.
        Put(db, "TBB009AC", "A01=00001", "C01=Cash", "C02=Y", "C06=1101")
        Put(db, "TBB009AC", "A01=00002", "C01=Bank", "C02=Y", "C06=1102")
        Put(db, "TBB009AC", "A01=00003", "C01=Credit", "C02=Y", "C06=1191")
        Return db
    End Function

    ' Writes one row of table t: the "column=value" pairs given (later ones win), '' or 0 in every other column.
    Private Shared Sub Put(db As ClassDB, t As String, ParamArray pairs() As String)
        ' Case-insensitive, so a pair written with "c01" still matches column C01 in the lookup
        ' below.
        Dim given As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each p In pairs
            ' Splits at the first '=', so a value may itself contain '='; a repeated column
            ' overwrites the earlier one, which is how Quote and ForeignQuote let callers' extra
            ' pairs replace their defaults.
            given(p.Substring(0, p.IndexOf("="c))) = p.Substring(p.IndexOf("="c) + 1)
        Next
        Dim err = ""
        ' "where 1=0" returns no rows, only the table's columns with their types, which drive both
        ' the defaults and the insert.
        Dim cols = db.GetDataTable(db, "select * from " & t & " where 1=0", err).Columns.Cast(Of DataColumn).ToList()
        Assert.Equal("", err)
        ' Every given column must exist, so a misspelled column fails the test instead of being
        ' silently dropped.
        Assert.Empty(given.Keys.Where(Function(k) Not cols.Any(Function(c) c.ColumnName.ToUpper = k.ToUpper)))
        For Each c In cols
            Dim v As String = Nothing
            ' Columns not given get "" for strings and "0" otherwise, then convert with invariant
            ' culture, so "10.1" parses as ten point one on any locale.
            If Not given.TryGetValue(c.ColumnName, v) Then v = If(c.DataType Is GetType(String), "", "0")
            ' The "?" placeholders built below are filled by position, so parameters must be added
            ' in the same column order as the column list.
            db.objCmd.Parameters.AddWithValue(c.ColumnName, Convert.ChangeType(v, c.DataType, Inv))
        Next
        db.objCmd.CommandText = "insert into " & t & " (" & String.Join(",", cols.Select(Function(c) c.ColumnName)) &
            ") values (" & String.Join(",", cols.Select(Function(c) "?")) & ")"
        db.objCmd.ExecuteNonQuery()
        ' The command belongs to db and is shared, so its parameters are cleared for the next Put
        ' or business call.
        db.objCmd.Parameters.Clear()
    End Sub

    Private Shared Function Q(db As ClassDB, sql As String) As String
        Return db.GetData(db, sql, False).Trim()
    End Function

    ' Rows as "a,b;c,d", numbers without trailing zeros.
    Private Shared Function Lines(dt As DataTable, Optional n As Integer = 99) As String
        ' Decimal and Double go through "0.##", so 3000.00 prints as 3000 and -0.150 as -0.15;
        ' other values are concatenated with "" and trimmed, so DBNull prints empty; n keeps only
        ' the first n columns.
        Return String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray.Take(n).Select(
            Function(v) If(TypeOf v Is Decimal OrElse TypeOf v Is Double, CDec(v).ToString("0.##", Inv), (v & "").Trim())))))
    End Function

    Private Shared Function Lines(db As ClassDB, sql As String) As String
        Dim err = ""
        Dim dt = db.GetDataTable(db, sql, err)
        Assert.Equal("", err)
        Return Lines(dt)
    End Function

    ''' <summary>
    ''' Dates relative to the run day, in the yyyy/MM/dd text the tables hold, keep overdue and
    ''' due-today cases right whenever the test runs.
    ''' </summary>
    Private Shared Function Day(n As Integer) As String
        Return Date.Now.AddDays(n).ToString("yyyy/MM/dd", Inv)
    End Function

    ' A domestic quotation (TBB009L, C45='0') for W1: P1 x3 and P2 x2, total 1050 with tax 50.
    Private Shared Sub Quote(db As ClassDB, no As String, ParamArray more() As String)
        ' Lines add up to 3 x 200 + 2 x 225 = 1050, of which 50 is the 5% tax included (1000 x
        ' 0.05); more comes after the defaults, so it can override C45, C46 or C90.
        Put(db, "TBB009L", {"A01=" & no, "A02=A", "C01=2026/12/01", "C03=R", "C04=C1", "C10=1050", "C15=1050", "C32=50", "C45=0", "C63=W1"}.Concat(more).ToArray())
        Put(db, "TBB011L", "A01=" & no, "A02=A", "A03=1", "C01=P1", "C02=3", "C03=200", "C04=600")
        Put(db, "TBB011L", "A01=" & no, "A02=A", "A03=2", "C01=P2", "C02=2", "C03=225", "C04=450")
    End Sub

    ' A foreign quotation (TBB009Q) in USD at 30 for W1: P1 x2 at 30 and P2 x1 at 40, total 100.
    Private Shared Sub ForeignQuote(db As ClassDB, no As String, ParamArray more() As String)
        ' Lines give 2 x 30 + 1 x 40 = 100, split into 95 and 5 in C31 and C32; C79 holds the rate
        ' 30 that conversion multiplies by.
        Put(db, "TBB009Q", {"A01=" & no, "A02=A", "C01=2026/12/01", "C03=FR", "C04=C1", "C05=C1", "C10=100", "C15=100", "C31=95", "C32=5",
                            "C45=0", "C63=W1", "C78=USD", "C79=30", "C90=00002"}.Concat(more).ToArray())
        Put(db, "TBB011Q", "A01=" & no, "A02=A", "A03=1", "C01=P1", "C02=2", "C03=30", "C04=60")
        Put(db, "TBB011Q", "A01=" & no, "A02=A", "A03=2", "C01=P2", "C02=1", "C03=40", "C04=40")
    End Sub

    ' An open order (TBB009L, C45='1') with one line.
    Private Shared Sub Order(db As ClassDB, no As String, wh As String, day As String, due As String, printed As String, item As String, qty As Integer)
        ' C44 is the printed flag, C70 the due date and C63 the warehouse; the line uses A03 = 1,
        ' so a second line needs another A03.
        Put(db, "TBB009L", "A01=" & no, "A02=A", "C01=" & day, "C44=" & printed, "C45=1", "C63=" & wh, "C70=" & due)
        Put(db, "TBB011L", "A01=" & no, "A02=A", "A03=1", "C01=" & item, "C02=" & qty)
    End Sub

    ' Voucher lines (account, debit a / credit b, amount) of the vouchers with source kind k for document no.
    Private Shared Function Voucher(db As ClassDB, k As String, no As String) As String
        ' TBB154 holds voucher headers matched on C17 and C18, TBB155 their lines, ordered by
        ' voucher then line.
        Return Lines(db, "select b.C01,b.C02,b.C03 from TBB154 a inner join TBB155 b on a.A01=b.A01 where a.C17='" & k & "' and a.C18='" & no & "' order by a.A01,b.A02")
    End Function

    ' Quotation to order: the quotation becomes the order in place; its stock is ordered, and the deposit brings the deposit
    ' voucher, the receipt that collects it and the receipt voucher.
    <Fact>
    Public Sub QuotesToOrded_ConvertsInPlace()
        Dim db = NewDb()
        ' Q1 carries a 210 deposit paid through kind 00002, Q2 none, so only Q1 should bring a
        ' deposit voucher and a receipt.
        Quote(db, "Q1", "C46=210", "C90=00002")
        Quote(db, "Q2", "C46=0", "C90=")
        Put(db, "TBB011LGS", "A01=Q1", "A02=A", "A03=1", "C01=P1", "C02=W1", "C03=B1", "C04=2027/06/30", "C07=3")
        Dim biz As New Business, no = "", err = ""
        ' "3" is a day count: the expected C68 is 2026/12/10 plus 3, 2026/12/13, while Q2's
        ' non-numeric "x" leaves C68 on the conversion date.
        Dim ok = biz.fun_AP_QuotesToOrded(db, "Q1", "A", "2026/12/10", no, "3", "", "u1", err)
        ' Unlicensed, the call must fail with a message and leave the quotation at C45 '0' with no
        ' ordered stock.
        If Not Licensed Then
            Assert.False(ok)
            Assert.NotEqual("", err)
            Assert.Equal("0", Q(db, "select C45 from TBB009L where A01='Q1'"))
            Assert.Equal("0", Q(db, "select count(*) from TBB005"))
            Return
        End If
        Assert.True(ok, err)
        Assert.True(biz.fun_AP_QuotesToOrded(db, "Q2", "A", "2026/12/10", no, "x", "", "u1", err), err)
        ' Deposit tax in C93: 210 with 5% included splits into 200 and 10; Q2 has no deposit, so
        ' 0, and is expected to get kind 00003.
        Assert.Equal("1,R【報價轉訂單】,2026/12/10,2026/12/13,210,10,210,00002;1,R【報價轉訂單】,2026/12/10,2026/12/10,0,0,0,00003",
                     Lines(db, "select C45,C03,C01,C68,C46,C93,C92,C90 from TBB009L order by A01"))
        ' Ordered quantity sums both converted quotations: P1 3 + 3 = 6, P2 2 + 2 = 4.
        Assert.Equal("P1,W1,6;P2,W1,4", Lines(db, "select A01,A03,C03 from TBB005 order by A01"))
        Assert.Equal("P1,W1,B1,3", Lines(db, "select A01,A03,A04,C03 from TBB005GS"))
        ' The deposit voucher balances: 10 tax on 2204 and 200 on 2131 credited against 210
        ' debited to 1102, kind 00002's account.
        Assert.Equal("2204,b,10;2131,b,200;1102,a,210", Voucher(db, "S09L", "Q1"))
        Assert.Equal("", Voucher(db, "S09L", "Q2"))
        Dim rcpt = Q(db, "select A01 from TBB100")
        Assert.Equal("2026/12/10,210,W1,Q1,210,C,00002", Lines(db, "select a.C01,a.C02,a.C08,b.C01,b.C03,b.C04,b.C06 from TBB100 a inner join TBB101 b on a.A01=b.A01"))
        Assert.Equal("1101,a,210;1102,b,210", Voucher(db, "S100", rcpt))
    End Sub

    ' Quotation to order, foreign: the quotation is copied into a new order at the exchange rate and marked converted.
    <Fact>
    Public Sub QuotesToOrdedForeign_CopiesAtRate()
        Dim db = NewDb()
        ForeignQuote(db, "F1", "C46=20")
        ForeignQuote(db, "F2", "C46=0")
        Put(db, "TBB011QGS", "A01=F1", "A02=A", "A03=1", "C01=P1", "C02=W1", "C03=B1", "C04=2027/06/30", "C07=2")
        Dim biz As New Business, no1 = "", no2 = "", err = ""
        Dim ok = biz.fun_AP_QuotesToOrdedForeign(db, "F1", "A", "2026/12/10", no1, "2", "", "u1", True, err)
        If Not Licensed Then
            Assert.False(ok)
            Assert.NotEqual("", err)
            Assert.Equal("0,0", Q(db, "select C45 from TBB009Q where A01='F1'") & "," & Q(db, "select count(*) from TBB009L"))
            Return
        End If
        Assert.True(ok, err)
        Assert.True(biz.fun_AP_QuotesToOrdedForeign(db, "F2", "A", "2026/12/10", no2, "0", "", "u1", False, err), err)
        ' Foreign conversion makes new numbers from the conversion date plus a four-digit
        ' sequence, 0001 then 0002.
        Assert.Equal("202612100001,202612100002", no1 & "," & no2)
        Assert.Equal("1," & no1 & ",20;1," & no2 & ",0", Lines(db, "select C45,C74,C46 from TBB009Q order by A01"))
        ' Amounts are multiplied by 30: total 3000, deposit 600. With 0 decimals, 3000 / 1.05 =
        ' 2857.14 gives tax 142.86, rounded to 143; 600 / 1.05 = 571.43 gives 28.57, rounded to
        ' 29; C68 is 12/10 plus the "2" days.
        Assert.Equal("1,3000,3000,143,600,29,600,00003,2026/12/12", Lines(db, "select C45,C10,C15,C32,C46,C93,C92,C90,C68 from TBB009L where A01='" & no1 & "'"))
        Assert.StartsWith("FR【國外報價轉訂單】USD", Q(db, "select C03 from TBB009L where A01='" & no1 & "'"))
        ' Prices convert too: 30 x 30 = 900 and 40 x 30 = 1200, so amounts 1800 and 1200.
        Assert.Equal("P1,2,900,1800;P2,1,1200,1200", Lines(db, "select C01,C02,C03,C04 from TBB011L where A01='" & no2 & "' order by A03"))
        Assert.Equal("P1,W1,4;P2,W1,2", Lines(db, "select A01,A03,C03 from TBB005 order by A01"))
        Assert.Equal(no1 & ",P1,B1,2", Lines(db, "select a.A01,b.A01,b.A04,b.C03 from TBB011LGS a, TBB005GS b"))
        ' The deposit voucher credits 29 tax and the remaining 571, and debits 600 to 1191, kind
        ' 00003's account.
        Assert.Equal("2204,b,29;2131,b,571;1191,a,600", Voucher(db, "S09L", no1))
        Assert.Equal("", Voucher(db, "S09L", no2))
        Assert.Equal(no1 & ",600,00003", Lines(db, "select C01,C03,C06 from TBB101"))
        Assert.Equal("1101,a,600;1191,b,600", Voucher(db, "S100", Q(db, "select A01 from TBB100")))
    End Sub

    ' Quotation to order, foreign with PuC762="A": a fractional total gets a difference line (item 001) that makes it whole.
    <Fact>
    Public Sub QuotesToOrdedForeign_AddsRoundingLine()
        Dim db = NewDb(decimals:="2", c762:="A")
        Put(db, "TBB009Q", "A01=F3", "A02=A", "C10=10.1", "C11=10", "C15=20.1", "C45=0", "C63=W1", "C78=USD", "C79=1.5")
        Put(db, "TBB011Q", "A01=F3", "A02=A", "A03=1", "C01=P1", "C02=1", "C03=10.1", "C04=10.1")
        Put(db, "TBB010Q", "A01=F3", "A02=A", "A03=1", "C01=S1", "C02=4", "C03=4")
        Put(db, "TBB010Q", "A01=F3", "A02=A", "A03=2", "C01=S2", "C02=6", "C03=6")
        Dim no = "", err = ""
        Dim ok = New Business().fun_AP_QuotesToOrdedForeign(db, "F3", "A", "2026/12/10", no, "0", "", "u1", False, err)
        Assert.True(ok = Licensed, err)
        If Not Licensed Then Return
        Assert.Equal("1,S1,6;2,S2,9;3,001,-0.15", Lines(db, "select A03,C01,C03 from TBB010L where A01='" & no & "' order by A03"))
        Assert.Equal("15.15,14.85,30", Lines(db, "select C10,C11,C15 from TBB009L where A01='" & no & "'"))
    End Sub

    ' Quotation to order refusals, before any stock is posted: a quotation already converted, a deposit on a closed date or above the total.
    <Fact>
    Public Sub QuotesToOrder_RefusesConvertedOrClosed()
        Dim db = NewDb()
        ' Closes W1 up to 2026/12/10 (C280 'A', date in C282), so a conversion dated that day is
        ' refused while 2026/12/11 is past it.
        Put(db, "TBA001WHM", "A01=W1", "C280=A", "C282=2026/12/10")
        Quote(db, "Q1", "C45=1")
        Quote(db, "Q2", "C46=210")
        Quote(db, "Q3", "C46=2000")
        ForeignQuote(db, "F1", "C45=1")
        ForeignQuote(db, "F2", "C46=20")
        Dim biz As New Business, no = "", err = ""
        ' No licence branch here: the exact messages asserted mean each of these checks must
        ' answer before any licence refusal.
        Assert.False(biz.fun_AP_QuotesToOrded(db, "Q1", "A", "2026/12/11", no, "0", "", "u1", err))
        Assert.Equal("報價單不是有效單據。", err)
        Assert.False(biz.fun_AP_QuotesToOrded(db, "Q2", "A", "2026/12/10", no, "0", "", "u1", err))
        Assert.Contains("關帳日:2026/12/10", err)
        ' Q3 asks a 2000 deposit against a 1050 total, dated past the closing day, so only the
        ' amount check can refuse it.
        Assert.False(biz.fun_AP_QuotesToOrded(db, "Q3", "A", "2026/12/11", no, "0", "", "u1", err))
        Assert.Equal("錯誤!!訂金不得超過總額。", err)
        Assert.False(biz.fun_AP_QuotesToOrdedForeign(db, "F1", "A", "2026/12/11", no, "0", "", "u1", False, err))
        Assert.Equal("報價單已轉訂單.", err)
        Assert.False(biz.fun_AP_QuotesToOrdedForeign(db, "F2", "A", "2026/12/10", no, "0", "", "u1", False, err))
        Assert.Contains("關帳日:2026/12/10", err)
        Assert.Equal("0,0,0", Q(db, "select count(*) from TBB005") & "," & Q(db, "select count(*) from TBB154") & "," & Q(db, "select C45 from TBB009L where A01='Q2'"))
    End Sub

    ' fun_up_訂金稅額: with TBA001M.C845="A" the deposit's tax goes to C93 when the order's tax covers it.
    <Fact>
    Public Sub DepositTax_WrittenOnlyWhenCovered()
        Dim db = NewDb()
        Put(db, "TBB009L", "A01=L1", "C32=50", "C46=210")
        Put(db, "TBB009L", "A01=L2", "C32=5", "C46=210")
        Put(db, "TBB009L", "A01=L3", "C32=50", "C46=210")
        Dim biz As New Business, err = ""
        Assert.True(biz.fun_up_訂金稅額(db, "L1", err), err)
        Assert.True(biz.fun_up_訂金稅額(db, "L2", err), err)
        db.PuC845 = "B"
        Assert.True(biz.fun_up_訂金稅額(db, "L3", err), err)
        ' L1 gets 10 because its tax of 50 covers the deposit's 10; L2's tax of 5 cannot, so 0; L3
        ' is covered but PuC845 is now 'B', so 0.
        Assert.Equal("L1,10;L2,0;L3,0", Lines(db, "select A01,C93 from TBB009L order by A01"))
    End Sub

    ' Order status: open, short, printable and overdue orders per warehouse, the counters, and the daily recount of
    ' ordered stock (TBB005.C03) stamped in TBA021.C12.
    <Fact>
    Public Sub MainOrderFlag_CountsPerWarehouse()
        Dim db = NewDb()
        ' O1 is ten days overdue and unprinted, O2 printed and due in five days, O3 in W2 due
        ' today, and O5 dated before the range and twenty days overdue.
        Order(db, "O1", "W1", "2026/12/01", Day(-10), "0", "P1", 2)
        Order(db, "O2", "W1", "2026/12/02", Day(5), "1", "P2", 4)
        Order(db, "O3", "W2", "2026/12/03", Day(0), "0", "P1", 1)
        Order(db, "O5", "W1", "2026/11/01", Day(-20), "0", "P1", 1)
        Put(db, "TBB009L", "A01=O4", "A02=A", "C01=2026/12/04", "C45=1", "C63=W2")
        Put(db, "TBB010L", "A01=O4", "A02=A", "A03=1", "C01=S1", "C02=1", "C03=100")
        Quote(db, "Q1")
        Put(db, "TBB005", "A01=P1", "A02=A", "A03=W1", "C01=5", "C03=99")
        Put(db, "TBB005", "A01=P2", "A02=A", "A03=W1", "C01=1")
        Dim dt As New DataTable, shown, lack, due, over, overAll As Integer, err = ""
        ' The warehouse list mixes a bare and a quoted code, and both W1 and W2 come back.
        Assert.True(New Business().fun_Main_OrderFlag(db, "", "2026/12/01", "2026/12/31", "", "", "W1,'W2'", dt,
                                                      shown, lack, due, over, overAll, "", err), err)
        ' Z0000 is the totals row after the warehouses, e.g. 2 + 2 = 4 and 3 + 1 = 4; only 8
        ' columns are compared.
        Assert.Equal("W1,Store1,2,3,1,1,1,1;W2,Store2,2,1,1,1,0,0;Z0000,,4,4,2,2,1,1", Lines(dt, 8))
        ' over counts only O1, overdue inside the range, while overAll adds O5 from before it; due
        ' is O3, due today.
        Assert.Equal("4,2,1,1,2", String.Join(",", shown, lack, due, over, overAll))
        ' The recount ignores the date range: P1 in W1 is O1's 2 + O5's 1 = 3, replacing 99, P2 is
        ' O2's 4; no row is added for O3's P1 in W2.
        Assert.Equal("P1,W1,3;P2,W1,4", Lines(db, "select A01,A03,C03 from TBB005 order by A01"))
        Assert.Equal(Day(0), Q(db, "select C12 from TBA021"))
    End Sub

    ' Transfers: a transfer document (TBB107/TBB108) from an order, a sale, a sales return and a goods receipt;
    ' its stock moved between the warehouses and the source marked. The sale's item P3 is short in W2 but
    ' may go negative (TBA011.C17).
    <Fact>
    Public Sub ToAllocation_FromEachSource()
        Dim db = NewDb()
        Put(db, "TBB005", "A01=P1", "A02=A", "A03=W2", "C01=10")
        Put(db, "TBB005", "A01=P2", "A02=A", "A03=W2", "C01=5")
        Order(db, "O1", "W1", "2026/12/01", "", "0", "P1", 3)
        Put(db, "TBB011L", "A01=O1", "A02=A", "A03=2", "C01=P2", "C02=2")
        Put(db, "TBB009", "A01=S1", "A02=A", "C01=2026/12/12", "C43=W1")
        Put(db, "TBB011", "A01=S1", "A02=A", "A03=1", "C01=P3", "C02=1")
        ' C17 'Y' lets P3 go below zero, so its transfer out of W2 gives -1 instead of a refusal.
        Put(db, "TBA011", "A01=P3", "C17=Y")
        Put(db, "TBB009R", "A01=R1", "A02=A", "C01=2026/12/13", "C43=W1")
        Put(db, "TBB011R", "A01=R1", "A02=A", "A03=1", "C01=P2", "C02=1")
        Put(db, "TBB014", "A01=I1", "A02=A", "C01=2026/12/14", "C06=W1", "C18=W2")
        Put(db, "TBB015", "A01=I1", "A02=A", "A03=1", "C01=P1", "C04=6")
        Put(db, "TBB015GS", "A01=I1", "A02=A", "A03=1", "C01=P1", "C02=W2", "C03=B9", "C04=2027/01/31", "C07=4")
        Put(db, "TBB015GS", "A01=I1", "A02=A", "A03=1", "C01=P1", "C02=W2", "C03=B8", "C04=2027/02/28", "C07=2")
        ' VB bounds are upper indexes, so id(3) and err(3) each hold four entries, one per call.
        Dim biz As New Business, id(3) As String, err(3) As String
        Dim ok = {biz.fun_OrderToAllocation(db, "O1", "W2", "2026/12/11", id(0), "", "u1", err(0)),
                  biz.fun_SalesToAllocation(db, "S1", "W2", id(1), "", "u1", err(1)),
                  biz.fun_SalesUnToAllocation(db, "R1", "W2", id(2), "", "u1", err(2)),
                  biz.fun_RestockToAllocation(db, "I1", "", id(3), "", "u1", err(3))}
        If Not Licensed Then
            Assert.Equal("False,False,False,False", String.Join(",", ok))
            Assert.DoesNotContain("", err)
            Return
        End If
        Assert.Equal("True,True,True,True", String.Join(",", ok) & String.Join("", err))
        Dim n = Date.Now.ToString("yyyyMMdd", Inv)
        Assert.Equal(n & "0001," & n & "0002," & n & "0003," & n & "0004", String.Join(",", id))
        ' C02 and C03 are from and to warehouses, C06 the source and C07 its kind: B order, C
        ' sale, D return, E receipt; the return goes back from W1 to W2.
        Assert.Equal("2026/12/11,W2,W1,O1,B;2026/12/12,W2,W1,S1,C;2026/12/13,W1,W2,R1,D;2026/12/14,W2,W1,I1,E",
                     Lines(db, "select C01,C02,C03,C06,C07 from TBB107 where C08<>'' order by A01"))
        ' The goods receipt's line of 6 came as two lots, 4 and 2: each lot moves its own quantity.
        Assert.Equal("P1,3;P2,2;P3,1;P2,1;P1,2;P1,4", Lines(db, "select C01,C02 from TBB108 order by A01,C01,C02"))
        ' W1: P1 3 + 6 = 9; W2: P1 10 - 3 - 6 = 1, P2 5 - 2 + 1 = 4, P3 0 - 1 = -1.
        Assert.Equal("P1,W1,9;P1,W2,1;P2,W1,1;P2,W2,4;P3,W1,1;P3,W2,-1", Lines(db, "select A01,A03,C01 from TBB005 order by A01,A03"))
        ' W2 had no lot rows, so moving lots B9 and B8 leaves -4 and -2 there and the same amounts
        ' gained in W1.
        Assert.Equal("P1,W1,B8,2;P1,W1,B9,4;P1,W2,B8,-2;P1,W2,B9,-4", Lines(db, "select A01,A03,A04,C01 from TBB005GS order by A03,A04"))
        Assert.Equal(String.Join(",", id.Skip(1)), Q(db, "select C50 from TBB009") & "," & Q(db, "select C50 from TBB009R") & "," & Q(db, "select C07 from TBB014"))
    End Sub

    ' Transfer refusals, before any document is written: same warehouse, short stock, a sale already transferred.
    <Fact>
    Public Sub ToAllocation_Refusals()
        Dim db = NewDb()
        Put(db, "TBB005", "A01=P1", "A02=A", "A03=W2", "C01=2")
        Order(db, "O1", "W1", "2026/12/01", "", "0", "P1", 3)
        ' S1 already has a transfer number in C50, so it counts as transferred.
        Put(db, "TBB009", "A01=S1", "A02=A", "C01=2026/12/12", "C43=W1", "C50=X")
        Put(db, "TBB011", "A01=S1", "A02=A", "A03=1", "C01=P1", "C02=1")
        Dim biz As New Business, id = "", err = ""
        Assert.False(biz.fun_OrderToAllocation(db, "O1", "W1", "", id, "", "u1", err))
        Assert.Equal("出貨倉庫與訂單倉庫都相同。", err)
        Assert.False(biz.fun_OrderToAllocation(db, "O1", "W2", "", id, "", "u1", err))
        Assert.StartsWith("出貨據點庫存不足，商品：P1", err)
        Assert.False(biz.fun_SalesToAllocation(db, "S1", "W2", id, "", "u1", err))
        Assert.Equal("銷單不存在或者單據已有調撥單。", err)
        Assert.Equal("0", Q(db, "select count(*) from TBB107"))
    End Sub

    ' Sales per hour of a store over all days, weekdays (B) and weekends (C).
    <Fact>
    Public Sub ConsumptionTimeXY_PerHour()
        Dim db = NewDb()
        ' 2026/12/14 is a Monday, 12/13 a Sunday, 12/12 a Saturday.
        For Each s In {"S1,W1,2026/12/14,09:15,100,0,1,P", "S2,W1,2026/12/13,09:40,0,50,2,S", "S3,W1,2026/12/12,14:05,30,20,1,PS", "S4,W2,2026/12/14,09:00,70,0,1,P"}
            ' Fields: number, warehouse, date, time, C10, C11, C48, then P for a goods line, S for
            ' a service line, or both.
            Dim f = s.Split(","c)
            Put(db, "TBB009", "A01=" & f(0), "A02=A", "C43=" & f(1), "C01=" & f(2), "C02=" & f(3), "C10=" & f(4), "C11=" & f(5), "C48=" & f(6))
            If f(7).Contains("P") Then Put(db, "TBB011", "A01=" & f(0), "A02=A", "A03=1", "C01=P1", "C02=1")
            If f(7).Contains("S") Then Put(db, "TBB010", "A01=" & f(0), "A02=A", "A03=1", "C01=V1")
        Next
        Dim biz As New Business, dt As New DataTable, err = "", got As New List(Of String)
        For Each k In {"A", "B", "C"}
            Assert.True(biz.fun_ConsumptionTimeXY(db, "W1", "2026/12/01", "2026/12/31", "", k, dt, err), err)
            got.Add(Lines(dt))
        Next
        ' Rows are hour, sales with a service line, sales with a goods line, then sums of C10, C11
        ' and C48; under A hour 09 joins S1 (goods, 100, 0, 1) and S2 (service, 0, 50, 2) into
        ' 1,1,100,50,3.
        Assert.Equal({"09,1,1,100,50,3;14,1,1,30,20,1", "09,0,1,100,0,1", "09,1,0,0,50,2;14,1,1,30,20,1"}, got.ToArray())
    End Sub

    ' Allocation: stock of the ordered items per warehouse, a kit's from its parts (PuC703="A"), fed to pubItemAllotP3.
    <Fact>
    Public Sub CustOrderIn_getTBB005_FeedsAllot()
        Dim db = NewDb(c703:="A")
        Put(db, "TBA011", "A01=P1")
        Put(db, "TBA011", "A01=P2")
        Put(db, "TBA011", "A01=K1", "C51=Y")
        Put(db, "TBA011GRIT", "A01=K1", "C01=P1", "C02=2")
        Put(db, "TBA011GRIT", "A01=K1", "C01=P2", "C02=1")
        For Each s In {"P1,W1,10,3", "P2,W1,4,0", "P1,W2,1,5", "P2,W2,0,1"}
            Dim f = s.Split(","c)
            Put(db, "TBB005", "A01=" & f(0), "A02=A", "A03=" & f(1), "C01=" & f(2), "C04=" & f(3))
        Next
        Dim items As New DataTable, orders As New DataTable, stock As New DataTable, err = ""
        For Each c In "EC45,A01,C01,C01Name".Split(","c) : items.Columns.Add(c) : Next
        For Each c In "Qty,C02,intYes,intState,PurQty".Split(","c) : items.Columns.Add(c, GetType(Decimal)) : Next
        ' O1 orders 3 of kit K1 and 12 of P1 in C02, shipping from W1 for order warehouse W2.
        items.Rows.Add("1", "O1", "K1", "Kit", 0, 3, 0, 0, 0)
        items.Rows.Add("1", "O1", "P1", "Part", 0, 12, 0, 0, 0)
        For Each c In "A01,出貨倉庫,訂單倉庫".Split(","c) : orders.Columns.Add(c) : Next
        orders.Columns.Add("intState", GetType(Decimal))
        orders.Rows.Add("O1", "W1", "W2", 0)
        Dim biz As New Business
        Assert.True(biz.pubCustOrderIn_getTBB005(db, items, stock, err), err)
        ' A kit counts the fewest whole kits its parts allow: W1 C01 min(10 / 2, 4 / 1) = 4, C04
        ' min(3 / 2, 0) = 0; W2 gives 0 and min(5 / 2, 1) = 1. Only ordered items appear, so P2
        ' has no rows.
        Assert.Equal("K1,W1,4,4,0;K1,W2,0,0,1;P1,W1,10,10,3;P1,W2,1,1,5", Lines(stock.Select("", "ItemCode,WhID").CopyToDataTable()))
        ' A copy, so pubItemAllotP3 below starts from the rows as built, not pubItemAllotP4's
        ' output.
        Dim items4 = items.Copy()
        Assert.True(biz.pubItemAllotP4(items4, orders, stock, ""))
        Assert.Equal("Kit,4,1;Part,10,8", Lines(items4.DefaultView.ToTable(False, "C01Name", "Qty", "PurQty")))
        Assert.True(biz.pubItemAllotP3(items, orders, stock, ""))
        ' P1 wants 12 but W1 holds 10, so its name gets a marker with the shortfall 2.
        Assert.Equal("Kit,4,3,0,1;Part{缺2},10,10,3,8", Lines(items.DefaultView.ToTable(False, "C01Name", "Qty", "intYes", "intState", "PurQty")))
        Assert.Equal(3D, CDec(orders.Rows(0)("intState")))
        db.PuC703 = "B"
        Assert.True(biz.pubCustOrderIn_getTBB005(db, items, stock, err), err)
        ' With kits off, only P1's rows come back, as K1 has no stock rows of its own.
        Assert.Equal("P1,P1", String.Join(",", stock.Select("", "ItemCode").Select(Function(r) r("ItemCode"))))
    End Sub

End Class
