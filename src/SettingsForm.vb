' A full-screen touch settings screen with seven pages of six rows each (a title and five option
' rows) above a Back, Close and Next strip. Captions are built into optionTexts from shared
' application settings, composed into an off-screen bitmap by CreateScreenImage, and painted by
' OnPaint or RefreshScreen. MouseDown records and highlights the pressed button, and MouseUp acts
' only if the finger lifts on that same button, mapping page and row to one handler. Each handler
' changes a shared setting, writes it to the XML config file through SaveSetting, and repaints
' only its row with RedrawOption. Two overlay panels, for the process launcher and for the first
' click on key 0, are built on demand over the form and torn down, together with the soft input
' panel, when closed.
Imports Microsoft.WindowsCE.Forms
Imports Microsoft.WindowsMobile.PocketOutlook
Imports O3Touch.Win32

Friend NotInheritable Class SettingsForm
#Region "Declare"
    ''' <summary>
    ''' Created when an overlay panel opens if none exists, and disposed and set to Nothing when
    ''' that panel closes; TextBox_GotFocus relies on it while a panel is open.
    ''' </summary>
    Private softInputPanel As InputPanel
    ''' <summary>
    ''' Holds the frame composed by CreateScreenImage; OnPaint disposes it and sets it to Nothing
    ''' right after drawing, so it is only valid between those two steps.
    ''' </summary>
    Private screenBitmap As Bitmap
    ''' <summary>
    ''' Copied from the display size in the constructor; layout and the composed bitmap use these
    ''' fields rather than the form's current size.
    ''' </summary>
    Dim controlWidth As Integer
    Dim controlHeight As Integer
    ''' <summary>
    ''' Current page, 0 to 6, with Back and Next wrapping at the ends. The caption index is
    ''' pageIndex * 6 + row and the action code in MouseUp is pageIndex * 9 + row.
    ''' </summary>
    Private pageIndex As Integer
    ''' <summary>
    ''' 42 captions, six per page: index pageIndex * 6 is the page title and the next five are
    ''' option rows. Adding an option means growing this array, the wrap limits of Back and Next,
    ''' and the action codes in MouseUp together.
    ''' </summary>
    Private optionTexts(41) As String
    ''' <summary>
    ''' Nine rectangles used for both hit testing and drawing: 0 is the title, 1 to 5 are option
    ''' rows, and 6, 7 and 8 are Back, Close and Next.
    ''' </summary>
    Private buttonBounds(8) As Rectangle
    ''' <summary>
    ''' Account names read from Outlook; it stays Nothing when there are no accounts, which
    ''' CycleEmailAccount checks before use.
    ''' </summary>
    Dim emailAccounts() As String
    Dim WithEvents keyboardSettings As Len2CharSettings
    ''' <summary>
    ''' The two font names that ToggleFontName switches between.
    ''' </summary>
    Private fontNames() As String = New String() {"Arial", "Tahoma"}
    Dim specialKeyPanel As Panel
    Dim WithEvents specialKeyTextBox As TextBox
    Dim specialKeyCloseButton As Button
    Dim specialKeySaveButton As Button
    Dim specialKeyPromptLabel As New Label
    ''' <summary>
    ''' Row of the "First click on 0" option, stored so the save handler can redraw that row after
    ''' the overlay panel is gone.
    ''' </summary>
    Private specialKeyPosition As Integer
    ''' <summary>
    ''' Button index recorded on MouseDown, where 0 means no action is pending; MouseUp compares the
    ''' release point against it.
    ''' </summary>
    Private pressedIndex As Integer
#Region "Connect process"
    ''' <summary>
    ''' The process overlay controls exist only while that panel is open; CloseProcessPanel disposes
    ''' them and sets them to Nothing.
    ''' </summary>
    Dim processPanel As Panel
    Dim WithEvents processDisplayNameTextBox As TextBox
    Dim WithEvents processNameTextBox As TextBox
    Dim WithEvents processArgsTextBox As TextBox
    Dim processCloseButton As Button
    Dim processSaveButton As Button
    Dim processTestButton As Button
    Dim displayNameLabel As New Label
    Dim processNameLabel As New Label
    Dim processArgsLabel As New Label
#End Region
#End Region
#Region "Constructors"
    Public Sub New()
        InitializeComponent()
        ' The form covers the whole display, and the stored size drives every rectangle computed
        ' below.
        controlWidth = DisplayWidth
        controlHeight = DisplayHeight
        Width = controlWidth
        Height = controlHeight
        BuildOptionTexts()
        ' Must run after controlWidth and controlHeight are set, because the rectangles are
        ' derived from them.
        CalculateButtonBounds()
        ' Account names are read once here, so accounts added later only appear when the form is
        ' created again.
        LoadEmailAccounts()
        MainForm.Text = "Settings"
    End Sub
#End Region
#Region "function and sub"
    ''' <summary>
    ''' Maps a Boolean setting to the word shown after a caption: "Enabled" for True, "Disabled"
    ''' otherwise.
    ''' </summary>
    Private Shared Function EnabledText(ByVal Value As Boolean) As String
        If Value = True Then
            Return "Enabled"
        Else
            Return "Disabled"
        End If
    End Function
    ''' <summary>
    ''' Rebuilds every caption from the current shared settings. Entry pageIndex * 6 + row is shown
    ''' on that row; for example, entry 20, "Set special signs key board", is row 2 of the fourth
    ''' page (page index 3). RedrawOption calls this after each change so the next full repaint
    ''' shows the new value.
    ''' </summary>
    Private Sub BuildOptionTexts()
        optionTexts(0) = "Settings page 1/7"
        optionTexts(1) = "Defualt language: " & DefaultCharSet.ToString
        ' Touch mode and cell mode are the two states of one Boolean, so the row names whichever
        ' mode is active instead of showing Enabled or Disabled.
        If IsTouchMode Then
            optionTexts(2) = "Touch mode enabled"
        Else
            optionTexts(2) = "Cell mode enabled"
        End If
        ' The "+25" and "-25" at the ends mark the tap zones: MouseUp treats a tap left of x = 120
        ' as an increase and any other tap as a decrease.
        optionTexts(3) = "+25  Touch interval: " & TouchInterval.ToString(System.Globalization.CultureInfo.CurrentCulture) & "  -25"
        optionTexts(4) = "+25  Cell delay time: " & CellTimerPeriod.ToString(System.Globalization.CultureInfo.CurrentCulture) & "  -25"
        optionTexts(5) = "Start hide: " & EnabledText(IsStartHide)
        optionTexts(6) = "Settings page 2/7"
        optionTexts(7) = "Incoming call message: " & EnabledText(ShowIncomingCallMessage)
        optionTexts(8) = "Incoming SMS message: " & EnabledText(ShowIncomingSmsMessage)
        optionTexts(9) = "Sms & dial confirm: " & EnabledText(ConfirmSendAndDial)
        optionTexts(10) = "Sms direct send: " & EnabledText(SendSmsDirectly)
        optionTexts(11) = "Use message form: " & EnabledText(UseMessageForm)
        optionTexts(12) = "Settings page 3/7"
        optionTexts(13) = "Auto Reply missed call: " & EnabledText(IsAutoSmsToMissedCall)
        If IsContain Then
            optionTexts(14) = "Search type ""Contain .."" enabled"
        Else
            optionTexts(14) = "Search type ""Start with .."" enabled"
        End If
        optionTexts(15) = "Look for number: " & EnabledText(LookForPhone)
        optionTexts(16) = "Add new number: " & EnabledText(AskToAddPhone)
        optionTexts(17) = "Show big letter: " & EnabledText(IsToShowBigLetter)
        optionTexts(18) = "Settings page 4/7"
        optionTexts(19) = "Set language 2 key board"
        optionTexts(20) = "Set special signs key board"
        optionTexts(21) = "Set Reply messages"
        optionTexts(22) = "Set start text messages"
        optionTexts(23) = "Edit Reply messages: " & EnabledText(EditAutoReplySms)
        optionTexts(24) = "Settings page 5/7"
        optionTexts(25) = "Font name: " & FontTypeName
        optionTexts(26) = "Font style: " & FontTypeStyle.ToString
        optionTexts(27) = "+1  Keyboard font size: " & KeyBoardFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture) & "  -1"
        optionTexts(28) = "+1  Top line font size: " & TopLineFontSize.ToString(My.Resources.Culture) & "  -1"
        optionTexts(29) = "+1  Text font size: " & TextFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture) & "  -1"
        optionTexts(30) = "Settings page 6/7"
        optionTexts(31) = "Beep: " & EnabledText(IsToBeep)
        optionTexts(32) = "Use application beep: " & EnabledText(IsUseAppBeep)
        optionTexts(33) = "Beep level: " & BeepLevel.ToString(System.Globalization.CultureInfo.CurrentCulture)
        optionTexts(34) = "Replace last letters: " & EnabledText(ReplaceLastLetters)
        optionTexts(35) = "+1  Clock shift: " & ClockShift.ToString(System.Globalization.CultureInfo.CurrentCulture) & "  -1"
        optionTexts(36) = "Settings page 7/7"
        optionTexts(37) = "Update contacts data"
        optionTexts(38) = "Email account: " & EmailAccount
        ' An empty FirstClickOn0 is displayed as "Null" rather than as a blank after the colon.
        If FirstClickOn0 = String.Empty Then
            optionTexts(39) = "First click on 0: Null"
        Else
            optionTexts(39) = "First click on 0: " & FirstClickOn0
        End If
        optionTexts(40) = "Set Process"
        optionTexts(41) = "3D: " & EnabledText(Is3d)
    End Sub
    ''' <summary>
    ''' Copies each account name from a PocketOutlook session into emailAccounts; the Using block
    ''' disposes the session once the names are copied.
    ''' </summary>
    Private Sub LoadEmailAccounts()
        Using session = New OutlookSession
            If session.EmailAccounts.Count > 0 Then
                ' ReDim Preserve on a Nothing array simply creates one of the given size, one slot
                ' per account; three accounts give indexes 0 to 2.
                ReDim Preserve Me.emailAccounts(session.EmailAccounts.Count - 1)
                For i = 0 To session.EmailAccounts.Count - 1
                    emailAccounts(i) = session.EmailAccounts(i).Name
                Next
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Writes one setting to the XML config file by loading the whole file, setting the inner text
    ''' of the first child of the root whose name equals elementNameas, and saving the file again.
    ''' Every call reloads and rewrites the file, and callers pass the value already converted to
    ''' its stored text.
    ''' </summary>
    Private Shared Sub SaveSetting(ByVal elementNameas As String, ByVal newValue As String)
        Dim xml As New Xml.XmlDocument
        If IO.File.Exists(ConfigFilePath) Then
            Dim XmlError As XmlErrors = LoadXmlDocument(xml, ConfigFilePath, True)
            ' On a load error the error name is shown with underscores turned into spaces and
            ' nothing is written, while the in-memory setting the caller already changed keeps its
            ' new value.
            If XmlError <> XmlErrors.ok Then
                ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, XmlError.ToString.Replace("_", " "))
                Return
            End If
        Else
            ' When the file is missing only a message box appears; no file is created and the
            ' change is not persisted.
            MessageBox.Show("Xml config file not found")
            Return
        End If
        Dim nod As Xml.XmlNode
        ' Only direct children of the root are searched. If no element has the name, the loop ends
        ' with no change and the file is still saved as it was loaded.
        For Each nod In xml.DocumentElement.ChildNodes
            If nod.Name = elementNameas Then
                nod.InnerText = newValue
                Exit For
            End If
        Next
        xml.Save(ConfigFilePath)
        xml = Nothing
    End Sub
