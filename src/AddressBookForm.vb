' Shows a paged, touch-driven list of contacts: either all of them, or those matching the shared
' SearchNumber by name or by phone number. The constructor lays out nine shared areas (a header,
' five rows, and Back, Close and Next), then fills matchIndexes through LoadContacts. Every
' repaint rebuilds the whole page as one bitmap from firstIndex, matchCount and that list.
' MouseDown records the touched area and draws it pressed. MouseUp then acts on it: it opens a
' ContactInfoForm for a row, moves firstIndex by five for Back or Next, or closes the view.
Imports System.Globalization

Partial Friend NotInheritable Class AddressBookForm
    ''' <summary>
    ''' Positions in Contacts of the matching contacts, in Contacts order. It stays Nothing while
    ''' showAll is set, because rows then index Contacts directly.
    ''' </summary>
    Private matchIndexes As List(Of Integer)
    ''' <summary>
    ''' Number of listed contacts: Contacts.Count when showing all, otherwise matchIndexes.Count.
    ''' Paging and row taps never go past it.
    ''' </summary>
    Private matchCount As Integer
    ''' <summary>
    ''' Position, within the listed contacts, of the contact on the first of the five rows. It is
    ''' always 0 or a multiple of 5.
    ''' </summary>
    Private firstIndex As Integer
    ''' <summary>
    ''' Copy of the area touched in MouseDown; DrawPressedArea paints its background there.
    ''' </summary>
    Private pressedArea As Rectangle
    Private showAll As Boolean
    Private forNumbers As Boolean
    ''' <summary>
    ''' Direction that ShowPage(False) moves in: True for Next, False for Back.
    ''' </summary>
    Private pageForward As Boolean
    ''' <summary>
    ''' Index into areas of the touched row or button (1 to 8), or 0 when the touch hit none of
    ''' them, in which case MouseUp selects nothing.
    ''' </summary>
    Private pressedButton As Integer

    ''' <summary>
    ''' Captions for areas 6, 7 and 8, read with index x - 6.
    ''' </summary>
    Private buttonCaptions As String() = New String(2) {"Back", "Close", "Next"}
    ''' <summary>
    ''' Shared layout: 0 is the header, 1 to 5 are the contact rows and 6 to 8 the bottom buttons.
    ''' CalculateAreas refills it for every new form.
    ''' </summary>
    Private Shared areas As Rectangle() = New Rectangle(8) {}
    Public Sub New(ByVal isForNumbers As Boolean)
        MyBase.New()

        InitializeComponent()
        Me.forNumbers = isForNumbers
        Me.Width = DisplayWidth
        Me.Height = DisplayHeight

        ' The areas must exist before LoadContacts, whose ShowPage calls Refresh, and before any
        ' touch is hit-tested.
        CalculateAreas()
        CheckFullScreen()

        ' Resets the shared ButtonStyle, which MouseDown sets to 1 for the pressed drawing.
        ButtonStyle = 0
        ' An empty or Nothing SearchNumber lists every contact.
        LoadContacts(SearchNumber)
        My.Forms.MainForm.Text = "Address book"
        AddHandler MouseDown, AddressOf AddressBookForm_MouseDown
    End Sub
    ''' <summary>
    ''' Resets paging state and disposes the view. Only when HoldLevel is 1 is the main screen
    ''' restored as well.
    ''' </summary>
    Private Sub CloseView()

        ' Empties the Next area in the shared array; the next constructor's CalculateAreas fills
        ' it again.
        areas(8) = New Rectangle
        matchCount = 0
        firstIndex = 0

        ' Only a search result owns a list; in show-all mode matchIndexes is left alone.
        If showAll = False AndAlso matchIndexes IsNot Nothing Then
            matchIndexes.Clear()
            matchIndexes = Nothing
        End If

        pressedArea = New Rectangle
        If HoldLevel = 1 Then
            Me.Dispose()
            My.Forms.MainForm.ActionMenuView = Nothing

            RestoreMainScreen()
        Else

            Me.Dispose()
            My.Forms.MainForm.ActionMenuView = Nothing

        End If
    End Sub
    ''' <summary>
    ''' S is only tested for emptiness; both searches read SearchNumber itself. The first page is
    ''' shown at the end either way.
    ''' </summary>
    Private Sub LoadContacts(ByVal S As String)
        If S Is Nothing OrElse S = "" Then
            showAll = True
            ' Contacts.Count passes through CShort, so more than 32767 contacts would raise an
            ' OverflowException.
            matchCount = CShort(Contacts.Count)
        Else
            showAll = False
            matchIndexes = New List(Of Integer)
            ' forNumbers, fixed at construction, chooses phone search over name search.
            If forNumbers Then
                'for numbers
                If SearchByNumber() = matchIndexes.Count Then
                    matchCount = matchIndexes.Count
                Else
                    Me.Dispose()
                    'Error empty view
                End If
            Else
                If SearchByName() = matchIndexes.Count Then
                    matchCount = matchIndexes.Count
                Else
                    Me.Dispose()
                    'Error empty view
                End If
            End If
        End If

        ' ShowPage(True) always starts at firstIndex 0; pageForward is left True for the next
        ' ShowPage(False).
        pageForward = True
        ShowPage(True)
    End Sub



    ''' <summary>
    ''' With IsContain, a contact matches if the whole search text occurs anywhere in FullName,
    ''' ignoring case. Otherwise the text is split on spaces into words, and each word is tried as a
    ''' prefix of first, then last, then middle name. Consecutive spaces give empty words, and an
    ''' empty word is a prefix of every name.
    ''' </summary>
    Private Function SearchByName() As Integer
        Dim foundCount As Integer
        Dim searchWords() As String = Split(Trim(SearchNumber), " ")
        Dim lastWordIndex As Integer = searchWords.Length - 1

        For i = 0 To Contacts.Count - 1
            Dim contact = Contacts(i)
            If IsContain Then
                'all text
                If contact.FullName.IndexOf(SearchNumber, System.StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                    matchIndexes.Add(i)
                    foundCount += 1
                End If

            Else
                Dim First, Middle, Last As Boolean
                First = False : Middle = False : Last = False
                ' Each word sets at most one flag, tried in the order first, last, middle. A word
                ' that matches the first name therefore never also counts for the last name.
                For j = 0 To lastWordIndex

                    If First = False AndAlso _
                    contact.FirstName.StartsWith(searchWords(j), System.StringComparison.CurrentCultureIgnoreCase) Then
                        First = True
                    ElseIf Last = False AndAlso _
                    contact.LastName.StartsWith(searchWords(j), System.StringComparison.CurrentCultureIgnoreCase) Then
                        Last = True
                    ElseIf Middle = False AndAlso _
                    contact.MiddleName.StartsWith(searchWords(j), System.StringComparison.CurrentCultureIgnoreCase) Then
                        Middle = True
                    End If

                Next

                ' One word: any matching name part is enough. Two words: two different parts must
                ' match; e.g. "jo sm" against FirstName John and LastName Smith sets First and
                ' Last, so the contact is added. Three or more words: all three parts must have
                ' matched.
                If lastWordIndex = 0 Then
                    If First = False AndAlso Last = False AndAlso Middle = False Then
                        Continue For
                    Else
                        matchIndexes.Add(i)
                        foundCount += 1
                    End If
                ElseIf lastWordIndex = 1 Then
                    If First Then
                        If Last OrElse Middle Then
                            matchIndexes.Add(i)
                            foundCount += 1
                        End If
                    ElseIf Last Then
                        If Middle Then
                            matchIndexes.Add(i)
                            foundCount += 1
                        End If

                    End If

                ElseIf First Then
                    If Last Then
                        If Middle Then
                            matchIndexes.Add(i)
                            foundCount += 1
                        End If

                    End If
                End If

            End If

        Next
        ' Equals how many entries this call added to matchIndexes.
        Return foundCount
    End Function

    Private Function SearchByNumber() As Integer
        Dim foundCount As Integer

        For i = 0 To Contacts.Count - 1
            With Contacts(i)
                ' All three numbers go to ContainsSearchNumber together, so a contact is added
                ' once however many of its numbers match.
                Dim phoneNumbers() As String = New String(2) {.Mobile, .Work, .Home}

                If ContainsSearchNumber(phoneNumbers) Then
                    matchIndexes.Add(i)
                    foundCount += 1
                End If
            End With
        Next
        Return foundCount
    End Function

    ''' <summary>
    ''' Moves one page in the current pageForward direction rather than redrawing the same page.
    ''' </summary>
    Friend Sub RefreshPage()
        ShowPage(False)
    End Sub

    ''' <summary>
    ''' isScreen1 True resets to the first page; False moves five rows in the pageForward direction.
    ''' With matchCount 12, Next takes firstIndex from 0 to 5 to 10, then stays at 10 because 15
    ''' &lt; 12 fails. Back takes 10 to 5, then 5 to 0 because 5 is not above 5. The result is
    ''' always True.
    ''' </summary>
    Private Function ShowPage(ByVal isScreen1 As Boolean) As Boolean

        If isScreen1 Then
            isScreen1 = False
            firstIndex = 0

        Else
            If pageForward Then
                If firstIndex + 5 < matchCount Then firstIndex += 5
            Else
                If firstIndex > 5 Then
                    firstIndex -= 5
                Else
                    firstIndex = 0
                End If
            End If
        End If
        Me.Refresh()
        Return True

    End Function


    ''' <summary>
    ''' The contact panel is added as a child control at the top-left, over the list. ContactIndex
    ''' is a position in Contacts, not in the listed subset.
    ''' </summary>
    Private Sub ShowContact(ByVal ContactIndex As Integer)
        My.Forms.MainForm.ContactPanelView = New ContactInfoForm(ContactIndex)
        Me.Controls.Add(My.Forms.MainForm.ContactPanelView)
        My.Forms.MainForm.ContactPanelView.Location = New Point(0, 0)
        My.Forms.MainForm.ContactPanelView.BringToFront()
    End Sub
    Private Sub AddressBookForm_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseUp
        MainForm.SetTimerState(TimerAction.ClockTimer, TimerPeriod, 0, False)
        ButtonStyle = 0

        ' Redraws the touched area now that ButtonStyle is back to 0; MouseDown drew the same area
        ' with ButtonStyle 1.
        If pressedButton > 0 Then DrawPressedArea(pressedButton)
        Select Case pressedButton
            Case 1 To 5
                ' Row 3 with firstIndex 5 means listed contact 7, which opens only if 7 <
                ' matchCount, so taps on empty rows of the last page do nothing. In search mode
                ' that 7 is mapped through matchIndexes to a position in Contacts.
                If firstIndex + pressedButton - 1 < matchCount Then
                    If showAll Then
                        ShowContact(firstIndex + pressedButton - 1)
                    Else
                        ShowContact(matchIndexes(firstIndex + pressedButton - 1))
                    End If

                End If
            Case 6
                pageForward = False
                ShowPage(False)
                Exit Select
            Case 7
                CloseView()
                Exit Select
            Case 8
                pageForward = True
                ShowPage(False)
                Exit Select

        End Select
    End Sub
    Private Sub AddressBookForm_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles MyBase.Paint
        ' The page is built off-screen and drawn in one call, and the bitmap is disposed right
        ' after.
        Using image1 As Image = CreatePageImage()
            e.Graphics.DrawImage(image1, 0, 0)
        End Using
    End Sub
    ''' <summary>
    ''' Left empty so the background is not erased before Paint covers the form with the full-page
    ''' bitmap, which avoids flicker.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    End Sub
    Private Function CreatePageImage() As Image
        Dim Output1 As New Bitmap(DisplayWidth, DisplayHeight)
        Using grp As Graphics = Graphics.FromImage(Output1)

            ' The rows have the header's size, so one image made from areas(0) serves all five
            ' rows.
            Using rowImage As Image = CreateButtonImage(areas(0), AppColor.AddressBook, 4)
                Using bottomImage As Image = CreateButtonImage(areas(6), AppColor.ContactBottomLine, 4)
                    Using headerImage As Image = CreateButtonImage(areas(0), AppColor.ContactToopLine, 4)

                        Dim matchedNumbers As String = String.Empty
                        Dim H1 As String
                        If showAll Then
                            H1 = "All " & matchCount.ToString(CultureInfo.CurrentCulture) & " contacts"
                        ElseIf forNumbers Then
                            ' For number searches, a leading 0 of SearchNumber is left out of the
                            ' heading text.
                            If SearchNumber.StartsWith("0", System.StringComparison.OrdinalIgnoreCase) Then
                                H1 = matchCount.ToString(CultureInfo.CurrentCulture) & " contacts Contain " & Chr(34) & SearchNumber.Substring(1) & Chr(34)
                            Else
                                H1 = matchCount.ToString(CultureInfo.CurrentCulture) & " contacts Contain " & Chr(34) & SearchNumber & Chr(34)
                            End If
                        ElseIf IsContain Then
                            H1 = matchCount.ToString(CultureInfo.CurrentCulture) & " contacts Contain " & Chr(34) & SearchNumber & Chr(34)
                        Else
                            H1 = matchCount.ToString(CultureInfo.CurrentCulture) & " contacts start with " & Chr(34) & SearchNumber & Chr(34)
                        End If

                        Dim x As Integer = 0
                        Do While x < 9
                            Select Case x
                                Case 0
                                    'heading
                                    grp.DrawImage(headerImage, areas(x).X, areas(x).Y)
                                    grp.DrawString(H1, Arial13Regular, GetAccentBrush(), areas(x), CenterBothStringFormat)
                                    Exit Select
                                Case 1 To 5
                                    'draw back
                                    grp.DrawImage(rowImage, areas(x).X, areas(x).Y)
                                    ' Row x shows listed contact firstIndex + x - 1; rows past
                                    ' matchCount get only their background.
                                    Dim ContactIndex As Integer = firstIndex + x - 1
                                    If ContactIndex < matchCount Then
                                        Dim contact As StructureContact

                                        If showAll Then
                                            contact = Contacts(ContactIndex)
                                        Else
                                            contact = Contacts(matchIndexes(ContactIndex))
                                        End If

                                        Dim numberToTest(0) As String
                                        If forNumbers Then
                                            ' Rebuilt for each row. Each non-empty number is
                                            ' tested on its own so the label lists only the
                                            ' numbers that match, e.g. " M:<mobile> H:<home>" when
                                            ' the mobile and home numbers match but the work
                                            ' number does not.
                                            matchedNumbers = String.Empty
                                            If Not contact.Mobile = String.Empty Then
                                                numberToTest(0) = contact.Mobile
                                                If ContainsSearchNumber(numberToTest) Then matchedNumbers = " M:" & contact.Mobile
                                            End If

                                            If Not contact.Work = String.Empty Then
                                                numberToTest(0) = contact.Work
                                                If ContainsSearchNumber(numberToTest) Then matchedNumbers = matchedNumbers & " W:" & contact.Work
                                            End If

                                            If Not contact.Home = String.Empty Then
                                                numberToTest(0) = contact.Home
                                                If ContainsSearchNumber(numberToTest) Then matchedNumbers = matchedNumbers & " H:" & contact.Home
                                            End If


                                            'Draw Full Name
                                            grp.DrawString(contact.FullName, Arial12Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), New Rectangle(areas(x).X, areas(x).Y + 5 * ScaleFactor, areas(x).Width, 15 * ScaleFactor), CenterStringFormat)
                                            grp.DrawString(matchedNumbers, Arial11Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), New Rectangle(areas(x).X, areas(x).Y + 22 * ScaleFactor, areas(x).Width, areas(x).Height - 30 * ScaleFactor), CenterStringFormat)
                                        Else
                                            matchedNumbers = contact.FullName
                                            grp.DrawString(contact.FullName, Arial14Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), CType(areas(x), RectangleF), CenterBothStringFormat)
                                        End If

                                    End If
                                    Exit Select
                                Case 6 To 8
                                    'bottom buttons
                                    grp.DrawImage(bottomImage, areas(x).X, areas(x).Y)
                                    grp.DrawString(buttonCaptions(x - 6), Arial13Regular, GetAccentBrush(), CType(areas(x), RectangleF), CenterBothStringFormat)
                                    Exit Select
                            End Select
                            If IsDayMode Then
                                grp.DrawRectangle(pen_dayC, 0, 0, Me.Width - 1, Me.Height - 1)
                            Else
                                grp.DrawRectangle(pen_NightC, 0, 0, Me.Width - 1, Me.Height - 1)
                            End If

                            x = x + 1
                        Loop


                    End Using
                End Using
            End Using

        End Using
        ' The caller owns the returned bitmap and must dispose it, as the Paint handler does.
        Return Output1
    End Function

    ''' <summary>
    ''' Sets the shared IsFullScreen only when SmsTemplates has exactly ten entries; otherwise the
    ''' flag keeps its earlier value. Entry 9 equal to DefaultDpi as text turns it on. Failing that,
    ''' ButtonSizes(0) below 9 or ButtonSizes(1) below 2 turns it on; e.g. 12 and 1 gives True.
    ''' </summary>
    Private Shared Sub CheckFullScreen()

        If SmsTemplates.Length = 10 Then
            If SmsTemplates(9) IsNot Nothing AndAlso SmsTemplates(9) = DefaultDpi.ToString(CultureInfo.CurrentCulture) Then
                IsFullScreen = True
            Else
                If ButtonSizes(0) < 9 Then
                    IsFullScreen = True
                ElseIf ButtonSizes(1) < 2 Then
                    IsFullScreen = True
                Else
                    IsFullScreen = False
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Draws straight to the screen with CreateGraphics, outside Paint, so the drawing lasts only
    ''' until the next repaint. The background uses pressedArea, while the text uses areas(y). Rows
    ''' show the contact's name with the DarkRed_Yellow brush; buttons show their caption in
    ''' Arial12Regular.
    ''' </summary>
    Private Sub DrawPressedArea(ByVal y As Integer)
        'this only write 1 line area
        Using grp As Graphics = Me.CreateGraphics()

            Using image1 As Image = CreateButtonImage(pressedArea, AppColor.ContactBottomLine, 4)
                grp.DrawImage(image1, pressedArea.X, pressedArea.Y)
            End Using


            Dim SS As String
            Select Case y
                Case 1 To 5
                    If firstIndex - 1 + y < matchCount Then
                        If showAll Then
                            SS = Contacts(firstIndex - 1 + y).FullName
                        Else
                            SS = Contacts(matchIndexes(firstIndex - 1 + y)).FullName
                        End If

                        grp.DrawString(SS, Arial14Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), CType(areas(y), RectangleF), CenterBothStringFormat)
                    End If
                    Exit Select
                Case 6 To 8
                    grp.DrawString(buttonCaptions(y - 6), Arial12Regular, GetAccentBrush(), CType(areas(y), RectangleF), CenterBothStringFormat)
                    Exit Select
            End Select

            If IsDayMode Then
                grp.DrawRectangle(pen_dayC, 0, 0, Me.Width - 1, Me.Height - 1)
            Else
                grp.DrawRectangle(pen_NightC, 0, 0, Me.Width - 1, Me.Height - 1)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' The header and the five rows share one height; Back, Close and Next share the bottom line.
    ''' </summary>
    Private Shared Sub CalculateAreas()
        ' Fifty scaled pixels go to the bottom line and the rest splits into six rows; the buttons
        ' take whatever the integer division leaves. With DisplayHeight 320, DisplayWidth 240 and
        ' ScaleFactor 1, rowHeight is 45 and rows start at 0, 45, up to 225. The three buttons are
        ' then 80 wide and 50 high at y 270.
        Dim rowHeight As Integer = (DisplayHeight - 50 * ScaleFactor) \ 6
        For i As Integer = 0 To 5
            areas(i) = New Rectangle(0, i * rowHeight, DisplayWidth, rowHeight)
        Next
        For i As Integer = 0 To 2
            areas(6 + i) = New Rectangle(i * (DisplayWidth \ 3), 6 * rowHeight, DisplayWidth \ 3, DisplayHeight - 6 * rowHeight)
        Next
    End Sub

    ''' <summary>
    ''' Picks the row or button under the finger and shows it pressed. Holding Close starts the
    ''' paging timer, whose second step (HoldLevel 1) makes Close restore the main screen too.
    ''' </summary>
    Private Sub AddressBookForm_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Each touch starts from HoldLevel 0 and no pressed button, so a touch outside areas 1 to
        ' 8 gives MouseUp nothing to act on.
        HoldLevel = 0
        pressedButton = 0
        ' The header, area 0, is never hit-tested.
        For i As Integer = 1 To 8
            If areas(i).Contains(e.X, e.Y) Then
                ButtonStyle = 1
                pressedButton = i
                pressedArea = areas(i)
                DrawPressedArea(i)
                Win32.NativeMethods.PlayAppClick(False)
                ' The lambda reads pressedButton when it runs, not when it is assigned.
                MainForm._paintHandler = Sub() DrawPressedArea(pressedButton)
                If i = 7 Then MainForm.SetTimerState(TimerAction.PagingMain, LongTouchInterval, 1, True)
                Return
            End If
        Next
    End Sub

End Class
