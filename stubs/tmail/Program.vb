' Stand-in for the phone's messaging application (tmail.exe) that O3Touch starts by name: a plain
' window showing the messages sent, sent.txt of the phone folder.
Module Program
    Sub Main(ByVal args As String())
        Dim sentPath As String = PhoneFolder.FilePath("sent.txt")
        Dim text As String = If(File.Exists(sentPath), File.ReadAllText(sentPath), String.Empty)
        Using window As New Form With {.Text = "Messaging", .ClientSize = New Drawing.Size(240, 294)}
            window.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical, .Text = text})
            Application.Run(window)
        End Using
    End Sub
End Module
