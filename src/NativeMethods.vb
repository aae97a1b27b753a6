Namespace Win32
    ''' <summary>
    ''' What the program asked of the phone's system DLLs, done with the framework: the clicks play
    ''' the program's own sounds, the desktop is shown by minimising the main window, and the call
    ''' log is the phone program's (Cprog.exe) call-log view.
    ''' </summary>
    Friend NotInheritable Class NativeMethods
        Private Sub New()
        End Sub

        Friend Enum CALLLOGFILTER As Integer
            CALLLOGFILTER_ALL_CALLS = 0
        End Enum

        ''' <summary>
        ''' The key click: the program's own sound of the chosen beep level, or the system beep
        ''' without "Use application beep"; nothing when muted or with Beep off.
        ''' </summary>
        Friend Shared Sub PlayAppClick(ByVal isMute As Boolean)
            If isMute OrElse Not IsToBeep OrElse Not HasSoundDevice Then Return
            If IsUseAppBeep Then
                PlaySound(ClickSound)
            Else
                System.Media.SystemSounds.Beep.Play()
            End If
        End Sub

        ''' <summary>
        ''' The tone of a number key: the program's keypad sound, with Beep on.
        ''' </summary>
        Friend Shared Sub PlayKeyboardNumber(ByVal key As Integer)
            If IsToBeep AndAlso HasSoundDevice Then PlaySound(KeypadSound)
        End Sub

        ''' <summary>
        ''' Under Mono a machine without a sound device (no /dev/snd) plays no sound: Mono's player
        ''' would spin there for ever.
        ''' </summary>
        Private Shared ReadOnly HasSoundDevice As Boolean = Environment.OSVersion.Platform <> PlatformID.Unix OrElse IO.Directory.Exists("/dev/snd")

        Private Shared Sub PlaySound(ByVal wave As Byte())
            Using player As New System.Media.SoundPlayer(New IO.MemoryStream(wave))
                player.Play()
            End Using
        End Sub

        ''' <summary>
        ''' Shows the desktop: the program hides by minimising its main window.
        ''' </summary>
        Friend Shared Sub Get_Desktop()
            My.Forms.MainForm.WindowState = FormWindowState.Minimized
        End Sub

        ''' <summary>
        ''' Opens the phone's call log; False when the phone program can not be started.
        ''' </summary>
        Friend Shared Function ShowCallLog(ByVal filter As CALLLOGFILTER) As Boolean
            Try
                Process.Start("Cprog.exe", "-calllog " & filter.ToString())
            Catch ex As System.ComponentModel.Win32Exception
                Return False
            Catch ex As IO.FileNotFoundException
                Return False
            End Try
            Return True
        End Function
    End Class
End Namespace
