' Customers and count-cards (Bislogic), each from its public call on a new database.
Public Class CustomerCardTests
    Inherits AcctTestBase
    ''' <summary>
    ''' Card fixture: card kind K1, product P10 carrying K1 with a count of 5 in TBA153, and P10's
    ''' TBA151 row with 30 in C02 and 'A' in C05.
    ''' </summary>
    Private Shared Function CardDb() As ClassDB
        Dim db = NewDb()
        X(db, "insert into TBA015 (A01,C01) values ('K1','十次卡')",
          "insert into TBA153 (A01,A02,C02) values ('P10','K1',5)",
          "insert into TBA151 (A01,C02,C05) values ('P10',30,'A')")
        Return db
    End Function

    ''' <summary>
    ''' Writes a sale header for customer cu with every amount at zero and C05 and C24 blank. Tests
    ''' then update only the columns they need.
    ''' </summary>
    Private Shared Sub Sale(db As ClassDB, s As String, d As String, cu As String)
        X(db, $"insert into TBB009 (A01,A02,C01,C04,C05,C10,C11,C14,C24,C25,C26,C47,C49) values ('{s}','A','{d}','{cu}','',0,0,0,'',0,0,0,0)")
    End Sub

    ''' <summary>
    ''' Remaining uses of card K1 bought through product P10 by customer CU1, read from TBB147.C03.
    ''' </summary>
    Private Shared Function Uses(db As ClassDB) As Double
        Return N(db, "select C03 from TBB147 where A01='CU1' and A02='P10' and A03='K1' and A04='A'")
    End Function

    <Fact>
    Public Sub J51_CountCards_BoughtUsedDatedAndRefusedWhenShort()
        Dim db = CardDb()
        Dim b As New Bislogic
        Sale(db, "S1", "2026/12/01", "CU1")
        X(db, "insert into TBB011 (A01,A02,C02,C08,C10) values ('S1','A',2,'A','P10')")
        ' Two P10 on sale S1 at 5 uses each give the expected 10 uses.
        b.CardCustorAdd(db, True, "S1", "A")
        Assert.Equal(10, Uses(db))
        ' The expected expiry in C02 is the sale date plus the 30 days held in P10's TBA151.C02.
        b.CardCustorDays(db, True, "S1", "A")
        Assert.Equal("2026/12/31", V(db, "select C02 from TBB147 where A01='CU1' and C01='2026/12/01'"))
        Sale(db, "S2", "2026/12/05", "CU1")
        X(db, "insert into TBB010 (A01,A02,C15,C17,C22) values ('S2','A','P10','K1',3)")
        ' Using 3 on sale S2 brings 10 down to 7. EditMaxDay records S2's date in C06 as the
        ' card's last-used day.
        b.CardCustorEDIT(db, True, "S2", "A")
        b.CardCustorEditMaxDay(db, True, "S2", "A")
        Assert.Equal(7, Uses(db))
        Assert.Equal("2026/12/05", V(db, "select C06 from TBB147 where A01='CU1'"))
        ' Taking the sale back gives the uses back and forgets its day.
        b.CardCustorEDIT(db, False, "S2", "A")
        b.CardCustorEditMaxDay(db, False, "S2", "A")
        Assert.Equal(10, Uses(db))
        Assert.Equal("", V(db, "select C06 from TBB147 where A01='CU1'"))
        ' More uses than are left are refused with the card's name, and, rolled back as callers do, change nothing.
        Sale(db, "S3", "2026/12/06", "CU1")
        X(db, "insert into TBB010 (A01,A02,C15,C17,C22) values ('S3','A','P10','K1',20)")
        ' The transaction is put on objCmd so that whatever CardCustorEDIT ran before throwing is
        ' undone. It is cleared afterwards so that later statements run outside it.
        db.objCmd.Transaction = db.Cn.BeginTransaction()
        Dim ex = Record.Exception(Sub() b.CardCustorEDIT(db, True, "S3", "A"))
        db.objCmd.Transaction.Rollback()
        db.objCmd.Transaction = Nothing
        Assert.Contains("十次卡", ex.Message)
        Assert.Equal(10, Uses(db))
    End Sub

    <Fact>
    Public Sub J52_CardCash_AfterSaleAndReturn()
        Dim db = CardDb(), bal As Decimal, msg = ""
        Sale(db, "S5", "2026/12/07", "CU1")
        X(db, "update TBB009 set C24='VIP1',C25=500,C26=100,C49=50 where A01='S5'",
          "insert into TBB009R (A01,A02,C04,C24,C25) values ('T5','A','CU1','VIP1',200)")
        Dim b As New Bislogic
        ' Direction 1 books the sale against card VIP1. The expected balance of 350 matches 500 −
        ' 100 − 50 from C25, C26 and C49.
        Assert.True(b.fun_customerCardChange(db, "TBB009", "S5", "A", 1, True, bal, msg), msg)
        Assert.Equal(350D, bal)
        ' Direction −1 books the return T5, whose C25 is 200, bringing the expected balance to 350
        ' − 200 = 150.
        Assert.True(b.fun_customerCardChange(db, "TBB009R", "T5", "A", -1, True, bal, msg), msg)
        Assert.Equal(150D, bal)
        Assert.Equal("王小明", V(db, "select C01 from TBB144 where A01='VIP1'"))
        ' An unknown table name is refused, and the stored balance stays at 150.
        Assert.False(b.fun_customerCardChange(db, "TBB999", "S5", "A", 1, True, bal, msg))
        Assert.Equal(150, N(db, "select C02 from TBB144 where A01='VIP1'"))
    End Sub

    <Fact>
    Public Sub J53_Spend_AndVisits_OneByOneAndRebuilt()
        Dim db = CardDb(), msg = ""
        Sale(db, "S6", "2026/12/08", "CU2")
        Sale(db, "S7", "2026/12/09", "CU2")
        X(db, "update TBB009 set C10=300,C11=20,C26=100,C14=30,C25=50 where A01='S6'",
          "update TBB009 set C10=200 where A01='S7'",
          "insert into TBB009R (A01,A02,C04,C05,C10,C11) values ('T7','A','CU2','',100,0)")
        Dim b As New Bislogic
        Assert.True(b.fun_customerConsumption(db, "TBB009", "S6", "A", 1, msg), msg)
        Assert.True(b.fun_customerConsumption(db, "TBB009", "S7", "A", 1, msg), msg)
        ' The return is booked with −1. The expected totals are a spend of 440 in C35 and a visit
        ' count of 2 in C49, so the return lowers the spend but not the count.
        Assert.True(b.fun_customerConsumption(db, "TBB009R", "T7", "A", -1, msg), msg)
        Assert.Equal(440, N(db, "select C35 from TBA037 where A01='CU2'"))
        Assert.Equal(2, N(db, "select C49 from TBA037 where A01='CU2'"))
        Assert.False(b.fun_customerConsumption(db, "TBB000", "S6", "A", 1, msg))
        ' The counters are zeroed so fun_Rest_CustSaleQty must rebuild them from the stored sales
        ' and returns alone. CU1 has no sales here and ends with 0 visits.
        X(db, "update TBA037 set C35=0,C49=0")
        Assert.True(b.fun_Rest_CustSaleQty(db, msg), msg)
        Assert.Equal(440, N(db, "select C35 from TBA037 where A01='CU2'"))
        Assert.Equal(2, N(db, "select C49 from TBA037 where A01='CU2'"))
        Assert.Equal(0, N(db, "select C49 from TBA037 where A01='CU1'"))
    End Sub
End Class
