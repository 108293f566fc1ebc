Public Class LASounds

    Const SND_SYNC = &H0  ' play synchronously (default)
    Const SND_ASYNC = &H1  ' play asynchronously
    Const SND_FILENAME = &H20000 ' name is a file name
    Const SND_RESOURCE = &H40004 ' name is a resource name or atom

    Private SoundSemaphore As Integer = 0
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
        SoundSemaphore = 0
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
            System.Threading.Interlocked.Increment(UseCount)

            ' The values go to the thread with its start, so a quick second alert can't overwrite them first.
            SoundThread.Start(New Object() {SoundFile, SoundDelay})
        End If

    End Sub


    Private Sub SoundOnNewThread(ByVal Parms As Object)
        ' copy the values handed to this thread to local variables so
        ' another use of the class on yet another thread won't
        ' interfere.
        Dim CopySoundFile As String

        CopySoundFile = Parms(0)
        Dim CopySoundDelay As Integer = Parms(1)

        If Not StopIt Then
            ' only one sound at a time.  Wait for last to end.
            ' Takes the semaphore in one step, so two waiting threads can't both take it.
            While System.Threading.Interlocked.CompareExchange(SoundSemaphore, 1, 0) = 1 ' spin waiting for semaphore
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(100)
            End While

            Try
                PlaySoundFile(CopySoundFile)
                ' PlaySound with SND_ASYNC returns at once, so this pause, not the sound itself,
                ' keeps the flag set and spaces out the next alert.
                System.Threading.Thread.Sleep(CopySoundDelay)
            Catch ex As Exception

            End Try

            SoundSemaphore = 0
        End If
        ' The count drops only after the sound and its pause, so the limit covers alerts
        ' both waiting and playing. A muted alert or a failed pause still gives back its place.
        System.Threading.Interlocked.Decrement(UseCount)
    End Sub

End Class
