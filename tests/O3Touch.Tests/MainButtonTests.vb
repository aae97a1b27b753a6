''' <summary>
''' Tests the main form's buttons by index, with plain taps and with an extra argument of 1 or 2,
''' which reach different actions of the same button. Each action is checked through a dialog text,
''' an opened view or a shared flag that the tap toggles.
''' </summary>
Public Class MainButtonTests
    <Fact>
    Public Sub RedialDialsAgainOrOpensTheLastCalled()
        Dim card As ContactInfoForm = OpenCard("David Cohen")
        Tap(card, CardButton(card, ContactDataType.Home))
        Home()
        ' Counting the LF-separated pieces of calls.txt before and after shows that answering Dial
        ' writes exactly one more call.
        Dim calls As Integer = PhoneFile("calls.txt").Split(ChrW(10)).Length
        Tap(TestHost.Form, ButtonRectangles(1).Rectangle)
        ' Calling David's home number made him the last one called, so the redial dialog names him
        ' and that number.
        Assert.Equal("David Cohen" & vbCrLf & "02-6665555", DialogTexts()(1))
        Answer(HjResult.Dial)
        Assert.Equal(calls + 1, PhoneFile("calls.txt").Split(ChrW(10)).Length)
        Tap(TestHost.Form, ButtonRectangles(1).Rectangle)
        Answer(HjResult.Open)
        Assert.Equal("David Cohen", OnUi(Function() TestHost.Form.ContactPanelView.ActiveContact.FullName))
    End Sub

    <Fact>
    Public Sub SettingsAboutHideSkinAndAutoReply()
        Home()
        Tap(TestHost.Form, ButtonRectangles(1).Rectangle, 1)
        Assert.NotNull(OnUi(Function() TestHost.Form.SettingsPanelView))
        Home()
        Tap(TestHost.Form, ButtonRectangles(1).Rectangle, 2)
        Dim about As AboutForm = OnUi(Function() TestHost.Form.Controls.OfType(Of AboutForm)().Single())
        ' A tap that covers the whole 240 by 320 screen closes the about form.
        Tap(about, New Rectangle(0, 0, 240, 320))
        Assert.True(OnUi(Function() about.IsDisposed))

        Assert.Equal(FormWindowState.Minimized, AskedWindowState(Sub() Tap(TestHost.Form, ButtonRectangles(2).Rectangle)))
        Dim dayMode As Boolean = IsDayMode
        Tap(TestHost.Form, ButtonRectangles(2).Rectangle, 2)
        Assert.NotEqual(dayMode, OnUi(Function() IsDayMode))

        Tap(TestHost.Form, ButtonRectangles(3).Rectangle, 2)
        ' The first toggle turns the missed-call auto reply off and drops MissedCallState; the
        ' second turns both back on. The test therefore expects the reply to start switched on.
        Assert.False(OnUi(Function() IsAutoSmsToMissedCall OrElse MissedCallState IsNot Nothing))
        Tap(TestHost.Form, ButtonRectangles(3).Rectangle, 2)
        Assert.True(OnUi(Function() IsAutoSmsToMissedCall AndAlso MissedCallState IsNot Nothing))
    End Sub

    <Fact>
    Public Sub KeyboardButtonSwitchesNumbersLanguageAndMode()
        Home()
        Tap(TestHost.Form, ButtonRectangles(4).Rectangle)
        ' Plain taps switch between the numbers and English sets, argument 1 picks the second
        ' language, and argument 2 toggles touch mode, tapped twice so it ends as it began.
        Assert.Equal(CharSet.numbers, OnUi(Function() ActiveCharSet))
        Tap(TestHost.Form, ButtonRectangles(4).Rectangle)
        Assert.Equal(CharSet.english, OnUi(Function() ActiveCharSet))
        Tap(TestHost.Form, ButtonRectangles(4).Rectangle, 1)
        Assert.Equal(CharSet.language2, OnUi(Function() ActiveCharSet))
        Tap(TestHost.Form, ButtonRectangles(4).Rectangle, 2)
        Assert.False(OnUi(Function() IsTouchMode))
        Tap(TestHost.Form, ButtonRectangles(4).Rectangle, 2)
        Assert.True(OnUi(Function() IsTouchMode))
    End Sub

    <Fact>
    Public Sub TypedNumberIsAddedToTheContactChosenBySearch()
        Home()
        Tap(TestHost.Form, ButtonRectangles(4).Rectangle)
        TypeOnKeypad(TestHost.Form, "0501239876")
        Tap(TestHost.Form, HitRectangles(1).Rectangle)
        Answer(HjResult.Continue)
        ' After the typed number and Continue, the app waits for a contact to be chosen; loading
        ' the default set lets "bo" be typed as letters to find one.
        Assert.True(OnUi(Function() IsSelectingContactForNumber AndAlso IsNumberFromKeypad))
        OnUi(Sub() LoadCharSet(DefaultCharSet, False))
        TypeOnKeypad(TestHost.Form, "bo")
        Tap(TestHost.Form, HitRectangles(1).Rectangle)
        ' The expected text puts the typed number in place of the ?x1 placeholder.
        Assert.Equal("Add ?x1 to this contact?".Replace("?x1", "0501239876"), DialogTexts()(1))
        Answer(HjResult.Ok)
        Dim card As ContactInfoForm = OnUi(Function() TestHost.Form.ContactPanelView)
        Tap(card, CardButton(card, ContactDataType.Home))
        Assert.Equal("0501239876", OnUi(Function() card.ActiveContact.Home))
        Assert.Contains("HomeTelephoneNumber=""0501239876""", PhoneFile("contacts.xml"))
        ' Tapping Home on the card stores the held number there, and both selection flags are
        ' cleared afterwards.
        Assert.False(OnUi(Function() IsSelectingContactForNumber OrElse IsNumberFromKeypad))
    End Sub

    <Fact>
    Public Sub HoldingTheAddNewAreaSwitchesTheSearchType()
        Home()
        TypeOnKeypad(TestHost.Form, "qq")
        Tap(TestHost.Form, HitRectangles(1).Rectangle, 1)
        ' Each tap on the AddNew area with argument 1 flips IsContain.
        Assert.True(OnUi(Function() IsContain))
        Tap(TestHost.Form, HitRectangles(1).Rectangle, 1)
        Assert.False(OnUi(Function() IsContain))
    End Sub
End Class
