''' <summary>
''' Checks the main screen's keypad search against the result list and follows a match to its card,
''' or many matches to an address book. Each test starts from Home with an empty search. A test that
''' flips a shared flag (IsTouchMode, IsContain or ReplaceLastLetters) sets it back in a Finally,
''' because later tests run against the same program. ResultNames reads the form's private result
''' array, cut to CurrentResultIndex entries.
''' </summary>
Public Class SearchTests
    Private Function ResultNames() As String()
        ' Only the first CurrentResultIndex slots are current results; the read runs on the UI
        ' thread.
        Return OnUi(Function() CType(Field(TestHost.Form, "_resultNames"), String()).Take(CurrentResultIndex).ToArray())
    End Function

    <Fact>
    Public Sub TouchSearchShowsMatchesAndOpensTheCard()
        Home()
        TypeOnKeypad(TestHost.Form, "jo")
        Assert.Equal(New String() {"Joanna Stone", "John Smith"}, ResultNames())
        ' John Smith, the second listed result, is reached through HitRectangles(2), while index 0
        ' is the area the last test taps for the address book.
        Tap(TestHost.Form, HitRectangles(2).Rectangle)
        Assert.Equal("John Smith", OnUi(Function() TestHost.Form.ContactPanelView.ActiveContact.FullName))
    End Sub

    <Fact>
    Public Sub CellModeAndContainSearch()
        Home()
        ' In cell mode TypeOnKeypad taps a key once per letter place and ends each letter with a
        ' timer tick, instead of holding the key.
        OnUi(Sub() IsTouchMode = False)
        Try
            TypeOnKeypad(TestHost.Form, "sm")
            Assert.Equal(New String() {"Ann Smith", "John Smith"}, ResultNames())
            Home()
            ' With IsContain on, a name matches when the typed text appears anywhere inside it, as
            ' "ill" does in Miller.
            OnUi(Sub() IsContain = True)
            TypeOnKeypad(TestHost.Form, "ill")
            Assert.Equal(New String() {"Frank Miller"}, ResultNames())
        Finally
            OnUi(Sub()
                     IsTouchMode = True
                     IsContain = False
                 End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub Language2MatchesFinalLetters()
        Home()
        OnUi(Sub() TestHost.Form.CycleLanguage())
        TypeOnKeypad(TestHost.Form, "כהנ")
        ' The typed last letter differs from the last letter of the matched name, so this match
        ' depends on ReplaceLastLetters, which the second half turns off and then expects no
        ' results.
        Assert.Equal(New String() {"דנה כהן"}, ResultNames())
        OnUi(Sub() ReplaceLastLetters = False)
        Try
            Home()
            OnUi(Sub() TestHost.Form.CycleLanguage())
            TypeOnKeypad(TestHost.Form, "כהנ")
            Assert.Empty(ResultNames())
        Finally
            OnUi(Sub() ReplaceLastLetters = True)
        End Try
    End Sub

    <Fact>
    Public Sub MoreThanFourOpensTheAddressBookOnTheMatches()
        Home()
        OnUi(Sub() IsContain = True)
        Try
            TypeOnKeypad(TestHost.Form, "a")
            ' "a" matches many contacts under IsContain, but CurrentResultIndex stops at 4.
            Assert.Equal(4, OnUi(Function() CurrentResultIndex))
            Tap(TestHost.Form, HitRectangles(0).Rectangle)
            Dim book As AddressBookForm = OnUi(Function() TestHost.Form.ActionMenuView)
            ' The address book opened from index 0 holds all 8 matches, not just the four that the
            ' screen listed.
            Assert.Equal(8, CInt(OnUi(Function() Field(book, "matchCount"))))
        Finally
            OnUi(Sub() IsContain = False)
        End Try
    End Sub
End Class
