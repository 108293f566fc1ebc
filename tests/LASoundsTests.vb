''' <summary>
''' LASounds through stubs/winmm (libwinmm.so beside the tests), which logs each sound it is asked
''' to play to WINMM_PLAYLOG as "path 0xFLAGS". Relative names resolve in the current directory.
''' </summary>
Public Class LASoundsTests
    Implements IDisposable
    Private ReadOnly LogFile As String = Path.GetTempFileName()
    Private ReadOnly S As New LASounds.LASounds

    ' Mono keeps Environment.SetEnvironmentVariable to itself; the stub reads the C environment.
    Private Declare Ansi Function setenv Lib "libc" (ByVal Name As String, ByVal Value As String, ByVal Overwrite As Integer) As Integer

    Public Sub New()
        setenv("WINMM_PLAYLOG", LogFile, 1)
        Directory.CreateDirectory("sounds")
        File.WriteAllText(Path.Combine("sounds", "beep.wav"), "")
        Directory.CreateDirectory("alerts")
        File.WriteAllText(Path.Combine("alerts", "chime.wav"), "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(LogFile)
    End Sub

    ' The alerts play on their own threads: the log lines once there are Count of them, or after 5 s.
    Private Function WaitLog(ByVal Count As Integer) As String()
        Dim Until As Date = Now.AddSeconds(5)
        Dim Lines() As String
        Do
            Lines = File.ReadAllLines(LogFile)
            If Lines.Length >= Count Or Now > Until Then Return Lines
            Threading.Thread.Sleep(20)
        Loop
    End Function

    <Fact>
    Public Sub AlertPlaysTheFileFromTheSoundsFolder()
        S.AudibleAlert("beep.wav", 0)
        ' SND_ASYNC (&H1) Or SND_FILENAME (&H20000)
        Assert.Equal({"sounds/beep.wav 0x20001"}, WaitLog(1))
    End Sub

    <Fact>
    Public Sub NameWithBackslashIsPassedAsGiven()
        S.AudibleAlert("alerts\chime.wav", 0)
        Assert.Equal({"alerts/chime.wav 0x20001"}, WaitLog(1))
    End Sub

    <Fact>
    Public Sub StopSoundsPlaysNothing()
        Dim i As Integer
        S.StopSounds = True
        For i = 1 To 3
            S.AudibleAlert("beep.wav", 0)
        Next
        Threading.Thread.Sleep(500)
        Assert.Empty(File.ReadAllLines(LogFile))
        ' The muted alerts hold no place: once StopSounds is off, an alert plays.
        S.StopSounds = False
        S.AudibleAlert("beep.wav", 0)
        Assert.Single(WaitLog(1))
    End Sub

    <Fact>
    Public Sub TwoQuickAlertsEachPlayTheirOwnFile()
        S.AudibleAlert("beep.wav", 0)
        S.AudibleAlert("alerts\chime.wav", 0)
        Dim Lines() As String = WaitLog(2)
        Array.Sort(Lines)
        Assert.Equal({"alerts/chime.wav 0x20001", "sounds/beep.wav 0x20001"}, Lines)
    End Sub

    <Fact>
    Public Sub SecondAlertWaitsForTheFirstOnesDelay()
        S.AudibleAlert("beep.wav", 1000)
        WaitLog(1)
        Dim T0 As Date = Now
        S.AudibleAlert("alerts\chime.wav", 0)
        Dim Lines() As String = WaitLog(2)
        Assert.True((Now - T0).TotalMilliseconds >= 900)
        Assert.Equal("alerts/chime.wav 0x20001", Lines(1))
    End Sub

    <Fact>
    Public Sub FourthAlertWhileThreePendingIsDropped()
        Dim i As Integer
        For i = 1 To 4
            S.AudibleAlert("beep.wav", 300)
        Next
        WaitLog(3)
        Threading.Thread.Sleep(1000)
        Assert.Equal(3, File.ReadAllLines(LogFile).Length)
        ' Once the three are over, alerts play again.
        S.AudibleAlert("beep.wav", 0)
        Assert.Equal(4, WaitLog(4).Length)
    End Sub

    <Fact>
    Public Sub AlertsWhosePauseFailsGiveBackTheirPlaces()
        Dim i As Integer
        For i = 1 To 3
            S.AudibleAlert("beep.wav", -5)
        Next
        WaitLog(3)
        Threading.Thread.Sleep(500)
        S.AudibleAlert("beep.wav", 0)
        Assert.Equal(4, WaitLog(4).Length)
    End Sub
End Class
