''' <summary>
''' Simulates phone events by writing to the phone folder: SMS files dropped into Inbox, and state
''' values set through SetPhoneState, which the polling stubs pick up. Every check therefore waits
''' with WaitFor. Message interception and call monitoring are switched on inside Try blocks and off
''' again in Finally.
''' </summary>
Public Class PhoneEventTests
    Private Shared Sub DropSms(ByVal name As String, ByVal number As String, ByVal text As String)
        ' A GUID file name makes each dropped message a new file; its three lines are the sender's
        ' name, the number and the text.
        File.WriteAllLines(Path.Combine(PhoneFolder, "Inbox", Guid.NewGuid().ToString("N") & ".txt"), New String() {name, number, text})
        WaitFor(Function() TestHost.Form.MessageView IsNot Nothing AndAlso Not TestHost.Form.MessageView.IsDisposed AndAlso IsMessageReceiving)
        Answer(HjResult.Ok)
    End Sub

    <Fact>
    Public Sub IncomingSmsIsAnsweredOkDialledRepliedOrGivenATemplate()
        Home()
        OnUi(Sub() SetMessageInterception(True))
        Try
            DropSms("Ann Smith", "052-1234567", "Are you coming?")
            ' The dialog still open after DropSms is the incoming SMS one, with the name and the
            ' text joined by vbLf.
            Assert.Equal(New String() {"Incoming SMS", "Ann Smith" & vbLf & "Are you coming?"}, DialogTexts())
            Answer(HjResult.Ok)
            Assert.Contains("Compose SMS to Ann Smith <052-1234567>: Ok", PhoneFile("sent.txt"))
            DropSms("Ann Smith", "052-1234567", "Call me")
            Answer(HjResult.Dial)
            Assert.Contains("Dialled 052-1234567", PhoneFile("calls.txt"))
            DropSms("Ann Smith", "052-1234567", "Hello")
            Answer(HjResult.Reply)
            Assert.Equal("052-1234567", OnUi(Function() Field(TestHost.Form.SmsPanelView, "_recipientAddress")))
            DropSms("Ann Smith", "052-1234567", "Where?")
            ' More opens a message panel in answer-SMS mode, whose button 1 sends a template that
            ' greets the sender by name.
            Answer(HjResult.More)
            Dim panel As MessagePanel = OnUi(Function() TestHost.Form.DialogView)
            Assert.True(CBool(Field(panel, "_isForAnswerSms")))
            Tap(panel, CType(Field(panel, "_buttonRects"), Rectangle())(1))
            Assert.Contains("Compose SMS to Ann Smith <052-1234567>: Hi Ann Smith, I am in a meeting", PhoneFile("sent.txt"))
        Finally
            OnUi(Sub() SetMessageInterception(False))
        End Try
    End Sub

    <Fact>
    Public Sub IncomingCallScreenShowsWhileThePhoneRings()
        Home()
        OnUi(Sub() SetCallMonitoring(True))
        Try
            ' The number is written first: SystemProperty has only the three call states, so
            ' writing the number raises no event, and it must already be set when the ringing
            ' state changes.
            SetPhoneState("PhoneIncomingCallerNumber", "052-1234567")
            SetPhoneState("PhoneIncomingCall", "1")
            WaitFor(Function() TestHost.Form.IncomingCallView IsNot Nothing AndAlso TestHost.Form.IncomingCallView.Visible)
            ' The view shows the contact's FileAs form, "Smith, Ann".
            Assert.Equal("Smith, Ann", OnUi(Function() Field(TestHost.Form.IncomingCallView, "_callerName")))
            SetPhoneState("PhoneIncomingCall", "0")
            WaitFor(Function() TestHost.Form.IncomingCallView Is Nothing)
        Finally
            OnUi(Sub() SetCallMonitoring(False))
        End Try
    End Sub

    <Fact>
    Public Sub MissedCallOfAKnownCallerGetsTheAutoReply()
        Home()
        SetPhoneState("PhoneLastIncomingCallerNumber", "053-1112233")
        SetPhoneState("PhoneMissedCall", "1")
        ' The reply is logged under FileAs "Levi, Dana", while its text uses the first name.
        WaitFor(Function() PhoneFile("sent.txt").Contains("SMS to Levi, Dana <053-1112233>: Hi Dana, I can't answer right now, I will call you later"))
        ' The state is set back to "0" because the stub raises Changed only when a value differs
        ' from the last one it read, so a later "1" counts as a change again.
        SetPhoneState("PhoneMissedCall", "0")
    End Sub

    <Fact>
    Public Sub AfterACallFromAnUnknownNumberItIsAddedToAContact()
        Home()
        SetPhoneState("PhoneTalkingCallerNumber", "0541110000")
        SetPhoneState("PhoneCallTalking", "1")
        WaitFor(Function() CBool(Field(TestHost.Form, "_isUnknownCaller")))
        SetPhoneState("PhoneCallTalking", "0")
        WaitFor(Function() TestHost.Form.MessageView IsNot Nothing AndAlso Not TestHost.Form.MessageView.IsDisposed)
        ' A number that is in no contact sets _isUnknownCaller during the call, and when the call
        ' ends the app offers to add it; Add then Select leaves it selecting a contact.
        Assert.Equal("Add 0541110000 to a contact?", DialogTexts()(1))
        Answer(HjResult.Add)
        Answer(HjResult.Select)
        Assert.True(OnUi(Function() IsSelectingContactForNumber))
        Home()
    End Sub

    <Fact>
    Public Sub LandscapeScreenSaysItMinimisesAndHides()
        Home()
        ' Answered before the dialog paints: painted in portrait, a queued landscape message is dropped.
        Dim texts() As String = Nothing
        Dim asked As FormWindowState = AskedWindowState(Sub()
                                                            ' CheckFormPosition is private, so the test reaches
                                                            ' it through reflection.
                                                            GetType(MainForm).GetMethod("CheckFormPosition", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(TestHost.Form, Nothing)
                                                            texts = DialogTexts()
                                                            Answer(HjResult.Close)
                                                        End Sub)
        Assert.StartsWith("O3Touch will minimize itself.", texts(1))
        Assert.Equal(FormWindowState.Minimized, asked)
    End Sub
End Class
