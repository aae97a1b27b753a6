''' <summary>
''' Drives the settings panel with simulated taps and checks each change both in the config file on
''' disk and on screen or in program globals. OpenSettings uses a held tap on the main screen's
''' second button. Row reads a row's bounds, and GoToPage taps row 8 until the private pageIndex
''' equals the target. Setting reloads the config XML on each call, so it sees only what the program
''' has saved. Tests that break a file or change a value put it back, because every test shares one
''' running program and run folder.
''' </summary>
Public Class SettingsTests
    Private Shared Function OpenSettings() As SettingsForm
        Home()
        ' The 1 makes this a held press at HoldLevel 1; the panel is then fetched from the form.
        Tap(TestHost.Form, ButtonRectangles(1).Rectangle, 1)
        Return OnUi(Function() TestHost.Form.SettingsPanelView)
    End Function

    Private Shared Function Row(ByVal settings As SettingsForm, ByVal index As Integer) As Rectangle
        ' Rows are indexed within the current page; the tests use 1 to 5 for settings, 7 to close
        ' the panel and 8 to turn the page.
        Return CType(Field(settings, "buttonBounds"), Rectangle())(index)
    End Function

    Private Shared Sub GoToPage(ByVal settings As SettingsForm, ByVal page As Integer)
        ' Each pass taps row 8 and rereads pageIndex on the UI thread; the loop has no limit, so a
        ' page that tapping never reaches would hang the test.
        Do Until CInt(OnUi(Function() Field(settings, "pageIndex"))) = page
            Tap(settings, Row(settings, 8))
        Loop
    End Sub

    Private Shared Function Setting(ByVal name As String) As String
        Dim config As New Xml.XmlDocument()
        config.Load(ConfigFilePath)
        Dim node As Xml.XmlNode = config.DocumentElement(name)
        ' A setting stored in an attribute, such as Value="1", is read from its first attribute;
        ' otherwise the element's text is used.
        Return If(node.Attributes.Count > 0, node.Attributes(0).Value, node.InnerText)
    End Function

    ''' <summary>Page, row, the setting it writes, and how many more taps bring it back (P: a tap on the + side).</summary>
    Private Shared ReadOnly Rows() As String = {
        "0 1 DefualtLanguage 1", "0 2 IsTouchMode 1", "0 3 Touch_Interval P", "0 4 Cell_TimeOut P", "0 5 StartHide 1",
        "1 1 ShowIncomingCallMessage 1", "1 2 IncomingSmsMessage 1", "1 3 ConfirmSendAndDial 1", "1 4 SmsDirectSend 1", "1 5 UseMessageForm 1",
        "2 1 IsoutoSmsToMissedCall 1", "2 2 IsContain 1", "2 3 LookForPhone 1", "2 4 AskToAddPhone 1", "2 5 IsToShowBigLetter 1",
        "3 5 EditAutoReplySms 1",
        "4 1 FontTypeName 1", "4 2 FontTypeStyle 2", "4 3 KeyBoardFontSize P", "4 4 TopLineFontSize P", "4 5 EmailFontSize P",
        "5 1 IsToBeep 1", "5 2 UseAppBeep 1", "5 3 BeepLevel 2", "5 4 HebReplaceLetters 1", "5 5 DaylightsSavingTimeShift P",
        "6 5 Is3d 1"}

    <Fact>
    Public Sub EveryRowChangesShowsAndKeepsItsValue()
        ' For each Rows entry the test goes to its page and notes the saved value and the shown
        ' text. One tap on the row must change both; then the entry's count of further taps must
        ' bring the saved value back. A count of 2 means three values in a cycle: the first tap
        ' plus two more returns to the start.
        Dim settings As SettingsForm = OpenSettings()
        For Each spec As String In Rows
            Dim parts() As String = spec.Split(" "c)
            Dim page As Integer = CInt(parts(0)), index As Integer = CInt(parts(1))
            GoToPage(settings, page)
            Dim before As String = Setting(parts(2))
            ' optionTexts keeps six slots per page, so page 2 row 3 is slot 2 * 6 + 3 = 15.
            Dim shownBefore As String = OnUi(Function() CType(Field(settings, "optionTexts"), String())(page * 6 + index))
            Tap(settings, Row(settings, index))
            Assert.NotEqual(before, Setting(parts(2)))
            Assert.NotEqual(shownBefore, OnUi(Function() CType(Field(settings, "optionTexts"), String())(page * 6 + index)))
            ' For P rows the undo is a single tap on a 60-pixel strip at the row's left edge, the
            ' + side.
            If parts(3) = "P" Then
                Dim plusSide As Rectangle = Row(settings, index)
                Tap(settings, New Rectangle(plusSide.X, plusSide.Y, 60, plusSide.Height))
            Else
                For i As Integer = 1 To CInt(parts(3))
                    Tap(settings, Row(settings, index))
                Next
            End If
            Assert.Equal(before, Setting(parts(2)))
        Next
        ' On page 6, row 2 switches the e-mail account: the first tap saves "ActiveSync", and a
        ' second tap makes the global read "My Mail".
        GoToPage(settings, 6)
        Tap(settings, Row(settings, 2))
        Assert.Equal("ActiveSync", Setting("EmailAccount"))
        Tap(settings, Row(settings, 2))
        Assert.Equal("My Mail", OnUi(Function() EmailAccount))
        OnUi(Sub() EmailAccount = String.Empty)
        Tap(settings, Row(settings, 7))
        ' Row 7 closes the panel, after which the form no longer holds a settings panel.
        Assert.Null(OnUi(Function() TestHost.Form.SettingsPanelView))
    End Sub

    <Fact>
    Public Sub KeypadAndMessageEditorsSaveAndReturnToTheSettings()
        Dim settings As SettingsForm = OpenSettings()
        GoToPage(settings, 3)
        ' Row 1 on page 3 opens a Len2CharSettings editor inside the panel. Button1 saves the
        ' typed letters: the first key label shows them separated by spaces, and the file stores
        ' them separated by semicolons. The editor is then disposed and removed from the panel.
        Tap(settings, Row(settings, 1))
        Dim editor As Len2CharSettings = OnUi(Function() settings.Controls.OfType(Of Len2CharSettings)().Single())
        OnUi(Sub() CType(Field(editor, "TextBox2"), TextBox).Text = "דהוז")
        OnUi(Sub() CType(Field(editor, "Button1"), Button).PerformClick())
        Assert.Equal("ד ה ו ז", Language2Labels(0))
        Assert.Contains("Text=""ד;ה;ו;ז""", File.ReadAllText(Language2FilePath))
        Assert.True(OnUi(Function() editor.IsDisposed AndAlso Not settings.Controls.Contains(editor)))
        Tap(settings, Row(settings, 1))
        editor = OnUi(Function() settings.Controls.OfType(Of Len2CharSettings)().Single())
        OnUi(Sub() CType(Field(editor, "TextBox2"), TextBox).Text = "דהו")
        ' Button2 closes the editor without saving, so the label keeps the four letters.
        OnUi(Sub() CType(Field(editor, "Button2"), Button).PerformClick())
        Assert.Equal("ד ה ו ז", Language2Labels(0))
        Assert.True(OnUi(Function() editor.IsDisposed))
        Tap(settings, Row(settings, 1))
        editor = OnUi(Function() settings.Controls.OfType(Of Len2CharSettings)().Single())
        OnUi(Sub() CType(Field(editor, "TextBox2"), TextBox).Text = "דהו")
        ' Saving the three letters again returns the key to the label StartTests expects.
        OnUi(Sub() CType(Field(editor, "Button1"), Button).PerformClick())

        ' Row 3 opens the template panel; box "m4" is saved as SmsTemplates(3) and as element m3
        ' in the file, so the box names count from one and the indices from zero.
        Tap(settings, Row(settings, 3))
        Dim panel As MessagePanel = OnUi(Function() TestHost.Form.DialogView)
        Dim box As TextBox = OnUi(Function() panel.Controls.OfType(Of TextBox)().Single(Function(b) b.Name = "m4"))
        OnUi(Sub() box.Text = "Not now")
        OnUi(Sub() CType(Field(panel, "_saveButton"), Button).PerformClick())
        Assert.Equal("Not now", SmsTemplates(3))
        Assert.Contains("<m3>Not now</m3>", File.ReadAllText(MessagesFilePath))
        Assert.Null(OnUi(Function() TestHost.Form.DialogView))
        Tap(settings, Row(settings, 3))
        panel = OnUi(Function() TestHost.Form.DialogView)
        OnUi(Sub()
                 panel.Controls.OfType(Of TextBox)().Single(Function(b) b.Name = "m4").Text = "Yes"
                 CType(Field(panel, "_saveButton"), Button).PerformClick()
             End Sub)

        GoToPage(settings, 6)
        ' Row 3 on page 6 edits the special key: saving "5" writes FirstClickOn0 and turns key
        ' label 10 into "5 +", and saving "0" afterwards leaves the file with the value that
        ' SettingsFileIsInForceAfterAStart replaces.
        Tap(settings, Row(settings, 3))
        OnUi(Sub()
                 CType(Field(settings, "specialKeyTextBox"), TextBox).Text = "5"
                 CType(Field(settings, "specialKeySaveButton"), Button).PerformClick()
             End Sub)
        Assert.Equal("5", Setting("FirstClickOn0"))
        Assert.Equal("5 +", OnUi(Function() KeyLabels(10)))
        Tap(settings, Row(settings, 3))
        OnUi(Sub()
                 CType(Field(settings, "specialKeyTextBox"), TextBox).Text = "0"
                 CType(Field(settings, "specialKeySaveButton"), Button).PerformClick()
             End Sub)

        Tap(settings, Row(settings, 4))
        OnUi(Sub()
                 CType(Field(settings, "processNameTextBox"), TextBox).Text = "no-such-program.exe"
                 ' Testing a program name that cannot start shows the error dialog, which is
                 ' closed through Answer before the real name is saved.
                 CType(Field(settings, "processTestButton"), Button).PerformClick()
             End Sub)
        Assert.Equal("There was an error in opening the associated file.", DialogTexts()(1))
        Answer(HjResult.Close)
        OnUi(Sub()
                 CType(Field(settings, "processDisplayNameTextBox"), TextBox).Text = "Mail"
                 CType(Field(settings, "processNameTextBox"), TextBox).Text = "tmail.exe"
                 CType(Field(settings, "processSaveButton"), Button).PerformClick()
             End Sub)
        Assert.Equal("Mail", Setting("ProcessDisplayName"))
        Assert.Equal("Mail", OnUi(Function() ProcessDisplayName))
        Tap(settings, Row(settings, 4))
        OnUi(Sub() CType(Field(settings, "processCloseButton"), Button).PerformClick())

        Tap(settings, Row(settings, 1))
        ' Row 1 reloads the contacts, and the count stays at the 12 loaded at start.
        Assert.Equal("Total of 12 loaded from outlook", DialogTexts()(1))
        Assert.Equal(12, OnUi(Function() Contacts.Count))
    End Sub
    <Fact>
    Public Sub ASettingChangedWhileTheSettingsFileIsBrokenShowsWhy()
        Dim original As String = File.ReadAllText(ConfigFilePath)
        Dim settings As SettingsForm = OpenSettings()
        Try
            ' A lone "<Settings>" is not well-formed XML, so the save made by the next tap cannot
            ' load the file and a dialog names the load or parse error.
            File.WriteAllText(ConfigFilePath, "<Settings>")
            Tap(settings, Row(settings, 5))
            Assert.Contains("load or parse error", DialogTexts()(1))
            Answer(HjResult.Close)
        Finally
            ' The file is restored even when an assertion fails, since every later test reads it.
            File.WriteAllText(ConfigFilePath, original)
        End Try
        ' This second tap undoes the first, and the file it saves must equal the original text
        ' exactly.
        Tap(settings, Row(settings, 5))
        Assert.Equal(original, File.ReadAllText(ConfigFilePath))
    End Sub

    <Fact>
    Public Sub MessageEditorSaveThatCannotWriteSaysSoAndCloses()
        Dim settings As SettingsForm = OpenSettings()
        GoToPage(settings, 3)
        Tap(settings, Row(settings, 3))
        Dim panel As MessagePanel = OnUi(Function() TestHost.Form.DialogView)
        Using held As New FileStream(MessagesFilePath, FileMode.Open, FileAccess.Read, FileShare.None)
            ' BeginInvoke is used instead of OnUi because the save opens a message box on the UI
            ' thread, and Invoke would not return until that box closed. The locked file
            ' (FileShare.None) makes the write fail.
            TestHost.Form.BeginInvoke(New Action(Sub() CType(Field(panel, "_saveButton"), Button).PerformClick()))
            WaitFor(Function() Application.OpenForms.OfType(Of Form)().Any(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso CStr(Field(f, "msgbox_text")) = "Error saving"))
            ' The newest open form is taken to be the "Error saving" box found above, and is
            ' closed while the file is still held.
            OnUi(Sub() Application.OpenForms.OfType(Of Form)().Last().Close())
        End Using
        ' The panel must close on its own once the error box has been dismissed.
        WaitFor(Function() TestHost.Form.DialogView Is Nothing)
    End Sub

    <Fact>
    Public Sub SettingsFileIsInForceAfterAStart()
        Dim original As String = File.ReadAllText(ConfigFilePath)
        Dim load As Reflection.MethodInfo = GetType(LicenseChecker).GetMethod("LoadSettings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Try
            ' Seven values in the file are changed, and every attribute Value="1" becomes "0",
            ' which is where IsLen2LeftToRight reads false here. LoadSettings, a private shared
            ' method, then rereads the file as a start does.
            File.WriteAllText(ConfigFilePath, original.Replace("<IsTouchMode>1<", "<IsTouchMode>0<").Replace("<Touch_Interval>300<", "<Touch_Interval>500<").Replace("<DefualtLanguage>1<", "<DefualtLanguage>2<").Replace("<BeepLevel>1<", "<BeepLevel>3<").Replace("<FontTypeName>Arial<", "<FontTypeName>Tahoma<").Replace("<FirstClickOn0>0<", "<FirstClickOn0>7<").Replace("Value=""1""", "Value=""0"""))
            OnUi(Sub() load.Invoke(Nothing, Nothing))
            Assert.False(IsTouchMode)
            Assert.Equal(500, TouchInterval)
            ' DefualtLanguage 2 maps to CharSet.language2.
            Assert.Equal(CharSet.language2, DefaultCharSet)
            Assert.Equal(3, CInt(BeepLevel))
            Assert.Equal("Tahoma", FontTypeName)
            Assert.Equal("7", FirstClickOn0)
            Assert.False(IsLen2LeftToRight)
        Finally
            File.WriteAllText(ConfigFilePath, original)
            ' Reloading the original file restores the globals; three of them are checked below.
            OnUi(Sub() load.Invoke(Nothing, Nothing))
        End Try
        Assert.True(IsTouchMode AndAlso IsLen2LeftToRight AndAlso DefaultCharSet = CharSet.english)
    End Sub
End Class
