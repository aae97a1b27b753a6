' Stand-in for Microsoft.WindowsMobile.Status: the phone's state, read from state.txt in the phone
' folder (Name=Value lines, "1" for a state that is on). Each SystemState watches one property and
' raises Changed on the UI thread when its value changes.

Namespace Microsoft.WindowsMobile.Status

    Public Enum SystemProperty
        PhoneMissedCall = 52
        PhoneIncomingCall = 73
        PhoneCallTalking = 74
    End Enum

    ''' <summary>
    ''' Unlike the real ChangeEventArgs, which has a NewValue property, these arguments carry no
    ''' value.
    ''' </summary>
    Public Class ChangeEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub ChangeEventHandler(ByVal sender As Object, ByVal args As ChangeEventArgs)

    Public Class SystemState
        Implements IDisposable

        Public Event Changed As ChangeEventHandler
        Private ReadOnly _name As String
        Private _lastValue As String
        ''' <summary>
        ''' The stub polls state.txt every 250 ms, so a value that is set and reset within one tick
        ''' raises no Changed; the real class is notified by the system.
        ''' </summary>
        Private WithEvents _poll As New Timer With {.Interval = 250, .Enabled = True}

        Public Sub New(ByVal watched As SystemProperty)
            _name = watched.ToString()
            _lastValue = PhoneFolder.ReadState(_name)
        End Sub

        Private Sub CheckState(ByVal sender As Object, ByVal e As EventArgs) Handles _poll.Tick
            Dim value As String = PhoneFolder.ReadState(_name)
            If value = _lastValue Then Return
            _lastValue = value
            RaiseEvent Changed(Me, New ChangeEventArgs())
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _poll.Dispose()
        End Sub

        Public Shared ReadOnly Property PhoneIncomingCall() As Boolean
            Get
                Return PhoneFolder.ReadState("PhoneIncomingCall") = "1"
            End Get
        End Property

        Public Shared ReadOnly Property PhoneMissedCall() As Boolean
            Get
                Return PhoneFolder.ReadState("PhoneMissedCall") = "1"
            End Get
        End Property

        Public Shared ReadOnly Property PhoneCallTalking() As Boolean
            Get
                Return PhoneFolder.ReadState("PhoneCallTalking") = "1"
            End Get
        End Property

        Public Shared ReadOnly Property PhoneIncomingCallerNumber() As String
            Get
                Return PhoneFolder.ReadState("PhoneIncomingCallerNumber")
            End Get
        End Property

        Public Shared ReadOnly Property PhoneIncomingCallerName() As String
            Get
                Dim caller As Contact = ContactCollection.FindByNumber(PhoneIncomingCallerNumber)
                If caller Is Nothing Then Return String.Empty
                Return caller.FileAs
            End Get
        End Property

        Public Shared ReadOnly Property PhoneTalkingCallerNumber() As String
            Get
                Return PhoneFolder.ReadState("PhoneTalkingCallerNumber")
            End Get
        End Property

        Public Shared ReadOnly Property PhoneTalkingCallerContact() As Contact
            Get
                Return ContactCollection.FindByNumber(PhoneTalkingCallerNumber)
            End Get
        End Property

        Public Shared ReadOnly Property PhoneLastIncomingCallerContact() As Contact
            Get
                Return ContactCollection.FindByNumber(PhoneFolder.ReadState("PhoneLastIncomingCallerNumber"))
            End Get
        End Property

        Public Shared ReadOnly Property OwnerName() As String
            Get
                Return PhoneFolder.ReadState("OwnerName")
            End Get
        End Property
    End Class

End Namespace
