Imports System.IO

''' <summary>Test databases on the SQL Server stand-in (stubs/SqlServer/pgserver.sh prints DRARELIX_DB).</summary>
Public Module TestDb
    Public ReadOnly Property Server As String =
        If(Environment.GetEnvironmentVariable("DRARELIX_DB"), "Provider=SQLOLEDB;Data Source=127.0.0.1,5433;Initial Catalog=postgres;User ID=postgres;Password=")

    ''' <summary>A new database loaded from src/Schema.sql; gives its connection string.</summary>
    Public Function NewDatabase() As String
        Dim name = "t" & Guid.NewGuid().ToString("N")
        Exec(Server, "CREATE DATABASE " & name)
        Dim cs = System.Text.RegularExpressions.Regex.Replace(Server, "Initial Catalog=[^;]*", "Initial Catalog=" & name)
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "src", "Schema.sql"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Exec(cs, File.ReadAllText(Path.Combine(dir, "src", "Schema.sql")))
        Return cs
    End Function

    ''' <summary>An opened ClassDB; the test fails with Open's message otherwise.</summary>
    Public Function Open(cs As String) As ClassDB
        Dim db As New ClassDB(cs)
        Dim msg As String = ""
        Assert.True(db.Open(msg), msg)
        Return db
    End Function

    Private Sub Exec(cs As String, sql As String)
        Using cn As New OleDbConnection With {.ConnectionString = cs}
            cn.Open()
            Dim cmd As New OleDbCommand With {.Connection = cn, .CommandText = sql}
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
