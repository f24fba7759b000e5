' Accounting jobs (BACC, Bislogic), each from its public call on a new database.
' Data helpers of the accounting and count-card tests, as a base class so that no names reach the namespace.
Public MustInherit Class AcctTestBase
    ' A new database with accounting on (TBA001M.C836) and ledger codes in TBA001M and TBB009AC.
    Protected Shared Function NewDb() As ClassDB
        ' Each test gets a new database, so it starts from these rows alone. The ledger codes set
        ' here are the ones the tests expect back: C821 4101 sales, C822 2204 tax, C827 2206 order
        ' deposits, C830 4103, C832 1123 receivables, C833 2171, C858 1121 cheques, C862 1101 cash
        ' and C870 2207. Payment methods 00001, 00002 and 00003 map to 1101, 1124 and 1102, and
        ' bank B01 maps to 1102 through TBA166.
        Dim db = TestDb.Open(TestDb.NewDatabase())
        X(db, "insert into TBA001M (C836,C821,C822,C823,C824,C825,C826,C827,C829,C830,C831,C832,C833,C855,C856,C858,C862,C870,C935,C945)" &
              " values ('A','4101','2204','2205','2208','6101','6102','2206','4102','4103','4104','1123','2171','6103','6200','1121','1101','2207','4105','B')",
          "insert into TBB009AC (A01,C01,C06) values ('00001','現金','1101'),('00002','信用卡','1124'),('00003','匯款','1102')",
          "insert into TBA037 (A01,C01,C02,C35,C49) values ('CU1','VIP1','王小明',0,0),('CU2','VIP2','李四',0,0)",
          "insert into TBA166 (A01,C04) values ('B01','1102')")
        db.sub_OpenMain()
        Return db
    End Function

    ''' <summary>
    ''' Runs the statements in order on the shared command, so each one sees the rows of the ones
    ''' before it. A failing statement throws and the rest are not run.
    ''' </summary>
    Protected Shared Sub X(db As ClassDB, ParamArray sql() As String)
        For Each s In sql
            db.objCmd.CommandText = s
            db.objCmd.ExecuteNonQuery()
        Next
    End Sub

    Protected Shared Function V(db As ClassDB, sql As String) As String
        Return db.GetData(db, sql)
    End Function

    Protected Shared Function N(db As ClassDB, sql As String) As Double
        ' Val reads an empty or non-numeric result as 0, so a missing row reads the same as a
        ' stored zero.
        Return Val(V(db, sql))
    End Function

    ' The lines of voucher vno as "account debit/credit amount" joined by ";", checking that debits equal credits.
    Protected Shared Function Lines(db As ClassDB, vno As String) As String
        ' Side "a" is the debit and every other side counts as a credit.
        Dim msg = "", s = ""
        Dim dr, cr As Double
        ' The order by A02 makes the string follow the voucher's line numbers.
        For Each r As DataRow In db.GetDataTable(db, $"select C01,C02,C03 from TBB155 where A01='{vno}' order by A02", msg).Rows
            ' CDbl makes a stored 1000 print as "1000", with no decimals.
            s &= $"{r("C01")} {r("C02")} {CDbl(r("C03"))};"
            If r("C02") = "a" Then dr += CDbl(r("C03")) Else cr += CDbl(r("C03"))
        Next
        ' The test fails here if the voucher does not balance. For example, R1 in J10 has debits
        ' 1000+2500+1500 = 5000 and credits 3000+2000 = 5000. A voucher with no lines passes, with
        ' 0 on both sides and an empty string.
        Assert.Equal(dr, cr)
        Return s
    End Function
End Class

