' Provides a full-screen text entry panel driven by a twelve-key touch keypad, used to write an
' SMS, an e-mail or a note, or to edit one field of a contact. The text being built lives in the
' shared AppState.SearchNumber, and _composedText is the copy painted in the text area. MouseDown
' hit-tests a key or one of the buttons above the keypad. Key presses flow through GetKeyChar,
' then ComposeText and ApplyKeyPress, into SearchNumber. MouseUp either finishes a touch-mode key
' or acts on the tapped area. A word-by-word mode splits the text into _words and joins them back
' on save.
Imports Microsoft.WindowsMobile.PocketOutlook

Partial Friend NotInheritable Class TextEntryControl

#Region "Declare"
    ''' <summary>
    ''' Each value is an index into _areas. MouseDown casts its loop counter 0 to 3 to this type,
    ''' and HandleWordEditClick casts its counter 7 to 9, so the values must stay in step with the
    ''' layout built in Initialize.
    ''' </summary>
    Private Enum RecsNames
        edit = 0
        Num = 1
        Len2 = 2
        MainText = 3
        HelpText = 4
        OldText = 5
        OldTextBackColor = 6
        Left = 7
        Save = 8
        Right = 9
    End Enum

    ' 0 edit, 1 num, 2 lang2, 3 main text, 4 placeholder, 5 info, 6 text, 7 left, 8 save, 9 right
    Private _areas() As StructureRectangle
    ''' <summary>
    ''' Copy of the text drawn in the text area. RedrawTextArea and SaveWordEdit copy SearchNumber
    ''' into it. GetKeyChar and RestoreKey test it for empty, which gives the star key its Paste and
    ''' Restore role instead of space and new line.
    ''' </summary>
    Friend _composedText As String
    Private _previousKeyIndex As Integer ' key index before the current press
    ''' <summary>
    ''' Picks the delivery branch in HandleAreaClick when the text is tapped. Sms, Email and Note
    ''' send or store the text, and any other value saves it as contact data.
    ''' </summary>
    Private _contactDataType As AppState.ContactDataType
    ''' <summary>
    ''' Drawn centred in area 4 and also set as MainForm.Text.
    ''' </summary>
    Private _placeholderText As String
    ''' <summary>
    ''' Drawn in area 5. For messages it is the recipient name, followed by the address for SMS and
    ''' e-mail.
    ''' </summary>
    Private _infoText As String
    Private _recipientName As String
    Private _recipientAddress As String
    ''' <summary>
    ''' Separates sending from saving, and makes a tap on the text of a field edit do nothing when
    ''' HoldLevel is not 0. For ReplySms, ConfirmSendSms shows the stored recipient name.
    ''' </summary>
    Private _textFor As AppState.TextFor
    ''' <summary>
    ''' Created in Initialize and used for the placeholder and info lines. The edit button disposes
    ''' it when HoldLevel is not 0.
    ''' </summary>
    Private _placeholderBrush As SolidBrush
    ''' <summary>
    ''' Set only by the reply constructor. It makes the greeting dialog, opened from the empty text
    ''' area, use SenderFirstName or no name instead of the active contact's first name.
    ''' </summary>
    Private _usePlaceholder As Boolean
    ''' <summary>
    ''' Used with _usePlaceholder. True makes the greeting dialog open with an empty name.
    ''' </summary>
    Private _isNamePainted As Boolean
    ''' <summary>
    ''' Set by MouseDown for areas 0 to 3 and by HandleWordEditClick for 7 to 9. HandleAreaClick and
    ''' RedrawActiveKey both act on it after the press.
    ''' </summary>
    Private _clickedArea As RecsNames ' what is clicked
    Private _clickedRectangle As StructureRectangle ' what is clicked
    Private _isKeyboardPress As Boolean ' true when the mouse went down on the keyboard
    Private _pressedKeyRectangle As System.Drawing.Rectangle ' which key was pressed
    ''' <summary>
    ''' The char set that ApplyKeyPress loads again after one letter is typed in spChars. The Num
    ''' button sets it to the default set, and the Len2 button to the set active before its switch.
    ''' </summary>
    Private _previousCharSet As AppState.CharSet
    ''' <summary>
    ''' Mouse-down point. RedrawActiveKey uses it to find which word-edit button to repaint.
    ''' </summary>
    Private _clickPoint As System.Drawing.Point
    ''' <summary>
    ''' Restart count of the touch-mode cycle, reset on each mouse down. Each restart adds 25 to the
    ''' timer period in AdvanceKeyCycle.
    ''' </summary>
    Private _repeatCount As Integer
    ''' <summary>
    ''' Words being edited in word mode, in reading order or reversed (see _isReversed). The token
    ''' "(newline)" stands for a line break between words.
    ''' </summary>
    Private _words() As String
    ''' <summary>
    ''' The text split on single spaces when word editing starts. Line feeds stay inside these
    ''' words.
    ''' </summary>
    Private _originalWords() As String
    Private _isWordEditMode As Boolean ' true while editing word by word
    ''' <summary>
    ''' Index into _words of the word shown in the middle. As a Byte it holds 0 to 255.
    ''' </summary>
    Private _wordIndex As Byte
    Private _isReversed As Boolean ' words are kept from last to first
    ''' <summary>
    ''' Word shown to the left of the current one, or "*" when there is none.
    ''' </summary>
    Private _previousWord As String
    ''' <summary>
    ''' Word shown to the right of the current one, or "*" when there is none.
    ''' </summary>
    Private _nextWord As String
    ''' <summary>
    ''' ComposeText sets it when the text has more than two space-separated parts, a paste of kept
    ''' text sets it, and a word-edit save sets it. Erase-all clears it. It switches the edit button
    ''' label between Close and Edit / Close, and decides whether that button starts word editing.
    ''' </summary>
    Private _isChanged As Boolean
    ''' <summary>
    ''' Alignment last chosen by GetTextAlignment. It is kept for char sets that do not choose one.
    ''' </summary>
    Private _alignment As StringAlignment
    ''' <summary>
    ''' Text length and font size from the last GetFittingFont call. The next call starts from the
    ''' last fitted size instead of shrinking from full size each time.
    ''' </summary>
    Private _lastTextLength As Integer
    Private _lastFontSize As Single
#End Region 'declare  

#Region "New"
    ''' <summary>
    ''' An SMS to a number typed on the keypad, to the last called number, or a reply to a sender.
    ''' </summary>
    Friend Sub New(ByVal recipientName As String, ByVal recipientAddress As String, ByVal isFromKeyboard As Boolean)
        ' The text starts empty, and the info line joins name and address with a space.
        _textFor = AppState.TextFor.ReplySms
        _contactDataType = AppState.ContactDataType.Sms
        _usePlaceholder = True
        ' Read by HandleAreaClick. When True, the greeting dialog opens with an empty name instead
        ' of SenderFirstName.
        _isNamePainted = isFromKeyboard
        _recipientName = recipientName
        _recipientAddress = recipientAddress
        Initialize("Sms", recipientName & " " & recipientAddress, AppState.DefaultCharSet, String.Empty)
    End Sub

    ''' <summary>
    ''' Edits one field of the open contact. The numbers open on the numbers keypad.
    ''' </summary>
    Friend Sub New(ByVal data As String, ByVal helpText As String, ByVal oldText As String, ByVal dataType As AppState.ContactDataType)
        ' The field's current value is the starting text. helpText becomes the placeholder and
        ' oldText the info line.
        _textFor = AppState.TextFor.EditData
        _contactDataType = dataType
        Dim charSet As AppState.CharSet = AppState.DefaultCharSet
        ' The three phone-number types open on the numbers set. Every other type opens on the
        ' default set.
        If dataType = AppState.ContactDataType.Home OrElse dataType = AppState.ContactDataType.Work OrElse dataType = AppState.ContactDataType.Mobile Then charSet = AppState.CharSet.numbers
        Initialize(helpText, oldText, charSet, data)
    End Sub

    ''' <summary>
    ''' An SMS, an e-mail or a note (Memo) to the contact open in the contact card.
    ''' </summary>
    Friend Sub New(ByVal textFor As AppState.TextFor)
        ' Recipient data is read here from the contact open in ContactPanelView. Sending reads
        ' ActiveContact again for the e-mail recipient and for the SMS name shown in the
        ' confirmation.
        Dim contact As StructureContact = MainForm.ContactPanelView.ActiveContact
        _textFor = textFor
        _recipientName = contact.FullName
        Select Case textFor
            Case AppState.TextFor.Email
                _contactDataType = AppState.ContactDataType.Email
                _recipientAddress = contact.Email
                Initialize("Email", contact.FullName & " " & contact.Email, AppState.DefaultCharSet, String.Empty)
            ' A note has no address, so _recipientAddress is not set and the info line is only the
            ' name.
            Case AppState.TextFor.Memo
                _contactDataType = AppState.ContactDataType.Note
                Initialize("Note", contact.FullName, AppState.DefaultCharSet, String.Empty)
            ' Any other TextFor value, Sms included, writes an SMS to the contact's mobile number.
            Case Else
                _contactDataType = AppState.ContactDataType.Sms
                _recipientAddress = contact.Mobile
                Initialize("Sms", contact.FullName & " " & contact.Mobile, AppState.DefaultCharSet, String.Empty)
        End Select
    End Sub

    ''' <summary>
    ''' Lays out the areas (0 to 2 the buttons above the keypad, 3 the text area holding the
    ''' placeholder 4, the info line 5, the text 6 and the word-edit buttons 7 to 9), keeps the
    ''' search and keypad for ResetToClock and starts from the given text.
    ''' </summary>
    Private Sub Initialize(ByVal placeholderText As String, ByVal infoText As String, ByVal charSet As AppState.CharSet, ByVal text As String)
        InitializeComponent()
        Size = New Size(AppState.DisplayWidth, AppState.DisplayHeight)
        Dim scale As Integer = AppState.ScaleFactor
        Dim buttonWidth As Integer = AppState.DisplayWidth \ 3
        ' Worked example with DisplayWidth 240, DisplayHeight 320, KeypadHeight 200 and
        ' ScaleFactor 1. buttonWidth is 80 and mainHeight is 320 - 200 - 40 = 80. Buttons 0 to 2
        ' then sit at Y 80 to 120, right on top of the keyboard, and areas 7 to 9 span Y 43 to 80
        ' inside the text area.
        Dim mainHeight As Integer = AppState.DisplayHeight - AppState.KeypadHeight - 40 * scale
        ReDim _areas(9)
        For i As Integer = 0 To 2
            _areas(i).Rectangle = New Rectangle(i * buttonWidth, mainHeight, buttonWidth, 40 * scale)
            _areas(7 + i).Rectangle = New Rectangle(i * buttonWidth, 43 * scale, buttonWidth, mainHeight - 43 * scale)
        Next
        ' With the same numbers, area 3 is 240 by 80. Area 4 spans Y 30 to 65 and area 5 spans Y
        ' 55 to 77. Area 6 is the text area inset by 5 on every side: (5, 5, 230, 70).
        _areas(3).Rectangle = New Rectangle(0, 0, AppState.DisplayWidth, mainHeight)
        _areas(4).Rectangle = New Rectangle(0, 30 * scale, AppState.DisplayWidth, 35 * scale)
        _areas(5).Rectangle = New Rectangle(0, mainHeight - 25 * scale, AppState.DisplayWidth, 22 * scale)
        _areas(6).Rectangle = New Rectangle(5 * scale, 5 * scale, AppState.DisplayWidth - 10 * scale, mainHeight - 10 * scale)
        _placeholderText = placeholderText
        _infoText = infoText
        ' A new brush is made from the theme brush's colour, so this control can dispose it
        ' without touching the shared theme brush.
        _placeholderBrush = New SolidBrush(AppState.GetThemeBrush(AppState.BrushesColor.DarkGray_LightGray).Color)
        ' ButtonStyle is shared. MouseDown sets it to 1 and MouseUp sets it back to 0, and
        ' RestoreKey refreshes the star key label only while it is 0.
        AppState.ButtonStyle = 0
        ' The active set and the search text are copied before LoadCharSet and the assignment
        ' below overwrite them.
        AppState.PreviousCharSet = AppState.ActiveCharSet
        AppState.LoadCharSet(charSet, True)
        AppState.PreviousSearchNumber = AppState.SearchNumber
        ' SearchNumber is the working text for the whole control. Every key press rewrites it
        ' through ComposeText.
        AppState.SearchNumber = text
        _composedText = text
        ' GetFittingFont starts from this size, so the first long text is fitted down from the
        ' full free-text font.
        _lastFontSize = AppState.freeTextFont.Size
        MainForm.Text = placeholderText
    End Sub
