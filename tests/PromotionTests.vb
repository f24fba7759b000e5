' Promotions for a sale: Bfun.fun_CostDownActivity (TBA001M.C791 "A") and
' fun_CostDownActivity_All (C791 "C"), on promotions written into TBA160-TBA165.
Public Class PromotionTests

    Friend Shared Sub Ins(DB As ClassDB, tb As String, cols As String, ParamArray v() As Object)
        ' One positional ? is built per value, so the value order must follow cols. Table and
        ' column names are concatenated into the SQL.
        DB.objCmd.CommandText = "insert into " & tb & " (" & cols & ") values (" & String.Join(",", v.Select(Function(x) "?")) & ")"
        For Each x In v : DB.objCmd.Parameters.AddWithValue("p", x) : Next
        DB.objCmd.ExecuteNonQuery()
        DB.objCmd.Parameters.Clear()
    End Sub

    ' A database with settings C791/C957 and campaign headers (C14 kind) valid every day.
    Private Shared Function NewDb(c791 As String, c957 As String, c14 As String, ParamArray a01() As String) As ClassDB
        Dim DB = TestDb.Open(TestDb.NewDatabase())
        ' The second setting is the promotion type the tests are named after (A to F). The same
        ' letter also selects the mix-and-match and category variants below.
        Ins(DB, "TBA001M", "C791,C957", c791, c957)
        For Each a In a01
            ' Every header leaves C02 to C11 blank and sets C12 to '1'. C14 comes from the
            ' argument and differs by type.
            Ins(DB, "TBA160", "A01,C02,C03,C04,C05,C06,C07,C08,C09,C10,C11,C12,C14", a, "", "", "", "", "", "", "", "", "", "", "1", c14)
        Next
        Return DB
    End Function

    ' TBA164 line: kind A item / B category, code, quantity per set, red/blue side.
    Private Shared Sub Line(DB As ClassDB, a01 As String, kind As String, code As String, Optional perSet As Decimal = 1, Optional side As Object = Nothing)
        ' A side of Nothing is stored as DBNull, so lines without a red or blue side have a null
        ' C05.
        Ins(DB, "TBA164", "A01,C01,C02,C03,C05", a01, kind, code, perSet, If(side, DBNull.Value))
    End Sub

    ' TBA165 tier: threshold C01, method C02, mode C03, value C04, gift, cheapest-free, red/blue minimums.
    Private Shared Sub Tier(DB As ClassDB, a01 As String, c01 As Decimal, c02 As String, c03 As String, c04 As Decimal,
                            Optional gift As String = "", Optional giftQty As Decimal = 0, Optional c17 As String = "",
                            Optional c18 As Decimal = 0, Optional c19 As Decimal = 0, Optional c20 As Decimal = 0)
        ' C07 to C10 and C14 are fixed at blanks and zeros. Only the arguments vary between tiers.
        Ins(DB, "TBA165", "A01,A02,C01,C02,C03,C04,C05,C06,C07,C08,C09,C10,C14,C17,C18,C19,C20",
            a01, "1", c01, c02, c03, c04, gift, giftQty, "", 0D, "", 0D, 0D, c17, c18, c19, c20)
    End Sub

    ' Sale lines "code kind qty price".
    Private Shared Function Sale(ParamArray lines() As String) As DataTable
        Dim t As New DataTable
        For Each c In "C01,C01Name,kindid,C02,DefAmt,C03,C04,C06,C07,C11,C17,DisType,DisCode,DisDelID".Split(","c)
            ' Numeric columns are C02 (quantity), DefAmt and C03 (unit price), C04 (amount) and
            ' C06. DisType starts empty, so "" marks a line no promotion has touched.
            t.Columns.Add(c, If("C02,DefAmt,C03,C04,C06".Contains(c), GetType(Double), GetType(String)))
        Next
        For Each l In lines
            Dim p = l.Split(" "c)
            ' C01Name repeats the code, and the price fills both DefAmt and C03. C04 is qty ×
            ' price, and C06 is 100.
            t.Rows.Add(p(0), p(0), p(1), CDbl(p(2)), CDbl(p(3)), CDbl(p(3)), CDbl(p(2)) * CDbl(p(3)), 100, "", "", "", "", "", "")
        Next
        Return t
    End Function

    Private Shared Function Gifts() As DataTable
        Dim g As New DataTable
        ' Layout of the table the promotion code fills with gifts: C01 gift code and C02 quantity.
        g.Columns.Add("G2Image", GetType(Object)) : g.Columns.Add("C01") : g.Columns.Add("C02", GetType(Double)) : g.Columns.Add("C11")
        Return g
    End Function

    Private Shared Function Run(DB As ClassDB, t As DataTable, Optional gifts As DataTable = Nothing, Optional cost As DataTable = Nothing,
                                Optional redBlue As Boolean = False) As DataTable
        Dim e As String = "", grp As New DataTable
        If gifts Is Nothing Then gifts = PromotionTests.Gifts()
        If cost Is Nothing Then cost = New DataTable
        ' Always asserts that the call succeeded. The priced lines come back in t, and the
        ' returned cost table is what the mix-and-match test reads.
        Assert.True(New Bfun().fun_CostDownActivity(DB, t, gifts, "2026/12/15", "S1", "", redBlue, cost, grp, "B", e), e)
        Return cost
    End Function

    Private Shared Function Row(t As DataTable, code As String, Optional disType As String = Nothing) As DataRow
        ' A promotion can split one code into several rows, which DisType tells apart. With no
        ' disType given, the first row with the code is returned.
        Return t.AsEnumerable().First(Function(r) r("C01") = code AndAlso (disType Is Nothing OrElse r("DisType") = disType))
    End Function

    Private Shared Sub Priced(t As DataTable, code As String, c03 As Double, c04 As Double, disType As String)
        Dim r = Row(t, code)
        Assert.Equal(c03, CDbl(r("C03")))
        Assert.Equal(c04, CDbl(r("C04")))
        Assert.Equal(disType, r("DisType"))
    End Sub

    <Fact>
    Public Sub TypeB_QuantityThreshold_SpecialPrice_AmountOff_Percentage()
        Dim DB = NewDb("A", "B", "", "P1", "P2", "P3")
        ' Tier method A is a special price, B an amount off and C a percentage, each from 2 units.
        ' Worked: X1 2 × 80 = 160, Y1 (50 − 10) × 2 = 80, and Z1 of category KZ 200 × 0.9 = 180
        ' and ×2 = 360.
        Line(DB, "P1", "A", "X1") : Tier(DB, "P1", 2, "A", "A", 80)
        Line(DB, "P2", "A", "Y1") : Tier(DB, "P2", 2, "B", "A", 10)
        Line(DB, "P3", "B", "KZ") : Tier(DB, "P3", 2, "C", "A", 90)
        Dim t = Sale("X1 K1 2 100", "Y1 K1 2 50", "Z1 KZ 2 200", "W1 K1 1 30")
        Run(DB, t)
        Priced(t, "X1", 80, 160, "E")
        Priced(t, "Y1", 40, 80, "E")
        Priced(t, "Z1", 180, 360, "E")
        ' W1 matches no promotion and keeps its price with an empty DisType.
        Priced(t, "W1", 30, 30, "")
    End Sub

    <Fact>
    Public Sub TypeB_TotalPrice_TwoFor200()
        ' 2 × 120 − 200 = 40 off the pair.
        Dim DB = NewDb("A", "B", "", "P1")
        ' Mode C is a total price: 2 or more X1 for 200 in all.
        Line(DB, "P1", "A", "X1") : Tier(DB, "P1", 2, "A", "C", 200)
        Dim t = Sale("X1 K1 2 120", "Y1 K1 1 50")
        Run(DB, t)
        Assert.Equal(200.0, CDbl(Row(t, "X1")("C04")))
        Assert.Equal("E", Row(t, "X1")("DisType"))
        Priced(t, "Y1", 50, 50, "")
    End Sub

    <Fact>
    Public Sub TypeB_Gifts_And_CheapestItemFree()
        Dim DB = NewDb("A", "B", "", "P1")
        ' Mode G gives GIFT1 ×1. c17 'Y' with c18 1 makes one unit of the cheapest item free.
        Line(DB, "P1", "A", "X1") : Tier(DB, "P1", 2, "A", "G", 0, "GIFT1", 1, "Y", 1)
        Dim t = Sale("X1 K1 2 100", "Y1 K1 3 30"), g = Gifts()
        Run(DB, t, g)
        Assert.Equal("GIFT1", g.Rows(0)("C01"))
        Assert.Equal(1.0, CDbl(g.Rows(0)("C02")))
        Assert.Equal("E", Row(t, "X1")("DisType"))
        ' one Y1 given away, the other two split off at full price
        Assert.Equal(0.0, CDbl(Row(t, "Y1", "E")("C04")))
        Assert.Equal(1.0, CDbl(Row(t, "Y1", "E")("C02")))
        ' The two Y1 left over stay at 2 × 30 = 60 with an empty DisType.
        Assert.Equal(60.0, CDbl(Row(t, "Y1", "")("C04")))
    End Sub

    <Fact>
    Public Sub TypeA_AmountThreshold_WholeSale_BelowItLeftAsItWas()
        Dim DB = NewDb("A", "A", "F", "P1")
        ' A whole-sale promotion from a total of 300 at 90 percent plus one GIFT1. The first sale
        ' totals 200 + 60 = 260 and stays below the threshold.
        Tier(DB, "P1", 300, "C", "A", 90, "GIFT1", 1)
        Dim t = Sale("X1 K1 2 100", "Y1 K2 1 60"), g = Gifts()
        Run(DB, t, g)
        Priced(t, "X1", 100, 200, "")
        Priced(t, "Y1", 60, 60, "")
        Assert.Equal(0, g.Rows.Count)
        ' The second sale totals 200 + 120 = 320, which reaches the threshold. The same gift table
        ' g is passed again.
        t = Sale("X1 K1 2 100", "Y1 K2 2 60")
        Run(DB, t, g)
        Priced(t, "X1", 90, 180, "E")
        ' Every line takes 90 percent: 100 → 90, and 60 → 54, so Y1's amount is 2 × 54 = 108.
        Priced(t, "Y1", 54, 108, "E")
        ' one gift for the sale, not one per line
        Assert.Equal(1, g.Rows.Count)
    End Sub

    <Fact>
    Public Sub TypeC_FixedBundleByItem_PricesOneSet_SplitsTheRest()
        ' Fixed bundle by item: one X1 and one Y1 as a set for 30, with a 0 threshold. The second
        ' X1 is split off at its full 50.
        Dim DB = NewDb("A", "C", "B", "P1")
        Line(DB, "P1", "A", "X1") : Line(DB, "P1", "A", "Y1")
        Tier(DB, "P1", 0, "A", "A", 30)
        Dim t = Sale("X1 K1 2 50", "Y1 K1 1 40")
        Run(DB, t)
        Priced(t, "Y1", 30, 30, "G")
        Assert.Equal(30.0, CDbl(Row(t, "X1", "G")("C04")))
        Assert.Equal(1.0, CDbl(Row(t, "X1", "")("C02")))
        Assert.Equal(50.0, CDbl(Row(t, "X1", "")("C04")))
    End Sub

    <Fact>
    Public Sub TypeD_FixedBundleByCategory()
        Dim DB = NewDb("A", "D", "C", "P1")
        ' Fixed bundle by category: two units of category K1 per set for 45. X1 and Y1 are each
        ' priced 45, and W1 in K2 is left alone.
        Line(DB, "P1", "B", "K1", 2)
        Tier(DB, "P1", 0, "A", "A", 45)
        Dim t = Sale("X1 K1 1 50", "Y1 K1 1 40", "W1 K2 1 10")
        Run(DB, t)
        Priced(t, "X1", 45, 45, "G")
        Priced(t, "Y1", 45, 45, "G")
        Priced(t, "W1", 10, 10, "")
    End Sub

    <Theory>
    <InlineData("E", "D", "A")>
    <InlineData("F", "E", "B")>
    Public Sub TypeEF_MixAndMatch_CountsSets(type As String, c14 As String, kind As String)
        Dim DB = NewDb("A", type, c14, "P1")
        ' Type E pairs items X1 and Y1, and type F pairs categories K1 and K2. Side A is red and
        ' side B is blue.
        Line(DB, "P1", kind, If(kind = "A", "X1", "K1"), 1, "A") : Line(DB, "P1", kind, If(kind = "A", "Y1", "K2"), 1, "B")
        Tier(DB, "P1", 0, "A", "A", 30, c19:=2, c20:=1)
        Dim t = Sale("X1 K1 5 50", "Y1 K2 2 40")
        Dim cost = Run(DB, t)
        ' Red needs 2 and blue 1 per set. Sets = min(5 div 2, 2 div 1) = 2, using 2 × 2 = 4 A-side
        ' units and 2 × 1 = 2 B-side units.
        Assert.Equal(2.0, CDbl(cost.Rows(0)("組數")))
        Assert.Equal(4.0, CDbl(cost.Rows(0)("A_sumQtygp")))
        Assert.Equal(2.0, CDbl(cost.Rows(0)("B_sumQtygp")))
    End Sub

    <Fact>
    Public Sub RedBluePairing_PricesBothSides()
        Dim DB = NewDb("A", "B", "", "P1")
        Line(DB, "P1", "A", "X1", 1, "A") : Line(DB, "P1", "A", "Y1", 1, "B")
        ' Threshold 2 with one red and one blue per set. One X1 (side A) and one Y1 (side B) pair
        ' up and are each priced 35.
        Tier(DB, "P1", 2, "A", "A", 35, c19:=1, c20:=1)
        Dim t = Sale("X1 K1 1 50", "Y1 K1 1 40", "W1 K1 1 10")
        ' redBlue turns on side pairing. W1 has no side, so it stays at 10.
        Run(DB, t, redBlue:=True)
        Priced(t, "X1", 35, 35, "E")
        Priced(t, "Y1", 35, 35, "E")
        Priced(t, "W1", 10, 10, "")
    End Sub

    <Fact>
    Public Sub All_FirstAndLaterCallOfOneSale()
        ' Setting "C" sends sales to fun_CostDownActivity_All.
        Dim DB = NewDb("C", "B", "", "P1", "P2")
        Line(DB, "P1", "A", "X1") : Tier(DB, "P1", 2, "A", "A", 80)
        Line(DB, "P2", "A", "Y1") : Tier(DB, "P2", 2, "B", "A", 5)
        ' P2 only for customers of category VIP
        Ins(DB, "TBA163", "A01,C01", "P2", "VIP") : Ins(DB, "TBA037", "A01,C42", "C1", "VIP")
        Dim t = Sale("X1 K1 2 100"), e As String = "", ok As Boolean, cost As New DataTable, grp As New DataTable
        ' The 0 here and the 1 on the second call tell apart the first call for a sale and a later
        ' one. The ok flag is returned by reference.
        Assert.True(New Bfun().fun_CostDownActivity_All(DB, t, Gifts(), "2026/12/15", "S1", "C1", False, cost, grp, "B", "B", 0, ok, e), e)
        Assert.True(ok)
        Priced(t, "X1", 80, 160, "E")
        ' A Y1 line is added directly in the Sale layout: 2 at 50 = 100.
        t.Rows.Add("Y1", "Y1", "K1", 2, 50, 50, 100, 100, "", "", "", "", "", "")
        Assert.True(New Bfun().fun_CostDownActivity_All(DB, t, Gifts(), "2026/12/15", "S1", "C1", False, cost, grp, "B", "B", 1, ok, e), e)
        Priced(t, "X1", 80, 160, "E")
        ' Customer C1 is VIP, so P2 applies: (50 − 5) × 2 = 90. X1 keeps the price from the first
        ' call.
        Priced(t, "Y1", 45, 90, "E")
    End Sub

    <Fact>
    Public Sub WholeSale_TotalPrice_And_GiftsKeepTheBoughtLinesOnRecalculation()
        ' all lines for 250 once the sale reaches 300: 50 off, taken from the first line
        Dim DB = NewDb("A", "A", "F", "P1")
        Tier(DB, "P1", 300, "A", "C", 250)
        Dim t = Sale("X1 K1 2 100", "Y1 K2 2 60")
        Run(DB, t)
        Assert.Equal(150.0, CDbl(Row(t, "X1")("C04")))
        Assert.Equal(120.0, CDbl(Row(t, "Y1")("C04")))
        ' a gift for the whole sale; the sale worked out again still has its lines
        DB.objCmd.CommandText = "update TBA165 set C03='G', C05='GIFT1', C06=1" : DB.objCmd.ExecuteNonQuery()
        Dim g = Gifts()
        Run(DB, t, g)
        Run(DB, t, g)
        Assert.Equal(2, t.Rows.Count)
        Assert.Equal("GIFT1", g.Rows(0)("C01"))
    End Sub

End Class
