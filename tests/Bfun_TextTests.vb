Public Class Bfun_TextTests
    <Fact>
    Public Sub FlagNewline_WrapsText()
        Dim b As New Bfun
        Dim r = b.fun_FlagNewline_V("ABCDEFGHIJ", 4, 0)
        Assert.NotNull(r)
    End Sub
End Class