#End Region

#Region "Mouse down"

    Private Sub TextEntryControl_MouseDown(ByVal sender As Object, ByVal E As MouseEventArgs) Handles MyClass.MouseDown
        ' Stays 1 until MouseUp. RestoreKey and RedrawActiveKey below are called while it is 1.
        AppState.ButtonStyle = 1
        ' Kept for RedrawActiveKey, which finds the word-edit button under this point.
        _clickPoint.X = E.X
        _clickPoint.Y = E.Y
        ' The keyboard is the bottom strip, KeypadHeight pixels high. With DisplayHeight 320 and
        ' KeypadHeight 200, any Y above 120 is a key press.
        If E.Y > AppState.DisplayHeight - AppState.KeypadHeight Then ' keyboard
            _isKeyboardPress = True
            ' Saved before the hit test overwrites PressedKeyIndex, so HandleKeyPress can tell a repeat
            ' tap on the same key from a new key.
            _previousKeyIndex = AppState.PressedKeyIndex
            ' Keys 0 to 11 are the keypad. GetKeyChar treats 9 as backspace, 10 as pound and 11 as
            ' star. If no key contains the point, PressedKeyIndex and KeyCharCount keep their previous
            ' values, and the press counts as the last key again.
            For q As Integer = 0 To 11
                If (AppState.KeyRectangles(q).Contains(E.X, E.Y)) Then
                    _pressedKeyRectangle = AppState.KeyRectangles(q)
                    AppState.PressedKeyIndex = q
                    ' KeyCharCount is the number of characters on the key. HandleKeyPress wraps
                    ' KeyCharIndex at this count.
                    AppState.KeyCharCount = AppState.KeyLabelChars(AppState.PressedKeyIndex).Length
                    ' Draws the hit key at once, while ButtonStyle is still 1.
                    RestoreKey()
                    Exit For
                End If
            Next
            ' In touch mode the character is chosen by the timed cycle, not by the tap count. Each
            ' press restarts at column 0 with a fresh repeat count, AdvanceKeyCycle takes the
            ' first character and arms the timer, and the text is composed only on MouseUp.
            ' Otherwise HandleKeyPress composes the text at once.
            If AppState.IsTouchMode Then
                _repeatCount = 0
                AppState.KeyCharIndex = 0
                AdvanceKeyCycle(False)
            Else
                HandleKeyPress()
            End If
        Else
            _isKeyboardPress = False
            ' Only areas 0 to 3 are hit-tested here. A press on word buttons 7 to 9 lies inside
            ' area 3, so it is recorded as MainText and sorted out in HandleWordEditClick.
            For q As Integer = 0 To 3
                If _areas(q).Rectangle.Contains(E.X, E.Y) Then
                    O3Touch.Win32.NativeMethods.PlayAppClick(False)
                    _clickedRectangle = _areas(q)
                    _clickedArea = CType(q, RecsNames)
                    ' The Num button does not start the TextBoxMain timer. The edit, Len2 and text
                    ' areas do.
                    If _clickedArea = RecsNames.edit OrElse _clickedArea = RecsNames.Len2 OrElse _clickedArea = RecsNames.MainText Then
                        MainForm.SetTimerState(AppState.TimerAction.TextBoxMain, AppState.TouchInterval, 1, True)
                    End If
                    ' Draws the chosen area at once, reading the _clickedRectangle and
                    ' _clickedArea just set.
                    RedrawActiveKey()
                    Exit For
                End If
            Next
        End If
    End Sub
#End Region

