' Stand-in for the phone application (Cprog.exe) that O3Touch starts by name: a plain window over
' the phone folder. With -calllog (NativeMethods.ShowCallLog) it shows the calls record, calls.txt;
' otherwise the phone's state, state.txt.
Module Program
    Sub Main(ByVal args As String())
        Dim isCallLog As Boolean = args.Length > 0 AndAlso args(0) = "-calllog"
        Dim shown As String = If(isCallLog, "calls.txt", "state.txt")
        Dim text As String = If(File.Exists(PhoneFolder.FilePath(shown)), File.ReadAllText(PhoneFolder.FilePath(shown)), String.Empty)
        Using window As New Form With {.Text = If(isCallLog, "Call log", "Phone"), .ClientSize = New Drawing.Size(240, 294)}
            window.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical, .Text = text})
            Application.Run(window)
        End Using
    End Sub
End Module
