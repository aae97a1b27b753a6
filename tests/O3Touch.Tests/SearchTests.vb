Public Class SearchTests
    Private Function ResultNames() As String()
        Return OnUi(Function() CType(Field(TestHost.Form, "_resultNames"), String()).Take(CurrentResultIndex).ToArray())
    End Function

    <Fact>
    Public Sub TouchSearchShowsMatchesAndOpensTheCard()
        Home()
        TypeOnKeypad(TestHost.Form, "jo")
        Assert.Equal(New String() {"Joanna Stone", "John Smith"}, ResultNames())
        Tap(TestHost.Form, HitRectangles(2).Rectangle)
        Assert.Equal("John Smith", OnUi(Function() TestHost.Form.ContactPanelView.ActiveContact.FullName))
    End Sub

    <Fact>
    Public Sub CellModeAndContainSearch()
        Home()
        OnUi(Sub() IsAutoCapitalize = False)
        Try
            TypeOnKeypad(TestHost.Form, "sm")
            Assert.Equal(New String() {"Ann Smith", "John Smith"}, ResultNames())
            Home()
            OnUi(Sub() IsRedrawNeeded = True)
            TypeOnKeypad(TestHost.Form, "ill")
            Assert.Equal(New String() {"Frank Miller"}, ResultNames())
        Finally
            OnUi(Sub()
                     IsAutoCapitalize = True
                     IsRedrawNeeded = False
                 End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub Language2MatchesFinalLetters()
        Home()
        OnUi(Sub() TestHost.Form.CycleLanguage())
        TypeOnKeypad(TestHost.Form, "כהנ")
        Assert.Equal(New String() {"דנה כהן"}, ResultNames())
        OnUi(Sub() IsClockVisible = False)
        Try
            Home()
            OnUi(Sub() TestHost.Form.CycleLanguage())
            TypeOnKeypad(TestHost.Form, "כהנ")
            Assert.Empty(ResultNames())
        Finally
            OnUi(Sub() IsClockVisible = True)
        End Try
    End Sub

    <Fact>
    Public Sub MoreThanFourOpensTheAddressBookOnTheMatches()
        Home()
        OnUi(Sub() IsRedrawNeeded = True)
        Try
            TypeOnKeypad(TestHost.Form, "a")
            Assert.Equal(4, OnUi(Function() CurrentResultIndex))
            Tap(TestHost.Form, HitRectangles(0).Rectangle)
            Dim book As AddressBookForm = OnUi(Function() TestHost.Form.ActionMenuView)
            Assert.Equal(8, CInt(OnUi(Function() Field(book, "matchCount"))))
        Finally
            OnUi(Sub() IsRedrawNeeded = False)
        End Try
    End Sub
End Class