#Region "Mouse up"
    Private Sub TextEntryControl_MouseUp(ByVal sender As Object, ByVal E As MouseEventArgs) Handles MyClass.MouseUp

        ' Every release restarts the clock timer, whether a key or an area was pressed.
        MainForm.SetTimerState(AppState.TimerAction.ClockTimer, AppState.TimerPeriod, 0, False)
        AppState.ButtonStyle = 0
        If _isKeyboardPress Then
            ' Touch mode composes the text here, because MouseDown only picked the character. In
            ' the other mode HandleKeyPress already composed the text on the press, and only the
            ' screen timer is started.
            If AppState.IsTouchMode Then
                AppState.SearchNumber = ComposeText()
                RedrawTextArea()
            Else
                AppState.StartTimerForScreen(AppState.screensname.TextBox)
            End If
            ' Called after ButtonStyle has gone back to 0, so the star key label is refreshed too.
            RestoreKey()
        Else
            ' The action follows the area recorded on MouseDown. The release point is hit-tested
            ' again only for the word-edit buttons.
            HandleAreaClick(E)
        End If

    End Sub

    ''' <summary>
    ''' Acts on the area recorded by MouseDown. Tapping the text sends, stores or pastes. Num and
    ''' Len2 swap the key set and redraw the keyboard. The edit button saves word edits, enters word
    ''' editing or closes.
    ''' </summary>
    Private Sub HandleAreaClick(ByVal E As MouseEventArgs)
        ' Repaints the released button before any action can replace the screen.
        RedrawActiveKey()
        Dim str As String
        Dim namePart As String

        Select Case _clickedArea
            Case RecsNames.MainText
                If _isWordEditMode Then ' edit mode 
                    HandleWordEditClick(E)
                Else
                    ' With HoldLevel 0, tapping the text delivers it according to
                    ' _contactDataType. Empty text is never sent, saved or applied for SMS, e-mail
                    ' or note. Contact data is applied even when empty.
                    If AppState.HoldLevel = 0 Then
                        If _contactDataType = AppState.ContactDataType.Sms Then
                            If AppState.SearchNumber = String.Empty Then Exit Sub
                            ' Any other TextFor saves the text to the active contact instead of
                            ' sending it.
                            If _textFor = AppState.TextFor.Sms OrElse _textFor = AppState.TextFor.ReplySms Then
                                ConfirmSendSms()
                            Else
                                MainForm.ContactPanelView.SaveNewData(AppState.SearchNumber, _contactDataType)
                            End If
                        ElseIf _contactDataType = AppState.ContactDataType.Email Then
                            If AppState.SearchNumber = String.Empty Then Exit Sub
                            If _textFor = AppState.TextFor.Email Then
                                ConfirmSendEmail()
                            Else
                                MainForm.ContactPanelView.SaveNewData(AppState.SearchNumber, _contactDataType)
                            End If
                        ElseIf _contactDataType = AppState.ContactDataType.Note Then
                            If AppState.SearchNumber = String.Empty Then Exit Sub
                            ' Both outcomes put the contact's full name back into SearchNumber
                            ' before ResetToClock. A failed AppendNote also shows a message first.
                            AppState.ShowWaitMessage(Me, Color.DarkBlue)
                            If Not MainForm.ContactPanelView.AppendNote(AppState.SearchNumber) Then
                                AppState.SearchNumber = MainForm.ContactPanelView.ActiveContact.FullName
                                AppState.ShowMessageDialog(AddressOf AppState.SetResultOk, 0, AppState.HjResult.Close, "Fail saving note")
                                AppState.ResetToClock()
                            Else
                                AppState.SearchNumber = MainForm.ContactPanelView.ActiveContact.FullName
                                AppState.ResetToClock()
                            End If
                        Else    ' contact
                            MainForm.ContactPanelView.SaveNewData(AppState.SearchNumber, _contactDataType)
                        End If
                    Else
                        ' With HoldLevel not 0, tapping the text of a field edit does nothing. For
                        ' messages, empty text either pastes a copied contact or opens the
                        ' greeting dialog.
                        If _textFor = AppState.TextFor.EditData Then
                            Exit Sub
                        End If
                        If AppState.SearchNumber Is Nothing OrElse AppState.SearchNumber = String.Empty Then
                            str = String.Empty
                            Dim namePartOn As Boolean
                            ' Copied contact data is pasted as lines joined by CR LF. With
                            ' CopiedName "N", CopiedMobile "111" and CopiedWork "222", the text
                            ' becomes "N", then "M: 111", then "W: 222".
                            If AppState.CopiedMobile <> Nothing OrElse AppState.CopiedMobile <> String.Empty Then
                                namePartOn = True
                                str = AppState.CopiedName + vbCrLf + "M: " + AppState.CopiedMobile
                            End If
                            If AppState.CopiedWork <> Nothing OrElse AppState.CopiedWork <> String.Empty Then
                                namePartOn = True
                                If str <> String.Empty Then
                                    str = str + vbCrLf + "W: " + AppState.CopiedWork
                                Else
                                    str = AppState.CopiedName + vbCrLf + "W: " + AppState.CopiedWork
                                End If
                            End If
                            ' namePartOn is only set after str has been filled, so the copied card
                            ' replaces the text rather than being appended.
                            If namePartOn Then
                                If str <> String.Empty Then
                                    _composedText = str
                                Else
                                    _composedText = _composedText + vbCrLf + str
                                End If
                                ' SearchNumber and _composedText are set together before the text
                                ' bitmap is drawn straight to the screen.
                                AppState.SearchNumber = _composedText
                                Using g As Graphics = CreateGraphics()
                                    Using textImage As Image = RenderTextBitmap()
                                        g.DrawImage(textImage, 0, 0)
                                    End Using
                                End Using
                                ' The copied fields are cleared, so one copy pastes only once.
                                AppState.CopiedName = String.Empty
                                AppState.CopiedMobile = String.Empty
                                AppState.CopiedWork = String.Empty
                                Exit Sub
                            End If

                            ' With no copied data, a MessagePanel dialog opens with a first name,
                            ' or with none.
                            If _usePlaceholder Then
                                If _isNamePainted Then
                                    MainForm.DialogView = New MessagePanel(False, False, String.Empty)
                                Else
                                    MainForm.DialogView = New MessagePanel(False, False, AppState.SenderFirstName)
                                End If
                            Else
                                ' Only the first word of the contact's first name is passed, after
                                ' commas and hyphens become spaces. For example, "Ab-Cd" gives
                                ' "Ab".
                                namePart = MainForm.ContactPanelView.ActiveContact.FirstName
                                If namePart IsNot Nothing AndAlso namePart <> String.Empty Then
                                    namePart = Split(namePart.Replace(",", " ").Replace("-", " "), " ")(0)
                                    MainForm.DialogView = New MessagePanel(False, False, namePart)
                                Else
                                    MainForm.DialogView = New MessagePanel(False, False, String.Empty)
                                End If
                            End If
                            ' The dialog is shown over this control by adding it to MainForm and
                            ' bringing it to the front.
                            MainForm.Controls.Add(MainForm.DialogView)
                            MainForm.DialogView.BringToFront()
                            MainForm.DialogView.Refresh()

                        End If
                    End If
                End If

            Case RecsNames.Num
                ' Toggles numbers and special characters, and goes to numbers from any other set.
                ' _previousCharSet is the default set, so the first letter typed in spChars
                ' returns to it.
                _previousCharSet = AppState.DefaultCharSet
                If AppState.ActiveCharSet = AppState.CharSet.numbers Then
                    AppState.LoadCharSet(AppState.CharSet.spChars, True)
                Else
                    AppState.LoadCharSet(AppState.CharSet.numbers, True)
                End If
                AppState.ButtonStyle = 0
                ' The keyboard is redrawn at once rather than on the next Paint, at its offset
                ' DisplayHeight - KeypadHeight.
                Using g2 As Graphics = CreateGraphics()
                    Using keyboardImage As Image = RenderKeyboard()
                        g2.DrawImage(keyboardImage, 0, AppState.DisplayHeight - AppState.KeypadHeight)
                    End Using
                End Using

            Case RecsNames.Len2
                ' Stores the set active before the switch. ApplyKeyPress loads _previousCharSet
                ' again after a letter is typed in spChars.
                _previousCharSet = AppState.ActiveCharSet
                ' With HoldLevel 0, english switches to language2 and every other set to english.
                ' Otherwise capitalEnglish is always loaded.
                If AppState.HoldLevel = 0 Then
                    If AppState.ActiveCharSet = AppState.CharSet.english Then
                        AppState.LoadCharSet(AppState.CharSet.language2, True)
                    Else
                        AppState.LoadCharSet(AppState.CharSet.english, True)
                    End If
                Else
                    AppState.LoadCharSet(AppState.CharSet.capitalEnglish, True)
                End If

                ' The keyboard labels change with the set, so the keyboard is redrawn now, as for
                ' the Num button.
                AppState.ButtonStyle = 0
                Using g2 As Graphics = CreateGraphics()
                    Using keyboardImage As Image = RenderKeyboard()
                        g2.DrawImage(keyboardImage, 0, AppState.DisplayHeight - AppState.KeypadHeight)
                    End Using
                End Using

            Case RecsNames.edit
                ' In word-edit mode this saves the words. With HoldLevel 0, changed text enters
                ' word editing and unchanged text closes. Otherwise the placeholder brush is
                ' released before closing, and unchanged text also returns to the main screen.
                If AppState.HoldLevel = 0 Then
                    If _isWordEditMode Then ' edit mode
                        SaveWordEdit()
                    Else
                        If _isChanged Then
                            StartWordEdit()
                        Else
                            AppState.ResetToClock()
                        End If
                    End If
                Else
                    If _isWordEditMode Then
                        SaveWordEdit()
                        Return
                    End If
                    If _isChanged Then
                        If _placeholderBrush IsNot Nothing Then
                            _placeholderBrush.Dispose()
                            _placeholderBrush = Nothing
                        End If
                        AppState.ResetToClock()
                    Else
                        If _placeholderBrush IsNot Nothing Then
                            _placeholderBrush.Dispose()
                            _placeholderBrush = Nothing
                        End If
                        AppState.ResetToClock()
                        AppState.RestoreMainScreen()
                    End If
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Builds the whole new text from SearchNumber and the last key press. Then, for language2
    ''' only, it may swap the form of the last letters using CharGrid.
    ''' </summary>
    Private Function ComposeText() As String

        Dim textLength As Integer = 0
        Dim str1 As String = String.Empty
        Dim previousChar As String
        ' Empty text skips the part count, the space collapse and the letter swap.
        If AppState.SearchNumber = Nothing OrElse AppState.SearchNumber = String.Empty Then Return ApplyKeyPress(String.Empty)
        ' More than two space-separated parts, such as "a b c", marks the text changed and keeps
        ' it in PlaceholderText. The star key pastes that back when the text is empty. "a b"
        ' counts as unchanged.
        If Split(AppState.SearchNumber, " ").Length > 2 Then
            AppState.PlaceholderText = AppState.SearchNumber ' kept for a later paste
            _isChanged = True
        Else
            _isChanged = False
        End If
        ' One pass of Replace turns each double space into one, so four spaces become two.
        str1 = ApplyKeyPress(AppState.SearchNumber.Replace("  ", " "))
        textLength = str1.Length
        ' Only language2 text of two or more characters goes on. Outside touch mode, a repeat tap
        ' on the same key returns at once, because its letter is still cycling.
        If AppState.ActiveCharSet = AppState.CharSet.language2 AndAlso textLength > 1 Then
            If textLength < 2 Then
                Return str1
            ElseIf Not AppState.IsTouchMode AndAlso AppState.IsSameKeyPressed Then
                Return str1
            End If
        Else
            Return str1
        End If
        ' The letter swap is a setting. When it is off, the composed text is returned as is.
        If Not AppState.ReplaceLastLetters Then
            Return str1
        End If

        ' CharGrid rows pair a form in column 0 with one in column 1. If the last character is a
        ' word separator, the letter before it is swapped from its column 0 form to its column 1
        ' form. Otherwise, a last letter found in column 1 is swapped back to column 0. With a row
        ' (x, y), "ax" plus a space gives "ay ", and typing y at the end gives x.
        Dim WasLetterChange As Boolean = True
        Dim str2 As String = str1.Substring(textLength - 1, 1)
        For Each separator As Char In AppState.WordSeparators
            If (CType(separator, String) = str2) Then
                ' textLength is at least 2 here, because of the language2 length check above.
                previousChar = str1.Substring(textLength - 2, 1) ' letter before 
                For n As Integer = 0 To AppState.CharGrid.GetUpperBound(0)
                    If previousChar = CType(AppState.CharGrid(n, 0), String) Then
                        WasLetterChange = False
                        Return str1.Remove(textLength - 2, 1).Insert(textLength - 2, CType(AppState.CharGrid(n, 1), String))
                    End If
                Next

                Exit For
            End If
        Next
        If WasLetterChange Then
            For n As Integer = 0 To AppState.CharGrid.GetUpperBound(0)
                If str2 = CType(AppState.CharGrid(n, 1), String) Then
                    Return str1.Remove(textLength - 1, 1) + CType(AppState.CharGrid(n, 0), String)
                End If
            Next
        End If
        Return str1

    End Function

    ''' <summary>
    ''' Returns the text that results from applying the last key press to value. GetKeyChar has
    ''' already classified that press in LastKeyPressType.
    ''' </summary>
    Private Function ApplyKeyPress(ByVal value As String) As String
        Dim len As Integer = value.Length
        Select Case AppState.LastKeyPressType
            Case AppState.KeyPressType.FastDial
                Return String.Empty
            Case AppState.KeyPressType.Letter
                ' A letter typed while spChars is active returns the keyboard to _previousCharSet
                ' and redraws it, so special characters last for one letter.
                If AppState.ActiveCharSet = AppState.CharSet.spChars AndAlso AppState.LastKeyChar <> CType(String.Empty, Char) Then
                    AppState.LoadCharSet(_previousCharSet, True) ' back to letters
                    Using g5 As Graphics = CreateGraphics()
                        Using keyboardImage As Image = RenderKeyboard()
                            g5.DrawImage(keyboardImage, 0, AppState.DisplayHeight - AppState.KeypadHeight)
                        End Using
                    End Using
                End If
                ' The empty char stands for no character. On empty text it gives empty text, and
                ' in touch mode it leaves the text as it is.
                If len = 0 Then ' new string
                    If AppState.LastKeyChar = CType(String.Empty, Char) Then
                        Return String.Empty
                    Else
                        Return CType(AppState.LastKeyChar, String)
                    End If
                ElseIf AppState.IsTouchMode Then
                    If AppState.LastKeyChar = CType(String.Empty, Char) Then
                        Return value
                    Else
                        Return value + CType(AppState.LastKeyChar, String)
                    End If
                Else
                    ' Multi-tap outside touch mode: a repeat on the same key replaces the last
                    ' letter. With a key "abc", three quick taps turn "a" into "b", then into "c".
                    If AppState.IsSameKeyPressed Then
                        Return value.Remove(len - 1, 1) + CType(AppState.LastKeyChar, String) ' replace the last letter
                    Else
                        Return value + CType(AppState.LastKeyChar, String)
                    End If
                End If
            Case AppState.KeyPressType.Backspace
                If len > 0 Then
                    Return value.Remove(len - 1, 1)
                Else
                    Return String.Empty
                End If
            Case AppState.KeyPressType.EraseAll
                ' Erase-all also clears _isChanged, so the edit button goes back to Close.
                _isChanged = False
                Return String.Empty
            Case AppState.KeyPressType.AddSpace
                ' A space is never added to empty text, and a line feed is only added after some
                ' text.
                If len > 0 Then
                    Return value + " "
                Else
                    Return String.Empty
                End If
            Case AppState.KeyPressType.ChargeReturnLinefeed
                If len > 0 Then
                    Return value + vbLf
                Else
                    Return value
                End If
            Case AppState.KeyPressType.Paste
                ' Paste replaces the current text with the text kept by ComposeText. _isChanged is
                ' True only when there is something to paste.
                _isChanged = (Not (AppState.PlaceholderText Is Nothing OrElse (AppState.PlaceholderText = String.Empty)))
                Return AppState.PlaceholderText
            Case AppState.KeyPressType.Pound
                Return value + CType(AppState.LastKeyChar, String)
            Case AppState.KeyPressType.Star
                Return value + CType(AppState.LastKeyChar, String)
            ' Error and any other type leave the text unchanged.
            Case Else
                Return value
        End Select

    End Function

#End Region

#Region "Key press"

    ''' <summary>
    ''' With isToRestart the cycle starts over with a blank, silent preview and _repeatCount is
    ''' raised. Otherwise the character at KeyCharIndex is chosen. KeyCharIndex is not wrapped here,
    ''' so a column past the key's last character makes GetKeyChar return the empty char with
    ''' KeyPressType.Error.
    ''' </summary>
    Friend Sub AdvanceKeyCycle(ByVal isToRestart As Boolean)
        If isToRestart Then
            AppState.LastKeyChar = CType(String.Empty, Char)
            ShowKeyPreview(CType(String.Empty, Char), False, True, False)
            _repeatCount += 1
            AppState.KeyCharIndex = 0
        Else
            AppState.LastKeyChar = GetKeyChar(AppState.KeyCharIndex)
            ' In the numbers set, the first column of a digit key is final: the clock timer is
            ' restarted and KeyCharIndex stays 0. Keys 9 to 11 move on to column 1 at once and arm
            ' the touch timer for their second function.
            If AppState.KeyCharIndex = 0 AndAlso AppState.ActiveCharSet = AppState.CharSet.numbers Then
                If (AppState.PressedKeyIndex > 8) Then
                    MainForm.SetTimerState(AppState.TimerAction.TextBoxTouchMode, AppState.TouchInterval, 0, False)
                    AppState.KeyCharIndex += 1
                Else
                    ' restart the timer
                    MainForm.SetTimerState(AppState.TimerAction.ClockTimer, AppState.TimerPeriod, 0, False)
                End If

            Else  ' after the second click on the same key
                ' The second column of backspace (erase all) or star (line feed, or paste on empty
                ' text) ends the cycle. The clock timer replaces the touch timer, the index moves
                ' past the last option, and the key is repainted with ButtonStyle 3.
                If AppState.KeyCharIndex = 1 AndAlso ((AppState.PressedKeyIndex = 9) OrElse (AppState.PressedKeyIndex = 11)) Then
                    MainForm.SetTimerState(AppState.TimerAction.ClockTimer, AppState.TimerPeriod, 0, False)
                    AppState.KeyCharIndex += 1
                    AppState.ButtonStyle = 3
                    RestoreKey()
                Else
                    ' The period passed grows by 25 for each restart of the cycle. With
                    ' _repeatCount 2 it is TouchInterval + 50.
                    MainForm.SetTimerState(AppState.TimerAction.TextBoxTouchMode, (AppState.TouchInterval + (25 * _repeatCount)), 0, False)
                    AppState.KeyCharIndex += 1
                End If
            End If
            ' Feedback plays for the chosen character on this path. The restart path previews a
            ' blank itself.
            PlayKeyFeedback()
        End If
    End Sub

    ''' <summary>
    ''' Letters and number switches show the big-letter preview, with a digit tone for SwToNumbers.
    ''' Any other press only clicks.
    ''' </summary>
    Private Sub PlayKeyFeedback()
        If AppState.LastKeyPressType = AppState.KeyPressType.SwToNumbers Then
            ShowKeyPreview(AppState.LastKeyChar, False, False, True)
        ElseIf AppState.LastKeyPressType = AppState.KeyPressType.Letter Then
            ShowKeyPreview(AppState.LastKeyChar, False, False, False)
        Else
            Win32.NativeMethods.PlayAppClick(False)
        End If
    End Sub


    ''' <summary>
    ''' Copies SearchNumber into _composedText and repaints it at once. In word mode it draws the
    ''' word editor, otherwise the full text bitmap.
    ''' </summary>
    Friend Sub RedrawTextArea()
        If _isWordEditMode Then ' edit mode
            _composedText = AppState.SearchNumber
            DrawWordEditor()
            Exit Sub
        End If

        _composedText = AppState.SearchNumber

        If _isWordEditMode Then ' edit mode
            DrawWordEditor()
            Exit Sub
        End If

        Using g As Graphics = CreateGraphics()
            Using textImage As Image = RenderTextBitmap()
                g.DrawImage(textImage, 0, 0)
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Handles a key outside touch mode, where letters are chosen by tapping the same key again
    ''' while the timer is active.
    ''' </summary>
    Private Sub HandleKeyPress()

        ' While the timer is active, a press on the same key is a repeat and keeps KeyCharIndex,
        ' and a different key starts at column 0. Once the timer has stopped, every press starts
        ' at column 0. IsSameKeyPressed must be set before ComposeText, because ApplyKeyPress
        ' reads it to replace the last letter.
        If AppState.IsTimerActive Then
            MainForm.SetTimerState(AppState.TimerAction.ClockTimer, AppState.TimerPeriod, 0, False)
            If _previousKeyIndex <> AppState.PressedKeyIndex Then
                AppState.IsSameKeyPressed = False
                AppState.KeyCharIndex = 0
            Else
                AppState.IsSameKeyPressed = True
            End If
        Else
            AppState.IsSameKeyPressed = False
            AppState.KeyCharIndex = 0
        End If

        ' The key's character is fetched and classified first. ComposeText then applies it to the
        ' text.
        AppState.LastKeyChar = GetKeyChar(AppState.KeyCharIndex) ' char of the key 
        PlayKeyFeedback()
        AppState.SearchNumber = ComposeText()
        ' KeyCharIndex wraps at KeyCharCount, the key's character count. For a three-character key,
        ' successive repeats use columns 0, 1, 2, 0.
        If AppState.KeyCharIndex + 1 = AppState.KeyCharCount Then
            AppState.KeyCharIndex = 0
        Else
            AppState.KeyCharIndex += 1
        End If

    End Sub

    ''' <summary>
    ''' Reads the character at positionOnKey from the pressed key's label characters and sets
    ''' LastKeyPressType. A missing key or column yields the empty char with type Error. Keys 9 and
    ''' 11 branch on AppState.KeyCharIndex, which is what both callers pass as positionOnKey.
    ''' </summary>
    Private Function GetKeyChar(ByVal positionOnKey As Integer) As Char ' char of the pressed key at the given position
        Dim ch1 As Char
        Try
            ch1 = AppState.KeyLabelChars(AppState.PressedKeyIndex)(positionOnKey)
        Catch ex As ArgumentOutOfRangeException
            AppState.LastKeyPressType = AppState.KeyPressType.Error
            Return String.Empty
        Catch ex As IndexOutOfRangeException
            AppState.LastKeyPressType = AppState.KeyPressType.Error
            Return String.Empty
        End Try
        Select Case AppState.PressedKeyIndex
            Case 9  ' Backspace  
                ' Key 9: column 0 erases one character, and any later column erases all.
                If AppState.KeyCharIndex = 0 Then
                    AppState.LastKeyPressType = AppState.KeyPressType.Backspace
                Else
                    AppState.LastKeyPressType = AppState.KeyPressType.EraseAll
                End If
                Return String.Empty
            Case 10 ' Pound  
                ' Key 10 types its character as a letter in every branch, whether the text is
                ' empty or not.
                If (AppState.SearchNumber.Length = 0 AndAlso AppState.ActiveCharSet <> AppState.CharSet.numbers AndAlso CType(ch1, String) = "+") Then
                    AppState.LastKeyPressType = AppState.KeyPressType.Letter
                    Return ch1
                ElseIf AppState.KeyCharIndex = 0 AndAlso AppState.ActiveCharSet <> AppState.CharSet.numbers AndAlso AppState.SearchNumber.Length = 0 Then
                    AppState.LastKeyPressType = AppState.KeyPressType.Letter
                    Return ch1
                Else
                    AppState.LastKeyPressType = AppState.KeyPressType.Letter
                    Return ch1
                End If
            Case 11 ' Star 
                ' Key 11: on empty _composedText it pastes the kept text, at column 0 it adds a
                ' space, and later columns add a line feed.
                If _composedText = String.Empty Then
                    AppState.LastKeyPressType = AppState.KeyPressType.Paste
                    Return String.Empty
                ElseIf AppState.KeyCharIndex = 0 Then
                    AppState.LastKeyPressType = AppState.KeyPressType.AddSpace
                    Return " "
                Else
                    AppState.LastKeyPressType = AppState.KeyPressType.ChargeReturnLinefeed
                    Return String.Empty
                End If
            Case Else
                AppState.LastKeyPressType = AppState.KeyPressType.Letter
                Return ch1
        End Select

    End Function

    ''' <summary>
    ''' Splits SearchNumber into _words and enters word mode, which shows one word at a time in the
    ''' word editor.
    ''' </summary>
    Private Sub StartWordEdit()
        Dim wordCount As Integer
        Dim currentText As String = AppState.SearchNumber
        ' Split on line feeds only when there is one, so no extra word is counted.
        If currentText = String.Empty Then Exit Sub
        wordCount = 0
        Dim refToDlds() As String = Nothing
        Dim lines() As String = Split(AppState.SearchNumber, vbLf)
        ' Across several lines, empty words are dropped and a "(newline)" token goes between
        ' lines. For example, "ab cd" LF "ef" gives ab, cd, (newline), ef.
        If lines.Length > 1 Then
            For linesIdx As Integer = 0 To lines.Length - 1  ' for each line
                Dim wordsInLinei() As String = Split(lines(linesIdx), " ")
                For Each wordj As String In wordsInLinei
                    If wordj <> String.Empty Then
                        ReDim Preserve refToDlds(wordCount)
                        refToDlds(wordCount) = wordj
                        wordCount += 1
                    End If
                Next

                If linesIdx < lines.Length - 1 Then  ' more lines to come 
                    ReDim Preserve refToDlds(refToDlds.Length)
                    refToDlds(wordCount) = "(newline)"
                    wordCount += 1
                End If
            Next
        Else ' a single line
            ' A single line is split at each space, so "a  b" with two spaces gives a, an empty
            ' word and b. SaveWordEdit skips empty words when joining.
            refToDlds = Split(AppState.SearchNumber, " ")
        End If

        ReDim _words(refToDlds.Length - 1)
        ' For language2 marked left to right, the words are stored last to first.
        If AppState.ActiveCharSet = AppState.CharSet.language2 AndAlso AppState.IsLen2LeftToRight Then
            _isReversed = True
            For n As Integer = 0 To refToDlds.Length - 1
                _words(n) = refToDlds(refToDlds.Length - 1 - n)
            Next
        Else
            _isReversed = False
            _words = refToDlds
        End If
        ' Split on spaces only, so line feeds stay inside words. Used by Save when HoldLevel is
        ' not 0, which rebuilds the text from these words and drops the word edits.
        _originalWords = Split(AppState.SearchNumber, " ")
        ' With fewer than two words, a message is shown and word mode is not entered.
        If _words.Length < 2 Then
            AppState.ShowMessageDialog(AddressOf AppState.SetResultOk, 1, AppState.HjResult.Close, "first write 3 words or more")
            Exit Sub
        End If

        ' The shown word starts at the text's first word, which is the last index when reversed.
        ' Its outer neighbour is "*".
        If _isReversed Then ' words kept from last to first
            _wordIndex = _words.Length - 1
            _nextWord = "*"
            _previousWord = _words(_words.Length - 2)

        Else
            _wordIndex = 0
            _previousWord = "*"
            _nextWord = _words(1)
        End If
        ' SearchNumber now holds only the shown word, so key presses edit that word alone until
        ' the words are joined again.
        AppState.SearchNumber = _words(_wordIndex)
        _isWordEditMode = True
        DrawWordEditor()

    End Sub
