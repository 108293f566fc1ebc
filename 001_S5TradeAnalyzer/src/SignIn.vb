Public Class SignIn

    Public WithEvents Mn As MainForm = New MainForm
    Private LanbeLor As LanbeLor.PassWd = New LanbeLor.PassWd

    Private Sub SignIn_Load(sender As Object, e As EventArgs) Handles Me.Load
        TxtVersion.Text = My.Application.Info.Version.ToString
        Timer1.Enabled = True
        ReadParm1()
    End Sub

    Private Sub SignIn_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Saves on every close, so the mode, user and sequence are kept even when the logon failed
        ' or was cancelled.
        WriteParm1()
    End Sub

    Private Sub Btnlog_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        If Mn.InSession Then
            Dim i As Integer
            ' Disable the timer first, because DoEvents below still dispatches timer ticks and
            ' would start the fade again.
            Timer1.Enabled = False

            LblMisc1.Text = "Successfully signed on to S5"

            For i = 0 To 50

                ' Fades from 1.0 to 0 in 51 steps of about 30 ms, roughly 1.5 seconds; i = 25
                ' gives 0.5.
                Me.Opacity = (50 - i) / 50

                Application.DoEvents()
                Threading.Thread.Sleep(30)

            Next i

            ' Closing raises FormClosing, which saves the parameters file.
            Me.Close()

        End If

    End Sub

    ''' <summary>
    ''' Expects one line of six comma-separated fields: balance, mode (L, S or A), user ID, password
    ''' slot, account slot and program sequence. Any parse error lands in the Catch, which closes
    ''' the file, and controls not yet set keep their designer values.
    ''' </summary>
    Public Sub ReadParm1()

        Dim i As Integer
        Dim TempString As String
        Dim EncrypedPW As String
        Dim TempInt As Integer
        Dim GFMode As String
        Dim StartBal As Single

        Dim InFile As String = FindMostRecent("parms1.txt")
        Dim InFileStr As System.IO.StreamReader = Nothing
        If InFile = "" Then
        Else
            Try
                InFileStr = New System.IO.StreamReader(InFile)
                TempString = InFileStr.ReadLine

                ' In VB, comparing a string with Nothing is also true for "", so an empty first
                ' line skips parsing.
                If TempString = Nothing Then
                Else
                    i = TempString.IndexOf(",")
                    StartBal = CSng(TempString.Substring(0, i))
                    TempString = TempString.Substring(i + 1, TempString.Length - (i + 1))

                    'GF Mode
                    i = TempString.IndexOf(",")
                    GFMode = TempString.Substring(0, i)
                    TempString = TempString.Substring(i + 1, TempString.Length - (i + 1))

                    If GFMode = "L" Then
                        RBlive.Checked = True
                        RBsimul.Checked = False
                        RBAPI.Checked = False
                    ElseIf GFMode = "S" Then
                        RBlive.Checked = False
                        RBsimul.Checked = True
                        RBAPI.Checked = False
                    ElseIf GFMode = "A" Then
                        RBlive.Checked = False
                        RBsimul.Checked = False
                        RBAPI.Checked = True
                    End If

                    'GF User ID
                    i = TempString.IndexOf(",")
                    TxtUser.Text = TempString.Substring(0, i)
                    TempString = TempString.Substring(i + 1, TempString.Length - (i + 1))

                    '  Old s5 password
                    i = TempString.IndexOf(",")
                    EncrypedPW = TempString.Substring(0, i)
                    TempString = TempString.Substring(i + 1, TempString.Length - (i + 1))

                    '  Old s5 Account
                    i = TempString.IndexOf(",")
                    TempString = TempString.Substring(i + 1, TempString.Length - (i + 1))

                    '  Last Program Seq.
                    i = TempString.IndexOf(",")
                    ' The account field is already removed, so no comma remains here: IndexOf
                    ' returns -1 and the Substring starts at 0, taking the whole sequence field.
                    TempInt = CInt(TempString.Substring(i + 1, TempString.Length - (i + 1)))
                    ' The run sequence advances by one and wraps after 999, padded to three
                    ' digits: 7 becomes "008", 999 becomes "000".
                    If TempInt < 999 Then
                        Mn.PgmSeq = (TempInt + 1).ToString("D3")
                    Else
                        Mn.PgmSeq = "000"
                    End If
                End If

                InFileStr.Close()

            Catch ex As Exception
                ' A malformed line still releases the file, so WriteParm1 can replace it on close.
                If InFileStr IsNot Nothing Then InFileStr.Close()
            End Try

        End If

    End Sub
    Public Sub WriteParm1()

        ' don't need to change the password at all

        Dim OutFileS As New System.IO.StreamWriter(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData _
            + "\parms1.txt")

        Dim SetToString As String = ""
        Dim EncPW As String = LanbeLor.Encrypt(TxtPass.Text)

        ' Save GF Mode

        If RBlive.Checked Then
            SetToString = "L"
        ElseIf RBsimul.Checked Then
            SetToString = "S"
        ElseIf RBAPI.Checked Then
            SetToString = "A"
        End If

        ' The password and account slots hold fixed placeholders so that ReadParm1 still finds the
        ' sequence in the sixth field.
        OutFileS.WriteLine(CStr(1) + "," + SetToString + "," + TxtUser.Text _
            + "," + "OLDPASSSPACE" + "," + "OLDACCTSPACE" + "," + Mn.PgmSeq)
        OutFileS.Close()

    End Sub
    Function FindMostRecent(ByVal InFile As String) As String
        ' This routine finds the most recent parameter file.
        ' If found at the users location, Then use that... otherwise
        '  Get the directory that my.computer.filesystem.specialdirectories.currentuserapplicationdata
        '  is found in, giving you the root for all valdevel users.
        ' The directory names are in increasing sort sequence based on the version number.
        ' I search backwards so that I find the most recent Version's file.

        ' The most recent directory is backed to the next lower directory in order
        '  to look for the parameter file to load the new version with.

        Dim I As Integer
        Dim TempInF As String
        Dim WorkFolder As String
        Dim UsrFolder As String = ""
        Dim Counter As Integer
        Dim SearchString As String()

        TempInF = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData _
            + "\" + InFile
        If System.IO.File.Exists(TempInF) Then
            ' note that the valdevel directory is the current version directory if
            ' file exists. ... Otherwise go to next lower directory back in the directory path
            Return TempInF   ' user has directory and file already

        End If

        ' go up to the valdevel directory.
        WorkFolder = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
        SearchString = WorkFolder.Split("\"c, "/"c)
        ' now look for lower directories to search for parms1.txt file.
        ' Search strings are the directorypath to the directories.
        If SearchString.Length > 1 Then
            UsrFolder = SearchString(0)
            ' Rebuilds the path without its last segment, giving the parent of the per-version
            ' folder, e.g. "C:\X\App\1.0" becomes "C:\X\App".
            For I = 1 To SearchString.Length - 2
                UsrFolder = UsrFolder + "\" + SearchString(I)
            Next I
        End If

        ' Now there should be a directory that is one level up.
        Dim TelraRoDirectories As String() = System.IO.Directory.GetDirectories(UsrFolder)

        ' Search each directory to see if they have a file.
        ' I am assuming that directories are created in increasing version order. This way,
        '   I will find the directory with the parameter file with the highest version number
        '   containing a parameter file.

        Counter = TelraRoDirectories.Length - 1
        ' Find the highest version number containing a file
        While Counter >= 0

            TempInF = TelraRoDirectories(Counter) + "\" + InFile
            If System.IO.File.Exists(TempInF) Then
                Return TempInF

            End If
            ' Move down one version number
            Counter = Counter - 1

        End While
        FindMostRecent = ""

    End Function
    ''' <summary>
    ''' Logon success is not handled here; the timer closes the form once Mn.InSession becomes true.
    ''' </summary>
    Private Sub Btnlog_Click_1(sender As Object, e As EventArgs) Handles Btnlog.Click
        LblMisc1.Text = "Logging in to Gain API..."
        ' Repaint now so the status text shows before Connect runs on this thread.
        Me.Refresh()
        Dim ConnectionTime As Date = Now()

        Dim ConnType As EnvType
        If RBlive.Checked Then
            ConnType = EnvType.Live
        ElseIf RBsimul.Checked Then
            ConnType = EnvType.Demo
        ElseIf RBAPI.Checked Then
            ConnType = EnvType.API
        End If
        Try

            Mn.GFUserID = TxtUser.Text
            Mn.GFXFace.Connect(Mn.GFUserID, TxtPass.Text, ConnType)
        Catch ex As Exception
            LblMisc1.Text = "Connect to GF API failed: " + ex.Message
        End Try

    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' Only sets a flag on Mn; this dialog does not close itself here.
        Mn.Shutdwnprog = True
    End Sub

    Private Sub Mn_LoginFail(Reason As String) Handles Mn.LoginFail
        LblMisc1.Text = Reason
    End Sub

    Public Sub Shutdown() Handles Mn.ShutDown
        Mn.Close()
    End Sub
End Class
