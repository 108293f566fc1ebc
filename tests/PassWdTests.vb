''' <summary>
''' LanbeLor.PassWd: generated daily/weekly/monthly passwords and the Encrypt/Decrypt pairs.
''' Expected passwords are worked by hand: the user and date give a 4-character seed (month as
''' one hex-like digit, 4th letter of the user, last digit of the year, 1st letter), Encrypt turns
''' it into 8 hex digits, and the day/week/month mask maps each digit into 0-9/A-Z.
''' </summary>
Public Class PassWdTests
    Private ReadOnly Pw As New LanbeLor.PassWd

    ' 10 Mar 2026, user "bob": seed "3B6B", encrypted "61716834".
    <Fact>
    Public Sub GeneratesTheDailyWeeklyAndMonthlyPasswords()
        Dim D As New Date(2026, 3, 10)
        Assert.Equal("SX7ZWW39", Pw.GenDailyPass(D, "bob"))
        Assert.Equal("6375AC7C", Pw.GenWeeklyPass(D, "bob"))
        Assert.Equal("KKUMJSS3", Pw.GenMonthlyPass(D, "bob"))
    End Sub

    <Fact>
    Public Sub PasswordsChangeWithTheirPeriodOnly()
        Dim Tue As New Date(2026, 3, 10)
        ' Same week (Sun 8 .. Sat 14 March) and same month.
        Assert.NotEqual(Pw.GenDailyPass(Tue, "bob"), Pw.GenDailyPass(Tue.AddDays(1), "bob"))
        Assert.Equal(Pw.GenWeeklyPass(Tue, "bob"), Pw.GenWeeklyPass(New Date(2026, 3, 14), "bob"))
        Assert.NotEqual(Pw.GenWeeklyPass(Tue, "bob"), Pw.GenWeeklyPass(New Date(2026, 3, 15), "bob"))
        ' Weeks 12 and 13 of the year (Sun 15 .. Sat 21 and Sun 22 .. Sat 28 March).
        Assert.NotEqual(Pw.GenWeeklyPass(New Date(2026, 3, 17), "bob"), Pw.GenWeeklyPass(New Date(2026, 3, 24), "bob"))
        Assert.Equal(Pw.GenMonthlyPass(Tue, "bob"), Pw.GenMonthlyPass(New Date(2026, 3, 31), "bob"))
        Assert.NotEqual(Pw.GenMonthlyPass(Tue, "bob"), Pw.GenMonthlyPass(New Date(2026, 4, 1), "bob"))
    End Sub

    <Fact>
    Public Sub UserIsCaseInsensitiveAndDefaultKeyMatchesTheKeyedForm()
        Dim D As New Date(2026, 11, 5)
        Dim Daily As String = Pw.GenDailyPass(D, "Trader")
        Assert.Matches("^[0-9A-Z]{8}$", Daily)
        Assert.Equal(Daily, Pw.GenDailyPass(D, "TRADER"))
        Assert.Equal(Daily, Pw.GenDailyPass(D, "trader", "R3^v+#Zg"))
        Assert.Equal(Pw.GenWeeklyPass(D, "trader"), Pw.GenWeeklyPass(D, "trader", "R3^v+#Zg"))
        Assert.Equal(Pw.GenMonthlyPass(D, "trader"), Pw.GenMonthlyPass(D, "trader", "R3^v+#Zg"))
        Assert.NotEqual(Daily, Pw.GenDailyPass(D, "trader", "other key"))
    End Sub

    ' Each character is XORed with the key character at its place and written as two hex digits:
    ' "A" (41) xor "R" (52) = 13; with key "k" (6B): "A" gives 2A and "B" (42) gives 29.
    <Fact>
    Public Sub EncryptWritesTheXorAsHex()
        Assert.Equal("13", Pw.Encrypt("A"))
        Assert.Equal("2A29", Pw.Encrypt("AB", "k"))
    End Sub

    ' Strings longer than the key make it repeat.
    <Theory>
    <InlineData("abc123")>
    <InlineData("a password longer than any key")>
    Public Sub DecryptUndoesEncryptForBothKeyForms(ByVal Plain As String)
        Assert.Equal(Plain, Pw.Decrypt(Pw.Encrypt(Plain)))
        Assert.Equal(Plain, Pw.Decrypt(Pw.Encrypt(Plain, "k3y"), "k3y"))
        Dim Super As String = Pw.SuperEncrypt(Plain, "k3y")
        Assert.Equal(Plain.Length * 2, Super.Length)
        Assert.Equal(Plain, Pw.SuperDecrypt(Super, "k3y"))
    End Sub
End Class
