''' <summary>
''' Drives the contact card through its buttons, then checks the open contact and the phone folder
''' files. One test dials Ann's mobile, then saves a new home number for Carol through the SMS
''' panel's entry. The other checks that closing the card after saving a number restores the main
''' keypad's character set and key labels.
''' </summary>
Public Class ContactCardTests
    <Fact>
    Public Sub CardCallsTheMobileAndSavesANewNumber()
        Dim card As ContactInfoForm = OpenCard("Ann Smith")
        Tap(card, CardButton(card, ContactDataType.Mobile))
        Assert.Contains("Dialled 052-1234567", PhoneFile("calls.txt"))
        card = OpenCard("Carol Jane Davis")
        Tap(card, CardButton(card, ContactDataType.Home))
        TypeOnKeypad(OnUi(Function() TestHost.Form.SmsPanelView), "0312345678")
        Tap(OnUi(Function() TestHost.Form.SmsPanelView), EntryArea(3))
        Assert.Equal("0312345678", OnUi(Function() card.ActiveContact.Home))
        Assert.Contains("HomeTelephoneNumber=""0312345678""", PhoneFile("contacts.xml"))
    End Sub

    <Fact>
    Public Sub ClosingTheCardAfterSavingANumberGivesTheMainKeypadBack()
        Dim card As ContactInfoForm = OpenCard("Carol Jane Davis")
        Dim charSet As CharSet = OnUi(Function() ActiveCharSet)
        ' The labels are cloned so the later comparison is against a snapshot; comparing the same
        ' array object would pass even if its labels were changed in place.
        Dim labels() As String = OnUi(Function() CType(KeyLabels.Clone(), String()))
        Tap(card, CardButton(card, ContactDataType.Work))
        TypeOnKeypad(OnUi(Function() TestHost.Form.SmsPanelView), "31234567")
        Tap(OnUi(Function() TestHost.Form.SmsPanelView), EntryArea(3))
        Tap(card, CardButton(card, ContactDataType.Close))
        Assert.Equal(charSet, OnUi(Function() ActiveCharSet))
        Assert.Equal(labels, OnUi(Function() CType(KeyLabels.Clone(), String())))
    End Sub
End Class