#End Region
#Region "Touch Event"
    ''' <summary>
    ''' Finds the button under the finger, plays the click, highlights it and records it in
    ''' pressedIndex. pressedIndex is reset to 0 first, so a press on the title or outside every
    ''' rectangle leaves no action pending.
    ''' </summary>
    Private Sub SettingsForm_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        Dim i As Integer = 0
        pressedIndex = 0
        Do Until i > 8
            If buttonBounds(i).Contains(e.X, e.Y) Then
                ' Row 0 is the page title and has no press behaviour or highlight.
                If i = 0 Then Return
                NativeMethods.PlayAppClick(False)
                pressedIndex = i
                HighlightButton(i)
                Exit Do
            End If
            i += 1
        Loop
    End Sub
    ''' <summary>
    ''' Runs the action for pressedIndex when the finger lifts on the same button it went down on.
    ''' </summary>
    Private Sub SettingsForm_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        Dim i As Integer = 0
        Do Until i > 8
            If buttonBounds(i).Contains(e.X, e.Y) Then
                If i = 0 Then Return
                ' Lifting over a different button cancels the tap: the click plays and a full
                ' refresh removes the highlight drawn on MouseDown.
                If pressedIndex <> i Then
                    NativeMethods.PlayAppClick(False)

                    Me.Refresh()
                    Return
                End If
            End If
            i += 1
        Loop

        'click start
        Select Case pressedIndex + (pageIndex * 9)
            Case 0, 9, 18, 27, 36
                'top line 
            '1st line
            Case 1
                ToggleDefaultLanguage(pressedIndex)
            Case 2
                ToggleTouchMode(pressedIndex)
            Case 3
                ' 120 is an absolute pixel x, not scaled to the display width; taps left of it
                ' increase the value, all others decrease it.
                If e.X < 120 Then ChangeTouchInterval(True, pressedIndex) Else ChangeTouchInterval(False, pressedIndex)
            Case 4
                If e.X < 120 Then ChangeCellDelay(True, pressedIndex) Else ChangeCellDelay(False, pressedIndex)
            Case 5
                ToggleStartHide(pressedIndex)
                '2nd line
            Case 10
                ToggleIncomingCallMessage(pressedIndex)
            Case 11
                ToggleIncomingSmsMessage(pressedIndex)
            Case 12
                ToggleConfirmSendAndDial(pressedIndex)
            Case 13
                ToggleSmsDirectSend(pressedIndex)
            Case 14
                ToggleUseMessageForm(pressedIndex)
                '3d line
            Case 19
                ToggleAutoReplyMissedCall(pressedIndex)
            Case 20
                ToggleSearchType(pressedIndex)
            Case 21
                ToggleLookForPhone(pressedIndex)
            Case 22
                ToggleAskToAddPhone(pressedIndex)
            Case 23
                ToggleShowBigLetter(pressedIndex)
                '4th page
            Case 28
                ' The Boolean chooses the editor: False is reached from "Set language 2 key board"
                ' and True from "Set special signs key board". The control is added on top of this
                ' form and is not disposed here.
                keyboardSettings = New Len2CharSettings(False)
                Me.Controls.Add(keyboardSettings)
                keyboardSettings.BringToFront()
            Case 29
                keyboardSettings = New Len2CharSettings(True)
                Me.Controls.Add(keyboardSettings)
                keyboardSettings.BringToFront()
            Case 30
                ' The message panel is hosted on MainForm and stored in MainForm.DialogView, not
                ' on this form; the second argument is True from "Set Reply messages" and False
                ' from "Set start text messages".
                MainForm.DialogView = New MessagePanel(True, True, String.Empty)
                MainForm.Controls.Add(MainForm.DialogView)
                MainForm.DialogView.BringToFront()
            Case 31
                MainForm.DialogView = New MessagePanel(True, False, String.Empty)
                MainForm.Controls.Add(MainForm.DialogView)
                MainForm.DialogView.BringToFront()
            Case 32
                ToggleEditAutoReply(pressedIndex)
                '5th page
            Case 37
                ToggleFontName(pressedIndex)
            Case 38
                CycleFontStyle(pressedIndex)
            Case 39
                If e.X < 120 Then ChangeKeyboardFontSize(True, pressedIndex) Else ChangeKeyboardFontSize(False, pressedIndex)
            Case 40
                If e.X < 120 Then ChangeTopLineFontSize(True, pressedIndex) Else ChangeTopLineFontSize(False, pressedIndex)
            Case 41
                If e.X < 120 Then ChangeTextFontSize(True, pressedIndex) Else ChangeTextFontSize(False, pressedIndex)
                '6th page
            Case 46
                ToggleBeep(pressedIndex)
            Case 47
                ToggleUseAppBeep(pressedIndex)
            Case 48
                CycleBeepLevel(pressedIndex)
            Case 49
                ToggleReplaceLastLetters(pressedIndex)
            Case 50
                If e.X < 120 Then ChangeClockShift(True, pressedIndex) Else ChangeClockShift(False, pressedIndex)
                '7th page
            Case 55
                ' The wait message is drawn before loading starts; the load itself then draws
                ' progress dots on this form.
                ShowWaitMessage(Me, Color.Yellow)
                ' The count dialog appears only when the load returns True; on an empty contact
                ' store the load has already shown its own message.
                If LoadContactsFromOutlook() Then ShowMessageDialog(AddressOf SetResultOk, 1, HjResult.Close, "Total of " & Contacts.Count.ToString(My.Resources.Culture) & " loaded from outlook")
            Case 56
                CycleEmailAccount(pressedIndex)
            Case 57
                ShowSpecialKeyEditor(pressedIndex)
            Case 58
                ShowProcessEditor()
            Case 59
                Toggle3d(pressedIndex)
            ' Back: page index 0 wraps to 6, the last page.
            Case 6, 15, 24, 33, 42, 51, 60
                If pageIndex = 0 Then pageIndex = 6 Else pageIndex = pageIndex - 1
                RefreshScreen()
            Case 7, 16, 25, 34, 43, 52, 61
                ' Close: disposes the settings view held by MainForm and clears that reference.
                ' Nothing is saved here because each change was written when it was made.
                MainForm.SettingsPanelView.Dispose()
                MainForm.SettingsPanelView = Nothing
            Case 8, 17, 26, 35, 44, 53, 62
                ' Next: the last page, index 6, wraps to page 0.
                If pageIndex = 6 Then pageIndex = 0 Else pageIndex += 1
                RefreshScreen()
        End Select
    End Sub
    ''' <summary>
    ''' Steps the beep level 1 → 2 → 3 → 1, loading the matching click sound resource each time; any
    ''' other stored level resets to 1. After the row is redrawn it sleeps 300 ms, clicks, then
    ''' sleeps 300 ms and clicks again, which blocks the UI thread for about 600 ms.
    ''' </summary>
    Private Sub CycleBeepLevel(ByVal position As Integer)
        If BeepLevel = 1 Then
            BeepLevel = 2
            SaveSetting("BeepLevel", "2")
            ClickSound = My.Resources.s2
        ElseIf BeepLevel = 2 Then
            BeepLevel = 3
            SaveSetting("BeepLevel", "3")
            ClickSound = My.Resources.s3
        ElseIf BeepLevel = 3 Then
            BeepLevel = 1
            SaveSetting("BeepLevel", "1")
            ClickSound = My.Resources.s1
        Else
            BeepLevel = 1
            SaveSetting("BeepLevel", "1")
            ClickSound = My.Resources.s1
        End If
        RedrawOption(position, "Beep level: " & BeepLevel.ToString(System.Globalization.CultureInfo.CurrentCulture))
        Threading.Thread.Sleep(300)
        NativeMethods.PlayAppClick(False)
        Threading.Thread.Sleep(300)
        NativeMethods.PlayAppClick(False)
    End Sub
    ''' <summary>
    ''' Flips the incoming SMS flag, stores "1" or "0" under IncomingSmsMessage, and switches
    ''' message interception to match before redrawing the row.
    ''' </summary>
    Private Sub ToggleIncomingSmsMessage(ByVal position As Integer)
        If ShowIncomingSmsMessage = True Then
            ShowIncomingSmsMessage = False
            SaveSetting("IncomingSmsMessage", "0")
        Else
            ShowIncomingSmsMessage = True
            SaveSetting("IncomingSmsMessage", "1")
        End If
        ' Called after the flag is flipped, so interception always follows the new value.
        SetMessageInterception(ShowIncomingSmsMessage)
        RedrawOption(position, "Incoming SMS message: " & EnabledText(ShowIncomingSmsMessage))
    End Sub
    ''' <summary>
    ''' Same pattern as the SMS toggle, but stored under ShowIncomingCallMessage and paired with
    ''' call monitoring.
    ''' </summary>
    Private Sub ToggleIncomingCallMessage(ByVal position As Integer)
        If ShowIncomingCallMessage = True Then
            ShowIncomingCallMessage = False
            SaveSetting("ShowIncomingCallMessage", "0")
        Else
            ShowIncomingCallMessage = True
            SaveSetting("ShowIncomingCallMessage", "1")
        End If
        SetCallMonitoring(ShowIncomingCallMessage)
        RedrawOption(position, "Incoming call message: " & EnabledText(ShowIncomingCallMessage))
    End Sub
    ''' <summary>
    ''' Flips the 3D flag and stores it under Is3d. Only the flag, the config file and this row
    ''' change here.
    ''' </summary>
    Private Sub Toggle3d(ByVal position As Integer)
        If Is3d = True Then
            Is3d = False
            SaveSetting("Is3d", "0")
        Else
            Is3d = True
            SaveSetting("Is3d", "1")
        End If

        RedrawOption(position, "3D: " & EnabledText(Is3d))
    End Sub
    ''' <summary>
    ''' The config element name "IsoutoSmsToMissedCall" differs from the property name; it must
    ''' match the XML file exactly, or SaveSetting finds no element and the value is not stored.
    ''' Missed-call monitoring is switched to follow the new flag.
    ''' </summary>
    Private Sub ToggleAutoReplyMissedCall(ByVal position As Integer)
        If IsAutoSmsToMissedCall = True Then
            IsAutoSmsToMissedCall = False
            SaveSetting("IsoutoSmsToMissedCall", "0")
        Else
            IsAutoSmsToMissedCall = True
            SaveSetting("IsoutoSmsToMissedCall", "1")
        End If
        SetMissedCallMonitoring(IsAutoSmsToMissedCall)
        RedrawOption(position, "Auto Reply missed call: " & EnabledText(IsAutoSmsToMissedCall))
    End Sub
    ''' <summary>
    ''' Switches between "contains" and "starts with" contact search. The row text is passed
    ''' explicitly because the caption names the mode rather than showing Enabled or Disabled.
    ''' </summary>
    Private Sub ToggleSearchType(ByVal position As Integer)
        If IsContain = True Then
            IsContain = False
            SaveSetting("IsContain", "0")
            RedrawOption(position, "Search type ""Start with .."" enabled")
        Else
            IsContain = True
            SaveSetting("IsContain", "1")
            RedrawOption(position, "Search type ""Contain .."" enabled")
        End If
    End Sub
    ''' <summary>
    ''' Flips whether reply messages can be edited, stored under EditAutoReplySms.
    ''' </summary>
    Private Sub ToggleEditAutoReply(ByVal position As Integer)
        If EditAutoReplySms = True Then
            EditAutoReplySms = False
            SaveSetting("EditAutoReplySms", "0")
        Else
            EditAutoReplySms = True
            SaveSetting("EditAutoReplySms", "1")
        End If
        RedrawOption(position, "Edit Reply messages: " & EnabledText(EditAutoReplySms))
    End Sub
    ''' <summary>
    ''' Flips the use-message-form flag, stored under UseMessageForm.
    ''' </summary>
    Private Sub ToggleUseMessageForm(ByVal position As Integer)
        If UseMessageForm = True Then
            UseMessageForm = False
            SaveSetting("UseMessageForm", "0")
        Else
            UseMessageForm = True
            SaveSetting("UseMessageForm", "1")
        End If
        RedrawOption(position, "Use message form: " & EnabledText(UseMessageForm))
    End Sub
    ''' <summary>
    ''' Flips start-hidden; the config element is named "StartHide", not after the property.
    ''' </summary>
    Private Sub ToggleStartHide(ByVal position As Integer)
        If IsStartHide = True Then
            IsStartHide = False
            SaveSetting("StartHide", "0")
        Else
            IsStartHide = True
            SaveSetting("StartHide", "1")
        End If
        RedrawOption(position, "Start hide: " & EnabledText(IsStartHide))
    End Sub
    ''' <summary>
    ''' Flips whether unknown numbers prompt to be added, stored under AskToAddPhone.
    ''' </summary>
    Private Sub ToggleAskToAddPhone(ByVal position As Integer)
        If AskToAddPhone = True Then
            AskToAddPhone = False
            SaveSetting("AskToAddPhone", "0")
        Else
            AskToAddPhone = True
            SaveSetting("AskToAddPhone", "1")
        End If
        RedrawOption(position, "Add new number: " & EnabledText(AskToAddPhone))
    End Sub
    ''' <summary>
    ''' Switches the default character set between language2 and english, reloading it through
    ''' LoadCharSet. It is stored as "1" for english and "2" for language2 under the element
    ''' "DefualtLanguage", which must keep that exact spelling to match the file.
    ''' </summary>
    Private Sub ToggleDefaultLanguage(ByVal Position As Integer)
        If DefaultCharSet = CharSet.language2 Then
            LoadCharSet(CharSet.english, False)
            DefaultCharSet = CharSet.english
            SaveSetting("DefualtLanguage", "1")
        Else
            DefaultCharSet = CharSet.language2
            LoadCharSet(CharSet.language2, False)
            SaveSetting("DefualtLanguage", "2")
        End If
        RedrawOption(Position, "Defualt language: " & DefaultCharSet.ToString)
    End Sub
    ''' <summary>
    ''' Adds 25 while the interval is below 1000 and subtracts 25 while above 150, so a value
    ''' starting on a multiple of 25 stays between 150 and 1000; for example, 975 + 25 = 1000, after
    ''' which further increases are ignored. The value is saved even when it did not change.
    ''' </summary>
    Private Sub ChangeTouchInterval(ByVal add As Boolean, ByVal position As Integer)
        If add = True Then
            If TouchInterval < 1000 Then TouchInterval += 25
            SaveSetting("Touch_Interval", TouchInterval.ToString(System.Globalization.CultureInfo.CurrentCulture))
            RedrawOption(position, "+25   Touch interval: " & TouchInterval.ToString(System.Globalization.CultureInfo.CurrentCulture) & "   -25")
        Else
            If TouchInterval > 150 Then TouchInterval = TouchInterval - 25
            SaveSetting("Touch_Interval", TouchInterval.ToString(System.Globalization.CultureInfo.CurrentCulture))
            RedrawOption(position, "+25   Touch interval: " & TouchInterval.ToString(System.Globalization.CultureInfo.CurrentCulture) & "   -25")
        End If
    End Sub
    ''' <summary>
    ''' Same stepping as the touch interval, but the lower bound is 175: 200 becomes 175, and 175
    ''' stays put. It is stored under Cell_TimeOut.
    ''' </summary>
    Private Sub ChangeCellDelay(ByVal add As Boolean, ByVal position As Integer)
        If add = True Then
            If CellTimerPeriod < 1000 Then CellTimerPeriod += 25
            SaveSetting("Cell_TimeOut", CellTimerPeriod.ToString(System.Globalization.CultureInfo.CurrentCulture))
            RedrawOption(position, "+25  Cell delay time: " & CellTimerPeriod.ToString(System.Globalization.CultureInfo.CurrentCulture) & "  -25")
        Else
            If CellTimerPeriod > 175 Then CellTimerPeriod = CellTimerPeriod - 25
            SaveSetting("Cell_TimeOut", CellTimerPeriod.ToString(System.Globalization.CultureInfo.CurrentCulture))
            RedrawOption(position, "+25  Cell delay time: " & CellTimerPeriod.ToString(System.Globalization.CultureInfo.CurrentCulture) & "  -25")
        End If
    End Sub
    ''' <summary>
    ''' Flips confirmation before sending SMS and dialing, stored under ConfirmSendAndDial.
    ''' </summary>
    Private Sub ToggleConfirmSendAndDial(ByVal position As Integer)
        If ConfirmSendAndDial = True Then
            ConfirmSendAndDial = False
            SaveSetting("ConfirmSendAndDial", "0")
        Else
            ConfirmSendAndDial = True
            SaveSetting("ConfirmSendAndDial", "1")
        End If
        RedrawOption(position, "Sms & dial confirm: " & EnabledText(ConfirmSendAndDial))
    End Sub
    ''' <summary>
    ''' Flips the beep flag, stored under IsToBeep; the beep level and sound are left unchanged.
    ''' </summary>
    Private Sub ToggleBeep(ByVal position As Integer)
        If IsToBeep = True Then
            IsToBeep = False
            SaveSetting("IsToBeep", "0")
        Else
            IsToBeep = True
            SaveSetting("IsToBeep", "1")
        End If
        RedrawOption(position, "Beep: " & EnabledText(IsToBeep))
    End Sub
    ''' <summary>
    ''' Flips the look-for-number flag, stored under LookForPhone.
    ''' </summary>
    Private Sub ToggleLookForPhone(ByVal position As Integer)
        If LookForPhone = True Then
            LookForPhone = False
            SaveSetting("LookForPhone", "0")
        Else
            LookForPhone = True
            SaveSetting("LookForPhone", "1")
        End If
        RedrawOption(position, "Look for number: " & EnabledText(LookForPhone))
    End Sub
    ''' <summary>
    ''' Flips the big-letter display flag, stored under IsToShowBigLetter.
    ''' </summary>
    Private Sub ToggleShowBigLetter(ByVal position As Integer)
        If IsToShowBigLetter = True Then
            IsToShowBigLetter = False
            SaveSetting("IsToShowBigLetter", "0")
        Else
            IsToShowBigLetter = True
            SaveSetting("IsToShowBigLetter", "1")
        End If
        RedrawOption(position, "Show big letter: " & EnabledText(IsToShowBigLetter))
    End Sub
    ''' <summary>
    ''' Keeps the top-line font size between 10 and 20 in steps of 1, then rebuilds TopLineFont from
    ''' the current name, size and style so later drawing uses the new size.
    ''' </summary>
    Private Sub ChangeTopLineFontSize(ByVal add As Boolean, ByVal position As Integer)
        If add = True Then
            If TopLineFontSize < 20 Then TopLineFontSize += 1
            SaveSetting("TopLineFontSize", TopLineFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture))
            RedrawOption(position, "+1   Top line font size: " & TopLineFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture) & "   -1")
        Else
            If TopLineFontSize > 10 Then TopLineFontSize -= 1
            SaveSetting("TopLineFontSize", TopLineFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture))
            RedrawOption(position, "+1   Top line font size: " & TopLineFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture) & "   -1")
        End If
        TopLineFont = New System.Drawing.Font(FontTypeName, TopLineFontSize, FontTypeStyle)
    End Sub
    ''' <summary>
    ''' Moves EmailAccount to the next name in emailAccounts, wrapping to the first. With accounts
    ''' A, B and C, B becomes C and C becomes A. A single account is always selected, an empty
    ''' current value selects the first, and a current name that is not in the list leaves
    ''' everything unchanged.
    ''' </summary>
    Private Sub CycleEmailAccount(ByVal position As Integer)
        If emailAccounts Is Nothing OrElse emailAccounts.Length < 1 Then
            MessageBox.Show("No email account")
        Else
            If emailAccounts.Length = 1 Then
                EmailAccount = emailAccounts(0)
                SaveSetting("EmailAccount", EmailAccount)
                RedrawOption(position, "Email account: " & EmailAccount)
            ElseIf EmailAccount = Nothing OrElse EmailAccount = String.Empty Then
                EmailAccount = emailAccounts(0)
                SaveSetting("EmailAccount", EmailAccount)
                RedrawOption(position, "Email account: " & EmailAccount)
            Else
                For i = 0 To emailAccounts.Length - 1
                    If EmailAccount = emailAccounts(i) Then
                        If emailAccounts.Length - 1 > i Then
                            EmailAccount = emailAccounts(i + 1)
                            SaveSetting("EmailAccount", EmailAccount)
                            RedrawOption(position, "Email account: " & EmailAccount)
                        Else
                            EmailAccount = emailAccounts(0)
                            SaveSetting("EmailAccount", EmailAccount)
                            RedrawOption(position, "Email account: " & EmailAccount)
                        End If
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Switches between touch mode and cell mode, stored under IsTouchMode; the caption names the
    ''' active mode.
    ''' </summary>
    Private Sub ToggleTouchMode(ByVal position As Integer)
        If IsTouchMode = True Then
            IsTouchMode = False
            SaveSetting("IsTouchMode", "0")
            RedrawOption(position, "Cell mode enabled")
        Else
            IsTouchMode = True
            SaveSetting("IsTouchMode", "1")
            RedrawOption(position, "Touch mode enabled")
        End If
    End Sub
    ''' <summary>
    ''' Flips the use-application-beep flag; the element is named "UseAppBeep".
    ''' </summary>
    Private Sub ToggleUseAppBeep(ByVal position As Integer)
        If IsUseAppBeep = True Then
            IsUseAppBeep = False
            SaveSetting("UseAppBeep", "0")
        Else
            IsUseAppBeep = True
            SaveSetting("UseAppBeep", "1")
        End If
        RedrawOption(position, "Use application beep: " & EnabledText(IsUseAppBeep))
    End Sub
    ''' <summary>
    ''' Flips replace-last-letters; the config element is "HebReplaceLetters", not the property
    ''' name.
    ''' </summary>
    Private Sub ToggleReplaceLastLetters(ByVal position As Integer)
        If ReplaceLastLetters = True Then
            ReplaceLastLetters = False
            SaveSetting("HebReplaceLetters", "0")
        Else
            ReplaceLastLetters = True
            SaveSetting("HebReplaceLetters", "1")
        End If
        RedrawOption(position, "Replace last letters: " & EnabledText(ReplaceLastLetters))
    End Sub
    ''' <summary>
    ''' Flips direct SMS sending; the config element is "SmsDirectSend".
    ''' </summary>
    Private Sub ToggleSmsDirectSend(ByVal position As Integer)
        If SendSmsDirectly = True Then
            SendSmsDirectly = False
            SaveSetting("SmsDirectSend", "0")
        Else
            SendSmsDirectly = True
            SaveSetting("SmsDirectSend", "1")
        End If
        RedrawOption(position, "Sms direct send: " & EnabledText(SendSmsDirectly))
    End Sub
    ''' <summary>
    ''' Keeps the text font size between 8 and 22. Unlike the other size handlers, it saves and
    ''' rebuilds freeTextFont only when the size actually changed. The element is "EmailFontSize",
    ''' and freeTextFont always uses the regular style whatever FontTypeStyle is.
    ''' </summary>
    Private Sub ChangeTextFontSize(ByVal add As Boolean, ByVal position As Integer)
        If add = True Then
            If TextFontSize < 22 Then
                TextFontSize += 1
                SaveSetting("EmailFontSize", TextFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture))
                freeTextFont = New Font(FontTypeName, TextFontSize, FontStyle.Regular)
            End If
            RedrawOption(position, "+1   Text font size: " & TextFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture) & "   -1")
        Else
            If TextFontSize > 8 Then
                TextFontSize -= 1
                SaveSetting("EmailFontSize", TextFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture))
                freeTextFont = New Font(FontTypeName, TextFontSize, FontStyle.Regular)
            End If
            RedrawOption(position, "+1   Text font size: " & TextFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture) & "   -1")
        End If
    End Sub
    ''' <summary>
    ''' Keeps the keyboard font size between 9 and 16, then rebuilds AppState.DefaultFont with the
    ''' current font name and style.
    ''' </summary>
    Private Sub ChangeKeyboardFontSize(ByVal add As Boolean, ByVal position As Integer)
        If add = True Then
            If KeyBoardFontSize < 16 Then KeyBoardFontSize += 1
            SaveSetting("KeyBoardFontSize", KeyBoardFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture))
            RedrawOption(position, "+1   Keyboard font size: " & KeyBoardFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture) & "   -1")
        Else
            If KeyBoardFontSize > 9 Then KeyBoardFontSize -= 1
            SaveSetting("KeyBoardFontSize", KeyBoardFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture))
            RedrawOption(position, "+1   Keyboard font size: " & KeyBoardFontSize.ToString(System.Globalization.CultureInfo.CurrentCulture) & "   -1")
        End If
        AppState.DefaultFont = New System.Drawing.Font(FontTypeName, KeyBoardFontSize, FontTypeStyle)
    End Sub
    ''' <summary>
    ''' Keeps the clock shift between -12 and 12 in steps of 1 and saves it under
    ''' "DaylightsSavingTimeShift" on every tap, including taps at a limit.
    ''' </summary>
    Private Sub ChangeClockShift(ByVal add As Boolean, ByVal position As Integer)
        If add = True Then
            If ClockShift < 12 Then ClockShift += 1
        Else
            If ClockShift > -12 Then ClockShift -= 1
        End If
        SaveSetting("DaylightsSavingTimeShift", ClockShift.ToString(System.Globalization.CultureInfo.CurrentCulture))
        RedrawOption(position, "+1    Clock shift: " & ClockShift.ToString(System.Globalization.CultureInfo.CurrentCulture) & "    -1")
    End Sub
    ''' <summary>
    ''' Any font name other than fontNames(0) switches to fontNames(0). All three shared fonts are
    ''' rebuilt so every area picks up the new face.
    ''' </summary>
    Private Sub ToggleFontName(ByVal position As Integer)
        If FontTypeName = fontNames(0) Then
            FontTypeName = fontNames(1)
        Else
            FontTypeName = fontNames(0)
        End If
        TopLineFont = New System.Drawing.Font(FontTypeName, TopLineFontSize, FontTypeStyle)
        AppState.DefaultFont = New System.Drawing.Font(FontTypeName, KeyBoardFontSize, FontTypeStyle)
        freeTextFont = New Font(FontTypeName, TextFontSize, FontStyle.Regular)
        SaveSetting("FontTypeName", FontTypeName)
        RedrawOption(position, "Font name: " & FontTypeName)
    End Sub
    ''' <summary>
    ''' Cycles Regular → Bold → Italic → Regular; any other style value, such as a combined one,
    ''' resets to Regular. The style is stored as 0, 1 or 2, and the three shared fonts are rebuilt,
    ''' with freeTextFont staying regular.
    ''' </summary>
    Private Sub CycleFontStyle(ByVal position As Integer)
        Dim temp As String = String.Empty
        Dim tempv As Integer
        If FontTypeStyle = Drawing.FontStyle.Regular Then
            FontTypeStyle = Drawing.FontStyle.Bold
            temp = "Bold"
            tempv = 1
        ElseIf FontTypeStyle = Drawing.FontStyle.Bold Then
            FontTypeStyle = Drawing.FontStyle.Italic
            temp = "Italic"
            tempv = 2
        ElseIf FontTypeStyle = Drawing.FontStyle.Italic Then
            FontTypeStyle = Drawing.FontStyle.Regular
            temp = "Regular"
            tempv = 0
        Else
            FontTypeStyle = Drawing.FontStyle.Regular
            temp = "Regular"
            tempv = 0
        End If
        TopLineFont = New System.Drawing.Font(FontTypeName, TopLineFontSize, FontTypeStyle)
        AppState.DefaultFont = New System.Drawing.Font(FontTypeName, KeyBoardFontSize, FontTypeStyle)
        freeTextFont = New Font(FontTypeName, TextFontSize, FontStyle.Regular)
        SaveSetting("FontTypeStyle", tempv.ToString(System.Globalization.CultureInfo.CurrentCulture))
        RedrawOption(position, "Font style: " & temp)
    End Sub
    ''' <summary>
    ''' Rebuilds the shared Contacts list from Outlook, sorts it and resets search results. It
    ''' returns False, leaving the list empty, when Outlook has no contacts. It also draws a row of
    ''' progress dots on this form while loading.
    ''' </summary>
    Friend Function LoadContactsFromOutlook() As Boolean
        Contacts.Clear()
        Dim intI As Integer
        Dim intJ As Integer
        Using session = New Microsoft.WindowsMobile.PocketOutlook.OutlookSession
            Dim intCount As Integer = session.Contacts.Items.Count
            If intCount = Nothing OrElse intCount = 0 Then
                MessageBox.Show("No Contact to load" & vbCrLf & "Application will not start")
                Return False
            End If
            ' Contacts per progress dot. The display width divided by 10, minus 3, is roughly how
            ' many dots fit across; for example, width 240 gives 21, so 420 contacts give one dot
            ' every 20 contacts. Dots are drawn only when this is above 1.
            Dim intTest As Integer = session.Contacts.Items.Count / ((Width / 10) - 3)
            intI = Nothing

            For Each item As Microsoft.WindowsMobile.PocketOutlook.Contact In session.Contacts.Items
                Dim r As StructureContact = Nothing
                ' Non-numeric item ids become 0, the Integer default.
                If IsNumeric(item.ItemId.ToString) Then
                    r.Id = CInt(item.ItemId.ToString)
                Else
                    r.Id = Nothing
                End If
                r.LastName = Trim(item.LastName)
                r.MiddleName = Trim(item.MiddleName)
                r.FirstName = Trim(item.FirstName)
                r.Home = Trim(item.HomeTelephoneNumber)
                r.Work = Trim(item.BusinessTelephoneNumber)
                r.Mobile = Trim(item.MobileTelephoneNumber)
                r.Email = Trim(item.Email1Address)
                r.CompanyName = Trim(item.CompanyName)
                ' When the contact has no personal name, so that FullName yields "Contact with no
                ' name", the company name stands in as the last name, and the company phone fills
                ' an empty work number.
                If item.CompanyName <> String.Empty AndAlso r.FullName = "Contact with no name" Then
                    r.LastName = Trim(item.CompanyName)
                    If r.Work = String.Empty Then r.Work = item.CompanyTelephoneNumber
                End If
                Contacts.Add(r)
                intI = intI + 1
                ' Integer Nothing is 0, so a dot is drawn every intTest contacts. Each dot is
                ' placed 10 pixels right of the previous one, at a fixed height scaled by
                ' ScaleFactor.
                If intTest > 1 AndAlso intI Mod intTest = Nothing Then
                    intJ = intJ + 1
                    Using g = CreateGraphics
                        g.FillEllipse(GetThemeBrush(BrushesColor.DarkGreen_LightGreen), 5 + (intJ * 10), 45 * ScaleFactor, 5, 5)
                    End Using
                End If
            Next
        End Using
        ' Sorting happens after all items are added, and search results are reset so they cannot
        ' point into the old list.
        Contacts.Sort()
        ResetSearchResults()
        Return True
    End Function
#End Region
#Region "Create bar image"
    ''' <summary>
    ''' Draws the composed frame and then releases it; CreateScreenImage stores that same bitmap in
    ''' screenBitmap, which is why the field is disposed here.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal pe As System.Windows.Forms.PaintEventArgs)
        pe.Graphics.DrawImage(CreateScreenImage, 0, 0)
        screenBitmap.Dispose()
        screenBitmap = Nothing
    End Sub
    ''' <summary>
    ''' Left empty so the default background is not painted first; the full-screen frame covers
    ''' every pixel anyway.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub
    ''' <summary>
    ''' Repaints immediately through a Graphics for the form instead of waiting for a paint message.
    ''' The Using block disposes the bitmap, which is the same object stored in screenBitmap until
    ''' the next compose replaces it.
    ''' </summary>
    Friend Sub RefreshScreen()
        Using g = CreateGraphics()
            Using b = CreateScreenImage()
                g.DrawImage(b, 0, 0)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Composes the whole page into a new bitmap: button backgrounds first, then the six captions
    ''' of the current page, then the three bottom labels.
    ''' </summary>
    Private Function CreateScreenImage() As Image
        screenBitmap = New Bitmap(controlWidth, controlHeight)
        Using g As Graphics = Graphics.FromImage(screenBitmap)
            ' One background image per style is made and reused. The option image is sized from
            ' row 1 and the bottom image from button 6, which works because all option rows, and
            ' all bottom buttons, share a size.
            Using topline = CreateButtonImage(buttonBounds(0), AppColor.OptionsTopLine, 4), options = CreateButtonImage(buttonBounds(1), AppColor.Options, 4), bottomline = CreateButtonImage(buttonBounds(6), AppColor.OptionsBottomLine, 4)
                For i = 0 To 8
                    If i = 0 Then
                        g.DrawImage(topline, buttonBounds(i).X, buttonBounds(i).Y)
                    ElseIf i > 5 Then
                        g.DrawImage(bottomline, buttonBounds(i).X, buttonBounds(i).Y)
                    Else
                        g.DrawImage(options, buttonBounds(i).X, buttonBounds(i).Y)
                    End If
                Next
            End Using


            ' T walks the six caption indexes of the current page and T1 is the matching row. For
            ' example, page index 2 gives T = 12 to 17 and rows 0 to 5.
            For T = pageIndex * 6 To (pageIndex * 6) + 5
                Dim T1 As Integer = T - (pageIndex * 6)
                ' T Mod 6 = 0 marks the page title, drawn in the larger font.
                If T Mod 6 = 0 Then
                    g.DrawString(optionTexts(T), Arial13Regular, GetThemeBrush(BrushesColor.Black_White), buttonBounds(T1), CenterBothStringFormat)
                Else
                    g.DrawString(optionTexts(T), Arial11Regular, GetThemeBrush(BrushesColor.Black_White), buttonBounds(T1), CenterBothStringFormat)
                End If
            Next
            g.DrawString("Back", Arial13Regular, GetThemeBrush(BrushesColor.Black_White), buttonBounds(6), CenterBothStringFormat)
            g.DrawString("Close", Arial13Regular, GetThemeBrush(BrushesColor.Black_White), buttonBounds(7), CenterBothStringFormat)
            g.DrawString("Next", Arial13Regular, GetThemeBrush(BrushesColor.Black_White), buttonBounds(8), CenterBothStringFormat)
        End Using
        Return screenBitmap
    End Function
