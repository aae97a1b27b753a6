''' <summary>
''' Tests number search with LookForPhone and ConfirmSendAndDial, each reset in a Finally block, and
''' paging through the address book form.
''' </summary>
Public Class NumberAndBookTests
    <Fact>
    Public Sub NumberSearchFindsTheContactAndTheTypedNumberIsDialled()
        Home()
        OnUi(Sub() LookForPhone = True)
        Try
            Tap(TestHost.Form, ButtonRectangles(4).Rectangle)
            TypeOnKeypad(TestHost.Form, "1234567")
            ' "1234567" is only the end of Ann's mobile 052-1234567, yet it finds her as the first
            ' result.
            Assert.Equal("Ann Smith", OnUi(Function() CType(Field(TestHost.Form, "_resultNames"), String())(0)))
            Home()
            Tap(TestHost.Form, ButtonRectangles(4).Rectangle)
            TypeOnKeypad(TestHost.Form, "0549876000")
            ' A number that matches no contact leaves result 0 selected, and tapping that result
            ' dials the typed number.
            Assert.Equal(0, OnUi(Function() CurrentResultIndex))
            Tap(TestHost.Form, HitRectangles(0).Rectangle)
            Assert.Contains("Dialled 0549876000", PhoneFile("calls.txt"))
        Finally
            OnUi(Sub() LookForPhone = False)
        End Try
    End Sub

    <Fact>
    Public Sub TypedNumberAsksBeforeDiallingAndWritesAnSms()
        Home()
        OnUi(Sub() ConfirmSendAndDial = True)
        Try
            Tap(TestHost.Form, ButtonRectangles(4).Rectangle)
            TypeOnKeypad(TestHost.Form, "0547770001")
            Tap(TestHost.Form, HitRectangles(0).Rectangle)
            Assert.Equal("Dial", DialogTexts()(0))
            ' Nothing is dialled until the Dial dialog is answered.
            Assert.DoesNotContain("0547770001", PhoneFile("calls.txt"))
            Answer(HjResult.Dial)
            Assert.Contains("Dialled 0547770001", PhoneFile("calls.txt"))
            Tap(TestHost.Form, HitRectangles(0).Rectangle, 1)
            Answer(HjResult.Sms)
            ' The tap with argument 1, answered with Sms, opens the SMS panel addressed to the
            ' typed number.
            Assert.Equal("0547770001", OnUi(Function() Field(TestHost.Form.SmsPanelView, "_recipientAddress")))
        Finally
            OnUi(Sub() ConfirmSendAndDial = False)
        End Try
    End Sub

    <Fact>
    Public Sub AddressBookPagesAndOpensARow()
        Home()
        Tap(TestHost.Form, ButtonRectangles(0).Rectangle)
        Dim book As AddressBookForm = OnUi(Function() TestHost.Form.ActionMenuView)
        Dim areas() As Rectangle = CType(Field(book, "areas"), Rectangle())
        Assert.True(CBool(Field(book, "showAll")))
        Tap(book, areas(8))
        ' Area 8 pages forward by five, area 1 then opens the row at firstIndex, Contacts(5), area
        ' 6 pages back to 0 and area 7 closes the book.
        Assert.Equal(5, CInt(OnUi(Function() Field(book, "firstIndex"))))
        Tap(book, areas(1))
        Assert.Equal(OnUi(Function() Contacts(5).FullName), OnUi(Function() TestHost.Form.ContactPanelView.ActiveContact.FullName))
        Tap(book, areas(6))
        Assert.Equal(0, CInt(OnUi(Function() Field(book, "firstIndex"))))
        Tap(book, areas(7))
        Assert.True(OnUi(Function() book.IsDisposed AndAlso TestHost.Form.ActionMenuView Is Nothing))
    End Sub
End Class
