''' <summary>
''' The incoming-call screen: shown over the phone while a call comes in, naming the caller as
''' the phone reports it. OnCallStateChanged disposes it when the call state ends.
''' </summary>
Friend NotInheritable Class IncomingCallForm
    Inherits Form

    Private ReadOnly _callerName As String = Microsoft.WindowsMobile.Status.SystemState.PhoneIncomingCallerName
    Private ReadOnly _callerNumber As String = Microsoft.WindowsMobile.Status.SystemState.PhoneIncomingCallerNumber

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        Location = New Point(0, 0)
        ClientSize = New Size(DisplayWidth, DisplayHeight)
        TopMost = True
        Text = "Incoming call"
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ButtonStyle = 0
        Using callImage As Image = CreateButtonImage(ClientRectangle, AppColor.Messages, 4)
            e.Graphics.DrawImage(callImage, 0, 0)
        End Using
        e.Graphics.DrawString("Incoming call", Font_16b, GetThemeBrush(BrushesColor.DarkRed_Yellow), New RectangleF(10 * ScaleFactor, 30 * ScaleFactor, Width - 20 * ScaleFactor, 30 * ScaleFactor), CenterStringFormat)
        e.Graphics.DrawString(_callerName, Font_18b, GetAccentBrush(), New RectangleF(10 * ScaleFactor, 90 * ScaleFactor, Width - 20 * ScaleFactor, 60 * ScaleFactor), CenterStringFormat)
        e.Graphics.DrawString(_callerNumber, Arial16Regular, GetAccentBrush(), New RectangleF(10 * ScaleFactor, 160 * ScaleFactor, Width - 20 * ScaleFactor, 30 * ScaleFactor), CenterStringFormat)
    End Sub
End Class
