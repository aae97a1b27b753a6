' Stand-in for Microsoft.WindowsMobile.PocketOutlook.MessageInterception: incoming SMS.
' A .txt file dropped into the phone folder's Inbox (line 1 the sender's name, line 2 the address, the
' rest the body) arrives through MessageReceived on the UI thread, and the file is removed.

Namespace Microsoft.WindowsMobile.PocketOutlook.MessageInterception

    Public Enum InterceptionAction
        Notify = 0
    End Enum

    Public Class MessageInterceptorEventArgs
        Inherits EventArgs

        Private ReadOnly _message As Message

        Friend Sub New(ByVal message As Message)
            _message = message
        End Sub

        Public ReadOnly Property Message() As Message
            Get
                Return _message
            End Get
        End Property
    End Class

    Public Delegate Sub MessageInterceptorEventHandler(ByVal sender As Object, ByVal e As MessageInterceptorEventArgs)

    Public Class MessageInterceptor
        Implements IDisposable

        Public Event MessageReceived As MessageInterceptorEventHandler
        Private WithEvents _poll As New Timer With {.Interval = 250, .Enabled = True}

        ''' <summary>
        ''' The action argument is ignored here and each inbox file is deleted once it has been
        ''' read. The real interceptor acts on the InterceptionAction it is given.
        ''' </summary>
        Public Sub New(ByVal action As InterceptionAction)
        End Sub

        Private Sub CheckInbox(ByVal sender As Object, ByVal e As EventArgs) Handles _poll.Tick
            Dim inbox As String = PhoneFolder.FilePath("Inbox")
            If Not Directory.Exists(inbox) Then Return
            For Each messageFile As String In Directory.GetFiles(inbox, "*.txt")
                Dim lines() As String = File.ReadAllLines(messageFile)
                File.Delete(messageFile)
                If lines.Length < 2 Then Continue For
                Dim sms As New SmsMessage()
                sms.From = New Recipient(lines(0), lines(1))
                sms.Body = String.Join(vbLf, lines, 2, lines.Length - 2)
                RaiseEvent MessageReceived(Me, New MessageInterceptorEventArgs(sms))
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _poll.Dispose()
        End Sub
    End Class

End Namespace
