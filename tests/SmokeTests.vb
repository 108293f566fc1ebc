Public Class SmokeTests
    <Fact>
    Public Sub PassWdRoundTrip()
        Dim Pw As New LanbeLor.PassWd
        Assert.Equal("abc123", Pw.Decrypt(Pw.Encrypt("abc123")))
    End Sub
End Class