#End Region
    ''' <summary>
    ''' Repaints one option row directly on screen in the highlight colour with the given text.
    ''' BuildOptionTexts runs first so that the next full repaint, which uses optionTexts rather
    ''' than this text, shows the same value in normal colour.
    ''' </summary>
    Private Sub RedrawOption(ByVal position As Integer, ByVal text As String)
        BuildOptionTexts()
        Dim format As New StringFormat(StringFormatFlags.NoWrap) With {.LineAlignment = StringAlignment.Center, .Alignment = StringAlignment.Center}
        Using b = New SolidBrush(Color.Yellow)
            Using g = CreateGraphics()
                Using options = CreateButtonImage(buttonBounds(position), AppColor.Options, 4)
                    g.DrawImage(options, buttonBounds(position).X, buttonBounds(position).Y)
                End Using
                g.DrawString(text, Arial12Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), buttonBounds(position), format)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Draws the pressed-button highlight directly on screen: the option background, then the label
    ''' in the highlight colour. Nothing is stored, so the next full repaint removes it.
    ''' </summary>
    Private Sub HighlightButton(ByVal recNumber As Integer)

        Dim format As New StringFormat(StringFormatFlags.NoWrap) With {.LineAlignment = StringAlignment.Center, .Alignment = StringAlignment.Center}
        Using b = New SolidBrush(Color.Yellow)
            Using g = CreateGraphics()
                Using options = CreateButtonImage(buttonBounds(recNumber), AppColor.Options, 4)
                    g.DrawImage(options, buttonBounds(recNumber).X, buttonBounds(recNumber).Y)
                End Using
                ' Index 0 is never passed in, because MouseDown returns on the title row first.
                If recNumber > 0 Then
                    If recNumber = 6 Then
                        g.DrawString("Back", Arial13Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), buttonBounds(recNumber), format)
                    ElseIf recNumber = 7 Then
                        g.DrawString("Close", Arial13Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), buttonBounds(recNumber), format)
                    ElseIf recNumber = 8 Then
                        g.DrawString("Next", Arial13Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), buttonBounds(recNumber), format)
                    Else
                        ' Option rows take their caption from the current page, at index pageIndex
                        ' * 6 + row.
                        g.DrawString(optionTexts((pageIndex * 6) + recNumber), Arial12Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), buttonBounds(recNumber), format)
                    End If
                End If
            End Using
        End Using
    End Sub
#Region "Connect process form"
    ''' <summary>
    ''' Opens the overlay for editing the display name, executable and arguments of the launchable
    ''' process.
    ''' </summary>
    Private Sub ShowProcessEditor()
        CreateProcessPanel()
    End Sub
    ''' <summary>
    ''' Builds a full-screen gray panel with three labelled text boxes prefilled from the current
    ''' process settings and a Close, Save and Test button row. Every size and position is
    ''' multiplied by ScaleFactor. The panel is added on top of this form and the soft input panel
    ''' is enabled.
    ''' </summary>
    Private Sub CreateProcessPanel()
        processPanel = New Panel
        With processPanel
            .Width = DisplayWidth
            .Height = DisplayHeight
            .Location = New System.Drawing.Point(0, 0)
            .BackColor = Color.Gray
        End With

        displayNameLabel = New Label
        With displayNameLabel
            .Width = 100 * ScaleFactor
            .Height = 20 * ScaleFactor
            .Font = Arial10Regular
            .Text = "Display name"
            .TextAlign = ContentAlignment.TopLeft
            .Location = New Point(5 * ScaleFactor, 7 * ScaleFactor)
            .ForeColor = Color.Black
        End With

        processNameLabel = New Label
        With processNameLabel
            .Width = 100 * ScaleFactor
            .Height = 20 * ScaleFactor
            .Font = Arial10Regular
            .Text = "Process name"
            .TextAlign = ContentAlignment.TopLeft
            .Location = New Point(5 * ScaleFactor, 42 * ScaleFactor)
            .ForeColor = Color.Black
        End With

        processArgsLabel = New Label
        With processArgsLabel
            .Width = 100 * ScaleFactor
            .Height = 20 * ScaleFactor
            .Font = Arial10Regular
            .Text = "Process args"
            .TextAlign = ContentAlignment.TopLeft
            .Location = New Point(5 * ScaleFactor, 72 * ScaleFactor)
            .ForeColor = Color.Black
        End With
        processDisplayNameTextBox = New TextBox
        With processDisplayNameTextBox
            .Font = Arial11Regular
            .Width = 125 * ScaleFactor
            .Location = New Point(110 * ScaleFactor, 5 * ScaleFactor)
            .Text = ProcessDisplayName
        End With
        processNameTextBox = New TextBox
        With processNameTextBox
            .Font = Arial11Regular
            .Width = 125 * ScaleFactor
            .Location = New Point(110 * ScaleFactor, 40 * ScaleFactor)
            .Text = ProcessName
        End With
        processArgsTextBox = New TextBox
        With processArgsTextBox
            .Font = Arial11Regular
            .Width = 125 * ScaleFactor
            .Location = New Point(110 * ScaleFactor, 70 * ScaleFactor)
            .Text = ProcessArgs
        End With

        AddHandler processDisplayNameTextBox.GotFocus, AddressOf TextBox_GotFocus
        AddHandler processNameTextBox.GotFocus, AddressOf TextBox_GotFocus
        AddHandler processArgsTextBox.GotFocus, AddressOf TextBox_GotFocus

        processCloseButton = New Button
        With processCloseButton
            ' Three equal buttons with four 10-unit gaps across the panel width (10 left, two
            ' between, 10 right), hence the 40 subtracted before dividing by 3.
            .Width = (processPanel.Width - (40 * ScaleFactor)) / 3
            .Height = 45 * ScaleFactor
            .Text = "Close"
            .Location = New System.Drawing.Point(10 * ScaleFactor, 110 * ScaleFactor)
        End With
        processSaveButton = New Button
        With processSaveButton
            .Width = processCloseButton.Width
            .Height = 45 * ScaleFactor
            .Text = "Save"
            ' Each following button starts one button width plus one 10-unit gap after the
            ' previous one.
            .Location = New System.Drawing.Point(processCloseButton.Location.X + (10 * ScaleFactor) + processCloseButton.Width, 110 * ScaleFactor)
        End With
        processTestButton = New Button
        With processTestButton
            .Width = processCloseButton.Width
            .Height = 45 * ScaleFactor
            .Text = "Test"
            .Location = New System.Drawing.Point(processSaveButton.Location.X + (10 * ScaleFactor) + processCloseButton.Width, 110 * ScaleFactor)
        End With

        AddHandler processCloseButton.Click, AddressOf ProcessCloseButton_Click
        AddHandler processSaveButton.Click, AddressOf ProcessSaveButton_Click
        AddHandler processTestButton.Click, AddressOf ProcessTestButton_Click

        processPanel.Controls.Add(displayNameLabel)
        processPanel.Controls.Add(processNameLabel)
        processPanel.Controls.Add(processArgsLabel)
        processPanel.Controls.Add(processDisplayNameTextBox)
        processPanel.Controls.Add(processNameTextBox)
        processPanel.Controls.Add(processArgsTextBox)
        processPanel.Controls.Add(processCloseButton)
        processPanel.Controls.Add(processSaveButton)
        processPanel.Controls.Add(processTestButton)
        Me.Controls.Add(processPanel)
        processPanel.BringToFront()
        ' The soft input panel is created only if missing, so reopening an overlay reuses it.
        If softInputPanel Is Nothing Then
            softInputPanel = New InputPanel
        End If
        softInputPanel.Enabled = True
    End Sub
    Private Sub ProcessCloseButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        CloseProcessPanel()
    End Sub
    ''' <summary>
    ''' Plays the click, detaches handlers, disposes the soft input panel and every overlay control,
    ''' then repaints the settings page that was underneath.
    ''' </summary>
    Private Sub CloseProcessPanel()
        NativeMethods.PlayAppClick(False)
        If displayNameLabel IsNot Nothing Then
            displayNameLabel.Dispose()
            displayNameLabel = Nothing
        End If
        If processNameLabel IsNot Nothing Then
            processNameLabel.Dispose()
            processNameLabel = Nothing
        End If
        If processArgsLabel IsNot Nothing Then
            processArgsLabel.Dispose()
            processArgsLabel = Nothing
        End If

        RemoveHandler processCloseButton.Click, AddressOf SpecialKeyCloseButton_Click
        RemoveHandler processSaveButton.Click, AddressOf ProcessSaveButton_Click
        RemoveHandler processTestButton.Click, AddressOf ProcessTestButton_Click

        RemoveHandler processDisplayNameTextBox.GotFocus, AddressOf TextBox_GotFocus
        RemoveHandler processNameTextBox.GotFocus, AddressOf TextBox_GotFocus
        RemoveHandler processArgsTextBox.GotFocus, AddressOf TextBox_GotFocus
        ' The soft input panel is disabled and disposed here, so TextBox_GotFocus must not run
        ' after this point.
        softInputPanel.Enabled = False
        If softInputPanel IsNot Nothing Then
            softInputPanel.Dispose()
            softInputPanel = Nothing
        End If

        If processCloseButton IsNot Nothing Then
            processCloseButton.Dispose()
            processCloseButton = Nothing
        End If

        If processSaveButton IsNot Nothing Then
            processSaveButton.Dispose()
            processSaveButton = Nothing
        End If
        If processDisplayNameTextBox IsNot Nothing Then
            processDisplayNameTextBox.Dispose()
            processDisplayNameTextBox = Nothing
        End If
        If processNameTextBox IsNot Nothing Then
            processNameTextBox.Dispose()
            processNameTextBox = Nothing
        End If
        If processArgsTextBox IsNot Nothing Then
            processArgsTextBox.Dispose()
            processArgsTextBox = Nothing
        End If

        ' The panel goes last, after its child controls have been disposed individually.
        If processPanel IsNot Nothing Then
            processPanel.Dispose()
            processPanel = Nothing
        End If
        RefreshScreen()
    End Sub
    ''' <summary>
    ''' Stores the three fields in the shared settings and the config file, then closes the overlay.
    ''' </summary>
    Private Sub ProcessSaveButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        NativeMethods.PlayAppClick(False)
        ' The in-memory display name is cut to its first 10 characters; for example, "Calendar
        ' app" becomes "Calendar a".
        If processDisplayNameTextBox.Text.Length > 10 Then
            ProcessDisplayName = processDisplayNameTextBox.Text.Substring(0, 10)
        Else
            ProcessDisplayName = processDisplayNameTextBox.Text
        End If
        ProcessName = processNameTextBox.Text
        ProcessArgs = processArgsTextBox.Text
        SaveSetting("ProcessDisplayName", processDisplayNameTextBox.Text)
        SaveSetting("ProcessName", processNameTextBox.Text)
        SaveSetting("ProcessArgs", processArgsTextBox.Text)
        CloseProcessPanel()
    End Sub
    ''' <summary>
    ''' Starts the typed process without saving it; any result other than "ok" is shown as a message
    ''' dialog whose close repaints the page.
    ''' </summary>
    Private Sub ProcessTestButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        NativeMethods.PlayAppClick(False)
        Dim temp As String = StartProcess(processNameTextBox.Text, processArgsTextBox.Text)
        If temp <> "ok" Then ShowMessageDialog(AddressOf OnProcessMessageResult, 0, HjResult.Close, temp)
    End Sub
    ''' <summary>
    ''' Repaints when the dialog closes so the settings page reappears under it.
    ''' </summary>
    Private Sub OnProcessMessageResult(ByVal result As HjResult)
        If result = HjResult.Close Then
            RefreshScreen()
        End If
    End Sub
    ''' <summary>
    ''' Starts the process and returns "ok" on success, or a fixed message chosen by the type of
    ''' exception caught; other exception types propagate to the caller.
    ''' </summary>
    Private Shared Function StartProcess(ByVal ProcessToStart As String, ByVal args As String) As String
        'start process
        Try
            Process.Start(ProcessToStart, args)
        Catch ex As ObjectDisposedException
            Return "The process object has already been disposed."
        Catch ex As InvalidOperationException
            Return "The fileName or arguments parameter is null."
        Catch ex As System.ComponentModel.Win32Exception
            Return "There was an error in opening the associated file."
        Catch ex As System.IO.FileNotFoundException
            Return "The PATH environment variable has a string containing quotes."
        End Try
        Return "ok"
    End Function
#End Region
#Region "password"
    ''' <summary>
    ''' Remembers which row opened the editor, then builds the one-digit entry overlay.
    ''' </summary>
    Private Sub ShowSpecialKeyEditor(ByVal position As Integer)
        specialKeyPosition = position
        CreateSpecialKeyPanel()
    End Sub
    ''' <summary>
    ''' Builds a full-screen gray panel with a prompt, a centred text box prefilled with
    ''' FirstClickOn0, and Close and Save buttons, then enables the soft input panel.
    ''' </summary>
    Private Sub CreateSpecialKeyPanel()
        specialKeyPanel = New Panel
        With specialKeyPanel
            .Width = DisplayWidth
            .Height = DisplayHeight
            .Location = New System.Drawing.Point(0, 0)
            .BackColor = Color.Gray
        End With

        specialKeyPromptLabel = New Label
        With specialKeyPromptLabel
            .Width = specialKeyPanel.Width - (20 * ScaleFactor)
            .Height = 40 * ScaleFactor
            .Font = Arial13Regular
            .Text = "Tpye the digites for first click on buttun 0"
            .TextAlign = ContentAlignment.TopCenter
            .Location = New Point(10 * ScaleFactor, 10 * ScaleFactor)
            .ForeColor = Color.DarkRed
        End With

        specialKeyTextBox = New TextBox
        With specialKeyTextBox
            .Font = Arial14Regular
            .Width = 60 * ScaleFactor
            .Text = FirstClickOn0
            ' Centres the box horizontally: the panel width minus the box width, halved.
            .Location = New Point((specialKeyPanel.Width - .Width) / 2, 60 * ScaleFactor)
        End With
        AddHandler specialKeyTextBox.GotFocus, AddressOf TextBox_GotFocus

        specialKeyCloseButton = New Button
        With specialKeyCloseButton
            ' Two equal buttons with three 10-unit gaps, hence 30 subtracted before halving.
            .Width = (specialKeyPanel.Width - (30 * ScaleFactor)) / 2
            .Height = 45 * ScaleFactor
            .Text = "Close"
            .Location = New System.Drawing.Point(10 * ScaleFactor, 100 * ScaleFactor)
        End With

        specialKeySaveButton = New Button
        With specialKeySaveButton
            .Width = specialKeyCloseButton.Width
            .Height = 45 * ScaleFactor
            .Text = "Save"
            .Location = New System.Drawing.Point(specialKeyCloseButton.Location.X + (10 * ScaleFactor) + specialKeyCloseButton.Width, 100 * ScaleFactor)
        End With
        AddHandler specialKeyCloseButton.Click, AddressOf SpecialKeyCloseButton_Click
        AddHandler specialKeySaveButton.Click, AddressOf SpecialKeySaveButton_Click
        specialKeyPanel.Controls.Add(specialKeyTextBox)
        specialKeyPanel.Controls.Add(specialKeyCloseButton)
        specialKeyPanel.Controls.Add(specialKeySaveButton)
        specialKeyPanel.Controls.Add(specialKeyPromptLabel)
        Me.Controls.Add(specialKeyPanel)
        specialKeyPanel.BringToFront()
        If softInputPanel Is Nothing Then
            softInputPanel = New InputPanel
        End If
        softInputPanel.Enabled = True
    End Sub
    Private Sub SpecialKeyCloseButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        NativeMethods.PlayAppClick(False)
        CloseSpecialKeyPanel()
    End Sub
    ''' <summary>
    ''' Disposes the prompt, the buttons, the text box and the panel, detaches the handlers and the
    ''' soft input panel, then repaints the page beneath.
    ''' </summary>
    Private Sub CloseSpecialKeyPanel()
        If specialKeyPromptLabel IsNot Nothing Then
            specialKeyPromptLabel.Dispose()
            specialKeyPromptLabel = Nothing
        End If
        RemoveHandler specialKeyCloseButton.Click, AddressOf SpecialKeyCloseButton_Click
        RemoveHandler specialKeySaveButton.Click, AddressOf SpecialKeySaveButton_Click
        RemoveHandler specialKeyTextBox.GotFocus, AddressOf TextBox_GotFocus
        softInputPanel.Enabled = False
        If softInputPanel IsNot Nothing Then
            softInputPanel.Dispose()
            softInputPanel = Nothing
        End If
        If specialKeyCloseButton IsNot Nothing Then
            specialKeyCloseButton.Dispose()
            specialKeyCloseButton = Nothing
        End If
        If specialKeySaveButton IsNot Nothing Then
            specialKeySaveButton.Dispose()
            specialKeySaveButton = Nothing
        End If
        If specialKeyTextBox IsNot Nothing Then
            specialKeyTextBox.Dispose()
            specialKeyTextBox = Nothing
        End If
        If specialKeyPanel IsNot Nothing Then
            specialKeyPanel.Dispose()
            specialKeyPanel = Nothing
        End If
        RefreshScreen()
    End Sub
    ''' <summary>
    ''' Accepts an empty entry or exactly one numeric character. Two or more characters, or a
    ''' non-numeric one, beep and change the prompt while keeping the panel open; for example, "7"
    ''' and "" are accepted, while "12" and "a" are rejected.
    ''' </summary>
    Private Sub SpecialKeySaveButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        NativeMethods.PlayAppClick(False)
        Dim isValid As Boolean = True
        If specialKeyTextBox.Text.Length > 1 Then
            Beep()
            specialKeyPromptLabel.Text = "Type 1 digite or nothing"
            isValid = False
        ElseIf specialKeyTextBox.Text = String.Empty Then
            isValid = True
        ElseIf Not IsNumeric(specialKeyTextBox.Text) Then
            Beep()
            specialKeyPromptLabel.Text = "Type Only numbers"
            isValid = False
        End If
        If isValid = True Then
            FirstClickOn0 = specialKeyTextBox.Text
            SaveSetting("FirstClickOn0", specialKeyTextBox.Text)
            ' The redrawn row text is built here, not taken from optionTexts, so its spacing can
            ' differ slightly until the next full repaint.
            If specialKeyTextBox.Text = String.Empty Then
                RedrawOption(specialKeyPosition, "First click on 0: " & " Null")
            Else
                RedrawOption(specialKeyPosition, "First click on 0:" & specialKeyTextBox.Text)
            End If
            ' The current character set is reloaded after saving so the new first-click value
            ' takes effect.
            LoadCharSet(DefaultCharSet, False)
            CloseSpecialKeyPanel()
        End If
    End Sub
    ''' <summary>
    ''' Focus on any overlay text box shows the soft input panel again, in case it was closed by the
    ''' user.
    ''' </summary>
    Private Sub TextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        softInputPanel.Enabled = True
    End Sub
#End Region
    ''' <summary>
    ''' The title and the five option rows one under the other, Back, Close and Next along the bottom.
    ''' </summary>
    Private Sub CalculateButtonBounds()
        ' The height is split into seven equal rows using integer division. For example, a height
        ' of 320 gives rows of 45 at y = 0, 45, 90, 135, 180 and 225.
        Dim rowHeight As Integer = controlHeight \ 7
        For i As Integer = 0 To 5
            buttonBounds(i) = New Rectangle(0, i * rowHeight, controlWidth, rowHeight)
        Next
        For i As Integer = 0 To 2
            ' The bottom strip starts at 6 * rowHeight and takes all remaining height, so the
            ' division remainder ends up there: with height 320 it is 50 high at y = 270, and a
            ' width of 240 gives three 80-pixel buttons.
            buttonBounds(6 + i) = New Rectangle(i * (controlWidth \ 3), 6 * rowHeight, controlWidth \ 3, controlHeight - 6 * rowHeight)
        Next
    End Sub
End Class
