''' <summary>
''' Exercises the SMS text entry opened from a contact card's Sms button. Letters are typed with
''' TypeOnKeypad, and the entry's areas are tapped by index through EntryArea. The typed text is
''' read back through SearchNumber, which matches the entry's _composedText.
''' </summary>
Public Class TextEntryTests
    Private Shared Function Entry() As TextEntryControl
        Return OnUi(Function() TestHost.Form.SmsPanelView)
    End Function

    Private Shared Sub OpenSmsTo(ByVal fullName As String)
        Dim card As ContactInfoForm = OpenCard(fullName)
        Tap(card, CardButton(card, ContactDataType.Sms))
    End Sub

    <Fact>
    Public Sub ComposeLettersNumbersSignsLanguagesCapitalsAndLines()
        OpenSmsTo("Ann Smith")
        TypeOnKeypad(Entry(), "hi")
        ' Area 1 switches to numbers for the "2" and back again for the sign and letter that
        ' follow. Area 2 switches language for the Hebrew letter, and the held tap on it comes
        ' before the capital "A".
        Tap(Entry(), EntryArea(1))
        TypeOnKeypad(Entry(), "2")
        Tap(Entry(), EntryArea(1))
        TypeOnKeypad(Entry(), "@x")
        Tap(Entry(), EntryArea(2))
        TypeOnKeypad(Entry(), "ש")
        Tap(Entry(), EntryArea(2), 1)
        ' A line feed is the star key held, which adds a new line; a space is the star key.
        TypeOnKeypad(Entry(), "A" & vbLf & "B ")
        Assert.Equal("hi2@xשA" & vbLf & "B ", OnUi(Function() SearchNumber))
        ' ChrW(8), the clear key, removes only the last character.
        TypeOnKeypad(Entry(), ChrW(8))
        Assert.Equal("hi2@xשA" & vbLf & "B", OnUi(Function() SearchNumber))
    End Sub

    <Fact>
    Public Sub ClearAllThenRestoreBringsTheTextBack()
        OpenSmsTo("Ann Smith")
        TypeOnKeypad(Entry(), "a b c")
        ' ChrW(24), the clear key held, empties the text; the star key right after brings the
        ' whole text back instead of adding a space.
        TypeOnKeypad(Entry(), ChrW(24))
        Assert.Equal(String.Empty, OnUi(Function() SearchNumber))
        TypeOnKeypad(Entry(), " ")
        Assert.Equal("a b c", OnUi(Function() SearchNumber))
    End Sub

    <Fact>
    Public Sub WordByWordEditChangesOneWordAndJoinsThemBack()
        OpenSmsTo("Ann Smith")
        TypeOnKeypad(Entry(), "one two six")
        ' Area 0 enters word edit showing the first word, and area 9 moves to the next word. After
        ' two clears and "en", area 8 joins the words back as "one ten six" and leaves word edit.
        Tap(Entry(), EntryArea(0))
        Assert.True(CBool(OnUi(Function() Field(Entry(), "_isWordEditMode"))))
        Assert.Equal("one", OnUi(Function() SearchNumber))
        Tap(Entry(), EntryArea(9))
        Assert.Equal("two", OnUi(Function() SearchNumber))
        TypeOnKeypad(Entry(), ChrW(8) & ChrW(8) & "en")
        Tap(Entry(), EntryArea(8))
        Assert.Equal("one ten six", OnUi(Function() SearchNumber))
        Assert.False(CBool(OnUi(Function() Field(Entry(), "_isWordEditMode"))))
    End Sub

    <Fact>
    Public Sub HeldSaveDropsTheWordEditsAndKeepsTheWordOrder()
        OpenSmsTo("Ann Smith")
        OnUi(Sub() IsLen2LeftToRight = True)
        TypeOnKeypad(Entry(), "jam at gap")
        Tap(Entry(), EntryArea(0))
        TypeOnKeypad(Entry(), ChrW(8) & "x")
        ' A held tap on area 8 leaves word edit without the change, so the words and their order
        ' come back as typed.
        Tap(Entry(), EntryArea(8), 1)
        Assert.Equal("jam at gap", OnUi(Function() SearchNumber))
    End Sub

    <Fact>
    Public Sub TemplateLandsInTheTextWithTheFirstName()
        OpenSmsTo("Ann Smith")
        ' A held tap on area 3 opens the template panel, and choosing its first button puts text
        ' with the contact's first name into the entry and closes the panel.
        Tap(Entry(), EntryArea(3), 1)
        Dim panel As MessagePanel = OnUi(Function() TestHost.Form.DialogView)
        Tap(panel, CType(Field(panel, "_buttonRects"), Rectangle())(0))
        Assert.Equal("Hi Ann, ", OnUi(Function() SearchNumber))
        Assert.Equal("Hi Ann, ", OnUi(Function() Entry()._composedText))
        Assert.True(OnUi(Function() panel.IsDisposed))
    End Sub

    <Fact>
    Public Sub SmsIsSentDirectlyAfterTheConfirmation()
        OpenSmsTo("Ann Smith")
        OnUi(Sub()
                 ConfirmSendAndDial = True
                 SendSmsDirectly = True
             End Sub)
        Try
            TypeOnKeypad(Entry(), "ok")
            ' With ConfirmSendAndDial on, a plain tap on area 3 first asks in a "Send SMS" dialog.
            ' SendSmsDirectly makes the answer write the message to the phone's sent.txt. Both
            ' flags are reset in the Finally.
            Tap(Entry(), EntryArea(3))
            Assert.Equal("Send SMS", DialogTexts()(0))
            Assert.Equal("To Ann Smith" & vbCrLf & vbCrLf & "ok", DialogTexts()(1))
            Answer(HjResult.SendSms)
            Assert.Contains("SMS to Ann Smith <052-1234567>: ok", PhoneFile("sent.txt"))
        Finally
            OnUi(Sub()
                     ConfirmSendAndDial = False
                     SendSmsDirectly = False
                 End Sub)
        End Try
    End Sub
End Class