#End Region

    ''' <summary>
    ''' Runs for a release on the text area in word mode. Only the release point decides which of
    ''' the word buttons 7 to 9 was hit.
    ''' </summary>
    Private Sub HandleWordEditClick(ByVal E As MouseEventArgs)
        Dim isHit As Boolean = False

        For w As Integer = 7 To 9
            If _areas(w).Rectangle.Contains(E.X, E.Y) Then
                _clickedArea = CType(w, RecsNames)
                isHit = True
                Exit For
            End If
        Next
        If Not isHit Then Exit Sub
        ' The edited word is written back before the index moves, or the keypad edits to it would
        ' be lost.
        _words(_wordIndex) = AppState.SearchNumber
        Select Case _clickedArea
            Case RecsNames.Right
                ' Right and Left wrap around. With three words, Right from index 2 goes to 0 and
                ' Left from 0 goes to 2. When the words are reversed, Right moves toward the start
                ' of the text.
                If _wordIndex = _words.Length - 1 Then
                    _wordIndex = 0
                Else
                    _wordIndex = _wordIndex + 1
                End If
                AppState.SearchNumber = _words(_wordIndex)
                UpdateNeighbourWords()
            Case RecsNames.Left
                If _wordIndex = 0 Then
                    _wordIndex = _words.Length - 1
                Else
                    _wordIndex = _wordIndex - 1
                End If
                AppState.SearchNumber = _words(_wordIndex)
                UpdateNeighbourWords()
            Case RecsNames.Save

                If AppState.HoldLevel = 0 Then
                    SaveWordEdit()

                Else
                    Dim joined As String
                    joined = String.Empty

                    ' Joins the words kept when word mode started, with single spaces. Trim then
                    ' drops the trailing space.
                    For Each word As String In _originalWords
                        joined += (word + " ")
                    Next
                    AppState.SearchNumber = Trim(joined)
                    _isWordEditMode = False
                    _composedText = AppState.SearchNumber

                    ' Refresh repaints the whole control through OnPaint.
                    Refresh()
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Sets the side words for _wordIndex, with "*" past either end, and redraws the word editor.
    ''' Index 0 reads _words(1), which exists because StartWordEdit requires two words.
    ''' </summary>
    Private Sub UpdateNeighbourWords()

        If _wordIndex > 0 Then

            _previousWord = _words(_wordIndex - 1)
            If _wordIndex = _words.Length - 1 Then  ' last word
                _nextWord = "*"
            Else
                _nextWord = _words(_wordIndex + 1)
            End If

        Else
            _previousWord = "*"
            _nextWord = _words(1)

        End If
        DrawWordEditor()
    End Sub

    ''' <summary>
    ''' Writes the shown word back, joins all words into SearchNumber and leaves word mode.
    ''' </summary>
    Private Sub SaveWordEdit() ' save edit text

        If Not _isWordEditMode Then Exit Sub

        _words(_wordIndex) = AppState.SearchNumber
        Dim fz As String = String.Empty
        ' Reversed words are read from the end to rebuild reading order. A "(newline)" token
        ' becomes a line feed, empty words are skipped, and every word except the one at the last
        ' index gets a trailing space. For example, ab, (newline), cd gives "ab " LF "cd".
        If _isReversed Then ' join from last to first
            For g As Integer = 0 To _words.Length - 1
                Dim x4 As String = _words(_words.Length - 1 - g)
                If x4 = "(newline)" Then
                    fz = fz & vbLf
                ElseIf x4 = String.Empty Then
                    Continue For
                ElseIf g = _words.Length - 1 Then
                    fz = fz + x4
                Else
                    fz = fz & x4 & " "
                End If
            Next
        Else
            For g As Integer = 0 To _words.Length - 1
                Dim x5 As String = _words(g)
                If x5 = "(newline)" Then
                    fz = fz & vbLf
                ElseIf x5 = String.Empty Then
                    Continue For
                Else
                    If g = _words.Length - 1 Then
                        fz = fz + _words(g)
                    Else
                        fz = fz & _words(g) & " "
                    End If
                End If
            Next
        End If
        ' Trim removes only outer spaces, so a space before a line feed stays.
        AppState.SearchNumber = Trim(fz)
        _isWordEditMode = False
        _composedText = AppState.SearchNumber
        ' _isChanged is set so the edit button keeps showing Edit / Close.
        _isChanged = True
        Refresh()

    End Sub
#Region "Key preview"
    ''' <summary>
    ''' Number presses play the digit tone for PressedKeyIndex unless muted. The preview box is painted
    ''' only with touch enabled and isBlank False, and the empty char ChrW(0) draws nothing.
    ''' </summary>
    Private Sub ShowKeyPreview(ByVal l As Char, ByVal isBlank As Boolean, ByVal isMute As Boolean, ByVal isNumber As Boolean)
        If isNumber Then
            ' A muted number press plays the click with its mute flag instead of the digit tone.
            If isMute Then
                O3Touch.Win32.NativeMethods.PlayAppClick(isMute)
            Else
                O3Touch.Win32.NativeMethods.PlayKeyboardNumber(AppState.PressedKeyIndex)
            End If
        Else
            O3Touch.Win32.NativeMethods.PlayAppClick(isMute)
        End If
        Dim isPaint = True
        Using g As Graphics = CreateGraphics()
            If Not AppState.IsToShowBigLetter Then isPaint = False
            If isBlank Then isPaint = False
            If isPaint Then
                ' The preview is drawn straight on the screen over ScreenBounds and stays until
                ' something repaints that region.
                g.FillRectangle(AppState.CreamBrush, AppState.ScreenBounds)
                g.DrawRectangle(AppState.GetPen(1), AppState.ScreenBounds)
                If l = ChrW(0) Then
                    g.DrawString(String.Empty, AppState.Arial46Regular, AppState.BrownBrush, AppState.TextBounds, AppState.CenterBothStringFormat)
                Else
                    g.DrawString(CType(l, String), AppState.Arial46Regular, AppState.BrownBrush, AppState.TextBounds, AppState.CenterBothStringFormat)
                End If
            End If
        End Using
    End Sub

#End Region
   
#Region "Paint"

    ''' <summary>
    ''' Leaving this empty keeps the control from being cleared before OnPaint covers it with its
    ''' two bitmaps.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        ' the background is painted in OnPaint
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' Each paint registers RedrawActiveKey with MainForm as its paint handler. It then draws
        ' the text bitmap at the top and the keyboard bitmap at its offset, and disposes both
        ' after drawing.
        MainForm._paintHandler = New MainForm.PaintGreenAndRed_D(AddressOf RedrawActiveKey)
        Using textImage As Image = RenderTextBitmap()  ' text area
            Using keyboardImage As Image = RenderKeyboard()  ' keyboard
                e.Graphics.DrawImage(textImage, 0, 0)
                e.Graphics.DrawImage(keyboardImage, 0, AppState.DisplayHeight - AppState.KeypadHeight)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws everything above the keyboard into a new bitmap. That covers the text area, the
    ''' placeholder and info lines, the text with a "_" cursor in a fitted font, the length counter
    ''' and the three buttons. Callers dispose the bitmap.
    ''' </summary>
    Friend Function RenderTextBitmap() As Image ' draw the text area
        Dim textBitmap As New Bitmap(Width, AppState.DisplayHeight - AppState.KeypadHeight)
        Using g1 As Graphics = System.Drawing.Graphics.FromImage(textBitmap)
            Dim counterSize As SizeF = g1.MeasureString("99", AppState.Arial13Regular)
            Dim str1Rec As RectangleF
            Using format1 As New StringFormat(StringFormatFlags.NoClip)
                Using placeholderFont As New Font("Arial", 18, FontStyle.Regular)
                    Using buttonImage As Image = AppState.CreateButtonImage(_areas(3).Rectangle, AppState.AppColor.TextArea, 4)
                        g1.DrawImage(buttonImage, _areas(3).Rectangle.X, _areas(3).Rectangle.Y)
                    End Using
                    g1.DrawString(_placeholderText, placeholderFont, _placeholderBrush, _areas(4).RectangleF, AppState.CenterStringFormat)
                    g1.DrawString(_infoText, AppState.Arial13Regular, _placeholderBrush, _areas(5).RectangleF, AppState.CenterStringFormat)
                    ' The text alignment follows the char set, as chosen by GetTextAlignment.
                    format1.Alignment = GetTextAlignment()
                    ' The cursor "_" is included when fitting, so the fitted font leaves room for
                    ' it.
                    Using textFont As Font = GetFittingFont((_composedText + "_"))
                        g1.DrawString((_composedText + "_"), textFont, AppState.GetAccentBrush(), _areas(6).RectangleF, format1)
                    End Using

                    Dim lineY As Single
                    ' The counter shows SearchNumber's length. For field edits, a line is drawn
                    ' under the first text line and the counter goes to the bottom right of area
                    ' 3. For left-aligned text it goes to the bottom right of area 6, otherwise to
                    ' the left. If "99" measures 20 wide, area 6 at 230 wide puts it at X 205.
                    If _textFor = AppState.TextFor.EditData Then
                        ' The line sits one freeTextFont line height plus 15 scaled pixels down.
                        lineY = (g1.MeasureString("AB", AppState.freeTextFont).Height) + (15 * AppState.ScaleFactor)
                        g1.DrawLine(AppState.GetPen(1), (5 * AppState.ScaleFactor), CInt(lineY), (235 * AppState.ScaleFactor), CInt(lineY)) ' line under string
                        g1.DrawString(AppState.SearchNumber.Length.ToString(My.Resources.Culture), AppState.Arial13Regular, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), (_areas(3).Rectangle.Width - counterSize.Width - 7), (_areas(3).Rectangle.Height - counterSize.Height - 6))
                    ElseIf format1.Alignment = StringAlignment.Near Then
                        g1.DrawString(AppState.SearchNumber.Length.ToString(My.Resources.Culture), AppState.Arial13Regular, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), (_areas(6).Rectangle.Width - counterSize.Width - 5), (_areas(6).Rectangle.Height - counterSize.Height - 5))
                    Else
                        g1.DrawString(AppState.SearchNumber.Length.ToString(My.Resources.Culture), AppState.Arial13Regular, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), (counterSize.Width + 5), (_areas(6).Rectangle.Height - counterSize.Height - 5))
                    End If
                    ' The labels follow the state. The edit button reads Close until _isChanged is
                    ' set. The Num button names the set it switches to. The third button offers
                    ' Len 2 while english is active, and English otherwise.
                    For buttonIndex As Integer = 0 To 2 ' edit, num, lang2
                        If AppState.IsOfflineMode Then
                            str1Rec = CType(AppState.ShrinkRectangle(_areas(buttonIndex).Rectangle, 12, 6), RectangleF)
                        Else
                            str1Rec = CType(AppState.ShrinkRectangle(_areas(buttonIndex).Rectangle, 5, 6), RectangleF)
                        End If
                        Using buttonImage As Image = AppState.CreateButtonImage(_areas(buttonIndex).Rectangle, AppState.AppColor.TextControls, 4)
                            g1.DrawImage(buttonImage, _areas(buttonIndex).Rectangle.X, _areas(buttonIndex).Rectangle.Y)
                        End Using
                        If buttonIndex = 0 Then
                            If _isChanged Then
                                If AppState.IsOfflineMode Then
                                    g1.DrawString("Edit  " + vbCrLf + " / Close", AppState.Font_10b, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), str1Rec, AppState.CenterStringFormat)
                                Else
                                    g1.DrawString("Edit  " + vbCrLf + " / Close", AppState.Font_10b, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), str1Rec, AppState.CenterStringFormat)
                                End If
                            Else
                                If AppState.IsOfflineMode Then
                                    g1.DrawString("Close", AppState.Font_12b, AppState.GetThemeBrush(AppState.BrushesColor.DarkGreen_LightGreen), str1Rec, AppState.CenterBothStringFormat)
                                Else
                                    g1.DrawString("Close", AppState.Font_12b, AppState.GetThemeBrush(AppState.BrushesColor.DarkGreen_LightGreen), str1Rec, AppState.CenterBothStringFormat)
                                End If

                            End If
                        ElseIf buttonIndex = 1 Then
                            If AppState.ActiveCharSet = AppState.CharSet.numbers Then
                                g1.DrawString("Extra charecters", AppState.Arial11Regular, AppState.GetAccentBrush(), str1Rec, AppState.CenterStringFormat)
                            Else
                                g1.DrawString("Numbers", AppState.Arial11Regular, AppState.GetAccentBrush(), _areas(buttonIndex).RectangleF, AppState.CenterBothStringFormat)
                            End If
                        Else
                            If AppState.ActiveCharSet = AppState.CharSet.english Then
                                g1.DrawString("Len 2" + vbCrLf + "   Caps", AppState.Arial11Regular, AppState.GetAccentBrush(), str1Rec, AppState.CenterStringFormat)
                            Else
                                g1.DrawString("English" + vbCrLf + "   Caps", AppState.Arial11Regular, AppState.GetAccentBrush(), str1Rec, AppState.CenterStringFormat)
                            End If
                        End If
                    Next
                End Using
            End Using

            If AppState.IsDayMode Then
                g1.DrawRectangle(AppState.pen_dayC, 0, 0, Width - 1, Height - 1)
            Else
                g1.DrawRectangle(AppState.pen_NightC, 0, 0, Width - 1, Height - 1)
            End If
        End Using
        Return textBitmap
    End Function
    ''' <summary>
    ''' Returns a new font sized so the text fits in area 6, and remembers the result for the next
    ''' call. The caller disposes the font.
    ''' </summary>
    Private Function GetFittingFont(ByVal text As String) As Font ' font that fits the text into the text area
        Dim lines() As String = Split(text, vbLf)
        ' Short text, meaning fewer than four lines and fewer than 15 characters, always gets the
        ' full size. This also resets the remembered size and length.
        If lines.Length < 4 AndAlso text.Length < 15 Then
            _lastTextLength = text.Length
            _lastFontSize = AppState.freeTextFont.Size
            Return New Font(AppState.freeTextFont.Name, (AppState.freeTextFont.Size), FontStyle.Regular)
        End If
        Dim f1 As Font
        ' Longer text starts from the remembered size. If the text grew, it keeps that size. If
        ' not, and the size is below full, it tries one point larger, so deleting text grows the
        ' font by one point per call.
        If _lastTextLength < (text.Length) Then
            f1 = New Font(AppState.freeTextFont.Name, _lastFontSize, FontStyle.Regular)
        ElseIf _lastFontSize < AppState.freeTextFont.Size Then
            f1 = New Font(AppState.freeTextFont.Name, (_lastFontSize + 1), FontStyle.Regular)
        Else
            f1 = New Font(AppState.freeTextFont.Name, (_lastFontSize), FontStyle.Regular)
        End If
        _lastTextLength = text.Length

        Dim words() As String
        Dim lineCount, lineWidth, wordWidth, lineHeight, maxLines, maxWidth As Single

        maxWidth = _areas(6).RectangleF.Width
        Dim measureGraphics As Graphics = CreateGraphics()
        Try

            ' Each pass estimates the wrapped line count. Widths of each word plus a space are
            ' summed starting from 1, and a word that crosses the width starts a new line; line
            ' feeds count as lines from the start. If the count fits the rows of area 6 the loop
            ' stops, else the font drops one point. The smallest size reached is 5.
            While f1.Size > 5
                lineCount = lines.Length
                lineHeight = measureGraphics.MeasureString("X", f1).Height
                ' Rows are whole lines only. Area 6 of height 70 with a line height of 14 gives 5
                ' rows, and a height of 75 still gives 5.
                maxLines = Fix(_areas(6).RectangleF.Height / lineHeight)
                For Each line As String In lines
                    words = Split(line, " ")
                    lineWidth = 1
                    wordWidth = 0
                    For Each word As String In words
                        wordWidth = measureGraphics.MeasureString(Trim(word) + " ", f1).Width
                        lineWidth = (lineWidth + wordWidth)
                        If lineWidth > maxWidth Then
                            lineCount += 1
                            lineWidth = wordWidth
                        End If
                    Next
                Next
                If lineCount <= maxLines Then ' it fits
                    Exit While
                ElseIf f1.Size < 6 Then
                    Exit While
                Else
                    Dim smallerFont As New Font(f1.Name, (f1.Size - 1), FontStyle.Regular)
                    f1.Dispose()
                    f1 = smallerFont
                End If
            End While
        Finally
            measureGraphics.Dispose()
        End Try
        _lastFontSize = f1.Size
        Return f1
    End Function
    ''' <summary>
    ''' Draws the word editor into a bitmap of the area above the keyboard and copies it to the
    ''' screen at once, without going through OnPaint. It shows the previous, current and next words
    ''' across the top, the three top-row buttons with their labels, and the &lt;, Save and &gt;
    ''' buttons.
    ''' </summary>
    Private Sub DrawWordEditor()  ' draw the word by word editor
        Dim str1Rec As RectangleF
        Dim str0() As String
        Using editorImage As New Bitmap(Width, AppState.DisplayHeight - AppState.KeypadHeight)
            Using g3 As Graphics = Graphics.FromImage(editorImage)
                Dim recedLNum As Rectangle
                ' Offline mode uses a taller strip for the words, 65 instead of 43 scaled pixels.
                If AppState.IsOfflineMode Then
                    recedLNum = New Rectangle(0, 0, (AppState.DisplayWidth * AppState.ScaleFactor), (65 * AppState.ScaleFactor))
                    Using buttonImage As Image = AppState.CreateButtonImage(recedLNum, AppState.AppColor.TextArea, 4)
                        g3.DrawImage(buttonImage, 0, 0)
                    End Using
                Else
                    recedLNum = New Rectangle(0, 0, AppState.DisplayWidth * AppState.ScaleFactor, (43 * AppState.ScaleFactor))
                    Using buttonImage As Image = AppState.CreateButtonImage(recedLNum, AppState.AppColor.TextArea, 4)
                        g3.DrawImage(buttonImage, 0, 0)
                    End Using
                End If

                Dim rec1, rec2, rec3 As RectangleF
                If AppState.IsOfflineMode Then
                    rec1 = New RectangleF(0 * AppState.ScaleFactor, 2 * AppState.ScaleFactor, 60 * AppState.ScaleFactor, 48 * AppState.ScaleFactor)
                    rec2 = New RectangleF(60 * AppState.ScaleFactor, (2 * AppState.ScaleFactor), 120 * AppState.ScaleFactor, 48 * AppState.ScaleFactor)
                    rec3 = New RectangleF(180 * AppState.ScaleFactor, (2 * AppState.ScaleFactor), 60 * AppState.ScaleFactor, 48 * AppState.ScaleFactor)
                Else
                    rec1 = New RectangleF(0 * AppState.ScaleFactor, 2 * AppState.ScaleFactor, 60 * AppState.ScaleFactor, 41 * AppState.ScaleFactor)
                    rec2 = New RectangleF(60 * AppState.ScaleFactor, (2 * AppState.ScaleFactor), 120 * AppState.ScaleFactor, 41 * AppState.ScaleFactor)
                    rec3 = New RectangleF(180 * AppState.ScaleFactor, (2 * AppState.ScaleFactor), 60 * AppState.ScaleFactor, 41 * AppState.ScaleFactor)
                End If

                g3.DrawString(_previousWord, AppState.Arial13Regular, AppState.GetAccentBrush(), rec1, AppState.CenterBothStringFormat) ' previous word
                ' The middle word is the live SearchNumber, so it shows keypad edits to the
                ' current word.
                g3.DrawString(AppState.SearchNumber, AppState.freeTextFont, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), rec2, AppState.CenterBothStringFormat) ' current word
                g3.DrawString(_nextWord, AppState.Arial13Regular, AppState.GetAccentBrush(), rec3, AppState.CenterBothStringFormat) ' next word

                str0 = {"<", "Save", ">"}
                For buttonIndex As Integer = 0 To 2
                    If AppState.IsOfflineMode Then
                        str1Rec = CType(AppState.ShrinkRectangle(_areas(buttonIndex).Rectangle, 12, 6), RectangleF)
                    Else
                        str1Rec = CType(AppState.ShrinkRectangle(_areas(buttonIndex).Rectangle, 5, 6), RectangleF)
                    End If
                    Using buttonImage As Image = AppState.CreateButtonImage(_areas(buttonIndex).Rectangle, AppState.AppColor.TextControls, 4)
                        g3.DrawImage(buttonImage, _areas(buttonIndex).Rectangle.X, _areas(buttonIndex).Rectangle.Y)
                    End Using
                    If buttonIndex = 0 Then
                        g3.DrawString("Edit  " + vbCrLf + "  Close", AppState.Arial11Regular, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), str1Rec, AppState.CenterStringFormat)
                    ElseIf buttonIndex = 1 Then
                        If (AppState.ActiveCharSet = AppState.CharSet.spChars) Then
                            g3.DrawString("Numbers", AppState.Arial11Regular, AppState.GetAccentBrush(), _areas(buttonIndex).RectangleF, AppState.CenterBothStringFormat)
                        ElseIf (AppState.ActiveCharSet = AppState.CharSet.numbers) Then
                            g3.DrawString("More charecters", AppState.Arial11Regular, AppState.GetAccentBrush(), str1Rec, AppState.CenterStringFormat)
                        Else
                            g3.DrawString("Numbers", AppState.Arial11Regular, AppState.GetAccentBrush(), _areas(buttonIndex).RectangleF, AppState.CenterBothStringFormat)
                        End If
                    Else
                        If AppState.ActiveCharSet = AppState.CharSet.language2 Then
                            g3.DrawString("English " + vbCrLf + "   Caps", AppState.Arial11Regular, AppState.GetAccentBrush(), str1Rec, AppState.CenterStringFormat)
                        Else
                            g3.DrawString("Len 2 " + vbCrLf + "   Caps", AppState.Arial11Regular, AppState.GetAccentBrush(), str1Rec, AppState.CenterStringFormat)
                        End If
                    End If
                Next
                ' Buttons 7 to 9 take their labels from str0 at the index minus 7.
                For w As Integer = 7 To 9  ' <, Save, >
                    Using buttonImage As Image = AppState.CreateButtonImage(_areas(w).Rectangle, AppState.AppColor.TextEditControls, 4)
                        g3.DrawImage(buttonImage, _areas(w).Rectangle.X, _areas(w).Rectangle.Y)
                    End Using
                    g3.DrawString(str0((w - 7)), AppState.Arial12Regular, AppState.GetAccentBrush(), _areas(w).RectangleF, AppState.CenterBothStringFormat)
                Next

                If AppState.IsDayMode Then
                    g3.DrawRectangle(AppState.pen_dayC, 0, 0, Width - 1, Height - 1)
                Else
                    g3.DrawRectangle(AppState.pen_NightC, 0, 0, Width - 1, Height - 1)
                End If

            End Using
            ' Copied to the screen at once. The bitmap is disposed when the outer Using ends.
            Using g5 As Graphics = CreateGraphics()
                g5.DrawImage(editorImage, 0, 0)
            End Using
        End Using

    End Sub
    ''' <summary>
    ''' Aligns language2 to the Far side when IsLen2LeftToRight is set, aligns english to the Near
    ''' side, and keeps the last choice for other sets. Switching from language2 to numbers
    ''' therefore stays Far. The field starts as Near.
    ''' </summary>
    Friend Function GetTextAlignment() As StringAlignment
        If (AppState.ActiveCharSet = AppState.CharSet.language2) AndAlso AppState.IsLen2LeftToRight Then
            Me._alignment = StringAlignment.Far
            Return StringAlignment.Far
        ElseIf AppState.ActiveCharSet = AppState.CharSet.english Then
            Me._alignment = StringAlignment.Near
            Return (StringAlignment.Near)
        Else
            Return Me._alignment
        End If
    End Function

