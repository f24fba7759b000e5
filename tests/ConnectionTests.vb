''' <summary>ClassDB / ClassMSDB connection, queries, literals and numbering.</summary>
Public Class ConnectionTests

    ''' <summary>
    ''' Several statements joined by line breaks run as one batch.
    ''' </summary>
    Private Shared Sub Exec(db As ClassDB, sql As String)
        db.objCmd.CommandText = sql
        db.objCmd.ExecuteNonQuery()
    End Sub

    <Fact>
    Public Sub Open_LoadsSettings_KeepsDefaultsOnEmptyTables()
        Dim cs = TestDb.NewDatabase()
        Dim db = TestDb.Open(cs)
        ' These are the defaults kept while the settings tables have no rows.
        Assert.Equal(0, db.intRound)
        Assert.Equal("A", db.PuC15)
        Assert.Equal("B", db.PuC36)
        Assert.Equal("", db.puAC_Ce_銷貨收入)
        Assert.Equal("0", db.PuC730)
        Exec(db, "insert into TBA001 (C11,C15,C36,C730) values ('2','B','A','')" & vbCrLf &
                 "insert into TBA001M (C821,C950,C871) values ('4111 ','','B')" & vbCrLf &
                 "insert into TBA011 (A01,C17) values ('0000123','')")
        ' The values are reopened so that Open loads them.
        db.Close()
        db = TestDb.Open(cs)
        Assert.Equal(2, db.intRound)
        Assert.Equal("B", db.PuC15)
        Assert.Equal("A", db.PuC36)
        Assert.Equal("MSSQL", db.PubDBType)
        ' The account code is read trimmed.
        Assert.Equal("4111", db.puAC_Ce_銷貨收入)
        Assert.Equal(2, db.intRound_金額)      ' C950 blank: intRound
        Assert.Equal("A", db.PuC871)           ' always forced to A
        ' C730 was left blank, yet the width is taken from the seven-character code 0000123.
        Assert.Equal("7", db.PuC730)           ' width of TBA011's code
        Exec(db, "update TBA001M set C950='1'")
        ' sub_OpenMain rereads the settings on the open connection without reopening it.
        db.sub_OpenMain()
        Assert.Equal(1, db.intRound_金額)
        db.Close()
    End Sub

    <Fact>
    Public Sub Open_WrongConnection_GivesFalseAndMessage()
        Dim msg As String = ""
        ' Port 1 has no server. Both classes report the failure through their result and message
        ' instead of throwing.
        Dim db As New ClassDB("Provider=SQLOLEDB;Data Source=127.0.0.1,1;Initial Catalog=x;User ID=postgres;Password=")
        Assert.False(db.Open(msg))
        Assert.NotEqual("", msg)
        Dim ms As New ClassMSDB("Provider=SQLOLEDB;Data Source=127.0.0.1,1;Initial Catalog=x;User ID=postgres;Password=")
        msg = ""
        Assert.False(ms.Open(msg))
        Assert.NotEqual("", msg)
    End Sub

    <Fact>
    Public Sub ClassMSDB_OpensRunsAndCloses()
        Dim ms As New ClassMSDB(TestDb.NewDatabase())
        Dim msg As String = ""
        Assert.True(ms.Open(msg), msg)
        ' The batch's insert and select run together, and ExecuteScalar returns the count from the
        ' final select.
        ms.objCmd.CommandText = "insert into TBA037 (A01,C01) values ('1','a')" & vbCrLf & "select count(*) from TBA037"
        Assert.Equal(1L, CLng(ms.objCmd.ExecuteScalar()))
        Dim t As New DataTable
        ms.objCmd.CommandText = "select top 1 A01, C01 as Name from TBA037"
        ' The adapter fills from the same command object, and the column alias is kept.
        ms.objAdapt.SelectCommand = ms.objCmd
        ms.objAdapt.Fill(t)
        Assert.Equal("Name", t.Columns(1).ColumnName)
        ms.Close()
    End Sub

    <Fact>
    Public Sub Queries_AndLiterals_ReadBack()
        Dim db = TestDb.Open(TestDb.NewDatabase())
        Dim err As String = ""
        ' GetDataTable catches the error and returns an empty table with the message.
        ' GetDataNotTry lets the error escape.
        Dim t = db.GetDataTable(db, "select A01 from NoSuchTable", err)
        Assert.Equal(0, t.Rows.Count)
        Assert.NotEqual("", err)
        Assert.Throws(Of Exception)(Function() db.GetDataNotTry(db, "select A01 from NoSuchTable"))
        Assert.Equal("N'中文名稱'", db.sqlstr("中文名稱"))
        ' sqlstr trims the value and turns the apostrophe into a space, which is why the row reads
        ' back as "O Brien".
        Exec(db, "insert into TBA037 (A01,C01) values (" & db.sqlstr("Q1") & "," & db.sqlstr(" O'Brien ") & ")" & vbCrLf &
                 "insert into TBA037 (A01,C01) values (" & db.sqlstr("Q2") & "," & db.sqlstr("中文名稱") & ")")
        Assert.Equal("O Brien", db.GetData(db, "select C01 from TBA037 where A01='Q1'"))
        ' The lowercase key still finds Q2, so the database compares case-insensitively.
        Assert.Equal("中文名稱", db.GetDataNotTry(db, "select C01 from TBA037 where A01='q2'"))
        Assert.Equal("", db.GetData(db, "select C01 from TBA037 where A01='none'"))
        db.intRound = 2
        ' With the numeric flag, the value is rounded to intRound places: 12.345 becomes 12.35.
        Assert.Equal("12.35", db.GetData(db, "select " & db.sqlstr("12.345", True)))
        ' Non-numeric text given with the numeric flag becomes 0.
        Assert.Equal("0", db.sqlstr("abc", True))
        t = db.GetDataTable(db, "select A01, C01 from TBA037 where C01 like 'o%'", err)
        Assert.Equal("", err)
        Assert.Equal("Q1", t.Rows(0)("A01"))
        Assert.Equal("A01", t.Columns(0).ColumnName)
        db.Close()
    End Sub

    <Fact>
    Public Sub NumberMY_DailyMonthlyAndFirstOfDay()
        Dim db = TestDb.Open(TestDb.NewDatabase())
        Dim no As String = "", err As String = ""
        ' Numbers are the date followed by a four-digit sequence. The day's highest, ending 0007,
        ' gives 0008, and a day with no rows starts at 0001.
        Exec(db, "insert into TBB100 (A01) values ('202612150007')" & vbCrLf &
                 "insert into TBB100 (A01) values ('202612140009')" & vbCrLf &
                 "insert into TBB009L (A01) values ('202612150012')")
        Assert.True(db.Get_NumberMY(db, "TBB100", "A01", no, err, "2026/12/15"), err)
        Assert.Equal("202612150008", no)
        Assert.True(db.Get_NumberMY(db, "TBB100", "A01", no, err, "2026/12/16"), err)
        Assert.Equal("202612160001", no)
        ' With PuC701 'A', the TBB009L row ending 0012 counts for TBB009, which gives 0013.
        db.PuC701 = "A"                         ' TBB009 and TBB009L share one sequence
        Assert.True(db.Get_NumberMY(db, "TBB009", "A01", no, err, "2026/12/15"), err)
        Assert.Equal("202612150013", no)
        ' With PuC36 'A', the day part is 00 and the sequence runs for the whole month.
        db.PuC36 = "A"                          ' monthly numbers
        Exec(db, "insert into TBB100 (A01) values ('202611000041')")
        Assert.True(db.Get_NumberMY(db, "TBB100", "A01", no, err, "2026/11/03"), err)
        Assert.Equal("202611000042", no)
        Assert.True(db.Get_NumberMY(db, "TBB100", "A01", no, err, "2026/10/03"), err)
        Assert.Equal("202610000001", no)
        db.Close()
    End Sub

    <Fact>
    Public Sub CustomerItemAndGenericNumbers()
        Dim db = TestDb.Open(TestDb.NewDatabase())
        Dim no As String = "", err As String = ""
        ' An empty table starts at 00001.
        Assert.True(db.Get_CuestNumber(db, no, err), err)
        Assert.Equal("00001", no)
        Exec(db, "insert into TBA037 (A01) values ('00041')" & vbCrLf & "insert into TBA037 (A01) values ('9')" & vbCrLf &
                 "insert into TBA037 (A01) values ('ABC99')")
        ' From 00041, '9' and 'ABC99', the customer number is 00042.
        Assert.True(db.Get_CuestNumber(db, no, err), err)
        Assert.Equal("00042", no)
        Assert.Equal("00001", db.Get_Number("TBA037", "A01", 5, db, err))   ' text order: ABC99 is highest and not numeric
        Exec(db, "delete from TBA037 where A01='ABC99'")
        Assert.Equal("00010", db.Get_Number("TBA037", "A01", 5, db, err))   ' text order: '9' sorts last

        Exec(db, "insert into TBA011 (A01,C17) values ('0000123','')" & vbCrLf & "insert into TBA011 (A01,C17) values ('0000099','')" & vbCrLf &
                 "insert into TBA011 (A01,C17) values ('0000500','X')")
        ' 0000500 is skipped because its C17 is not blank, so 0000123 gives 0000124.
        db.PuC730 = "7"
        Assert.True(db.Get_ItemNumber(db, no, err), err)
        Assert.Equal("0000124", no)
        ' A non-numeric width makes the call fail with an empty number and a message.
        db.PuC730 = "x"
        Assert.False(db.Get_ItemNumber(db, no, err))
        Assert.Equal("", no)
        Assert.NotEqual("", err)
        db.Close()
    End Sub
End Class
