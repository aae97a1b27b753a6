' Stand-in for Microsoft.WindowsMobile.Telephony: the phone's radio. A dialled call is recorded in
' calls.txt of the phone folder.

Namespace Microsoft.WindowsMobile.Telephony
    Public Class Phone
        Public Sub Talk(ByVal phoneNumber As String)
            PhoneFolder.Append("calls.txt", "Dialled " & phoneNumber)
        End Sub
    End Class
End Namespace
