Imports System.Diagnostics
Imports System.IO
Imports System.Net

' The web services (TinyURL, Mitake SMS) against the stand-in in stubs/WebServices. Mono reads
' application settings from the entry program's .config (here the test host's), so the fixture points
' the two settings at the stand-in as a front end's .config would.
Public Class WebServicesFixture
    Implements IDisposable
    ''' <summary>
    ''' The child process that serves both web services. It is killed when the fixture is disposed.
    ''' </summary>
    Public ReadOnly Server As Process

    Public Sub New()
        ' Binding port 0 lets the system pick a free port. The listener is stopped at once so that
        ' the child process can bind the same port.
        Dim free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        ' Reaches the assembly's generated settings class by name and takes its shared Default
        ' instance. Its indexer changes the two base addresses in memory, and the Bfun calls made
        ' in this process then use them.
        Dim settings = CType(GetType(Bfun).Assembly.GetType("DrareLix.My.MySettings").GetProperty("Default").GetValue(Nothing), System.Configuration.ApplicationSettingsBase)
        settings("TinyUrlBase") = "http://127.0.0.1:" & port & "/"
        settings("MitakeSmsBase") = "http://127.0.0.1:" & port & "/"
        ' The executable is expected in the test binaries' folder.
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Stub.WebServices.exe")
        ' When the Mono.Runtime type exists, the executable is run through mono with its path as
        ' the first argument; otherwise it is started directly. The port and the shop01=pw01
        ' account follow, and the SMS test logs in with that account.
        Dim psi As New ProcessStartInfo(If(Type.GetType("Mono.Runtime") Is Nothing, exe, "mono"),
                                        If(Type.GetType("Mono.Runtime") Is Nothing, "", """" & exe & """ ") & port & " shop01=pw01")
        psi.UseShellExecute = False
        ' Standard output is redirected so the constructor can block on the server's first line,
        ' so no test calls the server before it is listening.
        psi.RedirectStandardOutput = True
        Server = Process.Start(psi)
        Server.StandardOutput.ReadLine()   ' "listening ..."
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Waiting for the exit makes sure the port is released before the fixture is gone.
        Server.Kill()
        Server.WaitForExit()
    End Sub
End Class

''' <summary>
''' xUnit creates one WebServicesFixture for all tests in this class and disposes it after the last
''' test.
''' </summary>
Public Class BfunServiceTests
    Implements IClassFixture(Of WebServicesFixture)

    ''' <summary>
    ''' The parameter is not used; asking for it is what makes xUnit start the server first.
    ''' </summary>
    Public Sub New(fixture As WebServicesFixture)
    End Sub

    <Fact>
    Public Sub TinyUrl_ShortensAndRemembers()
        Dim b As New Bfun, short1 As String = "", short2 As String = "", again As String = ""
        ' The URL contains a query string with & and a Chinese character.
        Assert.True(b.fun_tinyUrl("https://shop.example/item?id=7&c=紅", short1))
        Assert.True(b.fun_tinyUrl("https://shop.example/item?id=8", short2))
        ' Shortening the same URL again returns the same short link, while a different URL returns
        ' a different one.
        Assert.True(b.fun_tinyUrl("https://shop.example/item?id=7&c=紅", again))
        Assert.Contains("tinyurl", short1) : Assert.NotEqual(short1, short2) : Assert.Equal(short1, again)
        ' A blank URL fails and clears the output argument.
        Assert.False(b.fun_tinyUrl("  ", short1))
        Assert.Equal("", short1)
        ' The order variant builds its own link from the company value and the order number.
        Assert.True(b.fun_tinyUrl_OrderSelect("EZ01|A", "SO0001", short1))
        Assert.Contains("tinyurl", short1)
        Assert.NotEqual(short1, short2)
    End Sub

    <Fact>
    Public Sub MitakeSms_SendsAndReportsGatewayCodes()
        Dim b As New Bfun, id1 As String = "", id2 As String = "", code As String = "", msg As String = ""
        ' No connection is passed. The account matches the one the fixture started the server
        ' with, and gateway code "1" marks an accepted message.
        Assert.True(b.fun_get_Http_MitakeAPI(Nothing, "shop01", "pw01", "0912345678", "訂單 SO0001 已出貨", id1, code, msg), msg)
        Assert.Equal("1", code)
        Assert.True(b.fun_get_Http_MitakeAPI(Nothing, "shop01", "pw01", "0987654321", "Thanks", id2, code, msg))
        Assert.NotEqual("", id1) : Assert.NotEqual(id1, id2)
        ' A malformed phone number fails with a message and code "xx".
        Assert.False(b.fun_get_Http_MitakeAPI(Nothing, "shop01", "pw01", "12345", "Thanks", id1, code, msg))
        Assert.Equal("無效的手機號碼", msg) : Assert.Equal("xx", code)
        ' A wrong password fails with a generic send-failed message.
        Assert.False(b.fun_get_Http_MitakeAPI(Nothing, "shop01", "wrong", "0912345678", "Thanks", id1, code, msg))
        Assert.Equal("傳送失敗", msg)
        ' A blank message body gets its own error message.
        Assert.False(b.fun_get_Http_MitakeAPI(Nothing, "shop01", "pw01", "0912345678", " ", id1, code, msg))
        Assert.Equal("簡訊內容有錯誤", msg)
    End Sub
End Class
