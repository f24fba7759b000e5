' Opens the company database named on the command line (OLE DB connection string), prints a few of the
' settings ClassDB loads and the next customer and sales document numbers, and closes. A second argument
' names a SQL file (src/Schema.sql for a new database) that is run first.
Module Program
    Function Main(args As String()) As Integer
        Dim DB As New ClassDB(args(0))
        Dim msg As String = ""
        If Not DB.Open(msg) Then
            Console.WriteLine("Open failed: " & msg)
            Return 1
        End If
        If args.Length > 1 Then
            DB.objCmd.CommandText = IO.File.ReadAllText(args(1))
            DB.objCmd.ExecuteNonQuery()
        End If
        Console.WriteLine("intRound      " & DB.intRound)
        Console.WriteLine("intRound_金額 " & DB.intRound_金額)
        Console.WriteLine("PuC36         " & DB.PuC36)
        Console.WriteLine("PuC730        " & DB.PuC730)
        Dim no As String = ""
        If DB.Get_CuestNumber(DB, no, msg) Then Console.WriteLine("next customer " & no) Else Console.WriteLine(msg)
        If DB.Get_NumberMY(DB, "TBB009", "A01", no, msg) Then Console.WriteLine("next TBB009  " & no) Else Console.WriteLine(msg)
        DB.Close()
        Return 0
    End Function
End Module
