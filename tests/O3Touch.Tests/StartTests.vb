''' <summary>
''' Checks the state that TestHost's start leaves: both licence pages shown and the EULA file
''' written, 12 contacts, a visible 240 by 320 window in search mode, and the default key labels and
''' template text.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartShowsLicenceThenLoadsTheMainScreen()
        Dim form As MainForm = TestHost.Form
        Assert.True(LicenceFirstPage)
        Assert.True(LicenceSecondPage)
        Assert.True(File.Exists(EulaFilePath))
        Assert.Equal(12, OnUi(Function() Contacts.Count))
        Assert.Equal(New Rectangle(0, 0, 240, 320), OnUi(Function() form.Bounds))
        Assert.True(OnUi(Function() IsSearchMode AndAlso form.Visible))
        Assert.Equal(5, ButtonRectangles.Length)
        Assert.Equal("ד ה ו", Language2Labels(0))
        Assert.Equal("Hi ?$?, I can't answer right now, I will call you later", SmsTemplates(0))
    End Sub
End Class