#End Region


    ''' <summary>
    ''' Repaints only the area in _clickedArea and the frame, straight to the screen. MouseDown and
    ''' HandleAreaClick call it around a press, and OnPaint registers it as MainForm's paint
    ''' handler.
    ''' </summary>
    Friend Sub RedrawActiveKey()
        Dim str2Rec As RectangleF
        Dim ue As RecsNames
        ue = _clickedArea
        Dim str0() As String
        str0 = {"<", "Save", ">"}
        Using g2 As Graphics = CreateGraphics()
            If (AppState.IsOfflineMode) Then
                str2Rec = CType(AppState.ShrinkRectangle(_clickedRectangle.Rectangle, 12, 6), RectangleF)
            Else
                str2Rec = CType(AppState.ShrinkRectangle(_areas(ue).Rectangle, 5, 6), RectangleF)
            End If


            ' Buttons 0 to 2 get their labels from the active set. After a Len2 press, the Num
            ' button is repainted as well, with ButtonStyle set to 0 first.
            If ue >= 0 AndAlso ue < 3 Then
                Using buttonImage As Image = AppState.CreateButtonImage(_clickedRectangle.Rectangle, AppState.AppColor.TextControls, 4)
                    g2.DrawImage(buttonImage, _clickedRectangle.Rectangle.X, _areas(ue).Rectangle.Y)
                End Using
                If ue = RecsNames.edit Then
                    If _isChanged Then
                        If AppState.IsOfflineMode Then
                            g2.DrawString("Edit  " + vbCrLf + " / Close", AppState.Font_11b, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), str2Rec, AppState.CenterStringFormat)
                        Else
                            g2.DrawString("Edit  " + vbCrLf + " / Close", AppState.Font_11b, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), str2Rec, AppState.CenterStringFormat)
                        End If
                    Else
                        If AppState.IsOfflineMode Then
                            g2.DrawString("Close", AppState.Font_12b, AppState.GetThemeBrush(AppState.BrushesColor.DarkBlue_LightSteelBlue), str2Rec, AppState.CenterBothStringFormat)
                        Else
                            g2.DrawString("Close", AppState.Font_12b, AppState.GetThemeBrush(AppState.BrushesColor.DarkBlue_LightSteelBlue), str2Rec, AppState.CenterBothStringFormat)
                        End If
                    End If
                ElseIf ue = RecsNames.Num Then
                    If AppState.ActiveCharSet = AppState.CharSet.numbers Then
                        g2.DrawString("Numbers", AppState.Arial11Regular, AppState.GetAccentBrush(), _areas(ue).RectangleF, AppState.CenterBothStringFormat)
                    ElseIf AppState.ActiveCharSet = AppState.CharSet.spChars Then
                        g2.DrawString("More charecters", AppState.Arial11Regular, AppState.GetAccentBrush(), str2Rec, AppState.CenterStringFormat)
                    Else
                        If AppState.ActiveCharSet <> AppState.CharSet.numbers Then
                            g2.DrawString("More charecters", AppState.Arial11Regular, AppState.GetAccentBrush(), str2Rec, AppState.CenterStringFormat)
                        Else
                            g2.DrawString("Numbers", AppState.Arial11Regular, AppState.GetAccentBrush(), _areas(ue).RectangleF, AppState.CenterBothStringFormat)
                        End If
                    End If
                ElseIf ue = RecsNames.Len2 Then
                    If AppState.ActiveCharSet = AppState.CharSet.english Then
                        g2.DrawString("English " + vbCrLf + "   Caps", AppState.Arial11Regular, AppState.GetAccentBrush(), str2Rec, AppState.CenterStringFormat)
                    Else
                        g2.DrawString("Len 2 " + vbCrLf + "   Caps", AppState.Arial11Regular, AppState.GetAccentBrush(), str2Rec, AppState.CenterStringFormat)
                    End If
                    AppState.ButtonStyle = 0
                    Using buttonImage As Image = AppState.CreateButtonImage(_areas(1).Rectangle, AppState.AppColor.TextControls, 4)
                        g2.DrawImage(buttonImage, _areas(1).Rectangle.X, _areas(1).Rectangle.Y)
                        g2.DrawString("Numbers", AppState.Arial11Regular, AppState.GetAccentBrush(), _areas(1).RectangleF, AppState.CenterBothStringFormat)
                    End Using

                End If
            ElseIf ue > 6 AndAlso ue < 10 Then
                Using buttonImage As Image = AppState.CreateButtonImage(_areas(ue).Rectangle, AppState.AppColor.TextEditControls, 4)
                    g2.DrawImage(buttonImage, _areas(ue).Rectangle.X, _areas(ue).Rectangle.Y)
                End Using
                If ue = RecsNames.edit Then
                    g2.DrawString(str0(ue - 7), AppState.Font_12b, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), _areas(ue).RectangleF, AppState.CenterStringFormat)
                Else
                    g2.DrawString(str0(ue - 7), AppState.Arial12Regular, AppState.GetAccentBrush(), _areas(ue).RectangleF, AppState.CenterStringFormat)
                End If
            End If

            ' A press on a word button is recorded as area 3 by MouseDown, so the button under the
            ' mouse-down point is found here instead.
            If _isWordEditMode Then ' <, Save, >
                For w As Integer = 7 To 9
                    If _areas(w).Rectangle.Contains(_clickPoint) Then
                        Using buttonImage As Image = AppState.CreateButtonImage(_areas(w).Rectangle, AppState.AppColor.TextEditControls, 4)
                            g2.DrawImage(buttonImage, _areas(w).Rectangle.X, _areas(w).Rectangle.Y)
                        End Using
                        g2.DrawString(str0((w - 7)), AppState.Arial12Regular, AppState.GetAccentBrush(), _areas(w).RectangleF, AppState.CenterBothStringFormat)
                        Exit For
                    End If
                Next
            End If

            ' The frame here spans the whole display, keyboard included.
            If AppState.IsDayMode Then
                g2.DrawRectangle(AppState.pen_dayC, 0, 0, AppState.DisplayWidth - 1, AppState.DisplayHeight - 1)
            Else
                g2.DrawRectangle(AppState.pen_NightC, 0, 0, AppState.DisplayWidth - 1, AppState.DisplayHeight - 1)
            End If
        End Using

    End Sub

#Region "paint keyboard"
    ''' <summary>
    ''' Key rectangles are in control coordinates. Each is shifted up by DisplayHeight -
    ''' KeypadHeight to land in the keyboard bitmap, and one key image sized from key 0 is reused
    ''' for all 12 keys. The caller disposes the returned bitmap.
    ''' </summary>
    Private Shared Function RenderKeyboard() As Image ' draw the keyboard with the labels of each key
        Dim keyboardImage As New Bitmap(AppState.DisplayWidth, AppState.KeypadHeight)
        Using g4 As Graphics = Graphics.FromImage(keyboardImage)
            Using keyImage As Image = AppState.CreateButtonImage(AppState.KeyRectangles(0), AppState.AppColor.MainForm, 5)
                For keyIndex As Integer = 0 To 11  ' paint keys 0-11 one by one 
                    Dim keyRect As Rectangle = AppState.KeyRectangles(keyIndex)
                    keyRect.Y = keyRect.Y - (AppState.DisplayHeight - AppState.KeypadHeight)
                    g4.DrawImage(keyImage, keyRect.X, keyRect.Y)

                    Dim str1 As RectangleF
                    If AppState.IsOfflineMode Then
                        str1 = CType(AppState.ShrinkRectangle(keyRect, 12, 6), RectangleF)
                    Else
                        str1 = CType(AppState.ShrinkRectangle(keyRect, 5, 6), RectangleF)
                    End If
                    ' Keys 0 to 8 show their full label in every set. Backspace and pound use
                    ' smaller fonts.
                    If keyIndex < 9 Then
                        If AppState.ActiveCharSet = AppState.CharSet.numbers Then
                            g4.DrawString(AppState.KeyLabels(keyIndex), AppState.DefaultFont, AppState.GetAccentBrush(), CType(keyRect, RectangleF), AppState.CenterBothStringFormat)
                        Else
                            g4.DrawString(AppState.KeyLabels(keyIndex), AppState.DefaultFont, AppState.GetAccentBrush(), CType(keyRect, RectangleF), AppState.CenterBothStringFormat)
                        End If
                    ElseIf keyIndex = 9 Then
                        g4.DrawString(AppState.KeyLabels(keyIndex), AppState.Arial9Regular, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), str1, AppState.CenterStringFormat)
                    ElseIf keyIndex = 10 Then
                        g4.DrawString(AppState.KeyLabels(keyIndex), AppState.Arial10Regular, AppState.GetAccentBrush(), CType(keyRect, RectangleF), AppState.CenterBothStringFormat)
                    Else
                        ' The star key reads Space / New line while there is text, and Restore
                        ' when SearchNumber is empty, where it serves as paste.
                        If AppState.SearchNumber <> String.Empty Then
                            g4.DrawString("Space /" + vbCrLf + "New line", AppState.Arial9Regular, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), str1, AppState.CenterStringFormat)
                        Else
                            g4.DrawString("Restore", AppState.Arial11Regular, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), str1, AppState.CenterBothStringFormat)
                        End If
                    End If
                Next
            End Using

            If AppState.IsDayMode Then
                g4.DrawRectangle(AppState.pen_dayC, 0, 0, AppState.DisplayWidth - 1, AppState.KeypadHeight - 1)
            Else
                g4.DrawRectangle(AppState.pen_NightC, 0, 0, AppState.DisplayWidth - 1, AppState.KeypadHeight - 1)
            End If

        End Using
        Return keyboardImage
    End Function
