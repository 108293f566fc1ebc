''' <summary>
''' Checks SignIn's parameter file and its logon. ReadParm1 loads the comma-separated line into the
''' mode buttons, the user box and the main form's sequence, which it advances. WriteParm1 writes
''' the current mode letter back. The logon test gets its data folder from WriteData and uses Pump
''' to let UI messages run. The shared collection keeps these tests from running alongside
''' TradeSummTests.
''' </summary>
<Collection("GFData")>
Public Class SignInTests
    Private ReadOnly ParmFile As String = Path.Combine(Microsoft.VisualBasic.FileIO.SpecialDirectories.CurrentUserApplicationData, "parms1.txt")

    <Theory>
    <InlineData("007", "008")>
    <InlineData("999", "000")>
    Public Sub ParmsCarryModeUserAndSequence(ByVal LastSeq As String, ByVal NextSeq As String)
        File.WriteAllText(ParmFile, "1,S,bob,OLDPASSSPACE,OLDACCTSPACE," & LastSeq & vbCrLf)
        Dim SI As New SignIn
        Try
            SI.ReadParm1()
            Assert.True(SI.RBsimul.Checked)
            Assert.False(SI.RBlive.Checked)
            Assert.Equal("bob", SI.TxtUser.Text)
            Assert.Equal(NextSeq, SI.Mn.PgmSeq)
            ' Checking the API button makes WriteParm1 write A where S was read, and it keeps the
            ' other fields.
            SI.RBAPI.Checked = True
            SI.WriteParm1()
            Assert.Equal({"1,A,bob,OLDPASSSPACE,OLDACCTSPACE," & NextSeq}, File.ReadAllLines(ParmFile))
        Finally
            SI.Mn.GFXFace.Dispose()
            SI.Dispose()
            File.Delete(ParmFile)
        End Try
    End Sub

    ''' <summary>
    ''' The first run has no parms1.txt; a wrong password shows its reason; the right one fades the
    ''' sign-in out, shows the main window with the user's accounts and saves the parameters.
    ''' </summary>
    <Fact>
    Public Sub WrongPasswordShowsReasonThenLogonOpensMainWindow()
        File.Delete(ParmFile)
        ' Empty orders and ticks still write the user files, so demo/demo123 is the only valid
        ' logon.
        WriteData(New String() {}, New String() {})
        Dim SI As New SignIn
        Dim Mn As MainForm = SI.Mn
        Try
            SI.Show()
            SI.RBsimul.Checked = True
            SI.TxtUser.Text = "demo"
            SI.TxtPass.Text = "demo12"
            SI.Btnlog.PerformClick()
            ' Pump waits up to ten seconds for the rejection to reach the label.
            Pump(Function() SI.LblMisc1.Text = "Invalid User or Password")
            Assert.Equal("Invalid User or Password", SI.LblMisc1.Text)
            Assert.False(Mn.InSession)

            SI.TxtPass.Text = "demo123"
            SI.Btnlog.PerformClick()
            Pump(Function() SI.IsDisposed)
            Assert.True(SI.IsDisposed)
            Assert.True(Mn.Visible)
            Assert.Equal({"ACC1", "ACC2"}, Mn.CBAccount.Items.Cast(Of Object).Select(Function(A) A.ToString))
            Assert.Equal("ACC1", Mn.GFAccount.ToString)
            ' With no file to read on this first run, the saved sequence starts at 000.
            Assert.Equal({"1,S,demo,OLDPASSSPACE,OLDACCTSPACE,000"}, File.ReadAllLines(ParmFile))
        Finally
            Mn.Close()
            File.Delete(ParmFile)
        End Try
    End Sub
End Class
