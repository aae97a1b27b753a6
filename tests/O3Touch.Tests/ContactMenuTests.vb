''' <summary>
''' Tests the menu under the card's Name button and the card's Sms, Email, fast dial and More
''' buttons. It works by tapping areas and answering dialogs, then reading contacts.xml, sent.txt,
''' calls.txt or the fast dial file. Tests that change a shared setting reset it in a Finally block,
''' so other tests keep the defaults.
''' </summary>
Public Class ContactMenuTests
    Private Shared Function Entry() As TextEntryControl
        Return OnUi(Function() TestHost.Form.SmsPanelView)
    End Function

    <Fact>
    Public Sub NewContactFromTheSearchLineThenNoteEditAndDelete()
        Home()
        TypeOnKeypad(TestHost.Form, "zed")
        ' A name that matches no contact leaves the AddNew area as hit rectangle 1, and tapping it
        ' creates a contact from the typed text.
        Assert.Equal(MainRectangleName.AddNew.ToString(), HitRectangles(1).Name)
        Tap(TestHost.Form, HitRectangles(1).Rectangle)
        Dim card As ContactInfoForm = OnUi(Function() TestHost.Form.ContactPanelView)
        Assert.Equal("zed", OnUi(Function() card.ActiveContact.FullName))
        Assert.Contains("FirstName=""zed""", PhoneFile("contacts.xml"))

        Tap(card, CardButton(card, ContactDataType.Name))
        Assert.Equal("Contact", DialogTexts()(0))
        Answer(HjResult.Note)
        TypeOnKeypad(Entry(), "call me")
        Tap(Entry(), EntryArea(3))
        ' The pattern needs at least one character in Body before "call me", so the note is stored
        ' with other text ahead of it rather than as the whole body.
        Assert.Matches("FirstName=""zed""[^>]*Body=""[^""]+call me""", PhoneFile("contacts.xml"))

        Tap(card, CardButton(card, ContactDataType.Name))
        Answer(HjResult.Edit)
        ' Edit puts the current full name into the entry; appending " b" gives "zed b", which is
        ' saved as first name "zed" and last name "b" once Update is answered.
        Assert.Equal("zed", OnUi(Function() SearchNumber))
        TypeOnKeypad(Entry(), " b")
        Tap(Entry(), EntryArea(3))
        Assert.Equal("Update data", DialogTexts()(0))
        Answer(HjResult.Update)
        Assert.Equal("b", OnUi(Function() card.ActiveContact.LastName))
        Assert.Contains("LastName=""b""", PhoneFile("contacts.xml"))

        Tap(card, CardButton(card, ContactDataType.Name))
        ' Delete is answered twice before the contact is gone from both contacts.xml and the
        ' in-memory Contacts list.
        Answer(HjResult.Delete)
        Answer(HjResult.Delete)
        Assert.DoesNotContain("zed", PhoneFile("contacts.xml"))
        Assert.Equal(-1, OnUi(Function() Contacts.FindIndex(Function(c) c.FirstName = "zed")))
    End Sub

    <Fact>
    Public Sub CopyPutsTheContactIntoTheNextMessage()
        Dim card As ContactInfoForm = OpenCard("Bob Brown")
        Tap(card, CardButton(card, ContactDataType.Name))
        Answer(HjResult.Copy)
        card = OpenCard("Ann Smith")
        Tap(card, CardButton(card, ContactDataType.Sms))
        Tap(Entry(), EntryArea(3), 1)
        ' After Copy on Bob's card, the tap on area 3 with argument 1 makes the search text the
        ' copied contact: name, an "M:" line and a "W:" line joined by CRLF.
        Assert.Equal("Bob Brown" & vbCrLf & "M: 054-7654321" & vbCrLf & "W: 09-7654321", OnUi(Function() SearchNumber))
    End Sub

    <Fact>
    Public Sub SmsAndEmailFromTheCard()
        Dim card As ContactInfoForm = OpenCard("Dana Levi")
        Tap(card, CardButton(card, ContactDataType.Sms))
        TypeOnKeypad(Entry(), "hi")
        Tap(Entry(), EntryArea(3))
        Assert.Contains("Compose SMS to Dana Levi <053-1112233>: hi", PhoneFile("sent.txt"))

        card = OpenCard("Dana Levi")
        Tap(card, CardButton(card, ContactDataType.Email))
        TypeOnKeypad(Entry(), "see")
        Tap(Entry(), EntryArea(3))
        ' Without an e-mail account the send only shows this dialog; after EmailAccount and
        ' SendSmsDirectly are set, the retry sends it with the owner name from the phone state in
        ' the From part.
        Assert.Equal("No e-mail account", DialogTexts()(0))
        Answer(HjResult.Close)
        OnUi(Sub()
                 EmailAccount = "My Mail"
                 SendSmsDirectly = True
             End Sub)
        Try
            Tap(Entry(), EntryArea(3))
            Assert.Contains("E-mail from My Mail to Dana Levi <dana.levi@example.com> (From: Phone Owner): see", PhoneFile("sent.txt"))
        Finally
            OnUi(Sub()
                     EmailAccount = String.Empty
                     SendSmsDirectly = False
                 End Sub)
        End Try

        card = OpenCard("Dana Levi")
        OnUi(Sub() UseMessageForm = True)
        Try
            Tap(card, CardButton(card, ContactDataType.Sms))
            ' With UseMessageForm set, the Sms button leads straight to compose, and sent.txt gets
            ' an empty body followed by a newline.
            Assert.Contains("Compose SMS to Dana Levi <053-1112233>: " & Environment.NewLine, PhoneFile("sent.txt"))
        Finally
            OnUi(Sub() UseMessageForm = False)
        End Try
    End Sub

    <Fact>
    Public Sub FastDialSlotIsAssignedCalledAndRemoved()
        Dim card As ContactInfoForm = OpenCard("Frank Miller")
        Tap(card, CardButton(card, ContactDataType.NewFastDial))
        Dim fastDial As FastDialForm = OnUi(Function() TestHost.Form.FastDialView)
        Dim slots() As Rectangle = CType(Field(fastDial, "slotRectangles"), Rectangle())
        Tap(fastDial, slots(10))
        Tap(fastDial, slots(3))
        Dim id As String = OnUi(Function() card.ActiveContact.Id.ToString())
        ' Tapping slot 10 and then slot 3 selects fast dial entry 13, which RecentNumbers and the
        ' fast dial file hold as the contact's id and which the card shows as number 14.
        Assert.Equal(id, RecentNumbers(13))
        Assert.Contains("<Slot>" & id & "</Slot>", File.ReadAllText(FastDialFilePath))
        Assert.Equal(14, CInt(Field(card, "_fastDialNumber")))

        Home()
        ' Typing "*" on the main keypad opens the fast dial form; the same two taps dial Frank's
        ' number and close the form.
        TypeOnKeypad(TestHost.Form, "*")
        fastDial = OnUi(Function() TestHost.Form.FastDialView)
        Tap(fastDial, slots(10))
        Tap(fastDial, slots(3))
        Assert.Contains("Dialled 058-4445566", PhoneFile("calls.txt"))
        Assert.Null(OnUi(Function() TestHost.Form.FastDialView))

        TypeOnKeypad(TestHost.Form, "*")
        fastDial = OnUi(Function() TestHost.Form.FastDialView)
        Tap(fastDial, slots(10))
        ' With argument 1 on the second tap, the slot opens the contact's card instead of
        ' dialling.
        Tap(fastDial, slots(3), 1)
        card = OnUi(Function() TestHost.Form.ContactPanelView)
        Assert.Equal("Frank Miller", OnUi(Function() card.ActiveContact.FullName))
        Tap(card, CardButton(card, ContactDataType.NewFastDial))
        Answer(HjResult.Delete)
        Assert.Null(RecentNumbers(13))
        Assert.DoesNotContain("<Slot>" & id & "</Slot>", File.ReadAllText(FastDialFilePath))
    End Sub
    <Fact>
    Public Sub OutlookShowsThePhonesContactScreen()
        Dim card As ContactInfoForm = OpenCard("Ann Smith")
        Dim more As Rectangle = CardButton(card, ContactDataType.More)
        ' The tap is queued with BeginInvoke so the test thread keeps going while the tap is
        ' handled; the test then waits for a window titled with the contact's FileAs form.
        TestHost.Form.BeginInvoke(New Action(Sub() Tap(card, more)))
        WaitFor(Function() Application.OpenForms.OfType(Of Form)().Any(Function(f) f.Text = "Smith, Ann"))
        Dim screen As Form = OnUi(Function() Application.OpenForms.OfType(Of Form)().First(Function(f) f.Text = "Smith, Ann"))
        Assert.Contains("MobileTelephoneNumber: 052-1234567", OnUi(Function() screen.Controls(0).Text))
        OnUi(Sub() screen.Close())
        ' Waiting for the window to close keeps later tests from finding it open.
        WaitFor(Function() Not Application.OpenForms.OfType(Of Form)().Any(Function(f) f.Text = "Smith, Ann"))
    End Sub
End Class