#End Region

#Region "Send work"

    Private Sub ConfirmSendSms()  ' ask before sending the SMS
        ' When ConfirmSendAndDial is set, a dialog asks first and calls OnSmsConfirmed with the
        ' answer. Otherwise OnSmsConfirmed runs at once with SendSms as the answer.
        If AppState.ConfirmSendAndDial Then
            ' A reply shows the stored recipient name, and other SMS show the active contact's
            ' full name. The dialog text ends with the message.
            If _textFor = AppState.TextFor.ReplySms Then
                Dim f1 As New AppState.RoutMessage(AddressOf OnSmsConfirmed)
                AppState.ShowMessageDialog(f1, 22, AppState.HjResult.SendSms, AppState.HjResult.Cancel, _recipientName + vbCrLf, vbCrLf + AppState.SearchNumber)
            Else
                Dim f1 As New AppState.RoutMessage(AddressOf OnSmsConfirmed)
                AppState.ShowMessageDialog(f1, 22, AppState.HjResult.SendSms, AppState.HjResult.Cancel, MainForm.ContactPanelView.ActiveContact.FullName + vbCrLf, vbCrLf + AppState.SearchNumber)
            End If
        Else
            OnSmsConfirmed(AppState.HjResult.SendSms)
        End If
    End Sub
    Private Sub OnSmsConfirmed(ByVal result As AppState.HjResult)
        ' Any answer other than SendSms does nothing. The message goes to the recipient stored by
        ' the constructor, which for the card constructor is the contact's mobile.
        If result <> AppState.HjResult.SendSms Then
            Exit Sub
        End If
        AppState.ShowWaitMessage(MainForm.SmsPanelView, Color.Yellow)
        SendSms(_recipientName, _recipientAddress, AppState.SearchNumber)

    End Sub

    Private Sub ConfirmSendEmail()  ' ask before sending the e-mail
        ' Same confirmation flow as ConfirmSendSms, with OnEmailConfirmed as the callback.
        If AppState.ConfirmSendAndDial Then
            AppState.ShowMessageDialog(AddressOf OnEmailConfirmed, 21, AppState.HjResult.SendEmail, AppState.HjResult.Cancel, MainForm.ContactPanelView.ActiveContact.FullName, AppState.SearchNumber)
        Else
            OnEmailConfirmed(AppState.HjResult.SendEmail)
        End If
    End Sub

    Private Sub OnEmailConfirmed(ByVal result As AppState.HjResult)   ' send the approved e-mail
        If result <> AppState.HjResult.SendEmail Then
            Exit Sub
        End If
        ' EmailAccount is passed to EmailMessage.Send as the account to send from, so it is checked
        ' before the body.
        If AppState.EmailAccount Is Nothing OrElse AppState.EmailAccount = String.Empty Then
            AppState.ShowMessageDialog(AddressOf AppState.SetResultOk, 11, AppState.HjResult.Close)
            Exit Sub
        End If
        ' Empty text is refused with a message. Like a missing account, it returns without
        ' ResetToClock.
        If AppState.SearchNumber = String.Empty Then
            AppState.ShowMessageDialog(AddressOf AppState.SetResultOk, 4, AppState.HjResult.Close)
            Exit Sub
        End If
        AppState.ShowWaitMessage(MainForm.SmsPanelView, Color.Yellow)
        Dim email As New EmailMessage()
        email.BodyText = AppState.SearchNumber
        ' The subject names the device owner as given by SystemState.OwnerName.
        email.Subject = ("From: " + Microsoft.WindowsMobile.Status.SystemState.OwnerName)
        email.[To].Add(New Recipient(MainForm.ContactPanelView.ActiveContact.FullName, MainForm.ContactPanelView.ActiveContact.Email))
        Try
            ' SendSmsDirectly also governs e-mail. When set, the message is sent from
            ' EmailAccount; when clear, the compose form opens with the message filled in.
            If (AppState.SendSmsDirectly) Then
                email.Send(AppState.EmailAccount)
            Else
                MessagingApplication.DisplayComposeForm(email)
            End If
        Catch objEx As PocketOutlookException
            AppState.ShowMessageDialog(AddressOf AppState.SetResultOk, 4, AppState.HjResult.Close, "Error sending email")
        End Try
        AppState.ResetToClock()

    End Sub
