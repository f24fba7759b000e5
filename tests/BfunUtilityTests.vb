Imports System.IO

' Jobs that need no database: unit text, wrapping, key checks, stock allotment, registry,
' print queue, Excel to PDF and the Chinese conversion.
Public Class BfunUtilityTests

    <Fact>
    Public Sub UnitConversion_PackagesAndRemainder()
        ' The quantity is 84 cans at 24 cans per box, which gives 3 full boxes and 12 cans left
        ' over.
        Dim b As New Bfun, units As String = "", rest As String = ""
        Assert.Equal("3箱12罐", b.fun_Unit_Conversion(84, 24, "罐", "箱", units, rest))
        Assert.Equal("3", units) : Assert.Equal("12", rest)
        ' Text arguments work too, and a zero remainder leaves the small-unit part out.
        Assert.Equal("2箱", b.fun_Unit_Conversion("48", "24", "罐", "箱", units, rest))
        ' Fractional factors work as well: 1.25 divided by 0.5 gives 2 boxes with 0.25 left over.
        Assert.Equal("2箱0.25罐", b.fun_Unit_Conversion(1.25, 0.5, "罐", "箱", units, rest))
        Assert.Equal("0.25", rest)
        ' 1.3 with a factor of 0.4 gives 3 boxes (1.2) and a remainder shown as 0.1.
        Assert.Equal("3箱0.1罐", b.fun_Unit_Conversion(1.3, 0.4, "罐", "箱", units, rest))
        ' no factor: own unit, truncated; zero gives ""
        Assert.Equal("2罐", b.fun_Unit_Conversion(2.7, "", "罐", "箱", units, rest))
        Assert.Equal("", b.fun_Unit_Conversion(0, "", "罐", "箱", units, rest))
        ' a quantity past Integer: "" with the quantity as the unit count
        Assert.Equal("", b.fun_Unit_Conversion(" 1E+20 ", 1, "罐", "箱", units, rest))
        ' The unit count comes back trimmed.
        Assert.Equal("1E+20", units) : Assert.Equal("0", rest)
    End Sub

    <Fact>
    Public Sub FlagNewline_WrapsToWidestLine()
        Dim b As New Bfun
        ' Every output line comes out six columns wide, which is the widest line "ABCD" plus the
        ' two-column prefix. Shorter pieces are padded with spaces.
        Assert.Equal("  ABCD" & vbCrLf & "   EFG" & vbCrLf & "  HIJ ", b.fun_FlagNewline_V("ABCD" & vbCrLf & "EFGHIJ", 4, 2))
        ' a wide character counts two columns and may overrun the width by one
        Assert.Equal("ab中中" & vbCrLf & "cd    ", b.fun_FlagNewline_V("ab中中cd", 5, 0))
        ' A width of 0 returns the text unchanged: no wrapping, prefix or padding.
        Assert.Equal("AB" & vbCrLf & "C", b.fun_FlagNewline_V("AB" & vbCrLf & "C", 0, 2))
    End Sub

    <Fact>
    Public Sub KeyID_RefusesForbiddenCharacters()
        Dim b As New Bfun, msg As String = ""
        Assert.True(b.ChackData_KeyID_IsItLegal("A001-X", "代碼", "B", msg))
        ' The star and slash fall in two character groups, so the message has one line for each
        ' group, each ending in a line break.
        Assert.False(b.ChackData_KeyID_IsItLegal("A*0/1", "代碼", "B", msg))
        Assert.Equal("「代碼」，不可輸入，星號，垂直線，反斜線，冒號" & vbCrLf & "「代碼」，不可輸入，正斜線，井字" & vbCrLf, msg)
        ' full-width digit, message in Simplified Chinese for language "A"
        Assert.False(b.ChackData_KeyID_IsItLegal("A１", "代碼", "A", msg))
        Assert.Equal("「代码」，不可输入全形数字。" & vbCrLf, msg)
        ' A tab and an escape character give two message lines.
        Assert.False(b.ChackData_KeyID_IsItLegal("A" & Chr(9) & "B" & Chr(27), "代碼", "B", msg))
        Assert.Equal(2, msg.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Length)
        msg = "x"
        ' A value of spaces passes.
        Assert.True(b.ChackData_KeyID_IsItLegal("  ", "代碼", "B", msg))
        ' only data flag 1 is checked
        Assert.Equal("", b.ChackDatafineName("A002", "代碼", 1))
        ' The flag-1 check names the tab in its message.
        Assert.Contains("Tab", b.ChackDatafineName("A" & Chr(9) & "2", "代碼", 1))
        Assert.Equal("", b.ChackDatafineName("A" & Chr(9) & "2", "代碼", 0))
    End Sub

    <Fact>
    Public Sub DatafineName_TrimsAndReplacesPairOnFields()
        Dim b As New Bfun
        ' Two copies of the same character make up the sequence being tested.
        Dim pair As String = ChrW(&H2800) & ChrW(&H2800)
        ' With flag 1, outer spaces are trimmed and each pair becomes one space.
        Assert.Equal("a b c", b.upDatafineName(" a" & pair & "b" & pair & "c ", 1))
        ' With flag 0, only the outer spaces are trimmed.
        Assert.Equal("a" & pair & "b", b.upDatafineName(" a" & pair & "b ", 0))
        Assert.Equal("", b.upDatafineName("   ", 1))
    End Sub

    ''' <summary>
    ''' Builds the item lines, orders and stock used by both allotment tests. Order O1 ships from W1
    ''' but was ordered in W2, while O2 uses W1 for both.
    ''' </summary>
    Private Shared Function AllotTables(ByRef tbOrder As DataTable, ByRef tb005 As DataTable) As DataTable
        Dim tbItem As New DataTable
        For Each c In {"EC45", "A01", "C01", "C01Name"} : tbItem.Columns.Add(c) : Next
        For Each c In {"Qty", "C02", "intYes", "intState", "PurQty"} : tbItem.Columns.Add(c, GetType(Decimal)) : Next
        tbItem.Rows.Add("1", "O1", "P1", "Pen", 0, 5, 0, 0, 0)
        ' The earlier shortage marker in this name is expected to be removed by the allotment.
        tbItem.Rows.Add("1", "O1", "P1", "Pen{缺9}", 0, 4, 0, 0, 0)
        tbItem.Rows.Add("1", "O2", "P2", "Ink", 0, 3, 0, 0, 0)
        ' EC45 "0" marks a line that the P3 allotment leaves at zero.
        tbItem.Rows.Add("0", "O2", "P1", "Pen", 0, 1, 0, 0, 0)
        tbOrder = New DataTable
        For Each c In {"A01", "出貨倉庫", "訂單倉庫"} : tbOrder.Columns.Add(c) : Next
        tbOrder.Columns.Add("intState", GetType(Integer))
        tbOrder.Rows.Add("O1", "W1", "W2", 0)
        tbOrder.Rows.Add("O2", "W1", "W1", 0)
        tb005 = New DataTable
        For Each c In {"ItemCode", "WhID"} : tb005.Columns.Add(c) : Next
        For Each c In {"Qty", "defQty", "PurQty"} : tb005.Columns.Add(c, GetType(Decimal)) : Next
        ' The two-column primary key lets stock be looked up by item and warehouse.
        tb005.PrimaryKey = {tb005.Columns("ItemCode"), tb005.Columns("WhID")}
        tb005.Rows.Add("P1", "W1", 7, 7, 1)
        tb005.Rows.Add("P1", "W2", 0, 0, 2)
        tb005.Rows.Add("P2", "W1", 0, 0, 5)
        Return tbItem
    End Function

    <Fact>
    Public Sub ItemAllotP3_AllotsStockLineByLine()
        Dim biz As New Business, tbOrder As DataTable = Nothing, tb005 As DataTable = Nothing
        Dim tbItem = AllotTables(tbOrder, tb005)
        Assert.True(biz.pubItemAllotP3(tbItem, tbOrder, tb005, "B"))
        ' line 1 takes 5 of 7; line 2 gets the 2 left (short); line 3 has none but 5 on order
        Assert.Equal({5D, 2D, 0D, 0D}, tbItem.AsEnumerable.Select(Function(r) CDec(r("intYes"))).ToArray)
        ' intState is 0 when a line is fully covered, 2 when it is short, and 3 when nothing is
        ' available.
        Assert.Equal({0D, 2D, 3D, 0D}, tbItem.AsEnumerable.Select(Function(r) CDec(r("intState"))).ToArray)
        ' Both P1 lines show 3, matching W1's 1 plus W2's 2 in the stock table. The P2 line shows
        ' W1's 5.
        Assert.Equal({3D, 3D, 5D, 0D}, tbItem.AsEnumerable.Select(Function(r) CDec(r("PurQty"))).ToArray)
        ' The old marker is dropped, and the P2 line, which is 3 short, gets a new marker carrying
        ' that 3.
        Assert.Equal({"Pen", "Pen", "Ink{缺3}", "Pen"}, tbItem.AsEnumerable.Select(Function(r) r("C01Name").ToString).ToArray)
        ' O1 has a short line and gets state 2. O2 has a line with nothing available and gets
        ' state 3.
        Assert.Equal({2, 3}, tbOrder.AsEnumerable.Select(Function(r) CInt(r("intState"))).ToArray)
        ' an item whose order is not in the order table
        tbItem.Rows(0)("A01") = "O9"
        ' The call fails as a whole when an item's order is missing from the order table.
        Assert.False(biz.pubItemAllotP3(tbItem, tbOrder, tb005, "B"))
    End Sub

    <Fact>
    Public Sub ItemAllotP4_FillsStockAndPurchases()
        Dim biz As New Business, tbOrder As DataTable = Nothing, tb005 As DataTable = Nothing
        Dim tbItem = AllotTables(tbOrder, tb005)
        Assert.True(biz.pubItemAllotP4(tbItem, tbOrder, tb005, "B"))
        ' Every P1 line, including the EC45 "0" line, shows W1's full 7, and P2 shows 0.
        Assert.Equal({7D, 7D, 0D, 7D}, tbItem.AsEnumerable.Select(Function(r) CDec(r("Qty"))).ToArray)
        Assert.Equal({3D, 3D, 5D, 1D}, tbItem.AsEnumerable.Select(Function(r) CDec(r("PurQty"))).ToArray)
        ' The same missing-order refusal is checked here, this time on the last line.
        tbItem.Rows(3)("A01") = "O9"
        Assert.False(biz.pubItemAllotP4(tbItem, tbOrder, tb005, "B"))
    End Sub

    <Fact>
    Public Sub AccessRegedit_RaisesJetMaxLocks()
        Const key As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Jet\4.0\Engines\Jet 4.0"
        Const wow As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Jet\4.0\Engines\Jet 4.0"
        ' The values are written under HKEY_LOCAL_MACHINE, so the test needs rights to write
        ' there.
        My.Computer.Registry.SetValue(key, "MaxLocksPerFile", 10000)
        My.Computer.Registry.SetValue(wow, "MaxLocksPerFile", 200000)
        Dim msg As String = "x"
        Assert.True(New Bfun().fun_accessregeditUp(msg))
        Assert.Equal("", msg)
        ' A value below 95000 is raised to 95000, while the larger 64-bit-node value is left as it
        ' was.
        Assert.Equal(95000, My.Computer.Registry.GetValue(key, "MaxLocksPerFile", Nothing))
        Assert.Equal(200000, My.Computer.Registry.GetValue(wow, "MaxLocksPerFile", Nothing))
    End Sub

    <Fact>
    Public Sub PrintQueue_FindsDocumentBySpoolName()
        Dim spool As String = Path.Combine(Path.GetTempPath(), "spool-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(spool)
        File.WriteAllText(Path.Combine(spool, "Invoice 001.pdf"), "%PDF")
        File.WriteAllText(Path.Combine(spool, "label.txt"), "x")
        ' The print queue is read from the folder named by this environment variable.
        Environment.SetEnvironmentVariable("DRARELIX_SPOOL", spool)
        Dim b As New Bfun
        ' The name is matched ignoring case and outer spaces.
        Assert.True(b.CheckPrintQueue(" invoice 001.PDF "))
        Assert.True(b.CheckPrintQueue("label.txt"))
        Assert.False(b.CheckPrintQueue("Invoice 002.pdf"))
        Directory.Delete(spool, True)
        ' Once the folder is gone the result is False, not an exception.
        Assert.False(b.CheckPrintQueue("label.txt"))
    End Sub

    <Fact>
    Public Sub ExcelToPDF_ExportsWorkbookUntilLicenceEnds()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "xls-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Dim book As String = Path.Combine(dir, "stock.csv"), pdf As String = Path.Combine(dir, "stock.pdf")
        ' A CSV file is used as the workbook.
        File.WriteAllText(book, "Item,Qty" & vbCrLf & "P1,7" & vbCrLf & "P2,5" & vbCrLf)
        Dim b As New Bfun, msg As String = ""
        ' The export works only before a fixed end of licence. After that it fails and writes no
        ' file.
        If Date.Now < New Date(2026, 12, 31) Then
            Assert.True(b.GetExcelToPDF(book, pdf, msg), msg)
            Assert.StartsWith("%PDF", File.ReadAllText(pdf))
            ' A missing source file gives False and a message.
            Assert.False(b.GetExcelToPDF(Path.Combine(dir, "none.csv"), Path.Combine(dir, "none.pdf"), msg))
            Assert.NotEqual("", msg)
        Else
            Assert.False(b.GetExcelToPDF(book, pdf, msg))
            Assert.False(File.Exists(pdf))
        End If
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub ChineseConversion_BothWays()
        Dim x As New Bislogic
        ' Only characters are converted, so the word 軟體 becomes 软体 rather than a different word.
        Assert.Equal("台湾软体", x.pu_twcn("臺灣軟體"))
        Assert.Equal("臺灣軟件", x.pu_codingUnite("台湾软件"))
        ' Text without Chinese characters passes through unchanged.
        Assert.Equal("A-01", x.pu_twcn("A-01"))
        Assert.Equal("", x.pu_codingUnite(""))
    End Sub

End Class
