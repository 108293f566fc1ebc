Public Class LASounds

    Const SND_SYNC = &H0  ' play synchronously (default)
    Const SND_ASYNC = &H1  ' play asynchronously
    Const SND_FILENAME = &H20000 ' name is a file name
    Const SND_RESOURCE = &H40004 ' name is a resource name or atom

    Private SoundSemaphore As Boolean = False
    Private SoundFile As String
    Private SoundDelay As Integer
    Private UseCount As Integer
    Private StopIt As Boolean

    <System.Runtime.InteropServices.DllImport("winmm.dll", _
    EntryPoint:="PlaySound", CharSet:=System.Runtime.InteropServices.CharSet.Auto, _
    SetLastError:=True)> _
    Public Shared Function PlaySound(<System.Runtime.InteropServices.MarshalAs( _
    System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> _
    ByRef Name As String, ByVal hMod As Int32, ByVal Flags As Int32) As Int32
    End Function

    ''' <summary>
    ''' This is checked only when an alert thread starts, so a sound already playing is not cut off.
    ''' </summary>
    Public Property StopSounds() As Boolean
        Get
            Return StopIt
        End Get
        Set(ByVal value As Boolean)
            StopIt = value
        End Set
    End Property

    Public Sub New()
        SoundSemaphore = False
        UseCount = 0
        StopIt = False
    End Sub
    Private Sub PlaySoundFile(ByVal Filename As String)
        Dim Result As Integer

        Try
            ' A name containing a backslash is used as given; a bare name such as "beep.wav"
            ' becomes the relative path "sounds\beep.wav".
            If Filename.Contains("\") Then
                Result = PlaySound(Filename, 0, SND_ASYNC Or SND_FILENAME)
            Else
                Dim SoundFilename As String = "sounds\" & Filename
                Result = PlaySound(SoundFilename, 0, SND_ASYNC Or SND_FILENAME)

            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub AudibleAlert(ByVal InSoundFile As String, ByVal MSecsDelay As Integer)
        Dim SoundThread As New System.Threading.Thread(AddressOf SoundOnNewThread)

        ' Don't start any more threads than are needed.
        ' The number here is totally arbitrary.
        If UseCount < 3 Then
            SoundFile = InSoundFile
            SoundDelay = MSecsDelay
            UseCount += 1

            SoundThread.Start()
        End If

    End Sub


    Private Sub SoundOnNewThread()
        ' copy values out of global variables to local variables so
        ' another use of the class on yet another thread won't
        ' interfere.
        Dim CopySoundFile As String

        CopySoundFile = SoundFile
        Dim CopySoundDelay As Integer = SoundDelay

        If Not StopIt Then
            ' only one sound at a time.  Wait for last to end.
            While SoundSemaphore ' spin waiting for semaphore
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(100)
            End While

            SoundSemaphore = True

            Try
                PlaySoundFile(CopySoundFile)
                ' PlaySound with SND_ASYNC returns at once, so this pause, not the sound itself,
                ' keeps the flag set and spaces out the next alert.
                System.Threading.Thread.Sleep(CopySoundDelay)
                ' The count drops only after the sound and its pause, so the limit covers alerts
                ' both waiting and playing.
                UseCount -= 1
            Catch ex As Exception

            End Try

            SoundSemaphore = False
        Else
            ' A muted alert still gives back its place in the count.
            UseCount -= 1
        End If
    End Sub

End Class