#End Region

#Region "Send SMS"

    ''' <summary>
    ''' Builds an SmsMessage for one recipient. It either sends it through AppState.SendSms2 or
    ''' opens the compose form, depending on SendSmsDirectly.
    ''' </summary>
    Private Shared Sub SendSms(ByVal recipientName As String, ByVal recipientAddress As String, ByVal smsText As String)
        Using recipient As New Recipient(recipientName, recipientAddress)
            Dim msgSms1 As New SmsMessage
            msgSms1.To.Add(recipient)
            msgSms1.Body = smsText
            If (AppState.SendSmsDirectly) Then
                AppState.SendSms2(msgSms1)
            Else
                MessagingApplication.DisplayComposeForm(msgSms1)
            End If
        End Using

        ' The main screen is restored whether the message was sent or the compose form was opened.
        AppState.RestoreMainScreen()
    End Sub

#End Region

#Region "Restore key"

    ''' <summary>
    ''' Redraws the pressed key straight to the screen at _pressedKeyRectangle. That rectangle is in
    ''' control coordinates, so no keyboard offset is applied, unlike in RenderKeyboard.
    ''' </summary>
    Private Sub RestoreKey() ' redraw the pressed key in its normal state
        Dim str1Rec As RectangleF
        Using keyImage As Image = AppState.CreateButtonImage(_pressedKeyRectangle, AppState.AppColor.MainForm, 5)
            Using g0 As Graphics = CreateGraphics()
                g0.DrawImage(keyImage, _pressedKeyRectangle.X, _pressedKeyRectangle.Y)
                If AppState.IsOfflineMode Then
                    str1Rec = CType(AppState.ShrinkRectangle(_pressedKeyRectangle, 12, 6), RectangleF)
                Else
                    str1Rec = CType(AppState.ShrinkRectangle(_pressedKeyRectangle, 5, 6), RectangleF)
                End If

                If AppState.PressedKeyIndex = 9 Then
                    g0.DrawString(AppState.KeyLabels(AppState.PressedKeyIndex), AppState.Arial9Regular, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), str1Rec, AppState.CenterStringFormat)
                ElseIf AppState.PressedKeyIndex = 10 Then
                    g0.DrawString(AppState.KeyLabels(AppState.PressedKeyIndex), AppState.Arial10Regular, AppState.GetAccentBrush(), _pressedKeyRectangle, AppState.CenterBothStringFormat)
                ElseIf AppState.PressedKeyIndex = 11 Then
                    If _composedText = String.Empty Then
                        g0.DrawString("Restore", AppState.Arial11Regular, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), str1Rec, AppState.CenterBothStringFormat)
                    Else
                        g0.DrawString("Space /" + vbCrLf + "New line", AppState.Arial9Regular, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), str1Rec, AppState.CenterStringFormat)
                    End If
                Else
                    ' In the numbers set, digit keys show only the first character of their label.
                    If AppState.ActiveCharSet = AppState.CharSet.numbers AndAlso AppState.PressedKeyIndex < 9 Then
                        g0.DrawString(AppState.KeyLabels(AppState.PressedKeyIndex).Substring(0, 1), AppState.DefaultFont, AppState.GetAccentBrush(), _pressedKeyRectangle, AppState.CenterBothStringFormat)
                    Else
                        g0.DrawString(AppState.KeyLabels(AppState.PressedKeyIndex), AppState.DefaultFont, AppState.GetAccentBrush(), _pressedKeyRectangle, AppState.CenterBothStringFormat)
                    End If
                End If
                ' When the press is over (ButtonStyle 0), the star key is also refreshed. Empty
                ' _composedText gives Restore, and a length of 1 gives Space / New line, so its
                ' label changes when the first character is typed or the last one erased. Other
                ' lengths leave it as drawn.
                If AppState.ButtonStyle = 0 Then
                    If _composedText.Length = 0 Then  ' restore button
                        g0.DrawImage(keyImage, AppState.KeyRectangles(11).X, AppState.KeyRectangles(11).Y)
                        g0.DrawString("Restore", AppState.Arial11Regular, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), CType(AppState.KeyRectangles(11), RectangleF), AppState.CenterBothStringFormat)
                    ElseIf _composedText.Length = 1 Then
                        g0.DrawImage(keyImage, AppState.KeyRectangles(11).X, AppState.KeyRectangles(11).Y)
                        If AppState.IsOfflineMode Then
                            str1Rec = CType(AppState.ShrinkRectangle(AppState.KeyRectangles(11), 12, 6), RectangleF)
                        Else
                            str1Rec = CType(AppState.ShrinkRectangle(AppState.KeyRectangles(11), 5, 6), RectangleF)
                        End If

                        g0.DrawString("Space /" + vbCrLf + "New line", AppState.Arial9Regular, AppState.GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), str1Rec, AppState.CenterStringFormat)
                    End If
                End If

                ' The keyboard frame is redrawn at the keyboard's offset.
                If AppState.IsDayMode Then
                    g0.DrawRectangle(AppState.pen_dayC, 0, AppState.DisplayHeight - AppState.KeypadHeight, AppState.DisplayWidth - 1, AppState.KeypadHeight - 1)
                Else
                    g0.DrawRectangle(AppState.pen_NightC, 0, AppState.DisplayHeight - AppState.KeypadHeight, AppState.DisplayWidth - 1, AppState.KeypadHeight - 1)
                End If

            End Using
        End Using
    End Sub

#End Region
End Class