Public Class AccountingTests
    Inherits AcctTestBase
    ' A sale S (TBB009) dated d with the given totals, and one payment line.
    Private Shared Sub Sale(db As ClassDB, s As String, d As String, c10 As Integer, c36 As Integer, c31 As Integer, c32 As Integer, order As String, pay As String)
        ' C15 is written as c10+c36, and the single payment line pays that whole total in both C01
        ' and C02. For example, S2 in J17 has c10 0 and c36 105, so it pays 105.
        X(db, "insert into TBB009 (A01,A02,C01,C04,C10,C11,C14,C15,C25,C26,C30,C31,C32,C33,C35,C36,C37,C38,C43,C47,C49,C51,C63)" &
              $" values ('{s}','A','{d}','CU1',{c10},0,0,{c10 + c36},0,0,0,{c31},{c32},'{order}',0,{c36},0,0,'A',0,0,0,0)",
          $"insert into TBB009AR (A01,A03,C01,C02) values ('{s}','{pay}',{c10 + c36},{c10 + c36})")
    End Sub

    Private Shared Sub Order(db As ClassDB, l As String, c46 As Integer, c93 As Integer, c90 As String)
        ' Every order is dated 2026/12/05, belongs to CU1 and starts with C92 at 0, the amount
        ' already collected that J15 and J50 change. In J13, c46 1050 with c93 50 is expected to
        ' split into 50 of tax (2204) and 1000 of deposit (2206).
        X(db, $"insert into TBB009L (A01,C01,C04,C46,C63,C90,C91,C92,C93) values ('{l}','2026/12/05','CU1',{c46},'A','{c90}','',0,{c93})")
    End Sub

    <Fact>
    Public Sub J10_ReceiptVoucher_WithBankAndCheques()
        Dim db = NewDb(), vno = "", msg = ""
        ' R1 takes 1000 in cash (C02), 2500 remitted to bank B01 (C04, C05) and 1500 in cheques
        ' (C11). These pay S1 3000 and S2 2000. R2 pays order L1 800 with its C04 at 0.
        X(db, "insert into TBB100 (A01,C01,C02,C03,C04,C05,C06,C08,C09,C10,C11,C12,C13,C14,C15) values ('R1','2026/12/10',1000,0,2500,'B01','','A','收款',0,1500,0,0,0,0)",
          "insert into TBB101 (A01,A02,C01,C02,C03,C04,C05,C06) values ('R1',1,'S1','CU1',3000,'A','','00001'),('R1',2,'S2','CU1',2000,'A','','00002')",
          "insert into TBB103 (A01,A02,C03,C04,C08,C09) values ('R1','1','台銀','CK01',1500,'2027/01/10')",
          "insert into TBB100 (A01,C01,C02,C03,C04,C05,C06,C08,C09,C10,C11,C12,C13,C14,C15) values ('R2','2026/12/11',800,0,0,'','','A','收款',0,0,0,0,0,0)",
          "insert into TBB101 (A01,A02,C01,C02,C03,C04,C05,C06) values ('R2',1,'L1','CU2',800,'C','','00002')")
        Dim acc As New BACC
        Assert.True(acc.fun_傳票_收款_Add(db, "R1", "A", vno, "U1", msg), msg)
        Assert.Equal("1101 a 1000;1102 a 2500;1121 a 1500;1123 b 3000;1124 b 2000;", Lines(db, vno))
        Assert.Equal("2026/12/10", V(db, $"select C01 from TBB154 where A01='{vno}'"))
        ' The remittance is a bank transaction of bank B01 and raises its balance; the cheque is a note receivable.
        Assert.Equal(V(db, "select A01 from TBB159 where C05='B01' and C13='R1'"), V(db, "select C06 from TBB100 where A01='R1'"))
        Assert.Equal(2500, N(db, "select C01 from TBB160 where A01='B01' and A02='NTD'"))
        Assert.Equal(1500, N(db, "select C08 from TBB161 where C19='R1' and C11='E'"))
        Assert.True(acc.fun_傳票_收款_Add(db, "R2", "A", vno, "U1", msg), msg)
        Assert.Equal("1101 a 800;1124 b 800;", Lines(db, vno))
        ' Advance receipts, expenses as their own lines (their accounts exist), extra credits, returns.
        X(db, "insert into TBB100 (A01,C01,C02,C03,C04,C05,C06,C08,C09,C10,C11,C12,C13,C14,C15) values ('R3','2026/12/11',0,0,0,'','','A','收款',300,0,100,0,50,200)",
          "insert into TBB101 (A01,A02,C01,C02,C03,C04,C05,C06) values ('R3',1,'S3','CU2',550,'A','','00001')",
          "insert into TBB102 (A01,A02,C01,C02) values ('R3','6201',200,'運費'),('R3','6202',100,'手續費')",
          "insert into TBB102Un (A01,A02,C01,C02) values ('R3','7101',50,'其他')",
          "insert into TBA140 (A01,C01) values ('6201','運費'),('6202','手續費')")
        ' Debits are 200+200+100+100 = 600, and credits are 50+550 = 600. The TBA140 rows are what
        ' let 6201 and 6202 stand as their own lines.
        Assert.True(acc.fun_傳票_收款_Add(db, "R3", "A", vno, "U1", msg), msg)
        Assert.Equal("2207 a 200;6201 a 200;6202 a 100;7101 b 50;2171 a 100;1123 b 550;", Lines(db, vno))
        ' A remittance to a bank with no ledger account is refused.
        X(db, "update TBB100 set C04=100,C05='B09' where A01='R2'")
        ' B09 has no TBA166 row, so there is no ledger account for the remittance.
        Assert.False(acc.fun_傳票_收款_Add(db, "R2", "A", vno, "U1", msg))
        Assert.Contains("B09", msg)
    End Sub

    <Fact>
    Public Sub J11_ChequesBecomeNotesReceivable()
        Dim db = NewDb(), msg = ""
        X(db, "insert into TBB103 (A01,A02,C03,C04,C08,C09) values ('R1','1','台銀','CK01',1500,'2027/01/10'),('R1','2','土銀','CK02',700,'2027/02/10')")
        ' Each cheque becomes its own TBB161 row (two distinct A01), tagged with receipt R1,
        ' source S100 and bank B01, for a total of 1500+700 = 2200.
        Assert.True(New BACC().fun_收款_應收票據_SysTem(db, "R1", "2026/12/10", "A", "B01", "U1", "整批收款", msg), msg)
        Assert.Equal(2, N(db, "select count(distinct A01) from TBB161 where C19='R1' and C18='S100' and C12='B01'"))
        Assert.Equal("CK02", V(db, "select C03 from TBB161 where C26='2027/02/10' and C02='土銀'"))
        Assert.Equal(2200, N(db, "select sum(C08) from TBB161"))
    End Sub

    <Fact>
    Public Sub J12_BankTransactionsMoveTheBalance()
        Dim db = NewDb(), no1 = "", no2 = "", msg = ""
        Dim acc As New BACC
        Assert.True(acc.fun_銀行往來_SysTem(db, "2026/12/10", "B", "B01", "A", 1000, "S159", "X1", "存入", no1, "U1", msg), msg)
        ' B adds 1000 and D takes 300, which leaves 700. The withdrawal is stored with C09 = -1.
        Assert.True(acc.fun_銀行往來_SysTem(db, "2026/12/10", "D", "B01", "A", 300, "S159", "X2", "提領", no2, "U1", msg), msg)
        Assert.NotEqual(no1, no2)
        Assert.Equal(700, N(db, "select C01 from TBB160 where A01='B01' and A02='NTD'"))
        Assert.Equal(-1, N(db, $"select C09 from TBB159 where A01='{no2}'"))
        ' Only classes A-E exist.
        Assert.False(acc.fun_銀行往來_SysTem(db, "2026/12/10", "X", "B01", "A", 5, "S159", "X3", "", no1, "U1", msg))
        ' The refused class X call writes no bank row, so only the first two remain.
        Assert.Equal(2, N(db, "select count(*) from TBB159"))
    End Sub

    <Fact>
    Public Sub J13_OrderDepositVoucher()
        Dim db = NewDb(), vno = "", msg = ""
        Order(db, "L1", 1050, 50, "00002")
        Order(db, "L2", 400, 0, "00001")
        Dim acc As New BACC
        Assert.True(acc.fun_Order_Subpoena_Add(db, "L1", vno, "U1", "", msg), msg)
        Assert.Equal("2204 b 50;2206 b 1000;1124 a 1050;", Lines(db, vno))
        Assert.True(acc.fun_Order_Subpoena_Add(db, "L2", vno, "U1", "", msg), msg)
        ' A cash deposit is debited to accounts receivable.
        Assert.Equal("2206 b 400;1123 a 400;", Lines(db, vno))
    End Sub

    <Fact>
    Public Sub PostedMonth_RefusesOrderAndSaleVouchers()
        Dim db = NewDb(), vno = "", msg = ""
        Order(db, "L1", 1050, 50, "00002")
        Sale(db, "S1", "2026/12/12", 1050, 0, 1000, 50, "", "00002")
        ' This TBB158 row marks 2026/12 as posted. The order, dated 2026/12/05, and the sale,
        ' dated 2026/12/12, both fall in that month, so no voucher header is written.
        X(db, "insert into TBB158 (A01) values ('2026/12')")
        Dim acc As New BACC
        Assert.False(acc.fun_Order_Subpoena_Add(db, "L1", vno, "U1", "", msg))
        Assert.Contains("2026/12", msg)
        Assert.False(acc.fun_傳票_營業收入_Add_API(db, "S1", vno, msg))
        Assert.Contains("2026/12", msg)
        Assert.Equal(0, N(db, "select count(*) from TBB154"))
    End Sub

    <Fact>
    Public Sub J14_VoucherHeaderAndLines()
        Dim db = NewDb(), v1 = "", v2 = "", msg = ""
        Dim acc As New BACC
        Assert.True(acc.fun_AccMaster_InUp(db, "2026/12/10", "A", db.puACC_InCode_其他收入, "M1", "雜項收入", "U1", v1, msg), msg)
        Assert.True(acc.fun_AccMaster_InUp(db, "2026/12/10", "A", db.puACC_InCode_其他收入, "M2", "", "U1", v2, msg), msg)
        ' The second header dated 2026/12/10 is expected as the date's digits 20261210 followed by
        ' 0002.
        Assert.Equal("202612100002", v2)
        Assert.Equal("其他收入", V(db, $"select C24 from TBB154 where A01='{v1}' and C18='M1'"))
        Assert.True(acc.fun_AccDetails_InUp(db, v1, 1, "1101", "S171", "M1", "500", "a", "現金", msg), msg)
        Assert.True(acc.fun_AccDetails_InUp(db, v1, 2, "4101", "S171", "M1", "500", "b", "收入", msg), msg)
        Assert.Equal("1101 a 500;4101 b 500;", Lines(db, v1))
        ' Neither a side other than a/b nor a voucher that does not exist takes a line.
        Assert.False(acc.fun_AccDetails_InUp(db, v1, 3, "4101", "S171", "M1", "1", "c", "", msg))
        Assert.False(acc.fun_AccDetails_InUp(db, "999", 1, "4101", "S171", "M1", "1", "a", "", msg))
        ' Neither refused call adds a line, so only the two good lines remain.
        Assert.Equal(2, N(db, "select count(*) from TBB155"))
    End Sub

    <Fact>
    Public Sub J15_DepositReceipt_PostsToTheOrder()
        Dim db = NewDb(), r1 = "", r2 = "", vno = "", msg = ""
        Order(db, "L1", 1050, 50, "00002")
        Order(db, "L2", 400, 0, "00001")
        ' 100 of L2's 400 is collected already.
        X(db, "update TBB009L set C92=100 where A01='L2'")
        Dim acc As New BACC
        ' As its callers do: in a transaction, the receipt and then its voucher.
        db.objCmd.Transaction = db.Cn.BeginTransaction()
        Assert.True(acc.PRO_MONEY1_訂單訂金(db, "L1", r1, "2026/12/10", "0", "訂金", msg), msg)
        Assert.True(acc.fun_傳票_收款_Add(db, r1, "A", vno, "U1", msg), msg)
        db.objCmd.Transaction.Commit()
        db.objCmd.Transaction = Nothing
        Assert.Equal("1101 a 1050;1124 b 1050;", Lines(db, vno))
        ' L2 totals 400 with 100 already collected, so its receipt is for the remaining 300, on a
        ' type C line with payment method 00001. C92 then rises to 400.
        Assert.True(acc.PRO_MONEY1_訂單訂金(db, "L2", r2, "2026/12/11", "0", "訂金", msg), msg)
        Assert.Equal(1050, N(db, "select C92 from TBB009L where A01='L1'"))
        Assert.Equal(400, N(db, "select C92 from TBB009L where A01='L2'"))
        Assert.Equal(300, N(db, $"select C02 from TBB100 where A01='{r2}' and C01='2026/12/11'"))
        Assert.Equal(300, N(db, $"select C03 from TBB101 where A01='{r2}' and C01='L2' and C04='C' and C06='00001'"))
        ' A deposit already collected is not collected again.
        Assert.False(acc.PRO_MONEY1_訂單訂金(db, "L1", r1, "2026/12/12", "0", "訂金", msg))
        Assert.Contains("L1", msg)
        ' The refused second call for L1 adds no receipt line.
        Assert.Equal(2, N(db, "select count(*) from TBB101"))
    End Sub

    <Fact>
    Public Sub J16_LedgerAccountAndItsParent()
        Dim db = NewDb(), msg = ""
        Dim acc As New BACC
        Assert.True(acc.fun_AccCodeadd(db, "41010001", "商品銷售收入", False, "B", msg), msg)
        Assert.True(acc.fun_AccCodeadd(db, "41010002", "其他銷售", True, "B", msg), msg)
        ' Adding 41010001 also creates its parent 4101, which takes the child's name, so the table
        ' ends with 3 rows.
        Assert.Equal("商品銷售收入", V(db, "select C01 from TBA140 where A01='4101'"))
        Assert.Equal("4", V(db, "select C02 from TBA140 where A01='41010002'"))
        Assert.Equal(3, N(db, "select count(*) from TBA140"))
        Assert.False(acc.fun_AccCodeadd(db, " ", "空白", False, "B", msg))
    End Sub

    <Fact>
    Public Sub J17_RevenueVoucher_Balances()
        Dim db = NewDb(), vno = "", msg = ""
        X(db, "insert into TBB009AC (A01,C01,C06) values ('00005','禮券','')")
        Order(db, "L1", 1050, 50, "00002")
        ' A sale taking the order's deposit, and one whose only taxed revenue is freight.
        Sale(db, "S1", "2026/12/12", 2100, 0, 2000, 100, "L1", "00001")
        ' S1's payment line is cut to 1050 of its 2100. Its voucher is expected to balance as
        ' 2000+50 of credits against 1000 of deposit (2206) plus 1050 of receivable (1123) in
        ' debits.
        X(db, "update TBB009AR set C01=1050 where A01='S1'")
        Sale(db, "S2", "2026/12/13", 0, 105, 100, 5, "", "00002")
        Dim acc As New BACC
        Assert.True(acc.fun_傳票_營業收入_Add_API(db, "S1", vno, msg), msg)
        Assert.Equal("4101 b 2000;2204 b 50;2206 a 1000;1123 a 1050;", Lines(db, vno))
        Assert.True(acc.fun_傳票_營業收入_Add_API(db, "S2", vno, msg), msg)
        Assert.Equal("4103 b 100;2204 b 5;1124 a 105;", Lines(db, vno))
        ' Payment methods without an account were given one before the voucher.
        Assert.Equal("1123", V(db, "select C06 from TBB009AC where A01='00005'"))
        Assert.Equal("應收帳款", V(db, "select C01 from TBA140 where A01='1123'"))
    End Sub

    <Fact>
    Public Sub J50_CancelledReceipt_TakesBackWhatItPaid()
        Dim db = NewDb(), msg = ""
        Order(db, "L1", 1050, 50, "00002")
        Sale(db, "S1", "2026/12/12", 300, 0, 300, 0, "", "00001")
        ' R9 pays 300 to S1 (type A) and 200 to order L1 (type C), and L1's C92 is set to exactly
        ' that 200. R8 pays L1 1 but was never added to C92, so taking back R9's share brings C92
        ' to 0. R8's header and line, two rows in all, must be left in place.
        X(db, "update TBB009 set C38=300 where A01='S1'", "update TBB009AR set C02=300 where A01='S1'", "update TBB009L set C92=200 where A01='L1'",
          "insert into TBB100 (A01,C01,C02) values ('R9','2026/12/14',500),('R8','2026/12/14',1)",
          "insert into TBB101 (A01,A02,C01,C02,C03,C04,C05,C06) values ('R9',1,'S1','CU1',300,'A','','00001'),('R9',2,'L1','CU1',200,'C','','00001'),('R8',1,'L1','CU1',1,'C','','00001')")
        Assert.True(New Bislogic().fun_RP_paydel(db, "R9", msg), msg)
        Assert.Equal(0, N(db, "select C38 from TBB009 where A01='S1'"))
        Assert.Equal(0, N(db, "select C02 from TBB009AR where A01='S1'"))
        Assert.Equal(0, N(db, "select C92 from TBB009L where A01='L1'"))
        Assert.Equal(0, N(db, "select count(*) from TBB100 where A01='R9'") + N(db, "select count(*) from TBB101 where A01='R9'"))
        Assert.Equal(2, N(db, "select count(*) from TBB100 where A01='R8'") + N(db, "select count(*) from TBB101 where A01='R8'"))
    End Sub

    <Fact>
    Public Sub J54_OtherEntries_SummedAndRemoved()
        Dim db = NewDb(), msg = ""
        ' E1 has lines of 100 flagged Y and 50 flagged N.
        X(db, "insert into TBB012 (A01,A02,C03,C04,C10,C11) values ('E1','A',0,0,'Y','L1'),('E2','A',0,0,'Y','L2')",
          "insert into TBB013 (A01,A02,C03,C05) values ('E1','A',100,'Y'),('E1','A',50,'N'),('E2','A',70,'Y')")
        Dim b As New Bislogic
        Assert.True(b.fun_tbb012UpSum(db, "E1", msg), msg)
        ' C03 is expected to sum only the Y lines (100), while C04 sums every line (150).
        Assert.Equal(100, N(db, "select C03 from TBB012 where A01='E1'"))
        Assert.Equal(150, N(db, "select C04 from TBB012 where A01='E1'"))
        ' Only E1, whose C11 is L1, goes with its header and lines. E2, tied to L2, keeps both
        ' rows.
        Assert.True(b.fun_tbb012DEL(db, "Y", "L1", "A", msg), msg)
        Assert.Equal(0, N(db, "select count(*) from TBB012 where A01='E1'") + N(db, "select count(*) from TBB013 where A01='E1'"))
        Assert.Equal(2, N(db, "select count(*) from TBB012 where A01='E2'") + N(db, "select count(*) from TBB013 where A01='E2'"))
    End Sub
End Class
