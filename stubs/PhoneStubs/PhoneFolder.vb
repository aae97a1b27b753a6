' Stand-in for the phone itself: every stub below keeps its data in one plain folder that a person
' can read and write. O3TOUCH_PHONE names it; by default it is the Phone folder of the current
' (run) folder.
Namespace PhoneStandIn
    Public Module PhoneFolder
        Public ReadOnly Property Root() As String
            Get
                Dim folder As String = Environment.GetEnvironmentVariable("O3TOUCH_PHONE")
                If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Environment.CurrentDirectory, "Phone")
                Directory.CreateDirectory(folder)
                Return folder
            End Get
        End Property

        ' contacts.xml: the contact store. accounts.txt: one e-mail account a line.
        ' sent.txt: every SMS and e-mail sent and every compose form asked for. calls.txt: every dialled call.
        ' Inbox: a dropped file (name, address, body lines) arrives as an incoming SMS.
        ' state.txt: Name=Value lines of the phone's state (call states, caller numbers, owner).
        Public Function FilePath(ByVal name As String) As String
            Return Path.Combine(Root, name)
        End Function

        Public Sub Append(ByVal name As String, ByVal text As String)
            File.AppendAllText(FilePath(name), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & text & Environment.NewLine)
        End Sub

        Public Function ReadState(ByVal name As String) As String
            If Not File.Exists(FilePath("state.txt")) Then Return String.Empty
            For Each line As String In File.ReadAllLines(FilePath("state.txt"))
                Dim eq As Integer = line.IndexOf("="c)
                If eq > 0 AndAlso line.Substring(0, eq).Trim() = name Then Return line.Substring(eq + 1).Trim()
            Next
            Return String.Empty
        End Function
    End Module
End Namespace
