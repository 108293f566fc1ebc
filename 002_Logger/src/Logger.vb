' Appends timestamped lines to a rotating log file, with writes from every process serialized by
' one machine-wide named mutex. Each logger call takes the mutex, and on the first call of a
' calendar day openlog picks the file. With the week period the file is named by weekday; with the
' month period it is named by day of month. openlog also truncates the file when its first line
' carries another date. The line is then echoed to the console, prefixed with the timestamp and
' delimiter, and appended. The constructors only set fields and build the mutex; logfile and
' LogDate are shared between logger and openlog.
Imports System.Threading
Imports System.Threading.Thread
Imports System.Security.Permissions
Imports System.IO


Public Class Logger
    Dim logrequestInitialOwnership As Boolean = True
    Dim logmutexWasCreated As Boolean
    Dim logmutex As Mutex
    Dim LogDate As DateTime
    Dim logfile As String
    Dim LBIdx As Integer = 0
    Dim TgtLB As ListBox
    Dim Path As String
    Dim fileName As String
    Enum FileType
        TXT
        CSV
    End Enum
    Enum LogPeriod
        Week
        Month
    End Enum
    Enum Delimiter
        NONE
        CSV
    End Enum
    ''' <summary>
    ''' Only the constructor taking a log name sets _fileType and _delimiter; the others leave them
    ''' at TXT and NONE and leave fileName Nothing, which concatenates as an empty prefix.
    ''' </summary>
    Private _fileType As FileType, _logPeriod As LogPeriod, _Millisecs As Boolean, _delimiter As Delimiter

    Public Sub New(ByVal OrigPath As String, Optional ByVal Millisecs As Boolean = False)
        Path = OrigPath
        _logPeriod = LogPeriod.Week
        _Millisecs = Millisecs
        InitMutex()
    End Sub

    Public Sub New(ByVal OrigPath As String, ByVal logName As String, ByVal fileType As FileType, ByVal delimiter As Delimiter, Optional ByVal Millisecs As Boolean = False)
        Path = OrigPath
        fileName = logName
        _fileType = fileType
        _delimiter = delimiter
        _logPeriod = LogPeriod.Week
        _Millisecs = Millisecs
        InitMutex()
    End Sub

    Public Sub New(ByVal OrigPath As String, ByVal LogPeriod As LogPeriod, Optional ByVal Millisecs As Boolean = False)
        Path = OrigPath
        _logPeriod = LogPeriod
        _Millisecs = Millisecs
        InitMutex()
    End Sub
    ''' <summary>
    ''' Opens or creates the named mutex that all Logger instances share, whatever process or
    ''' account they run under.
    ''' </summary>
    Private Sub InitMutex()
        ' Grants access to Everyone so that processes running under other accounts can open and
        ' wait on the same mutex, but denies them rewriting its access rules.
        Dim LogMutexSecurity As New System.Security.AccessControl.MutexSecurity
        Dim LogMutexAccessRule As System.Security.AccessControl.MutexAccessRule = New System.Security.AccessControl.MutexAccessRule _
            ("Everyone", System.Security.AccessControl.MutexRights.Modify _
            Or System.Security.AccessControl.MutexRights.Synchronize, System.Security.AccessControl.AccessControlType.Allow)
        LogMutexSecurity.AddAccessRule(LogMutexAccessRule)
        LogMutexAccessRule = New System.Security.AccessControl.MutexAccessRule("Everyone", System.Security.AccessControl.MutexRights.ChangePermissions, _
            System.Security.AccessControl.AccessControlType.Deny)
        LogMutexSecurity.AddAccessRule(LogMutexAccessRule)
        LogMutexAccessRule = New System.Security.AccessControl.MutexAccessRule("Everyone", System.Security.AccessControl.MutexRights.ReadPermissions, _
            System.Security.AccessControl.AccessControlType.Allow)
        LogMutexSecurity.AddAccessRule(LogMutexAccessRule)
        logmutex = New Mutex(logrequestInitialOwnership, "Global\LALogMutex3", logmutexWasCreated, LogMutexSecurity)
        ' Ownership is granted only when this call creates the mutex, so the creator releases it
        ' at once; otherwise it would stay held one level deeper than logger's
        ' WaitOne/ReleaseMutex pairs.
        If logmutexWasCreated Then
            logmutex.ReleaseMutex()
        End If
    End Sub
    Sub logger(ByVal instring As String)
        Dim res As Integer
        Dim ln As String
        Dim timeS As String
        Try
            logmutex.WaitOne()
        Catch ex As AbandonedMutexException
            res = 2
        End Try
        Try
            ' LogDate starts at the DateTime default, so the first call always runs openlog; after
            ' that the file is chosen again once per calendar day.
            If Not LogDate.ToShortDateString = Now.ToShortDateString Then ' every day check if we should do a new log
                openlog()
                LogDate = Now
            End If
            ' Using closes the file even when a write fails.
            Using logfile1 As StreamWriter = File.AppendText(logfile)
                ln = instring & vbCrLf
                Console.WriteLine(ln)
                If Not _Millisecs Then
                    timeS = DateTime.Now.ToShortDateString() + "   " + DateTime.Now.ToLongTimeString
                Else
                    timeS = DateTime.Now.ToShortDateString() + "   " + DateTime.Now.ToString("HH:mm:ss.fff")
                End If
                ' The prefix starts with the same short date that openlog reads back from a file's
                ' first line.
                Select Case _delimiter
                    Case Delimiter.NONE
                        ln = timeS & " -- " & ln
                    Case Delimiter.CSV
                        ln = timeS & "," & ln
                End Select
                logfile1.WriteLine(ln)
            End Using
        Catch ex As Exception
            res = 2
        End Try
        ' Released outside the Try, so the mutex is given back even when the file write throws.
        logmutex.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Sets logfile for today and makes sure the file starts with a header stamped today. It must
    ''' run before the append in logger.
    ''' </summary>
    Private Sub openlog()
        Dim timeS As String
        Dim slogdate As String
        Dim Dow As String
        Dim Txt As String = ""
        Dim logreader As StreamReader
        Dim logwrite As StreamWriter
        ' CStr of a DayOfWeek gives its number, "0" for Sunday through "6" for Saturday.
        Dow = CStr(DateTime.Now.DayOfWeek)
        logfile = Path & "\"
        If _logPeriod = LogPeriod.Week Then
            Select Case Dow
                Case "0"
                    logfile &= fileName & "SunLog." + _fileType.ToString
                Case "1"
                    logfile &= fileName & "MonLog." + _fileType.ToString
                Case "2"
                    logfile &= fileName & "TueLog." + _fileType.ToString
                Case "3"
                    logfile &= fileName & "WedLog." + _fileType.ToString
                Case "4"
                    logfile &= fileName & "ThuLog." + _fileType.ToString
                Case "5"
                    logfile &= fileName & "FriLog." + _fileType.ToString
                Case "6"
                    logfile &= fileName & "SatLog." + _fileType.ToString
            End Select
        Else
            ' With the month period, day 7 gives fileName & "Log 7.TXT", so the same file is
            ' reused on the 7th of the next month.
            logfile &= fileName & "Log " & Now.Day & "." + _fileType.ToString
        End If

        If Not _Millisecs Then
            timeS = DateTime.Now.ToShortDateString() + "   " + DateTime.Now.ToLongTimeString
        Else
            timeS = DateTime.Now.ToShortDateString() + "   " + DateTime.Now.ToString("HH:mm:ss.fff")
        End If
        If File.Exists(logfile) Then ' check to see if there is already a log file for this weekday
            logreader = File.OpenText(logfile)
            slogdate = Now.ToShortDateString()
            Txt = logreader.ReadLine()
            logreader.Close()
            ' The first line begins with the short date written by timeS. For example, a Monday
            ' file created last Monday starts with last week's date, so it no longer matches and
            ' is recreated. An empty file yields no line, and Left then gives "", which also never
            ' matches.
            Txt = LTrim(Left(Txt, slogdate.Length))
            If Not Txt = DateTime.Now.ToShortDateString Then ' if it is several weeks old delete it
                ' CreateText truncates the old file, so the previous period's entries are
                ' discarded.
                logwrite = File.CreateText(logfile)
                Select Case _delimiter
                    Case Delimiter.NONE
                        Txt = timeS & " New Log ReCreated"
                    Case Delimiter.CSV
                        Txt = timeS & ",New Log ReCreated"
                End Select
                logwrite.WriteLine(Txt)
                logwrite.Flush()
                logwrite.Close()
            End If
        Else ' create a new log file
            logwrite = File.CreateText(logfile)
            Select Case _delimiter
                Case Delimiter.NONE
                    Txt = timeS & " New Log Created"
                Case Delimiter.CSV
                    Txt = timeS & ",New Log Created"
            End Select
            logwrite.WriteLine(Txt)
            logwrite.Flush()
            logwrite.Close()
        End If
    End Sub

End Class
