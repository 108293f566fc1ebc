''' <summary>
''' Logger: timestamped lines in a weekly (or monthly) rotating file in the folder it is given.
''' </summary>
Public Class LoggerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty folder, and
    ''' Dispose deletes it recursively even if the test fails.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "LoggerTests_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Indexed by Now.DayOfWeek, which counts Sunday as 0, so the order must stay Sunday-first to
    ''' match the weekday file name.
    ''' </summary>
    Private Shared ReadOnly DayNames() As String = {"Sun", "Mon", "Tue", "Wed", "Thu", "Fri", "Sat"}

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ' The non-empty lines of a log file (each entry is followed by an empty line).
    Private Shared Function LogLines(ByVal FileName As String) As String()
        Return File.ReadAllLines(FileName).Where(Function(l) l <> "").ToArray()
    End Function

    Private Shared Function Stamp(ByVal Millisecs As Boolean) As String
        ' Matches the escaped short date, three spaces and a 1-2 digit hour, with an optional
        ' AM/PM suffix so both 12- and 24-hour cultures pass; with Millisecs it also requires
        ' three digits after a dot, as in 9:05:07.123 PM.
        Return Regex.Escape(Now.ToShortDateString()) & "   \d{1,2}:\d\d:\d\d" & If(Millisecs, "\.\d{3}", "") & "( [AP]M)?"
    End Function

    <Fact>
    Public Sub WritesTimestampedLinesIntoTheWeekdayFile()
        Dim Lg As New Logger.Logger(Dir)
        Lg.logger("first entry")
        Lg.logger("second entry")

        ' On a Tuesday this is TueLog.TXT.
        Dim FileName As String = Path.Combine(Dir, DayNames(Now.DayOfWeek) & "Log.TXT")
        Assert.True(File.Exists(FileName), FileName)
        Dim Lines() As String = LogLines(FileName)
        ' The creation header plus the two entries.
        Assert.Equal(3, Lines.Length)
        Assert.Matches("^" & Stamp(False) & " New Log Created$", Lines(0))
        Assert.Matches("^" & Stamp(False) & " -- first entry$", Lines(1))
        Assert.Matches("^" & Stamp(False) & " -- second entry$", Lines(2))
    End Sub

    <Fact>
    Public Sub NamedCsvLogUsesCommaAndMilliseconds()
        ' The name prefixes the weekday file, the extension becomes .CSV, fields are joined by a
        ' comma instead of " -- ", and True adds milliseconds to the stamp.
        Dim Lg As New Logger.Logger(Dir, "Trades", Logger.Logger.FileType.CSV, Logger.Logger.Delimiter.CSV, True)
        Lg.logger("ES,1,4500.25")

        Dim Lines() As String = LogLines(Path.Combine(Dir, "Trades" & DayNames(Now.DayOfWeek) & "Log.CSV"))
        Assert.Matches("^" & Stamp(True) & ",New Log Created$", Lines(0))
        Assert.Matches("^" & Stamp(True) & ",ES,1,4500.25$", Lines(1))
    End Sub

    <Fact>
    Public Sub MonthPeriodRotatesByDayOfMonth()
        Dim Lg As New Logger.Logger(Dir, Logger.Logger.LogPeriod.Month)
        Lg.logger("monthly")

        ' On the 10th this is "Log 10.TXT"; Lines(1) skips the creation header.
        Dim Lines() As String = LogLines(Path.Combine(Dir, "Log " & Now.Day & ".TXT"))
        Assert.Matches("^" & Stamp(False) & " -- monthly$", Lines(1))
    End Sub

    ' A weekday file left from an earlier week is emptied and restarted; one from today is appended to.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub FileFromEarlierCycleIsRecreatedTodaysIsKept(ByVal FromEarlierCycle As Boolean)
        Dim FileName As String = Path.Combine(Dir, DayNames(Now.DayOfWeek) & "Log.TXT")
        ' Only the header date differs between the two cases.
        Dim FirstDate As String = If(FromEarlierCycle, New Date(2000, 1, 3).ToShortDateString(), Now.ToShortDateString())
        File.WriteAllLines(FileName, {FirstDate & "   10:00:00 New Log Created", "old entry"})

        Dim Lg As New Logger.Logger(Dir)
        Lg.logger("new entry")

        Dim Lines() As String = LogLines(FileName)
        If FromEarlierCycle Then
            ' The old entry is gone, leaving the ReCreated header and the new entry.
            Assert.Equal(2, Lines.Length)
            Assert.Matches("^" & Stamp(False) & " New Log ReCreated$", Lines(0))
        Else
            Assert.Equal(3, Lines.Length)
            ' The original header stays at Lines(0) and the new entry follows the old one.
            Assert.Equal("old entry", Lines(1))
        End If
        Assert.Matches(" -- new entry$", Lines(Lines.Length - 1))
    End Sub
End Class
