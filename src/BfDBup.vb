''' <summary>
''' Applies database schema upgrades, one method per upgrade step, all following the same path. Each
''' method picks SQL text by the database kind, collects it in a StringBuilder one statement per
''' line, splits it back on line breaks and runs each piece in order through the single command
''' object held by the ClassDB argument. MSSQL gets nvarchar and decimal columns, and every other
''' type string gets varchar and double. Each method ends by calling fun_UpDBNo, which writes bycNo
''' into TBA021, so the stored number changes only after every statement before it has run without
''' throwing. fun_UpDBNo raises an error when no TBA021 row was changed.
''' </summary>
Public Class BfDBup

    ''' <summary>
    ''' Writes bycNo into C06 of every TBA021 row, since the statement has no WHERE clause. Single
    ''' quotes in bycNo are doubled, so 1'05 is sent as '1''05' and stored as 1'05 rather than
    ''' ending the literal early. The method returns True whenever it returns at all; the failure
    ''' path raises instead of returning False.
    ''' </summary>
    Public Function fun_UpDBNo(ByRef DB As ClassDB, ByVal bycNo As String) As Boolean
        Dim intX As Integer = 0, strsql As String = ""
        strsql = "" '更新單別號
        strsql = " Update TBA021 set C06='" & Replace(bycNo, "'", "''") & "'"
        DB.objCmd.CommandText = strsql
        ' ExecuteNonQuery reports how many rows the UPDATE changed. A count of zero, as with an
        ' empty TBA021, counts as a failed upgrade.
        intX = DB.objCmd.ExecuteNonQuery()
        If intX <= 0 Then
            ' The message reads "upgrade failed, please reopen". The description is set before
            ' Raise is called with only the number 1, so callers get an exception instead of a
            ' False result.
            Err.Description = "升級失敗,請重新開啟."
            Err.Raise(1)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds six nullable columns, C20 to C25, to TBINVO and then records bycNo. It is Private, so
    ''' only code inside this class can run this step.
    ''' </summary>
    Private Sub Update10502(ByRef DB As ClassDB, ByVal bycNo As String)
        Dim strsql As New System.Text.StringBuilder, N As Integer
        Dim strSQLGG As String
        Dim sqlArray() As String '建立陣列，目的方便除錯
        strsql.Clear()
        ' Only an exact "MSSQL" value takes the nvarchar/decimal branch. Any other PubDBType value
        ' falls to Case Else, which uses varchar and double for the same column names.
        Select Case DB.PubDBType
            Case = "MSSQL"
                ' String.Format gets no arguments here and the text has no braces, so each
                ' statement passes through unchanged.
                strsql.AppendLine(String.Format("ALTER TABLE TBINVO add C20 nvarchar(50) Null"))
                strsql.AppendLine(String.Format("ALTER TABLE TBINVO add C21 nvarchar(1) Null"))
                strsql.AppendLine(String.Format("ALTER TABLE TBINVO add C22 nvarchar(50) Null"))
                strsql.AppendLine(String.Format("ALTER TABLE TBINVO add C23 nvarchar(50) Null"))
                strsql.AppendLine(String.Format("ALTER TABLE TBINVO add C24 decimal(16,2) Null"))
                strsql.AppendLine(String.Format("ALTER TABLE TBINVO add C25 int Null"))
            ' Column names, order and nullability match the MSSQL branch; only the types differ,
            ' with C24 as double instead of decimal(16,2).
            Case Else
                strsql.AppendLine(String.Format("ALTER TABLE TBINVO add C20 varchar(50) Null"))
                strsql.AppendLine(String.Format("ALTER TABLE TBINVO add C21 varchar(1) Null"))
                strsql.AppendLine(String.Format("ALTER TABLE TBINVO add C22 varchar(50) Null"))
                strsql.AppendLine(String.Format("ALTER TABLE TBINVO add C23 varchar(50) Null"))
                strsql.AppendLine(String.Format("ALTER TABLE TBINVO add C24 double Null"))
                strsql.AppendLine(String.Format("ALTER TABLE TBINVO add C25 int Null"))
        End Select
        ' AppendLine ends every statement with a line break, including the last one. Splitting on
        ' that break therefore gives one piece per statement, plus a trailing piece after the
        ' final break that holds no statement.
        strSQLGG = strsql.ToString
        sqlArray = strSQLGG.Split(vbCrLf)

        ' Example: six statements split into seven pieces, so UBound is 6 and N runs 0 to 5. All
        ' six run, and the trailing piece is skipped by the -1.
        For N = 0 To UBound(sqlArray) - 1
            ' The one command object is reused, and each pass overwrites CommandText, so
            ' statements run strictly one at a time in append order. An exception from any of them
            ' leaves the loop and skips fun_UpDBNo, which leaves the old number in TBA021.
            DB.objCmd.CommandText = sqlArray(N)
            DB.objCmd.ExecuteNonQuery()
        Next N
        strsql.Clear()
        ' The number is written last. Its Boolean result is dropped, because failure arrives as
        ' the error raised inside fun_UpDBNo.
        Call fun_UpDBNo(DB, bycNo)
    End Sub

    ''' <summary>
    ''' Sets C255 to 'B' in every TBA001WHM row, then changes C11 in eleven TBB011 tables and C18 in
    ''' five TBB010 tables to nullable 255-character text, and records bycNo.
    ''' </summary>
    Public Sub Update10505(ByRef DB As ClassDB, ByVal bycNo As String)
        Dim strsql As New System.Text.StringBuilder, N As Integer
        Dim strSQLGG As String
        Dim sqlArray() As String '建立陣列，目的方便除錯
        strsql.Clear()
        Select Case DB.PubDBType
            Case = "MSSQL"
                ' The UPDATE comes first and touches only C255, so none of the ALTERs after it
                ' depend on it.
                strsql.AppendLine(String.Format("Update TBA001WHM set C255='B'"))
                ' ALTER COLUMN redefines an existing column in place rather than adding one, so
                ' each of these tables must already have the named column or the statement throws
                ' and the run stops here.
                strsql.AppendLine("ALTER TABLE TBB011Q ALTER COLUMN C11 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011QGR ALTER COLUMN C11 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011L ALTER COLUMN C11 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011LGR ALTER COLUMN C11 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011TGR ALTER COLUMN C11 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011 ALTER COLUMN C11 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011GR ALTER COLUMN C11 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011R ALTER COLUMN C11 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011RGR ALTER COLUMN C11 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011D ALTER COLUMN C11 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011GRD ALTER COLUMN C11 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB010Q ALTER COLUMN C18 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB010L ALTER COLUMN C18 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB010T ALTER COLUMN C18 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB010 ALTER COLUMN C18 nvarchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB010D ALTER COLUMN C18 nvarchar(255) Null")
            Case Else
                strsql.AppendLine(String.Format("Update TBA001WHM set C255='B'"))
                strsql.AppendLine("ALTER TABLE TBB011Q ALTER COLUMN C11 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011QGR ALTER COLUMN C11 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011L ALTER COLUMN C11 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011LGR ALTER COLUMN C11 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011TGR ALTER COLUMN C11 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011 ALTER COLUMN C11 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011GR ALTER COLUMN C11 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011R ALTER COLUMN C11 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011RGR ALTER COLUMN C11 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011D ALTER COLUMN C11 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB011GRD ALTER COLUMN C11 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB010Q ALTER COLUMN C18 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB010L ALTER COLUMN C18 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB010T ALTER COLUMN C18 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB010 ALTER COLUMN C18 varchar(255) Null")
                strsql.AppendLine("ALTER TABLE TBB010D ALTER COLUMN C18 varchar(255) Null")
        End Select
        strSQLGG = strsql.ToString
        ' The joined text ends with a break after the last statement, which gives one trailing
        ' piece beyond the statements, as in Update10502.
        sqlArray = strSQLGG.Split(Environment.NewLine)

        ' Seventeen statements give UBound 17, so N runs 0 to 16 and the trailing piece is not
        ' sent to the database.
        For N = 0 To UBound(sqlArray) - 1
            DB.objCmd.CommandText = sqlArray(N)
            DB.objCmd.ExecuteNonQuery()
        Next N
        strsql.Clear()
        ' Runs only after all seventeen statements succeeded, so a partial run leaves the old
        ' number in TBA021.
        Call fun_UpDBNo(DB, bycNo)
    End Sub


    ''' <summary>
    ''' Adds ten nullable 255-character columns, C301 to C310, to TBA001WHM. It then sets all ten to
    ''' empty text in every existing row, so those rows hold '' instead of NULL, and records bycNo.
    ''' </summary>
    Public Sub Update10506(ByRef DB As ClassDB, ByVal bycNo As String)
        Dim strsql As New System.Text.StringBuilder, N As Integer
        Dim strSQLGG As String
        Dim sqlArray() As String '建立陣列，目的方便除錯
        strsql.Clear()
        Select Case DB.PubDBType
            Case = "MSSQL"
                strsql.AppendLine("ALTER TABLE TBA001WHM add C301 nvarchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C302 nvarchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C303 nvarchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C304 nvarchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C305 nvarchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C306 nvarchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C307 nvarchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C308 nvarchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C309 nvarchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C310 nvarchar(255) null")
                ' This UPDATE has to stay after the ten ALTERs, because it names the new columns
                ' and would fail if run before they exist. Rows inserted later that omit these
                ' columns still get NULL, since no default is declared.
                strsql.AppendLine("update TBA001WHM set C301='',C302='',C303='',C304='',C305='',C306='',C307='',C308='',C309='',C310=''")
            Case Else
                strsql.AppendLine("ALTER TABLE TBA001WHM add C301 varchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C302 varchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C303 varchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C304 varchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C305 varchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C306 varchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C307 varchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C308 varchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C309 varchar(255) null")
                strsql.AppendLine("ALTER TABLE TBA001WHM add C310 varchar(255) null")
                strsql.AppendLine("update TBA001WHM set C301='',C302='',C303='',C304='',C305='',C306='',C307='',C308='',C309='',C310=''")
        End Select
        strSQLGG = strsql.ToString
        sqlArray = strSQLGG.Split(Environment.NewLine)

        ' Eleven statements give UBound 11, so N runs 0 to 10.
        For N = 0 To UBound(sqlArray) - 1
            DB.objCmd.CommandText = sqlArray(N)
            DB.objCmd.ExecuteNonQuery()
        Next N
        ' Reached only if all eleven statements ran, so TBA021 shows the new number only when
        ' every TBA001WHM column is in place.
        Call fun_UpDBNo(DB, bycNo)
    End Sub


    ''' <summary>
    ''' Adds C25 to C28 (three numeric, one text) to TBB010Q, TBB010L, TBB010T, TBB010D and TBB010.
    ''' It adds C13 to C15 to TBA136 and C26 to C29, all numeric, to TBB011Q. Each table's ALTERs
    ''' are followed by an UPDATE that fills existing rows with 0 and empty text, and then bycNo is
    ''' recorded.
    ''' </summary>
    Public Sub Update10509(ByRef DB As ClassDB, ByVal bycNo As String)
        Dim strsql As New System.Text.StringBuilder, N As Integer
        Dim strSQLGG As String
        Dim sqlArray() As String '建立陣列，目的方便除錯
        strsql.Clear()
        Select Case DB.PubDBType
            Case = "MSSQL"
                ' Each table forms a group of ALTERs followed by its own UPDATE. That UPDATE names
                ' the columns just added, so it must not move above them.
                strsql.AppendLine("ALTER TABLE TBB010Q add C25 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010Q add C26 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010Q add C27 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010Q add C28 nvarchar(100) null")
                ' Existing rows get 0 and '' instead of NULL. Rows inserted later that omit these
                ' columns still get NULL, since no default is declared.
                strsql.AppendLine("update TBB010Q set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBB010L add C25 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010L add C26 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010L add C27 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010L add C28 nvarchar(100) null")
                strsql.AppendLine("update TBB010L set C25=0,C26=0,C27=0,C28=''")


                ' The blank source lines between groups add nothing to the builder, because only
                ' AppendLine calls put text and breaks into it. Spacing here cannot create empty
                ' statements.
                strsql.AppendLine("ALTER TABLE TBB010T add C25 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010T add C26 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010T add C27 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010T add C28 nvarchar(100) null")
                strsql.AppendLine("update TBB010T set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBB010D add C25 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010D add C26 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010D add C27 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010D add C28 nvarchar(100) null")
                strsql.AppendLine("update TBB010D set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBB010 add C25 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010 add C26 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010 add C27 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010 add C28 nvarchar(100) null")
                strsql.AppendLine("update TBB010 set C25=0,C26=0,C27=0,C28=''")

                ' TBA136 uses narrower types than the TBB tables: C13 is fixed-width nchar(26),
                ' C14 is char(8), and C15 is decimal(10,2). C15 holds at most 99999999.99, while
                ' decimal(16,2) columns reach 14 integer digits.
                strsql.AppendLine("ALTER TABLE TBA136 add C13 nchar(26) null")
                strsql.AppendLine("ALTER TABLE TBA136 add C14 char(8) null")
                strsql.AppendLine("ALTER TABLE TBA136 add C15 decimal(10,2) null")
                strsql.AppendLine("update TBA136 set C13='',C14='',C15=0")

                strsql.AppendLine("ALTER TABLE TBB011Q add C26 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB011Q add C27 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB011Q add C28 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB011Q add C29 decimal(16,2) null")
                strsql.AppendLine("update TBB011Q set C26=0,C27=0,C28=0,C29=0")
            ' The other branch keeps the same tables, columns and UPDATEs. Every numeric column
            ' becomes double, so values are binary floating point rather than fixed at two
            ' decimals, and C13 is char(26) instead of nchar(26).
            Case Else
                strsql.AppendLine("ALTER TABLE TBB010Q add C25 double null")
                strsql.AppendLine("ALTER TABLE TBB010Q add C26 double null")
                strsql.AppendLine("ALTER TABLE TBB010Q add C27 double null")
                strsql.AppendLine("ALTER TABLE TBB010Q add C28 varchar(100) null")
                strsql.AppendLine("update TBB010Q set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBB010L add C25 double null")
                strsql.AppendLine("ALTER TABLE TBB010L add C26 double null")
                strsql.AppendLine("ALTER TABLE TBB010L add C27 double null")
                strsql.AppendLine("ALTER TABLE TBB010L add C28 varchar(100) null")
                strsql.AppendLine("update TBB010L set C25=0,C26=0,C27=0,C28=''")


                strsql.AppendLine("ALTER TABLE TBB010T add C25 double null")
                strsql.AppendLine("ALTER TABLE TBB010T add C26 double null")
                strsql.AppendLine("ALTER TABLE TBB010T add C27 double null")
                strsql.AppendLine("ALTER TABLE TBB010T add C28 varchar(100) null")
                strsql.AppendLine("update TBB010T set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBB010D add C25 double null")
                strsql.AppendLine("ALTER TABLE TBB010D add C26 double null")
                strsql.AppendLine("ALTER TABLE TBB010D add C27 double null")
                strsql.AppendLine("ALTER TABLE TBB010D add C28 varchar(100) null")
                strsql.AppendLine("update TBB010D set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBB010 add C25 double null")
                strsql.AppendLine("ALTER TABLE TBB010 add C26 double null")
                strsql.AppendLine("ALTER TABLE TBB010 add C27 double null")
                strsql.AppendLine("ALTER TABLE TBB010 add C28 varchar(100) null")
                strsql.AppendLine("update TBB010 set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBA136 add C13 char(26) null")
                strsql.AppendLine("ALTER TABLE TBA136 add C14 char(8) null")
                strsql.AppendLine("ALTER TABLE TBA136 add C15 double null")
                strsql.AppendLine("update TBA136 set C13='',C14='',C15=0")

                strsql.AppendLine("ALTER TABLE TBB011Q add C26 double null")
                strsql.AppendLine("ALTER TABLE TBB011Q add C27 double null")
                strsql.AppendLine("ALTER TABLE TBB011Q add C28 double null")
                strsql.AppendLine("ALTER TABLE TBB011Q add C29 double null")
                strsql.AppendLine("update TBB011Q set C26=0,C27=0,C28=0,C29=0")
        End Select
        ' The text holds 34 statements: five TBB010 groups of five, four for TBA136 and five for
        ' TBB011Q.
        strSQLGG = strsql.ToString
        sqlArray = strSQLGG.Split(Environment.NewLine)

        ' With 34 statements UBound is 34, so N runs 0 to 33 and the empty trailing piece after
        ' the last break is skipped.
        For N = 0 To UBound(sqlArray) - 1
            DB.objCmd.CommandText = sqlArray(N)
            DB.objCmd.ExecuteNonQuery()
        Next N
        strsql.Clear()
        ' Runs only when all 34 statements succeeded. If an ALTER throws partway, the number in
        ' TBA021 stays unchanged, even though earlier statements may already have run.
        Call fun_UpDBNo(DB, bycNo)
    End Sub


    ''' <summary>
    ''' Builds the same 34-statement list as Update10509 in both branches, runs it the same way and
    ''' ends with the same number write. Running both against one database makes the second stop at
    ''' its first ALTER, because adding a column that already exists raises an error.
    ''' </summary>
    Public Sub Update10509_TEST(ByRef DB As ClassDB, ByVal bycNo As String)
        Dim strsql As New System.Text.StringBuilder, N As Integer
        Dim strSQLGG As String
        Dim sqlArray() As String '建立陣列，目的方便除錯
        strsql.Clear()
        ' Same branch rule as the other methods: only "MSSQL" gets nvarchar and decimal, and every
        ' other PubDBType value gets varchar and double.
        Select Case DB.PubDBType
            Case = "MSSQL"
                strsql.AppendLine("ALTER TABLE TBB010Q add C25 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010Q add C26 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010Q add C27 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010Q add C28 nvarchar(100) null")
                strsql.AppendLine("update TBB010Q set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBB010L add C25 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010L add C26 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010L add C27 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010L add C28 nvarchar(100) null")
                strsql.AppendLine("update TBB010L set C25=0,C26=0,C27=0,C28=''")


                strsql.AppendLine("ALTER TABLE TBB010T add C25 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010T add C26 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010T add C27 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010T add C28 nvarchar(100) null")
                strsql.AppendLine("update TBB010T set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBB010D add C25 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010D add C26 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010D add C27 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010D add C28 nvarchar(100) null")
                strsql.AppendLine("update TBB010D set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBB010 add C25 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010 add C26 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010 add C27 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB010 add C28 nvarchar(100) null")
                strsql.AppendLine("update TBB010 set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBA136 add C13 nchar(26) null")
                strsql.AppendLine("ALTER TABLE TBA136 add C14 char(8) null")
                strsql.AppendLine("ALTER TABLE TBA136 add C15 decimal(10,2) null")
                strsql.AppendLine("update TBA136 set C13='',C14='',C15=0")

                ' TBB011Q gets C26 to C29 rather than C25 to C28, so its numbering starts one
                ' higher than the TBB010 tables' new columns.
                strsql.AppendLine("ALTER TABLE TBB011Q add C26 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB011Q add C27 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB011Q add C28 decimal(16,2) null")
                strsql.AppendLine("ALTER TABLE TBB011Q add C29 decimal(16,2) null")
                strsql.AppendLine("update TBB011Q set C26=0,C27=0,C28=0,C29=0")
            Case Else
                strsql.AppendLine("ALTER TABLE TBB010Q add C25 double null")
                strsql.AppendLine("ALTER TABLE TBB010Q add C26 double null")
                strsql.AppendLine("ALTER TABLE TBB010Q add C27 double null")
                strsql.AppendLine("ALTER TABLE TBB010Q add C28 varchar(100) null")
                strsql.AppendLine("update TBB010Q set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBB010L add C25 double null")
                strsql.AppendLine("ALTER TABLE TBB010L add C26 double null")
                strsql.AppendLine("ALTER TABLE TBB010L add C27 double null")
                strsql.AppendLine("ALTER TABLE TBB010L add C28 varchar(100) null")
                strsql.AppendLine("update TBB010L set C25=0,C26=0,C27=0,C28=''")


                strsql.AppendLine("ALTER TABLE TBB010T add C25 double null")
                strsql.AppendLine("ALTER TABLE TBB010T add C26 double null")
                strsql.AppendLine("ALTER TABLE TBB010T add C27 double null")
                strsql.AppendLine("ALTER TABLE TBB010T add C28 varchar(100) null")
                strsql.AppendLine("update TBB010T set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBB010D add C25 double null")
                strsql.AppendLine("ALTER TABLE TBB010D add C26 double null")
                strsql.AppendLine("ALTER TABLE TBB010D add C27 double null")
                strsql.AppendLine("ALTER TABLE TBB010D add C28 varchar(100) null")
                strsql.AppendLine("update TBB010D set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBB010 add C25 double null")
                strsql.AppendLine("ALTER TABLE TBB010 add C26 double null")
                strsql.AppendLine("ALTER TABLE TBB010 add C27 double null")
                strsql.AppendLine("ALTER TABLE TBB010 add C28 varchar(100) null")
                strsql.AppendLine("update TBB010 set C25=0,C26=0,C27=0,C28=''")

                strsql.AppendLine("ALTER TABLE TBA136 add C13 char(26) null")
                strsql.AppendLine("ALTER TABLE TBA136 add C14 char(8) null")
                strsql.AppendLine("ALTER TABLE TBA136 add C15 double null")
                strsql.AppendLine("update TBA136 set C13='',C14='',C15=0")

                strsql.AppendLine("ALTER TABLE TBB011Q add C26 double null")
                strsql.AppendLine("ALTER TABLE TBB011Q add C27 double null")
                strsql.AppendLine("ALTER TABLE TBB011Q add C28 double null")
                strsql.AppendLine("ALTER TABLE TBB011Q add C29 double null")
                strsql.AppendLine("update TBB011Q set C26=0,C27=0,C28=0,C29=0")
        End Select
        strSQLGG = strsql.ToString
        sqlArray = strSQLGG.Split(Environment.NewLine)

        ' Same bounds as Update10509: N runs 0 to 33 and skips the piece after the final break.
        For N = 0 To UBound(sqlArray) - 1
            DB.objCmd.CommandText = sqlArray(N)
            DB.objCmd.ExecuteNonQuery()
        Next N
        strsql.Clear()
        ' Writes bycNo last, so the stored number moves only when every statement above finished
        ' without throwing.
        Call fun_UpDBNo(DB, bycNo)
    End Sub


End Class
