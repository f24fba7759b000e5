' Database upgrade steps (BfDBup) and stored images (BImages) on a new database from TestDb. The schema is the
' database after every step, so each step's test first puts its tables back as they were before it.
Public Class DbUpgradeImageTests

    ''' <summary>
    ''' Delegates to OrderImportTests.Q: positional ? parameters, and a select comes back as a
    ''' DataTable.
    ''' </summary>
    Private Shared Function Q(db As ClassDB, sql As String, ParamArray v() As Object) As DataTable
        Return OrderImportTests.Q(db, sql, v)
    End Function

    Private Shared Function V(db As ClassDB, sql As String, ParamArray p() As Object) As String
        Return OrderImportTests.V(db, sql, p)
    End Function

    ''' <summary>
    ''' TBA021.C06 holds the database version. Seeding it with 10500 gives each step a row to
    ''' update, and every test checks the row carries the step's version afterwards.
    ''' </summary>
    Private Shared Function NewDb() As ClassDB
        Dim db = TestDb.Open(TestDb.NewDatabase())
        Q(db, "insert into TBA021 (C06) values (?)", "10500")
        Return db
    End Function

    ''' <summary>
    ''' Drops every listed column from every listed table so a step that adds them can run against
    ''' the earlier schema. Names are concatenated into the SQL, and a column that is already absent
    ''' makes the ALTER fail.
    ''' </summary>
    Private Shared Sub DropColumns(db As ClassDB, tables As String, cols As String)
        For Each t In tables.Split(","c)
            For Each c In cols.Split(","c)
                Q(db, "ALTER TABLE " & t & " DROP COLUMN " & c)
            Next
        Next
    End Sub

    <Fact>
    Public Sub Update10505_WidensNoteColumns_AndSetsC255()
        Dim db = NewDb()
        Const T11 = "TBB011Q,TBB011QGR,TBB011L,TBB011LGR,TBB011TGR,TBB011,TBB011GR,TBB011R,TBB011RGR,TBB011D,TBB011GRD"
        Const T10 = "TBB010Q,TBB010L,TBB010T,TBB010,TBB010D"
        ' The note columns are narrowed to 20 characters so the test can see Update10505 widen
        ' them.
        For Each t In T11.Split(","c) : Q(db, "ALTER TABLE " & t & " ALTER COLUMN C11 nvarchar(20) Null") : Next
        For Each t In T10.Split(","c) : Q(db, "ALTER TABLE " & t & " ALTER COLUMN C18 nvarchar(20) Null") : Next
        Q(db, "insert into TBA001WHM (A01,C255) values (?,?)", "W1", "A")
        Call New BfDBup().Update10505(db, "10505")
        ' Counts columns of length 255 with a given name among the listed tables. The table list
        ' is formatted in as quoted literals, while the column name goes in as a parameter.
        Dim sql = "select count(*) from information_schema.columns where character_maximum_length=255 and upper(column_name)=? and upper(table_name) in ('{0}')"
        ' All 11 TBB011 tables must now have C11 at 255, and all 5 TBB010 tables must have C18 at
        ' 255.
        Assert.Equal("11", V(db, String.Format(sql, T11.Replace(",", "','")), "C11"))
        Assert.Equal("5", V(db, String.Format(sql, T10.Replace(",", "','")), "C18"))
        ' The warehouse row's C255 is expected to change from 'A' to 'B'.
        Assert.Equal("B", V(db, "select C255 from TBA001WHM"))
        Assert.Equal("10505", V(db, "select C06 from TBA021"))
    End Sub

    <Fact>
    Public Sub Update10506_AddsC301ToC310Blank()
        Dim db = NewDb()
        DropColumns(db, "TBA001WHM", "C301,C302,C303,C304,C305,C306,C307,C308,C309,C310")
        Q(db, "insert into TBA001WHM (A01) values (?)", "W1")
        Call New BfDBup().Update10506(db, "10506")
        Dim r = Q(db, "select C301,C305,C310 from TBA001WHM").Rows(0)
        ' The added columns are expected to hold empty strings, not NULL. Three blanks joined with
        ' "|" give "||", while a NULL would show as "NULL".
        Assert.Equal("||", String.Join("|", r.ItemArray.Select(Function(x) If(IsDBNull(x), "NULL", x))))
        Assert.Equal("10506", V(db, "select C06 from TBA021"))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Update10509_AddsAmountColumns(viaTest As Boolean)
        Dim db = NewDb()
        DropColumns(db, "TBB010Q,TBB010L,TBB010T,TBB010D,TBB010", "C25,C26,C27,C28")
        ' The TBA136 row is written before C15 is dropped, so a row already exists when the step
        ' adds the columns back and fills their defaults.
        Q(db, "insert into TBA136 (C15) values (?)", 1D)
        DropColumns(db, "TBA136", "C13,C14,C15")
        DropColumns(db, "TBB011Q", "C26,C27,C28,C29")
        Q(db, "insert into TBB010L (A01,A02,A03) values (?,?,?)", "1", "A", 1)
        Q(db, "insert into TBB011Q (A01,A02,A03) values (?,?,?)", "1", "A", 1)
        ' Both entry points are run on the same setup and must give the same columns and defaults.
        If viaTest Then Call New BfDBup().Update10509_TEST(db, "10509") Else Call New BfDBup().Update10509(db, "10509")
        ' Numbers go through CDbl so decimal scale does not change the text. TBB010L expects 0 in
        ' C25 to C27 and a blank C28.
        Assert.Equal("0|0|0|", String.Join("|", Q(db, "select C25,C26,C27,C28 from TBB010L").Rows(0).ItemArray.Select(Function(x) If(IsDBNull(x), "NULL", If(IsNumeric(x), CDbl(x).ToString, x)))))
        ' TBA136 expects blank C13 and C14 and 0 in C15. Trim removes the padding of fixed-width
        ' text.
        Assert.Equal("||0", String.Join("|", Q(db, "select C13,C14,C15 from TBA136").Rows(0).ItemArray.Select(Function(x) If(IsDBNull(x), "NULL", If(IsNumeric(x), CDbl(x).ToString, Trim(x))))))
        ' A NULL in any of the four columns would make the sum NULL. V would then return an empty
        ' string and CDbl would throw.
        Assert.Equal(0, CDbl(V(db, "select C26+C27+C28+C29 from TBB011Q")))
        Assert.Equal("10509", V(db, "select C06 from TBA021"))
    End Sub

    <Fact>
    Public Sub UpDBNo_RaisesWithoutVersionRow()
        Dim db = NewDb()
        Q(db, "delete from TBA021")
        ' Without a version row, fun_UpDBNo is expected to raise an exception rather than return a
        ' result.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Call New BfDBup().fun_UpDBNo(db, "10509"))
        Assert.Equal("升級失敗,請重新開啟.", ex.Message)
    End Sub

    <Fact>
    Public Sub FileDown_WritesStoredImagesByteForByte()
        Dim db = NewDb(), msg = ""
        ' VB array bounds give 300001 and 1000 bytes. The fixed Random seed makes the content the
        ' same on every run.
        Dim big(300000) As Byte, small(999) As Byte
        Dim rnd As New Random(7) : rnd.NextBytes(big) : rnd.NextBytes(small)
        Q(db, "insert into ImageTable (A01,A02,C04) values (?,?,?)", "K1", "big.png", big)
        Q(db, "insert into ImageTable (A01,A02,C04) values (?,?,?)", "K1", "small.png", small)
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' fun_fileDown writes into an Image folder under dir, which the test creates first.
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "Image"))
        Dim im As New BImages
        Assert.True(im.fun_fileDown(db, dir, "K1", "big.png", msg), msg)
        Assert.True(im.fun_fileDown(db, dir, "K1", "small.png", msg), msg)
        Assert.Equal(big, IO.File.ReadAllBytes(IO.Path.Combine(dir, "Image", "big.png")))
        Assert.Equal(small, IO.File.ReadAllBytes(IO.Path.Combine(dir, "Image", "small.png")))
        ' A name with no stored image returns False. The final check shows it also leaves no file
        ' behind.
        Assert.False(im.fun_fileDown(db, dir, "K1", "none.png", msg))
        Assert.Equal({"big.png", "small.png"}, IO.Directory.GetFiles(IO.Path.Combine(dir, "Image")).Select(Function(p) IO.Path.GetFileName(p)).OrderBy(Function(p) p))
    End Sub
End Class
