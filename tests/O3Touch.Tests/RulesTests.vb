''' <summary>
''' Pins down lower-level rules by calling the app's methods directly. They cover name and number
''' matching, checks on new contact data, XML error codes, the trial period, message templates and
''' word editing in the entry. The private shared MatchesNames is reached through reflection.
''' </summary>
Public Class RulesTests
    Private Shared Function MatchesNames(ByVal names() As String, ByVal words() As String) As Boolean
        Return CBool(GetType(MainForm).GetMethod("MatchesNames", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, New Object() {names, words}))
    End Function

    <Fact>
    Public Sub NameMatchingNeedsEveryWordOnADifferentPart()
        Dim john() As String = {"John", "Smith", ""}
        ' Matching ignores case, and each word needs a name part of its own: "jo" twice fails
        ' because only one part starts with "jo", and an "x" that matches nothing fails the whole
        ' set.
        Assert.True(MatchesNames(john, {"sm"}))
        Assert.True(MatchesNames(john, {"sm", "jo"}))
        Assert.False(MatchesNames(john, {"jo", "jo"}))
        Assert.False(MatchesNames(john, {"jo", "sm", "x"}))
        Assert.True(MatchesNames({"Carol", "Davis", "Jane"}, {"ca", "da", "ja"}))
    End Sub

    <Fact>
    Public Sub NumberRules()
        ' Spaces, parentheses, hyphens and a leading star are accepted, while a single digit, a
        ' letter or Nothing is rejected.
        Assert.True(IsPhoneNumber("0 (12) 345-67"))
        Assert.True(IsPhoneNumber("*123"))
        Assert.False(IsPhoneNumber("0"))
        Assert.False(IsPhoneNumber("12a"))
        Assert.False(IsPhoneNumber(Nothing))
        OnUi(Sub() SearchNumber = "0345")
        ' This is not a plain substring test on the digits: "012345678" does not contain "0345",
        ' yet the first number matches while "012-999 678" does not, and the empty first entry is
        ' passed over.
        Assert.True(OnUi(Function() ContainsSearchNumber({"", "012-345 678"})))
        Assert.False(OnUi(Function() ContainsSearchNumber({"", "012-999 678"})))
        Home()
        ' A number written with an international prefix still finds contact 1, and an unknown
        ' number gives 0.
        Assert.Equal(1, OnUi(Function() FindContactIdByPhone("+972 052-1234567")))
        Assert.Equal(0, OnUi(Function() FindContactIdByPhone("0549998877")))
    End Sub

    <Fact>
    Public Sub KeypadBackspaceClearAndFinalLetters()
        Home()
        TypeOnKeypad(TestHost.Form, "ab")
        TypeOnKeypad(TestHost.Form, ChrW(8))
        ' ChrW(8) removes the last character, and ChrW(24) clears the search so that no results
        ' remain.
        Assert.Equal("a", OnUi(Function() SearchNumber))
        TypeOnKeypad(TestHost.Form, ChrW(24))
        Assert.False(OnUi(Function() HasSearchResults))
        Dim card As ContactInfoForm = OpenCard("Ann Smith")
        Tap(card, CardButton(card, ContactDataType.Sms))
        Tap(OnUi(Function() TestHost.Form.SmsPanelView), EntryArea(2))
        TypeOnKeypad(OnUi(Function() TestHost.Form.SmsPanelView), "כ ")
        ' Typing a space after the Hebrew letter kaf turns it into its final form; a letter typed
        ' after the space is left as it is.
        Assert.Equal("ך ", OnUi(Function() SearchNumber))
        TypeOnKeypad(OnUi(Function() TestHost.Form.SmsPanelView), "מ")
        Assert.Equal("ך מ", OnUi(Function() SearchNumber))
    End Sub

    <Fact>
    Public Sub NewDataIsCheckedBeforeSaving()
        OpenCard("Ann Smith")
        ' The card is opened first because the checks compare against its contact: Ann's current
        ' mobile gives DoNotneedToSave, an empty value Confirm_deleting_data and a different
        ' number Confirm_editing_data.
        Dim check As Func(Of String, ContactDataType, ContactInfoForm.NewDataCheckResults) = Function(value, kind) OnUi(Function() ContactInfoForm.CheckNewData(value, kind))
        Assert.Equal(ContactInfoForm.NewDataCheckResults.DoNotneedToSave, check("052-1234567", ContactDataType.Mobile))
        Assert.Equal(ContactInfoForm.NewDataCheckResults.Confirm_deleting_data, check("", ContactDataType.Mobile))
        Assert.Equal(ContactInfoForm.NewDataCheckResults.Phone_number_looks_incorrect, check("abc", ContactDataType.Home))
        Assert.Equal(ContactInfoForm.NewDataCheckResults.Phone_number_looks_too_short, check("123", ContactDataType.Work))
        Assert.Equal(ContactInfoForm.NewDataCheckResults.Confirm_editing_data, check("0529999999", ContactDataType.Mobile))
        Assert.Equal(ContactInfoForm.NewDataCheckResults.Save, check("0312345678", ContactDataType.Work))
        Assert.Equal(ContactInfoForm.NewDataCheckResults.Email_string_looks_incorrect, check("ann", ContactDataType.Email))
        Assert.Equal(ContactInfoForm.NewDataCheckResults.Can_not_save_empty_name, check("", ContactDataType.Name))
        Assert.Equal(ContactInfoForm.NewDataCheckResults.Contact_name_Too_small, check("A", ContactDataType.Name))
    End Sub

    <Fact>
    Public Sub XmlReadersReportTheirErrors()
        Home()
        Dim doc As New Xml.XmlDocument()
        Assert.Equal(XmlErrors.load_or_parse_error, LoadXmlDocument(doc, "<a>", False))
        ' For the two paths, both passed with True, a missing file and a missing folder give
        ' different codes.
        Assert.Equal(XmlErrors.File_not_found, LoadXmlDocument(doc, Path.Combine(RunFolder, "none.xml"), True))
        Assert.Equal(XmlErrors.Directory_not_found, LoadXmlDocument(doc, Path.Combine(RunFolder, "none", "none.xml"), True))
        Dim original As String = Language2FilePath
        Dim badFile As String = Path.Combine(RunFolder, "bad-len2.xml")
        Try
            Language2FilePath = badFile
            Assert.Equal(XmlErrors.Error_reading_file, Len2CharSettings.ReadLen2CharsFile())
            ' Each pair holds a bad element and the error name that ReadLen2CharsFile must give
            ' for it. The path is restored in Finally so that the final read, and later tests, use
            ' the real file.
            For Each bad As String() In {New String() {"<n2 Num=""2"" Text=""a"" />", "Wrong_Attributes_name_or_value"}, New String() {"<n1 Number=""1"" Text=""a"" />", "Wrong_text_Number_value"},
                                         New String() {"<n2 Number=""2"" Text=""a;b;c;d;e"" />", "Wrong_text_length"}, New String() {"<n2 Number=""2"" Text=""ab;c"" />", "Error_spliting_2"}, New String() {"<n2 Number=""2"" />", "Wrong_File_Format"}}
                File.WriteAllText(badFile, "<Len2>" & bad(0) & "</Len2>")
                Assert.Equal(bad(1), Len2CharSettings.ReadLen2CharsFile().ToString())
            Next
        Finally
            Language2FilePath = original
        End Try
        Assert.Equal(XmlErrors.ok, Len2CharSettings.ReadLen2CharsFile())
    End Sub

    <Fact>
    Public Sub TrialEndsThirtyDaysAfterTheLicenceWasAccepted()
        Home()
        Dim accepted As Date = File.GetLastWriteTime(EulaFilePath)
        Try
            Assert.Equal("OK", LicenseChecker.l30())
            File.SetLastWriteTime(EulaFilePath, Now.AddDays(-29))
            ' The EULA file's write time serves as the acceptance date: 29 days back still gives
            ' OK, 31 days back ends the trial, and the original time is put back afterwards.
            Assert.Equal("OK", LicenseChecker.l30())
            File.SetLastWriteTime(EulaFilePath, Now.AddDays(-31))
            Assert.StartsWith("The 30 days trial period has ended.", LicenseChecker.l30())
        Finally
            File.SetLastWriteTime(EulaFilePath, accepted)
        End Try
    End Sub

    <Fact>
    Public Sub MessageTemplatesTakeTheirTexts()
        Home()
        OnUi(Sub() ShowMessageDialog(AddressOf SetResultOk, 15, HjResult.Close, "Ann", "052"))
        ' Template 15 puts the name and the number into its text; a missing number leaves the end
        ' empty, and an empty name gives an empty text altogether.
        Assert.Equal(New String() {"Call failed", "Could not call Ann at 052"}, DialogTexts())
        OnUi(Sub() ShowMessageDialog(AddressOf SetResultOk, 15, HjResult.Close, "Ann"))
        Assert.Equal("Could not call Ann at ", DialogTexts()(1))
        OnUi(Sub() ShowMessageDialog(AddressOf SetResultOk, 15, HjResult.Close, "", "052"))
        Assert.Equal(String.Empty, DialogTexts()(1))
        OnUi(Sub() ShowMessageDialog(AddressOf SetResultOk, 19, HjResult.Ok))
        Assert.Equal("A phone number can not be a contact name", DialogTexts()(1))
        ' After four dialogs only one Hj_Message remains, and once it is answered DialogTexts
        ' gives Nothing.
        Assert.Equal(1, OnUi(Function() TestHost.Form.Controls.OfType(Of Hj_Message)().Count()))
        Answer(HjResult.Ok)
        Assert.Null(DialogTexts())
    End Sub

    <Fact>
    Public Sub WordEditKeepsLinesAndDropsEmptyWords()
        Dim card As ContactInfoForm = OpenCard("Ann Smith")
        Tap(card, CardButton(card, ContactDataType.Sms))
        Dim entry As TextEntryControl = OnUi(Function() TestHost.Form.SmsPanelView)
        TypeOnKeypad(entry, "hi there" & vbLf & "you all")
        Tap(entry, EntryArea(0))
        ' The line break becomes a "(newline)" word. Area 7 leaves "all" as the search text, and
        ' area 8 rejoins the words with spaces, which leaves a space before the vbLf.
        Assert.Equal(New String() {"hi", "there", "(newline)", "you", "all"}, CType(OnUi(Function() Field(entry, "_words")), String()))
        Tap(entry, EntryArea(7))
        Assert.Equal("all", OnUi(Function() SearchNumber))
        Tap(entry, EntryArea(8))
        Assert.Equal("hi there " & vbLf & "you all", OnUi(Function() SearchNumber))
    End Sub
End Class
