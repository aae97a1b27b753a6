Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Threading
Imports Microsoft.WindowsCE.Forms
Imports Microsoft.WindowsMobile.Status
Imports Microsoft.WindowsMobile.PocketOutlook
Imports Microsoft.WindowsMobile.Telephony
Imports O3Touch.Win32

''' <summary>
''' A full-screen phone dialer form that turns keypad taps into a search string, matches it against
''' the contact list and sends taps on the toolbar or result rows to dialing, SMS, contact, settings
''' and fast-dial panels. The constructor starts a threading timer, and OnTimerCallback marshals
''' every tick to OnTimerTick on the UI thread. The first tick runs FirstLoad, which does the
''' license check, the first-run EULA pages and the data load. After that, CurrentTimerAction
''' decides what each tick does: repaint the clock, raise HoldLevel during a long press, or end a
''' multi-tap character cycle. Mouse down records the key or area that was pressed and arms the
''' timer; mouse up reads HoldLevel to choose the action. Most state lives in shared members used
''' across the class (SearchNumber, ActiveCharSet, KeyCharIndex, HoldLevel, HitRectangles), and
''' IsWaitingReply silences the timer while the form is deactivated or closing.
''' </summary>
Friend NotInheritable Class MainForm

#Region "My Init"

    ''' <summary>
    ''' The child panels are created on demand, added to Controls and brought to the front.
    ''' OnDeactivate disposes every control in Controls, so after a deactivation these fields can
    ''' still refer to disposed panels until they are replaced.
    ''' </summary>
    Friend ContactPanelView As ContactInfoForm
    Friend SmsPanelView As TextEntryControl
    Friend SettingsPanelView As SettingsForm
    Dim _aboutView As AboutForm
    Friend ActionMenuView As AddressBookForm
    Friend FastDialView As FastDialForm
    Friend MessageView As Hj_Message
    Friend IncomingCallView As IncomingCallForm
    Friend DialogView As MessagePanel
    ''' <summary>
    ''' Contact-list indexes for up to four result rows (slots 0 to 3). A result area's
    ''' NumberOnscreen picks the slot, and PaintToolBar treats -1 as an empty slot.
    ''' </summary>
    Dim _resultIndexes(3) As Integer
    ''' <summary>
    ''' Cleared on the first OnPaint in search mode. That paint is the only one that can send the
    ''' form straight to the desktop when IsStartHide is set.
    ''' </summary>
    Dim _isFirstPaint As Boolean = True

    ''' <summary>
    ''' Display names for the result rows, kept in parallel with the indexes that
    ''' FindMatchingContacts returns. BuildSearchImage reads entry i - 1 for row i.
    ''' </summary>
    Dim _resultNames(3) As String
    ''' <summary>
    ''' The key index from before the current press. CellModeMouseDown compares it with
    ''' PressedKeyIndex to tell a repeated tap on the same key (keep cycling its letters) from a new
    ''' key.
    ''' </summary>
    Dim _previousKeyIndex As Integer
    ''' <summary>
    ''' The number of touch-mode timeouts during the current hold. Each one lengthens the next
    ''' TouchTimer interval by 25 ms. It is reset to 0 on every keypad mouse down.
    ''' </summary>
    Dim _touchRepeatCount As Integer
    ''' <summary>
    ''' The toolbar, top-line or result area hit by the last non-keypad mouse down. Its Name drives
    ''' MainMenuClick, PaintToolBar and RedrawPressedArea. When a tap hits no area, the previous
    ''' value is kept.
    ''' </summary>
    Dim _pressedButton As StructureRectangle
    ''' <summary>
    ''' The rectangle of the keypad key pressed last, in form coordinates. PaintGreen repaints only
    ''' this key.
    ''' </summary>
    Dim _pressedKeyRect As System.Drawing.Rectangle
    ''' <summary>
    ''' Set on mouse down and read on mouse up, so the release goes to keypad handling or to toolbar
    ''' handling to match the press.
    ''' </summary>
    Dim _isKeyboardPress As Boolean
    ''' <summary>
    ''' False when FindMatchingContacts stopped at four matches, which means more contacts may
    ''' match. It picks the result-row colour and the branch taken in ShowActionMenu.
    ''' </summary>
    Dim _isAllResults As Boolean
    ''' <summary>
    ''' Set when a call starts with a number that has no contact and AskToAddPhone is on. It is read
    ''' and cleared when the call ends, to offer adding the number.
    ''' </summary>
    Dim _isUnknownCaller As Boolean
    ''' <summary>
    ''' The repaint callback used by PaintGreenAndRed on each long-press step. It is reset to
    ''' RedrawPressedArea on MainTimer ticks and in OnDeactivate.
    ''' </summary>
    Friend _paintHandler As PaintGreenAndRed_D = New PaintGreenAndRed_D(AddressOf RedrawPressedArea)

    ''' <summary>
    ''' Entry point. My.Forms.MainForm builds the default instance, and Application.Run is called
    ''' only if that instance is not already disposed.
    ''' </summary>
    Public Shared Sub Main()
        Dim startForm As MainForm = My.Forms.MainForm
        If Not startForm.IsDisposed Then System.Windows.Forms.Application.Run(startForm)
    End Sub

    Public Sub New()
        MyBase.New()

        '
        ' Required by the Windows Form Designer
        '
        InitializeComponent()

        ' On an unsupported screen the form closes and returns before the timer is created, so no
        ' tick ever runs FirstLoad.
        If CheckScreenAndLayout() = False Then
            MessageBox.Show("Screen resolution not compatible" & ControlChars.CrLf & "supported resolutions:" & "240x320 & 480X640" & "240x400 & 480X800" & ControlChars.CrLf & "application will not start")
            Me.Close()
            Return
        End If
        ' The form is borderless and placed manually over the primary screen's working area, so it
        ' covers everything except areas such as the taskbar.
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        Bounds = Screen.PrimaryScreen.WorkingArea

        ' The first tick arrives 100 ms after construction with ApplicationStart set, and
        ' OnTimerTick then calls FirstLoad on the UI thread. Loading is therefore deferred until
        ' after the constructor has returned, when the message loop is running.
        CurrentTimerAction = TimerAction.ApplicationStart
        ClockTick = AddressOf OnTimerCallback
        ClockTimer2 = New System.Threading.Timer(ClockTick, 0, 100, TimerPeriod)

    End Sub

#End Region

#Region "Loading app"

    ''' <summary>
    ''' Startup sequence. It checks the license, shows the EULA on first run, loads data, builds
    ''' brushes, subscribes to call-state changes, attaches the normal mouse handlers and paints the
    ''' first screen. Any failure closes the form. The EULA branch returns early and is completed
    ''' later by Me_FirstMouseUp calling this method again.
    ''' </summary>
    Private Sub FirstLoad()
        '
        'Check to see if Phone or Trial limitation
        '
        Dim loadResult As LicenseChecker = New LicenseChecker()
        ' Any result other than the exact string "OK" is shown to the user as the message text,
        ' and the form then closes.
        Dim loadResultStr As String = LicenseChecker.l30()
        If loadResultStr <> "OK" Then
            loadResult.Dispose()
            MessageBox.Show(loadResultStr)
            Me.Close()
            Return
        End If

        '
        'First ever time app is loaded - files will be created
        '

        If System.IO.File.Exists(EulaFilePath) = False Then
            AddHandler Me.MouseDown, AddressOf Me_FirstMouseDown
            AddHandler Me.MouseUp, AddressOf Me_FirstMouseUp

            Me.PaintEULA()

            Return
        End If

        '
        'Call Load
        '
        If loadResult.LoadData() Then
            ' The checker is disposed only after the 1.5 second pause that follows a successful
            ' LoadData.
            Thread.Sleep(1500)
            If loadResult IsNot Nothing Then
                loadResult.Dispose()
                loadResult = Nothing
            End If
        Else
            If loadResult IsNot Nothing Then
                loadResult.Dispose()
                loadResult = Nothing
            End If
            ' If LoadData fails, the checker is disposed and the form closes without setting up
            ' any handlers.
            Me.Close()
            Return
        End If
        '
        'INIT DATA
        '
        'init brushes
        DayAccentBrush = New SolidBrush(Color.FromArgb(10, 20, 10))
        NightAccentBrush = New SolidBrush(Color.WhiteSmoke)

        'init form
        SignalState = New SystemState(SystemProperty.PhoneCallTalking)
        AddHandler SignalState.Changed, AddressOf PhoneAction
        ' The normal handlers are attached only here. Me_FirstMouseUp removes the EULA handlers
        ' before it calls FirstLoad, so the two sets are never attached at the same time.
        AddHandler Me.MouseDown, AddressOf MainForm_MouseDown
        AddHandler Me.MouseUp, AddressOf MainForm_MouseUp
        IsSearchMode = True

        ' With IsStartHide set, the minimize prompt is shown instead of the initial screen.
        If IsStartHide Then
            CheckFormPosition()
        Else

            '
            'Paint init screne
            '

            System.Windows.Forms.Application.DoEvents()

            ' With isBlank and isMute both True, nothing is drawn; only PlayAppClick(True) is
            ' called.
            DisplayStringOnTopLine(Char.MinValue, True, True, False)

            ' Replaces the 60-second DoNothing schedule set at ApplicationStart with the regular
            ' clock period, and resets HoldLevel.
            SetTimerState(TimerAction.ClockTimer, TimerPeriod, 0, True)
            Me.Refresh()
        End If
    End Sub
#End Region

#Region "Main form size"

    ''' <summary>
    ''' Runs only in search mode. IsWaitingReply is cleared first, because SetTimerState and the
    ''' timer callbacks do nothing while it is set. In landscape the minimize prompt is shown; in
    ''' portrait the clock timer is restarted.
    ''' </summary>
    Private Sub OnActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If IsSearchMode = False Then Return
        IsWaitingReply = False
        ' While an incoming message is being shown, activation leaves the timer alone.
        If IsMessageReceiving Then Return
        'init main screen

        If Screen.PrimaryScreen.WorkingArea.Width > Screen.PrimaryScreen.WorkingArea.Height Then
            ' A working area wider than it is high counts as landscape, which the form does not
            ' draw in.
            CheckFormPosition()
        Else
            CurrentTimerAction = TimerAction.ClockTimer
            ' OnDeactivate disposes the timer and sets it to Nothing, so it is rebuilt here.
            ' SetTimerState is used only when a timer instance still exists.
            If ClockTimer2 Is Nothing Then
                ClockTimer2 = New Threading.Timer(ClockTick, 0, TimerPeriod, TimerPeriod)
            Else
                SetTimerState(TimerAction.ClockTimer, TimerPeriod, 0, True)
            End If
            IsWaitingReply = False
        End If
    End Sub
    'On Deactivate
    Private Sub OnDeactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate

        ' Set first so that timer ticks and SetTimerState calls become no-ops while the form is
        ' inactive.
        IsWaitingReply = True
        ' When a message view is open, the form reactivates itself and keeps that view up instead
        ' of tearing the screen down.
        If IsMessageReceiving AndAlso MessageView IsNot Nothing Then
            Activate()
            MessageView.Refresh()
            Return
        End If
        ' Resets the long-press repaint target so that the next press repaints on the main form.
        _paintHandler = New PaintGreenAndRed_D(AddressOf RedrawPressedArea)
        ' Walks backwards, so controls that leave the collection as they are disposed do not shift
        ' the indexes still to be visited.
        For i As Integer = Controls.Count - 1 To 0 Step -1
            If Me.Controls(i) IsNot Nothing Then
                Controls(i).Dispose()
            End If
        Next
        ' Returns keys to normal style, clears the search and restores the default character set,
        ' so the next activation starts on a clean main screen.
        ButtonStyle = 0
        ResetSearchResults()
        LoadCharSet(DefaultCharSet, False)
        CurrentTimerAction = TimerAction.ClockTimer
        ' The timer is disposed and not just stopped. OnActivate creates a new one.
        If ClockTimer2 IsNot Nothing Then
            ClockTimer2.Dispose()
            ClockTimer2 = Nothing
        End If
    End Sub
    'On Closing
    Private Sub OnClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Both flags are set before the timer is touched, so any tick still in flight returns
        ' without doing work.
        IsWaitingReply = True
        CurrentTimerAction = TimerAction.DoNothing

        If ClockTimer2 IsNot Nothing Then
            ' Change(0, -1) schedules one immediate run with no period. With IsWaitingReply set,
            ' that run returns at once, and the 50 ms sleep gives it time before the timer is
            ' disposed.
            ClockTimer2.Change(0, -1)
            Thread.Sleep(50)
        End If

        If ClockTimer2 IsNot Nothing Then
            ClockTimer2.Dispose()
            ClockTimer2 = Nothing
        End If
        If ClockTick IsNot Nothing Then
            ClockTick = Nothing
        End If

        ' Releases the call-state watchers and the message interceptor. Phone is only
        ' dereferenced.
        If SignalState IsNot Nothing Then
            SignalState.Dispose()
            SignalState = Nothing
        End If

        If IncomingCallState IsNot Nothing Then
            IncomingCallState.Dispose()
            IncomingCallState = Nothing
        End If
        If MessageInterceptor IsNot Nothing Then
            MessageInterceptor.Dispose()
            MessageInterceptor = Nothing
        End If
        If Phone IsNot Nothing Then
            Phone = Nothing
        End If

        If _aboutView IsNot Nothing Then _aboutView.Dispose()
    End Sub
#End Region

#Region "EULA"

    ''' <summary>
    ''' False while page one (text plus "Next page") is shown; True on page two (rest of the text
    ''' plus agree and disagree).
    ''' </summary>
    Dim _isEulaSecondPage As Boolean
    ''' <summary>
    ''' Four areas computed from the working area when the form is constructed. 0 is the text box; 1
    ''' is a full-width button 60 px above the bottom and 45 px high; 2 and 3 split that strip into
    ''' left and right halves with gaps. For a 240x320 area and ScaleFactor 1, they come to
    ''' (10,260,105,45) and (125,260,105,45).
    ''' </summary>
    Dim _eulaRectangles() As Rectangle = New Rectangle() {New Rectangle(10 * ScaleFactor, 10 * ScaleFactor, Screen.PrimaryScreen.WorkingArea.Width - 20 * ScaleFactor, Screen.PrimaryScreen.WorkingArea.Height - 70 * ScaleFactor), New Rectangle(10 * ScaleFactor, Screen.PrimaryScreen.WorkingArea.Height - 60 * ScaleFactor, Screen.PrimaryScreen.WorkingArea.Width - 20 * ScaleFactor, 45 * ScaleFactor), New Rectangle(10 * ScaleFactor, Screen.PrimaryScreen.WorkingArea.Height - 60 * ScaleFactor, CInt((Screen.PrimaryScreen.WorkingArea.Width - 30 * ScaleFactor) / 2), 45 * ScaleFactor), New Rectangle(CInt((Screen.PrimaryScreen.WorkingArea.Width - 30 * ScaleFactor) / 2) + 20 * ScaleFactor, Screen.PrimaryScreen.WorkingArea.Height - 60 * ScaleFactor, CInt((Screen.PrimaryScreen.WorkingArea.Width - 30 * ScaleFactor) / 2), 45 * ScaleFactor)}
    ''' <summary>
    ''' PaintMainForm redraws the clock only when the current minute differs from this value, so a
    ''' clock tick repaints at most once per minute.
    ''' </summary>
    Private _lastPaintedMinute As Integer
    ''' <summary>
    ''' Called on each ClockTimer tick and after OnPaint. The clock button is redrawn only while the
    ''' main menu is showing and only when the minute has changed.
    ''' </summary>
    Private Sub PaintMainForm()
        DisplayStringOnTopLine(Char.MinValue, True, True, False)
        If Not HasSearchResults Then
            Dim dtNow As Date = Now()
            If dtNow.Minute <> _lastPaintedMinute Then
                _lastPaintedMinute = Now.Minute
                Using grVS As Graphics = CreateGraphics()
                    ' Only button 1 is rebuilt, with the shifted local time and its caption, so
                    ' the rest of the screen is not redrawn every minute.
                    Using imTop As Image = CreateButtonImage(ButtonRectangles(1).Rectangle, AppColor.MainForm, 4)
                        grVS.DrawImage(imTop, ButtonRectangles(1).Rectangle.X, ButtonRectangles(1).Rectangle.Y)
                        grVS.DrawString(Now.AddHours(ClockShift).ToLocalTime().ToShortTimeString(), Arial14Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), ShrinkRectangle(ButtonRectangles(1).Rectangle, 4, 12), CenterStringFormat)
                        grVS.DrawString("Redial / Settings / About", Arial9RegularSmall, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), ShrinkRectangle(ButtonRectangles(1).Rectangle, 25, 2), CenterStringFormat)
                    End Using
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' On the EULA screen, a press inside the text area only beeps.
    ''' </summary>
    Private Sub Me_FirstMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If _eulaRectangles(0).Contains(e.X, e.Y) Then
            Beep()
        End If
    End Sub
    Private Sub Me_FirstMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If Not _isEulaSecondPage Then
            If _eulaRectangles(1).Contains(e.X, e.Y) Then
                _isEulaSecondPage = True
                Me.PaintEULA()
                Return
            End If
            Return
        End If
        Dim eulaText As String = My.Resources.O3TouchEULA
        If _eulaRectangles(2).Contains(e.X, e.Y) Then
            ' The file's content is the EULA text, but FirstLoad checks only that the file exists.
            Dim writer As StreamWriter = New StreamWriter(EulaFilePath)
            writer.Write(eulaText)
            writer.Close()
            RemoveHandler Me.MouseDown, AddressOf Me_FirstMouseDown
            RemoveHandler Me.MouseUp, AddressOf Me_FirstMouseUp
            FirstLoad()
            Return
        End If
        If _eulaRectangles(3).Contains(e.X, e.Y) Then
            RemoveHandler Me.MouseDown, AddressOf Me_FirstMouseDown
            RemoveHandler Me.MouseUp, AddressOf Me_FirstMouseUp
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Draws one EULA page straight onto the form. The resource text is split at character 421,
    ''' with page one showing the first 421 characters and page two the rest, so the resource must
    ''' be at least 421 characters long. The return value is not used by any caller.
    ''' </summary>
    Private Function PaintEULA() As Boolean

        Using gr As Graphics = Me.CreateGraphics()
            Using br As SolidBrush = New SolidBrush(Color.Black)
                Using gr2 As SolidBrush = New SolidBrush(Color.Gray)
                    Using st As StringFormat = New StringFormat(StringFormatFlags.NoClip)
                        Using pn As Pen = New Pen(Color.Tomato)
                            st.LineAlignment = StringAlignment.Center
                            st.Alignment = StringAlignment.Center
                            gr.Clear(Color.LightSlateGray)
                            If Not _isEulaSecondPage Then

                                ' The text is drawn into area 0 with no clipping format, so text
                                ' longer than the box is not wrapped to a further page.
                                gr.DrawString(My.Resources.O3TouchEULA.Substring(0, 421), Arial10Regular, br, _eulaRectangles(0))
                                gr.FillRectangle(gr2, _eulaRectangles(1))

                                gr.DrawString("Next page", Arial12Regular, br, _eulaRectangles(1), st)
                                gr.DrawRectangle(pn, _eulaRectangles(1))
                            Else

                                gr.DrawString(My.Resources.O3TouchEULA.Substring(421, My.Resources.O3TouchEULA.Length - 421), Arial10Regular, br, _eulaRectangles(0))

                                gr.FillRectangle(gr2, _eulaRectangles(2))
                                gr.DrawString("I agree", Arial12Regular, br, _eulaRectangles(2), st)
                                gr.DrawRectangle(pn, _eulaRectangles(2))

                                gr.FillRectangle(gr2, _eulaRectangles(3))
                                gr.DrawString("I don't agree", Arial12Regular, br, _eulaRectangles(3), st)
                                gr.DrawRectangle(pn, _eulaRectangles(3))

                            End If

                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function
#End Region

#Region "Timer rutine"
    ''' <summary>
    ''' One long-press step. Each tick raises HoldLevel by one, sets ButtonStyle to HoldLevel + 1,
    ''' repaints through _paintHandler and clicks, until MaxHoldLevel is reached. Then the timer
    ''' returns to the clock without resetting HoldLevel, so mouse up still sees the final level.
    ''' For example, "Options" has a maximum of 2: released before any tick it redials, after one
    ''' tick it opens settings, and after two it opens About.
    ''' </summary>
    Private Sub PaintGreenAndRed()
        If HoldLevel >= MaxHoldLevel Then
            SetTimerState(TimerAction.ClockTimer, TimerPeriod, 0, False)
        Else
            HoldLevel += 1
            ButtonStyle = HoldLevel + 1
            _paintHandler.Invoke()
            O3Touch.Win32.NativeMethods.PlayAppClick(False)
        End If
    End Sub

    ''' <summary>
    ''' Reprograms the shared timer, with due time equal to the period, and records the action and
    ''' MaxHoldLevel; every caller that is not starting a long press passes 0. The timer must exist
    ''' whenever IsWaitingReply is False. OnDeactivate sets the flag before disposing the timer, and
    ''' OnActivate builds a new timer before relying on it.
    ''' </summary>
    Friend Shared Sub SetTimerState(ByVal action As TimerAction, ByVal period As Integer, ByVal selectionIndex As Integer, ByVal resetOffset As Boolean)
        If IsWaitingReply Then Return
        ClockTimer2.Change(period, period)
        CurrentTimerAction = action
        If resetOffset Then
            HoldLevel = 0
        End If
        MaxHoldLevel = selectionIndex
    End Sub
    'Timer Thread call---------------------------------------------------
    Friend Sub OnTimerCallback(ByVal stateInfo As Object)
        ' Runs on a thread-pool thread. Invoke runs OnTimerTick on the UI thread and blocks until
        ' it finishes, so ticks never touch the form concurrently.
        If IsWaitingReply Then Return
        Me.Invoke(_timerTickHandler)
    End Sub
    ''' <summary>
    ''' A single delegate instance is reused for every Invoke.
    ''' </summary>
    Friend _timerTickHandler As SelectOptionDelegate = New SelectOptionDelegate(AddressOf OnTimerTick)

    ''' <summary>
    ''' Dispatches one tick according to CurrentTimerAction. IsWaitingReply is checked again because
    ''' it may change between the pool callback and the marshalled call.
    ''' </summary>
    Friend Sub OnTimerTick()
        If IsWaitingReply Then Return

        Select Case CurrentTimerAction
            Case TimerAction.DoNothing
            Case TimerAction.MainTimer
                ' Resets the repaint target to this form's areas, because MainTimer is used only
                ' by presses on the main screen.
                _paintHandler = New PaintGreenAndRed_D(AddressOf RedrawPressedArea)
                PaintGreenAndRed()
            Case TimerAction.ApplicationStart
                ' Switches to DoNothing with a 60-second period before FirstLoad runs. FirstLoad
                ' can pump messages (DoEvents, message boxes, the EULA wait), and a nested tick
                ' must not start it a second time.
                SetTimerState(TimerAction.DoNothing, 60000, 0, True)
                FirstLoad()
            Case TimerAction.TouchTimer
                ' When KeyCharIndex has moved past the key's last character, the cycle has timed
                ' out and AddToResults(True) blanks the display and restarts. Otherwise the next
                ' character is shown.
                If KeyCharIndex = KeyCharCount Then
                    AddToResults(True)
                Else
                    AddToResults(False)
                End If
            Case TimerAction.CellTimer
                ' The multi-tap window has ended. The timer returns to the clock, IsTimerActive is
                ' cleared so the next tap starts a new character, and O3_Cell_Mode runs the search
                ' on the committed text.
                SetTimerState(TimerAction.ClockTimer, TimerPeriod, 0, False)
                IsTimerActive = False
                O3_Cell_Mode()
            Case TimerAction.ClockTimer
                PaintMainForm()
            Case TimerAction.TextBoxTouchMode
                If KeyCharIndex = KeyCharCount Then
                    ' The same timeout rule as TouchTimer, applied to the SMS text panel.
                    ' SmsPanelView must exist whenever this action is set.
                    SmsPanelView.AdvanceKeyCycle(True)
                Else
                    SmsPanelView.AdvanceKeyCycle(False)
                End If
            Case TimerAction.TextBoxCellMode
                SetTimerState(TimerAction.ClockTimer, TimerPeriod, 0, False)
                IsTimerActive = False
                SmsPanelView.RedrawTextArea()
            ' Long presses on the SMS, contact, fast-dial and paging panels all share the
            ' hold-level stepping. They repaint through whatever handler _paintHandler holds.
            Case TimerAction.TextBoxMain
                PaintGreenAndRed()
            Case TimerAction.ContactMain
                PaintGreenAndRed()
            Case TimerAction.FastDialMain
                PaintGreenAndRed()
            Case TimerAction.PagingMain
                PaintGreenAndRed()
            Case TimerAction.PagingPage
                ActionMenuView.RefreshPage()
        End Select
    End Sub
#End Region

#Region "OnMouseDown"
    ''' <summary>
    ''' Presses below DisplayHeight - KeypadHeight go to the keypad and the rest go to the top area.
    ''' For example, if DisplayHeight were 320 and KeypadHeight 200, any press with Y above 120
    ''' would be a key press.
    ''' </summary>
    Private Sub MainForm_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ButtonStyle = 1
        If e.Y > DisplayHeight - KeypadHeight Then
            _isKeyboardPress = True
            ' The old index is saved before the loop can overwrite it, so same-key detection in
            ' CellModeMouseDown compares with the previous press.
            _previousKeyIndex = PressedKeyIndex
            ' Keys 0 to 8 are the digit keys, and 9, 10 and 11 have special handling in
            ' GetKeyChar. A press in a gap between keys leaves PressedKeyIndex and KeyCharCount
            ' unchanged.
            For i As Integer = 0 To 11
                If KeyRectangles(i).Contains(e.X, e.Y) Then
                    _pressedKeyRect = KeyRectangles(i)
                    PressedKeyIndex = i
                    ' The number of characters this key cycles through. It bounds KeyCharIndex in
                    ' both input modes.
                    KeyCharCount = KeyLabelChars(PressedKeyIndex).Length
                    PaintGreen()
                    Exit For
                End If
            Next
            ' Touch mode starts a fresh cycle at the key's first character, and AddToResults shows
            ' it and arms the cycle timer. Cell mode applies the tap straight away in
            ' CellModeMouseDown.
            If IsTouchMode Then
                _touchRepeatCount = 0
                KeyCharIndex = 0
                AddToResults(False)
            Else
                CellModeMouseDown()
            End If
        Else
            'Handlle Tool Bar
            _isKeyboardPress = False
            Dim touchAreas As StructureRectangle()
            ' While results are shown, the top line and result rows replace the main-menu buttons
            ' as the touch targets.
            If HasSearchResults Then
                touchAreas = HitRectangles
            Else
                touchAreas = ButtonRectangles
            End If
            For i As Integer = 0 To touchAreas.Length - 1
                If touchAreas(i).Rectangle.Contains(e.X, e.Y) Then
                    _pressedButton = touchAreas(i)
                    Exit For
                End If
            Next
            ' Draws the pressed state and starts the long-press timer. The action itself waits for
            ' mouse up.
            MainMenuClick()
        End If
    End Sub

#End Region

#Region "OnMouseUp"

    ''' <summary>
    ''' Resets HoldLevel and sets MaxHoldLevel. The four named buttons allow two hold steps (three
    ''' actions each); the top line, result rows and AddNew allow one (tap or hold).
    ''' </summary>
    Private Sub MainMenuClick()
        ButtonStyle = 1
        HoldLevel = 0
        RedrawPressedArea()

        Select Case _pressedButton.Name
            Case "Hide", "Options", "LastCalls", "Keyboard"
                SetTimerState(TimerAction.MainTimer, LongTouchInterval, 2, True)
            Case Else
                SetTimerState(TimerAction.MainTimer, LongTouchInterval, 1, True)
        End Select

        O3Touch.Win32.NativeMethods.PlayAppClick(False)

    End Sub

    ''' <summary>
    ''' The timer goes back to the clock with resetOffset False, so the HoldLevel reached during the
    ''' press decides the action in PaintToolBar.
    ''' </summary>
    Private Sub MainForm_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        SetTimerState(TimerAction.ClockTimer, TimerPeriod, 0, False)
        ButtonStyle = 0
        If _isKeyboardPress Then
            If IsTouchMode Then
                ' In touch mode the character last shown by the cycle is committed on release, and
                ' then the search runs.
                SearchNumber = CellModeMouseUp()
                O3_Cell_Mode()
            Else
                StartTimerForScreen(screensname.MaianMenu)
            End If

            ' Repaints the released key so that key 11's Space and fast-dial label match the new
            ' search text.
            PaintGreen()
        Else
            PaintToolBar()
        End If
    End Sub

    ''' <summary>
    ''' Runs the action for the released area, chosen by its name and by the HoldLevel reached. Each
    ''' named button maps levels 0, 1 and 2 to different actions. The numeric second argument of
    ''' ShowMessageDialog selects a dialog defined outside this class.
    ''' </summary>
    Private Sub PaintToolBar()
        RedrawPressedArea()
        Select Case _pressedButton.Name
            Case "TopPanel"
                ' A lone "0" on the top line does nothing. Empty text opens the name menu. A phone
                ' number either dials or sends SMS, or opens the number menu when results exist.
                ' Other text opens the menu on tap or offers to add a contact on hold, but only
                ' when it has results.
                If SearchNumber <> "0" Then
                    If SearchNumber = String.Empty Then
                        ShowActionMenu(False)
                    ElseIf IsPhoneNumber(SearchNumber) Then
                        If CurrentResultIndex > 0 Then
                            If HoldLevel = 0 Then
                                ShowActionMenu(True)
                            Else
                                ' Holding the top line with a number that matches contacts offers
                                ' a choice of SMS, dial or cancel instead of the menu.
                                ShowMessageDialog(AddressOf OnTypedNumberResult, 20, HjResult.Sms, HjResult.Dial, HjResult.Cancel, SearchNumber)
                            End If
                        Else
                            If HoldLevel = 0 Then
                                If ConfirmSendAndDial Then
                                    ShowMessageDialog(AddressOf OnTypedNumberResult, 6, HjResult.Dial, HjResult.Cancel, SearchNumber)
                                Else
                                    ' Without ConfirmSendAndDial, a tap dials the typed number at
                                    ' once.
                                    OnTypedNumberResult(HjResult.Dial)
                                End If
                            Else
                                If ConfirmSendAndDial Then
                                    ShowMessageDialog(AddressOf OnTypedNumberResult, 35, HjResult.Sms, HjResult.Cancel, SearchNumber)
                                Else
                                    OnTypedNumberResult(HjResult.Sms)
                                End If
                            End If
                        End If
                    Else
                        If CurrentResultIndex > 0 Then
                            If HoldLevel = 0 Then
                                ShowActionMenu(False)
                            Else
                                ShowMessageDialog(AddressOf OnAddContactResult, 33, HjResult.Add, HjResult.Close, vbCrLf & SearchNumber)
                            End If
                        End If

                    End If
                End If
            Case "Hide"
                ' Hide: a tap shows the desktop, one hold step starts the phone program, and two
                ' steps switch between day and night skins and repaint everything.
                If HoldLevel = 0 Then
                    'Show Deskstop
                    Win32.NativeMethods.Get_Desktop()
                ElseIf HoldLevel = 1 Then
                    'Orginal phone application
                    If StartProcess("Cprog.exe", String.Empty) = False Then
                        ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, "Error opening ""phone application""")
                    End If
                Else
                    'Swich Skins
                    If IsDayMode Then
                        IsDayMode = False
                    Else
                        IsDayMode = True
                    End If
                    Me.Refresh()
                End If

            Case "LastCalls"
                If HoldLevel = 0 Then
                    'Proccess
                    ShowWaitMessage(Me, Color.DarkBlue)
                    If StartProcess(ProcessName, ProcessArgs) = False Then
                        ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, "Error opening """ & ProcessDisplayName & """")
                    End If
                ElseIf HoldLevel = 1 Then
                    'Calllog
                    ShowWaitMessage(Me, Color.DarkBlue)
                    If Win32.NativeMethods.ShowCallLog(Win32.NativeMethods.CALLLOGFILTER.CALLLOGFILTER_ALL_CALLS) = False Then
                        ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, "Error opning ""CallLog""")
                    End If
                Else
                    If IsAutoSmsToMissedCall Then
                        IsAutoSmsToMissedCall = False
                    Else
                        IsAutoSmsToMissedCall = True
                    End If
                    ' After the monitoring change, the main-menu image is rebuilt so that "Auto
                    ' Reply is on" appears or disappears at once.
                    SetMissedCallMonitoring(IsAutoSmsToMissedCall)
                    Using vGr As Graphics = Me.CreateGraphics()
                        Using dpc As Image = BuildMainMenuImage()
                            vGr.DrawImage(dpc, 0, 0)
                        End Using
                    End Using
                End If
            Case "Options"
                If HoldLevel = 0 Then
                    ' Redial needs a valid DialNumber. Otherwise the user is told to make a call
                    ' first.
                    If IsPhoneNumber(DialNumber) Then
                        ShowMessageDialog(AddressOf OnLastCallResult, 34, HjResult.Dial, HjResult.Sms, HjResult.Open, HjResult.Cancel, DialName & vbCrLf & DialNumber)
                    Else
                        ShowMessageDialog(AddressOf SetResultOk, 1, HjResult.Close, "Make a call first")
                    End If

                ElseIf HoldLevel = 1 Then

                    ' A new SettingsForm is created each time. Earlier instances leave Controls
                    ' only when OnDeactivate disposes them.
                    SettingsPanelView = New SettingsForm
                    Controls.Add(SettingsPanelView)
                    SettingsPanelView.BringToFront()
                    SettingsPanelView.RefreshScreen()
                Else

                    _aboutView = New AboutForm()
                    Controls.Add(_aboutView)
                    _aboutView.BringToFront()

                End If

            Case "Keyboard"
                ' Keyboard: a tap toggles between numbers and letters, one hold step switches
                ' language, and two steps switch between touch and cell mode. The button is
                ' redrawn afterwards to show the new captions.
                If HoldLevel = 0 Then
                    'Numbers / letters
                    ToggleNumberMode()
                ElseIf HoldLevel = 1 Then
                    'Language
                    CycleLanguage()
                Else
                    'Mode

                    If IsTouchMode Then IsTouchMode = False Else IsTouchMode = True
                    ButtonStyle = 0
                End If
                RedrawPressedArea()

            Case "AddNew"
                If HoldLevel = 0 Then
                    ' AddNew: a tap either completes a number-to-contact assignment after
                    ' confirmation or creates a contact from the search text. A hold toggles
                    ' contains and starts-with matching and reruns the search.
                    If IsSelectingContactForNumber Then
                        ShowMessageDialog(AddressOf OnNewNumberResult, 24, HjResult.Ok, HjResult.Cancel, NumberToAdd)
                    ElseIf IsNumberFromKeypad Then
                        ShowMessageDialog(AddressOf OnAddNewResult, 24, HjResult.Ok, HjResult.Cancel, NumberToAdd)
                    Else
                        AddContact(SearchNumber, IsPhoneNumber(SearchNumber))
                    End If
                Else
                    If IsContain Then
                        IsContain = False
                    Else
                        IsContain = True
                    End If
                    ' The typed text is saved around ResetSearchResults and put back, so the
                    ' search reruns on the same text under the new match mode.
                    Dim searchText As String = SearchNumber
                    ResetSearchResults()
                    SearchNumber = searchText
                    O3_Cell_Mode()
                End If
            Case Else
                If HoldLevel = 0 Then

                    ' A result row tap opens the contact in that row's slot, or asks for
                    ' confirmation first while a number is waiting to be attached. A hold toggles
                    ' the match mode just as AddNew does.
                    If IsSelectingContactForNumber OrElse IsNumberFromKeypad Then
                        ShowMessageDialog(AddressOf PagingResult, 24, HjResult.Ok, HjResult.Cancel, NumberToAdd)
                    ElseIf _resultIndexes(_pressedButton.NumberOnscreen) <> -1 Then
                        OpenContact(_resultIndexes(_pressedButton.NumberOnscreen))
                    End If
                Else
                    If IsContain Then
                        IsContain = False
                    Else
                        IsContain = True
                    End If
                    Dim searchText As String = SearchNumber
                    ResetSearchResults()
                    SearchNumber = searchText
                    O3_Cell_Mode()

                End If

        End Select
    End Sub

#End Region

#Region "Cell mode"

    ''' <summary>
    ''' Returns the character at charIndex on the pressed key and sets LastKeyPressType. Key 9 gives
    ''' Backspace on its first character and EraseAll later in the cycle. Key 10 can switch to
    ''' numbers. Key 11 gives fast dial, "*" or a space. Every other key gives a Letter or a Number,
    ''' depending on the character set.
    ''' </summary>
    Private Shared Function GetKeyChar(ByVal charIndex As Integer) As Char
        Dim keyChar As Char
        Dim resultChar As Char
        Try
            keyChar = KeyLabelChars(PressedKeyIndex)(charIndex)
        Catch ex As ArgumentOutOfRangeException
            ' A charIndex beyond the key's characters gives an Error press with the no-character
            ' value, which ApplyKeyPress ignores.
            LastKeyPressType = KeyPressType.[Error]
            resultChar = CChar(String.Empty)
            Return resultChar
        Catch ex As IndexOutOfRangeException
            ' A bad key index resets the search but still goes on to classify the default
            ' character.
            ResetSearchResults()
        End Try

        Select Case PressedKeyIndex
            Case 9
                ' The decision uses the global KeyCharIndex, not charIndex. For example, in cell
                ' mode one tap on key 9 deletes one character and a quick second tap clears the
                ' line.
                If KeyCharIndex = 0 Then
                    LastKeyPressType = KeyPressType.Backspace
                    Return CChar(String.Empty)
                End If
                LastKeyPressType = KeyPressType.EraseAll
                Return CChar(String.Empty)
            Case 10
                ' With an empty search on a letter keyboard, key 10 either adds "+" or, on its
                ' first character, switches the keypad to numbers. O3_Cell_Mode then uses
                ' LastKeyChar to seed the search.
                If SearchNumber.Length = 0 AndAlso ActiveCharSet <> CharSet.numbers AndAlso CStr(keyChar) = "+" Then
                    LastKeyPressType = KeyPressType.SwToNumbers
                    Return keyChar
                End If
                If KeyCharIndex = 0 AndAlso ActiveCharSet <> CharSet.numbers AndAlso SearchNumber.Length = 0 Then
                    LastKeyPressType = KeyPressType.SwToNumbers
                    Return keyChar
                End If
                ' With an empty search, the character counts as a Number. In number mode, later
                ' characters of the cycle count as Letters.
                If SearchNumber = Nothing OrElse SearchNumber = String.Empty Then
                    LastKeyPressType = KeyPressType.Number
                ElseIf ActiveCharSet = CharSet.numbers Then
                    If KeyCharIndex = 0 Then
                        LastKeyPressType = KeyPressType.Number
                    Else
                        LastKeyPressType = KeyPressType.Letter
                    End If
                Else
                    LastKeyPressType = KeyPressType.Letter
                End If
                Return keyChar
            Case 11
                ' In number mode, key 11 is always fast dial. On letters with an empty search, the
                ' first tap is fast dial and the second switches to numbers starting with "*".
                ' With text present, it adds a space.
                If ActiveCharSet = CharSet.numbers Then
                    LastKeyPressType = KeyPressType.FastDial
                    Return CChar(String.Empty)
                End If
                If SearchNumber.Length = 0 Then
                    If KeyCharIndex = 0 Then
                        LastKeyPressType = KeyPressType.FastDial
                        Return CChar(String.Empty)
                    End If
                    LastKeyPressType = KeyPressType.SwToNumbers
                    Return "*"c
                End If
                ' This case falls through to return resultChar, which was never assigned, so the
                ' space comes from ApplyKeyPress and not from the returned character.
                LastKeyPressType = KeyPressType.AddSpace
            Case Else
                If ActiveCharSet = CharSet.numbers Then
                    LastKeyPressType = KeyPressType.Number
                Else
                    LastKeyPressType = KeyPressType.Letter
                End If
                Return keyChar
        End Select
        Return resultChar
    End Function

    ''' <summary>
    ''' Builds the new search text by applying the last key press to SearchNumber, with double
    ''' spaces collapsed. For language2 with ReplaceLastLetters, it then swaps the final letter
    ''' between the two CharGrid columns. It is Shared and reads only shared state.
    ''' </summary>
    Private Shared Function CellModeMouseUp() As String
        Dim lastChar As String
        Dim resultText As String
        Dim textLength As Integer = 0
        resultText = String.Empty
        ' An empty or missing search starts from an empty string, so only the new character or
        ' nothing is returned.
        If SearchNumber = Nothing OrElse SearchNumber = String.Empty Then
            Return ApplyKeyPress(String.Empty)
        End If
        resultText = ApplyKeyPress(SearchNumber.Replace("  ", " "))
        textLength = resultText.Length
        If ActiveCharSet = CharSet.language2 AndAlso textLength > 1 Then
            If textLength < 2 Then
                Return resultText
            End If
            ' In cell mode, while the same key is still being cycled, no substitution is done,
            ' because the last letter is not final yet.
            If Not IsTouchMode AndAlso IsSameKeyPressed Then
                Return resultText
            End If
        Else
            Return resultText
        End If
        If Not ReplaceLastLetters Then
            Return resultText
        End If
        Dim isNotReplaced As Boolean = True
        ' When the text ends in a word separator, the letter before it is turned from its column-0
        ' form into its column-1 form. For a grid row (X, Y), "aX " becomes "aY ". Only the first
        ' matching separator is checked.
        lastChar = resultText.Substring(textLength - 1, 1)
        For Each separator As Char In WordSeparators
            If CStr(separator) = lastChar Then
                Dim previousChar As String = resultText.Substring(textLength - 2, 1)
                For h As Integer = 0 To CharGrid.GetUpperBound(0)
                    If previousChar = CStr(CharGrid(h, 0)) Then
                        isNotReplaced = False
                        Return resultText.Remove(textLength - 2, 1).Insert(textLength - 2, CStr(CharGrid(h, 1)))
                    End If
                Next
                Exit For
            End If
        Next
        ' Otherwise, a last letter in its column-1 form goes back to column 0 while the word is
        ' still being typed. With row (X, Y), "aY" becomes "aX".
        If isNotReplaced Then
            For i As Integer = 0 To CharGrid.GetUpperBound(0)
                If lastChar = CStr(CharGrid(i, 1)) Then
                    Return resultText.Remove(textLength - 1, 1) & CStr(CharGrid(i, 0))
                End If
            Next
        End If
        Return resultText
    End Function

    ''' <summary>
    ''' Applies LastKeyPressType to value. Letters and numbers are appended, or replace the last
    ''' character when the same key is tapped again in cell mode. For example, on a key "abc" with
    ''' value "x", the first tap gives "xa" and a repeat within the window gives "xb". Backspace
    ''' drops one character, EraseAll and FastDial clear, and a space is added only after existing
    ''' text. Error, SwToNumbers and any other type leave the value unchanged.
    ''' </summary>
    Private Shared Function ApplyKeyPress(ByVal value As String) As String
        Dim valueLength As Integer = value.Length
        Select Case LastKeyPressType
            Case KeyPressType.FastDial
                Return String.Empty
            Case KeyPressType.Letter, KeyPressType.Number
                If valueLength = 0 Then
                    ' A timed-out touch cycle leaves the no-character value in LastKeyChar, so
                    ' nothing is added.
                    If LastKeyChar = CChar(String.Empty) Then
                        Return String.Empty
                    End If
                    Return CStr(LastKeyChar)
                End If
                If IsTouchMode Then
                    If LastKeyChar = CChar(String.Empty) Then
                        Return value
                    End If
                    Return value & CStr(LastKeyChar)
                End If
                If IsSameKeyPressed Then
                    Return value.Remove(valueLength - 1, 1) & CStr(LastKeyChar)
                End If
                Return value & CStr(LastKeyChar)
            Case KeyPressType.Backspace
                If valueLength > 0 Then
                    Return value.Remove(valueLength - 1, 1)
                End If
                Return String.Empty
            Case KeyPressType.EraseAll
                Return String.Empty
            Case KeyPressType.AddSpace
                If valueLength > 0 Then
                    Return value & " "
                End If
                Return String.Empty
            Case KeyPressType.Pound
                Return value & CStr(LastKeyChar)
            Case KeyPressType.Star
                Return value & CStr(LastKeyChar)
            Case Else
                Return value
        End Select
    End Function

    ''' <summary>
    ''' Runs after a committed key press. It handles the switch to numbers, fast dial, and an empty
    ''' or erased search itself. For every other press, and for the switch cases that seed text, it
    ''' refreshes the search results.
    ''' </summary>
    Private Sub O3_Cell_Mode()
        Dim isNewKeyBoard As Boolean
        Dim isUpdate As Boolean = True
        If LastKeyPressType = KeyPressType.SwToNumbers Then
            LoadCharSet(CharSet.numbers, False)
            ' "*" or "+" becomes the first character of a number search, and both areas are
            ' redrawn because the keypad labels change.
            If CStr(LastKeyChar) = "*" OrElse CStr(LastKeyChar) = "+" Then
                isUpdate = True
                isNewKeyBoard = True
                SearchNumber = CStr(LastKeyChar)
            ElseIf CStr(LastKeyChar) = "_" Then
                isNewKeyBoard = True
                isUpdate = False
                SearchNumber = String.Empty
                Me.Refresh()
            ElseIf FirstClickOn0 IsNot Nothing AndAlso FirstClickOn0 <> String.Empty Then
                SearchNumber = FirstClickOn0
                isUpdate = True
                isNewKeyBoard = True
            Else
                ' With nothing to seed, only the keypad is redrawn for the number labels, and no
                ' search runs.
                isUpdate = False
                SearchNumber = String.Empty
                Using gr As Graphics = Me.CreateGraphics()
                    Using keyboardImage As Image = BuildKeyboardImage()
                        gr.DrawImage(keyboardImage, 0, DisplayHeight - KeypadHeight)
                    End Using
                End Using
            End If
            ButtonStyle = 0
        Else
            If LastKeyPressType = KeyPressType.FastDial Then
                isUpdate = False
                ShowFastDialPanel()
                Return
            End If
            ' EraseAll, or a search that has become empty, resets the results and redraws the top
            ' area. The keypad is rebuilt only when the set in use before the reset was not the
            ' default.
            If LastKeyPressType = KeyPressType.EraseAll OrElse SearchNumber = String.Empty Then
                Dim previousCharSet As CharSet = ActiveCharSet
                ResetSearchResults()
                ButtonStyle = 0
                isUpdate = False
                Using topImage As Image = BuildTopAreaImage()
                    Using gr As Graphics = Me.CreateGraphics()
                        If previousCharSet <> DefaultCharSet Then
                            Using keyboardImage As Image = BuildKeyboardImage()
                                gr.DrawImage(keyboardImage, 0, DisplayHeight - KeypadHeight)
                            End Using
                        End If
                        gr.DrawImage(topImage, 0, 0)
                    End Using
                End Using
            End If
        End If
        If isUpdate Then
            RefreshSearchResults(isNewKeyBoard)
        End If
    End Sub

    ''' <summary>
    ''' Runs the contact search, builds hit areas sized for the number of matches and draws the
    ''' results. isNewKeyBoard also redraws the keypad because the character set has just changed.
    ''' An empty search resets and repaints the whole form instead.
    ''' </summary>
    Private Sub RefreshSearchResults(ByVal isNewKeyBoard As Boolean)
        If SearchNumber IsNot Nothing AndAlso SearchNumber <> String.Empty Then
            ' CalculateResultAreas must follow the search, because it uses the CurrentResultIndex
            ' that FindMatchingContacts has just set.
            _resultIndexes = FindMatchingContacts()
            HitRectangles = CalculateResultAreas(CurrentResultIndex)
            HasSearchResults = True
            ButtonStyle = 0
            If isNewKeyBoard Then
                Using keyboardGraphics As Graphics = Me.CreateGraphics()
                    Using topImage As Image = BuildTopAreaImage()
                        Using keyboardImage As Image = BuildKeyboardImage()
                            keyboardGraphics.DrawImage(topImage, 0, 0)
                            keyboardGraphics.DrawImage(keyboardImage, 0, DisplayHeight - KeypadHeight)
                            Return
                        End Using
                    End Using
                End Using
            End If
            Using gr As Graphics = Me.CreateGraphics()
                Using resultsImage As Image = BuildTopAreaImage()
                    gr.DrawImage(resultsImage, 0, 0)
                End Using
            End Using
        Else
            ResetSearchResults()
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' The touch areas of the search screen: 0 the top line, then one full-width row per result
    ''' (Result1 to Result4, showing result slot 0 to 3), or one AddNew area when nothing matched.
    ''' </summary>
    Private Shared Function CalculateResultAreas(ByVal count As Integer) As StructureRectangle()
        ' The upper bound is at least 1, so a search with no match still gets slot 1 for the
        ' AddNew area next to the top line in slot 0.
        Dim areas(Math.Max(count, 1)) As StructureRectangle
        areas(0) = ButtonRectangles(0)
        Dim top As Integer = ButtonRectangles(0).Rectangle.Bottom
        Dim height As Integer = DisplayHeight - KeypadHeight - top
        If count = 0 Then
            areas(1).Rectangle = New Rectangle(0, top, DisplayWidth, height)
            areas(1).Name = MainRectangleName.AddNew.ToString()
            Return areas
        End If
        For i As Integer = 1 To count
            ' Rows share the height by integer division, and the remainder goes unused. For
            ' example, a height of 200 split over 3 rows gives 66 px rows at top, top+66 and
            ' top+132, leaving 2 px.
            areas(i).Rectangle = New Rectangle(0, top + (i - 1) * (height \ count), DisplayWidth, height \ count)
            areas(i).Name = CType(MainRectangleName.Result1 + i - 1, MainRectangleName).ToString()
            areas(i).NumberOnscreen = i - 1
        Next
        Return areas
    End Function

    ''' <summary>
    ''' Drives the touch-mode cycle while a key is held. Each TouchTimer tick shows the next
    ''' character, and release commits whichever one was shown last. A timeout after the last
    ''' character blanks the display, restarts at the first character and lengthens later intervals.
    ''' For example, on a key "abc": a on the press, then b, c, blank, and then a again 25 ms
    ''' slower.
    ''' </summary>
    Private Sub AddToResults(ByVal isTimeout As Boolean)
        If isTimeout Then
            ' The timeout branch does not re-arm the timer. The next tick, at the same interval,
            ' finds KeyCharIndex 0 and shows the first character again.
            LastKeyChar = CChar(String.Empty)
            DisplayStringOnTopLine(CChar(String.Empty), False, True, False)
            _touchRepeatCount += 1
            KeyCharIndex = 0
        Else
            LastKeyChar = GetKeyChar(KeyCharIndex)
            ' In number mode the digit keys 0 to 8 commit at once, and the timer returns to the
            ' clock. Keys 9 to 11 step to their second meaning if held.
            If KeyCharIndex = 0 AndAlso ActiveCharSet = CharSet.numbers Then
                If PressedKeyIndex > 8 Then
                    KeyCharIndex += 1
                    SetTimerState(TimerAction.TouchTimer, TouchInterval, 0, False)
                Else
                    SetTimerState(TimerAction.ClockTimer, TimerPeriod, 0, False)
                End If
            ElseIf KeyCharIndex = 1 AndAlso PressedKeyIndex > 8 Then
                SetTimerState(TimerAction.ClockTimer, TimerPeriod, 0, False)
                ButtonStyle = 2
                PaintGreen()
            Else
                ' Letter keys keep cycling. The interval grows by 25 ms for each timeout already
                ' seen during this hold.
                SetTimerState(TimerAction.TouchTimer, TouchInterval + 25 * _touchRepeatCount, 0, False)
                KeyCharIndex += 1
            End If
            PlayKeySound()
        End If
    End Sub

    ''' <summary>
    ''' Feedback for a key press. Number and switch presses play the key tone and show the
    ''' character. Letters show the character with a click. Every other press only clicks.
    ''' </summary>
    Private Sub PlayKeySound()
        If LastKeyPressType = KeyPressType.SwToNumbers Then
            DisplayStringOnTopLine(LastKeyChar, False, False, True)
        ElseIf LastKeyPressType = KeyPressType.Number Then
            DisplayStringOnTopLine(LastKeyChar, False, False, True)
        ElseIf LastKeyPressType = KeyPressType.Letter Then
            DisplayStringOnTopLine(LastKeyChar, False, False, False)
        Else
            O3Touch.Win32.NativeMethods.PlayAppClick(False)
        End If
    End Sub

    ''' <summary>
    ''' Cell-mode tap. While IsTimerActive holds, a tap on the same key continues its cycle
    ''' (IsSameKeyPressed makes ApplyKeyPress replace the last character). A different key, or a tap
    ''' after the window, starts at the first character. The text updates immediately, and
    ''' KeyCharIndex then wraps after the last character. For example, on "abc", taps give a, b, c,
    ''' a.
    ''' </summary>
    Private Sub CellModeMouseDown()
        If IsTimerActive Then
            SetTimerState(TimerAction.ClockTimer, TimerPeriod, 0, False)
            If _previousKeyIndex <> PressedKeyIndex Then
                IsSameKeyPressed = False
                KeyCharIndex = 0
            Else
                IsSameKeyPressed = True
            End If
        Else
            IsSameKeyPressed = False
            KeyCharIndex = 0
        End If
        LastKeyChar = GetKeyChar(KeyCharIndex)
        PlayKeySound()
        SearchNumber = CellModeMouseUp()
        If KeyCharIndex + 1 = KeyCharCount Then
            KeyCharIndex = 0
        Else
            KeyCharIndex += 1
        End If
    End Sub

#End Region

#Region "Results and actions"

    ''' <summary>
    ''' Callback for the confirmation shown when a result is tapped while a number is waiting. Ok
    ''' opens that contact; any other answer leaves number-assignment mode.
    ''' </summary>
    Private Sub PagingResult(ByVal result As HjResult)
        If result = HjResult.Ok Then
            OpenContact(_resultIndexes(_pressedButton.NumberOnscreen))
        Else
            IsSelectingContactForNumber = False
            IsNumberFromKeypad = False
            NumberToAdd = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shared, so it works on the default form instance through My.Forms and not through Me.
    ''' </summary>
    Private Shared Sub OpenContact(ByVal selectedContactIndex As Integer)
        My.Forms.MainForm.ContactPanelView = New ContactInfoForm(selectedContactIndex)
        My.Forms.MainForm.Controls.Add(My.Forms.MainForm.ContactPanelView)
        My.Forms.MainForm.ContactPanelView.Location = New Point(0, 0)
        My.Forms.MainForm.ContactPanelView.BringToFront()
    End Sub

    ''' <summary>
    ''' Adds a contact only for non-empty text that is not a phone number. A number gets an
    ''' explanatory dialog instead.
    ''' </summary>
    Private Sub OnAddContactResult(ByVal result As HjResult)
        If result = HjResult.Add AndAlso SearchNumber IsNot Nothing Then
            If SearchNumber = String.Empty Then
                Return
            End If
            If Not IsPhoneNumber(SearchNumber) Then
                AddContact(SearchNumber, False)
            Else
                ShowMessageDialog(AddressOf SetResultOk, 4, HjResult.Close, "can not add number from search line")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False for the four listed exception types and True otherwise. Other exceptions reach
    ''' the caller.
    ''' </summary>
    Private Shared Function StartProcess(ByVal prossesToStart As String, ByVal args As String) As Boolean
        Try
            Process.Start(prossesToStart, args)
        Catch ex As ObjectDisposedException
            Return False
        Catch ex As InvalidOperationException
            Return False
        Catch ex As System.ComponentModel.Win32Exception
            Return False
        Catch ex As FileNotFoundException
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Opens the address-book panel when the search is empty or the results were capped at four.
    ''' Otherwise a dialog echoing the search text is shown.
    ''' </summary>
    Friend Sub ShowActionMenu(ByVal IsForNumbers As Boolean)
        If SearchNumber = Nothing OrElse SearchNumber.Length = 0 OrElse Not _isAllResults Then
            ActionMenuView = New AddressBookForm(IsForNumbers)
            ActionMenuView.Location = New Point(0, 0)
            Me.Controls.Add(ActionMenuView)
            ActionMenuView.BringToFront()
        ElseIf _isAllResults Then
            ShowMessageDialog(AddressOf SetResultOk, 27, HjResult.Ok, SearchNumber)
        ElseIf CurrentResultIndex = 0 Then
            ShowMessageDialog(AddressOf SetResultOk, 28, HjResult.Ok, SearchNumber)
        End If
    End Sub

    ''' <summary>
    ''' Callback for typed-number dialogs. Dial places the call, SMS opens a text panel addressed to
    ''' the number, and other answers do nothing.
    ''' </summary>
    Private Sub OnTypedNumberResult(ByVal result As HjResult)
        If result = HjResult.Dial Then
            StartCall(SearchNumber, "(Call from keyboard)")
        ElseIf result = HjResult.Sms Then
            SmsPanelView = New TextEntryControl("(Sms from keyboard)", SearchNumber, True)
            SmsPanelView.Location = New Point(0, 0)
            Me.Controls.Add(SmsPanelView)
            SmsPanelView.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Callback for the redial dialog, acting on the last dialed number and name. Open looks up the
    ''' contact id (0 means none) and then its list index (-1 means none), and either failure shows
    ''' the same message.
    ''' </summary>
    Friend Sub OnLastCallResult(ByVal result As HjResult)
        If result = HjResult.Dial Then
            StartCall(DialNumber, DialName)
        ElseIf result = HjResult.Sms Then
            ' Any existing SMS panel is disposed before a new one replaces it.
            If SmsPanelView IsNot Nothing Then
                SmsPanelView.Dispose()
                SmsPanelView = Nothing
            End If
            SmsPanelView = New TextEntryControl(DialName, DialNumber, False)
            SmsPanelView.Location = New Point(0, 0)
            Me.Controls.Add(SmsPanelView)
            SmsPanelView.BringToFront()
        ElseIf result = HjResult.Open Then
            Dim contactId As Integer = FindContactIdByPhone(DialNumber)
            If contactId <> 0 Then
                If ContactPanelView IsNot Nothing Then
                    ContactPanelView.Dispose()
                    ContactPanelView = Nothing
                End If
                Dim contactIndex As Integer = FindContactIndex(contactId)
                If contactIndex <> -1 Then
                    ContactPanelView = New ContactInfoForm(contactIndex)
                    Me.Controls.Add(ContactPanelView)
                    ContactPanelView.Location = New Point(0, 0)
                    ContactPanelView.BringToFront()
                Else
                    ShowMessageDialog(AddressOf SetResultOk, 1, HjResult.Close, "Can not find contact for last outgiong call")
                End If
            Else
                ShowMessageDialog(AddressOf SetResultOk, 1, HjResult.Close, "Can not find contact for last outgiong call")
            End If
        End If
    End Sub

    ''' <summary>
    ''' A new fast-dial panel is created and put in front each time this runs.
    ''' </summary>
    Friend Sub ShowFastDialPanel()
        FastDialView = New FastDialForm()
        Me.Controls.Add(FastDialView)
        FastDialView.BringToFront()
        FastDialView.Refresh()
    End Sub

#End Region

#Region "Search contacts"

    ''' <summary>
    ''' Adjusts the ContactIndexMap search cache when the search has shrunk to numberPath
    ''' characters. Column 0 holds the search length at which a contact last matched, and column 1
    ''' the length at which it was rejected (0 for none). Matches at numberPath + 1 are kept as
    ''' matches at numberPath, and rejections at that length are cleared so they are tested again.
    ''' For example, going from "ab" to "a" keeps the matches for "ab" and retests the contacts
    ''' rejected for "ab".
    ''' </summary>
    Private Shared Sub ClearSearchCache(ByVal numberPath As Integer)
        Try
            For i As Integer = 0 To Contacts.Count - 1
                If ContactIndexMap(i, 0) = numberPath + 1 Then
                    ContactIndexMap(i, 0) = numberPath
                End If
                If ContactIndexMap(i, 1) = numberPath + 1 Then
                    ContactIndexMap(i, 1) = 0
                End If
            Next
        Catch ex As IndexOutOfRangeException
            ResetSearchResults()
        End Try
    End Sub

    ''' <summary>
    ''' Finds up to four contacts for SearchNumber, using the ContactIndexMap cache to skip known
    ''' results. Each contact counts as a match if its cached match length equals the current
    ''' length. It is skipped if any earlier rejection is recorded. Otherwise it is tested by phone
    ''' number, by full-name contains, or by word-prefix matching. Returns the matched list indexes,
    ''' fills _resultNames in parallel and sets CurrentResultIndex to the count.
    ''' </summary>
    Friend Function FindMatchingContacts() As Integer()
        Dim count As Integer
        Dim isLanguageSearch As Boolean
        ' Spaces do not count toward the length that keys the cache.
        Dim searchLength As Integer = SearchNumber.Replace(" ", String.Empty).Length
        ' In number mode with phone lookup off, no search runs, and zero results are reported as
        ' complete.
        If ActiveCharSet = CharSet.numbers AndAlso Not LookForPhone Then
            _isAllResults = True
            CurrentResultIndex = 0
            Array.Clear(_resultIndexes, 0, 3)
            Return _resultIndexes
        End If
        ' A shorter search than the previous one demotes the cache first.
        If searchLength < SearchResultIndex Then
            ClearSearchCache(searchLength)
        End If
        SearchResultIndex = searchLength
        _isAllResults = True
        count = 0
        ' The trimmed search is split on single spaces into words, and MatchesNames pairs them
        ' with name fields.
        Dim words As String() = Split(Trim(SearchNumber), " ")
        isLanguageSearch = False
        ' For language2 with ReplaceLastLetters, each word of two or more characters that ends in
        ' a column-1 grid letter (first five rows) has that letter replaced by its column-0 form.
        ' The contact names are normalised the same way below, so both sides compare in one form.
        If ActiveCharSet = CharSet.language2 AndAlso ReplaceLastLetters Then
            isLanguageSearch = True
            For h As Integer = 0 To words.Length - 1
                If words(h).Length > 1 Then
                    For i As Integer = 0 To 4
                        If words(h).EndsWith(CStr(CharGrid(i, 1)), StringComparison.CurrentCultureIgnoreCase) Then
                            words(h) = words(h).Replace(CharGrid(i, 1), CharGrid(i, 0))
                        End If
                    Next
                End If
            Next
        End If
        ' A fresh four-slot array is returned, while _resultIndexes is only cleared here.
        Dim found As Integer() = New Integer(3) {}
        Array.Clear(_resultNames, 0, 3)
        Array.Clear(_resultIndexes, 0, 3)
        Dim candidate As StructureContact
        Dim isMatch As Boolean
        For l As Integer = 0 To Contacts.Count - 1
            Try
                ' A cached match at this length is taken without testing again, and still counts
                ' toward the four-result cap.
                If ContactIndexMap(l, 0) = searchLength Then
                    found(count) = l
                    _resultNames(count) = Contacts(l).FullName
                    count += 1
                    If count = 4 Then
                        _isAllResults = False
                        CurrentResultIndex = 4
                        Exit For
                    End If
                    Continue For
                End If
                ' A contact rejected at any earlier length is skipped without testing.
                If ContactIndexMap(l, 1) <> 0 Then
                    Continue For
                End If
            Catch ex As IndexOutOfRangeException
                ResetSearchResults()
                Return _resultIndexes
            End Try
            candidate = Contacts(l)
            ' Number mode checks the mobile, work and home numbers through ContainsSearchNumber.
            If ActiveCharSet = CharSet.numbers Then
                Dim phoneNumbers As String() = New String() {candidate.Mobile, candidate.Work, candidate.Home}
                isMatch = ContainsSearchNumber(phoneNumbers)
            ElseIf IsContain Then
                ' Contains mode looks for the whole search text, spaces included, anywhere in the
                ' full name, ignoring case.
                If candidate.FullName.IndexOf(SearchNumber, StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                    isMatch = True
                Else
                    isMatch = False
                End If
            Else
                Dim names As String() = New String() {candidate.FirstName, candidate.LastName, candidate.MiddleName}
                If isLanguageSearch Then
                    For p As Integer = 0 To 2
                        If names(p) <> String.Empty Then
                            For q As Integer = 0 To 4
                                If names(p).EndsWith(CStr(CharGrid(q, 1)), StringComparison.CurrentCultureIgnoreCase) Then
                                    names(p) = names(p).Replace(CharGrid(q, 1), CharGrid(q, 0))
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
                isMatch = MatchesNames(names, words)
            End If
            ' Each tested contact is cached as matched or rejected at the current length, so later
            ' searches of the same length reuse the outcome.
            If isMatch Then
                found(count) = l
                _resultNames(count) = Contacts(l).FullName
                count += 1
                ContactIndexMap(l, 0) = searchLength
            Else
                ContactIndexMap(l, 1) = searchLength
            End If
            ' Reaching four matches stops the scan and flags that more may exist.
            If count = 4 Then
                _isAllResults = False
                CurrentResultIndex = 4
                Exit For
            End If
        Next
        CurrentResultIndex = count
        Return found
    End Function

    ''' <summary>
    ''' Each search word claims at most one name field: the first of first, last and middle names
    ''' (in that order) that it prefixes and that is not yet claimed. One word needs any field, two
    ''' words need two different fields, and three or more words need all three. For example, "sm
    ''' jo" claims last "Smith" and then first "John", so it matches.
    ''' </summary>
    Private Shared Function MatchesNames(ByVal names As String(), ByVal searchStrings As String()) As Boolean
        Dim lastIndex As Integer = searchStrings.Length - 1
        Dim firstName As String = Trim(names(0))
        Dim lastName As String = Trim(names(1))
        Dim middleName As String = Trim(names(2))
        Dim isFirstMatch As Boolean = False
        Dim isMiddleMatch As Boolean = False
        Dim isLastMatch As Boolean = False
        For i As Integer = 0 To lastIndex
            If Not isFirstMatch AndAlso firstName.StartsWith(searchStrings(i), StringComparison.CurrentCultureIgnoreCase) Then
                isFirstMatch = True
            ElseIf Not isLastMatch AndAlso lastName.StartsWith(searchStrings(i), StringComparison.CurrentCultureIgnoreCase) Then
                isLastMatch = True
            ElseIf Not isMiddleMatch AndAlso middleName.StartsWith(searchStrings(i), StringComparison.CurrentCultureIgnoreCase) Then
                isMiddleMatch = True
            End If
        Next
        If lastIndex = 0 Then
            If isFirstMatch OrElse isLastMatch OrElse isMiddleMatch Then
                Return True
            End If
        ElseIf lastIndex = 1 Then
            If isFirstMatch Then
                If isLastMatch OrElse isMiddleMatch Then
                    Return True
                End If
            ElseIf isLastMatch Then
                If isMiddleMatch Then
                    Return True
                End If
            End If
        ElseIf lastIndex > 1 Then
            If isFirstMatch Then
                If isLastMatch Then
                    If isMiddleMatch Then
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

#End Region

#Region "Paint"

    ''' <summary>
    ''' Paints only in search mode. The first paint with IsStartHide set sends the form to the
    ''' desktop and draws nothing. Portrait draws the top area and the keypad and then the clock.
    ''' Landscape blacks the form out and shows the minimize prompt.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If IsSearchMode Then
            If _isFirstPaint Then
                _isFirstPaint = False
                If IsStartHide Then
                    Win32.NativeMethods.Get_Desktop()
                    Return
                End If
            End If
            If Screen.PrimaryScreen.WorkingArea.Width < Screen.PrimaryScreen.WorkingArea.Height Then
                Me.Text = "Main Menu"
                Using topImage As Image = BuildTopAreaImage()
                    Using keyboardImage As Image = BuildKeyboardImage()
                        e.Graphics.DrawImage(topImage, 0, 0)
                        e.Graphics.DrawImage(keyboardImage, 0, DisplayHeight - KeypadHeight)
                    End Using
                End Using
                PaintMainForm()
            Else
                e.Graphics.Clear(Color.Black)
                ' IsMessageQueued keeps repeated landscape paints from stacking more minimize
                ' dialogs while one is pending.
                If Not IsMessageQueued Then CheckFormPosition()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Left empty so the background is not erased before OnPaint draws its images over the form.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub

    ''' <summary>
    ''' Sets IsMessageQueued until OnMinimizeResult clears it, and shows the landscape notice.
    ''' </summary>
    Private Sub CheckFormPosition()
        IsMessageReceiving = False
        IsMessageQueued = True
        ShowMessageDialog(AddressOf OnMinimizeResult, 1, HjResult.Close, "O3Touch will minimize itself." & vbCrLf & "Limited support for incoming SMS is active in horizontal screen mode." & vbCrLf & "O3Touch will automaticlly switch to full backround functionality when you switch back to vertical mode" & vbLf & "To open o3Touch, first switch to vertical screen")
    End Sub

    Private Sub OnMinimizeResult(ByVal result As HjResult)
        IsMessageQueued = False
        If result = HjResult.Close Then
            Win32.NativeMethods.Get_Desktop()
        End If
    End Sub

    ''' <summary>
    ''' Raised on each change of the talking state. When a call starts, any incoming-call view
    ''' closes, and an unknown caller's number is remembered if AskToAddPhone is set. When the call
    ''' ends in portrait, the form comes forward and offers to add that number. The flag is cleared
    ''' after the end of every call.
    ''' </summary>
    Private Sub PhoneAction(ByVal sender As Object, ByVal args As ChangeEventArgs)
        If SystemState.PhoneCallTalking Then
            If IncomingCallView IsNot Nothing Then
                IncomingCallView.Dispose()
                IncomingCallView = Nothing
            End If
            _isUnknownCaller = False
            ' A caller counts as unknown only when the system has no contact for the call and a
            ' non-empty number.
            If AskToAddPhone AndAlso SystemState.PhoneTalkingCallerContact Is Nothing Then
                If SystemState.PhoneTalkingCallerNumber <> String.Empty Then
                    NumberToAdd = SystemState.PhoneTalkingCallerNumber
                    _isUnknownCaller = True
                End If
            End If
        Else
            If IncomingCallView IsNot Nothing Then
                IncomingCallView.Dispose()
                IncomingCallView = Nothing
            End If

            If Screen.PrimaryScreen.WorkingArea.Width < Screen.PrimaryScreen.WorkingArea.Height Then
                If _isUnknownCaller Then
                    Me.Activate()
                    Me.BringToFront()
                    ShowMessageDialog(AddressOf OnAddCallerResult, 23, HjResult.Add, HjResult.Skip, NumberToAdd)
                End If
            End If
            _isUnknownCaller = False
        End If
    End Sub

    ''' <summary>
    ''' Add goes on to a second dialog asking the user to select a contact for the number.
    ''' </summary>
    Private Sub OnAddCallerResult(ByVal R As HjResult)
        If R = HjResult.Add Then
            ResetSearchResults()
            ShowMessageDialog(AddressOf OnSelectContactResult, 25, HjResult.[Select], HjResult.Cancel, NumberToAdd)
        End If
    End Sub

    ''' <summary>
    ''' Select enters contact-selection mode with an empty search. The top line then reads "Select
    ''' contact for:" and the next result tap goes through PagingResult.
    ''' </summary>
    Private Sub OnSelectContactResult(ByVal R As HjResult)
        If R = HjResult.[Select] Then
            IsSelectingContactForNumber = True
            SearchNumber = String.Empty
            Using gr As Graphics = Me.CreateGraphics()
                Using dpc As Image = BuildTopAreaImage()
                    gr.DrawImage(dpc, 0, 0)
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Plays feedback and can overlay the large character. A number press that is not muted plays
    ''' the pressed key's tone, and every other case plays PlayAppClick(isMute). The overlay is
    ''' drawn only when IsToShowBigLetter is set and isBlank is False. A no-character value draws an
    ''' empty string in the overlay box.
    ''' </summary>
    Private Sub DisplayStringOnTopLine(ByVal l As Char, ByVal isBlank As Boolean, ByVal isMute As Boolean, ByVal isNumber As Boolean)
        If isNumber Then
            If isMute Then
                O3Touch.Win32.NativeMethods.PlayAppClick(isMute)
            Else
                O3Touch.Win32.NativeMethods.PlayKeyboardNumber(PressedKeyIndex)
            End If
        Else
            O3Touch.Win32.NativeMethods.PlayAppClick(isMute)
        End If

        Dim isIllumination As Boolean = True
        Using gr As Graphics = Me.CreateGraphics()

            If IsToShowBigLetter = False Then
                isIllumination = False
            End If
            If isBlank Then
                isIllumination = False
            End If

            If isIllumination Then

                gr.FillRectangle(CreamBrush, ScreenBounds)
                gr.DrawRectangle(GetPen(2), ScreenBounds)

                If l = Nothing Then
                    gr.DrawString(String.Empty, Arial46Regular, BrownBrush, TextBounds, CenterBothStringFormat)
                Else
                    gr.DrawString(l, Arial46Regular, BrownBrush, TextBounds, CenterBothStringFormat)
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Selects the top-area image: the result list while results are shown, otherwise the main
    ''' menu. Callers dispose the returned image.
    ''' </summary>
    Private Function BuildTopAreaImage() As Image

        If HasSearchResults Then Return BuildSearchImage()
        Return BuildMainMenuImage()

    End Function

#Region "Main menu"
    ''' <summary>
    ''' Renders the main-menu top area as a bitmap the height of the display minus the keypad. The
    ''' top line reflects number-assignment modes or the rotating caption, then come the clock,
    ''' Hide, LastCalls and keyboard buttons, and finally the skin border.
    ''' </summary>
    Private Function BuildMainMenuImage() As Image
        Dim image As New Bitmap(DisplayWidth, DisplayHeight - KeypadHeight)

        ' Chooses the caption before drawing, so each rebuild can rotate the text.
        SelectTopLineText()
        Using Overlay As Graphics = Graphics.FromImage(image)
            Using mi As Image = CreateButtonImage(ButtonRectangles(1).Rectangle, AppColor.MainForm, 4)
                Using bi As Image = CreateButtonImage(ButtonRectangles(2).Rectangle, AppColor.MainForm, 4)
                    If IsSelectingContactForNumber Then
                        Using oi As Image = CreateButtonImage(ButtonRectangles(0).Rectangle, AppColor.TpoLineNumberFromCall, 4)
                            Overlay.DrawImage(oi, ButtonRectangles(0).Rectangle.X, ButtonRectangles(0).Rectangle.Y)
                            Overlay.DrawString("Select contact for: " & NumberToAdd, Arial10Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ButtonRectangles(0).RectangleF, CenterStringFormat)
                        End Using

                    ElseIf IsNumberFromKeypad Then
                        Using oi As Image = CreateButtonImage(ButtonRectangles(0).Rectangle, AppColor.TopLineNumberFromKeboard, 4)
                            Overlay.DrawImage(oi, ButtonRectangles(0).Rectangle.X, ButtonRectangles(0).Rectangle.Y)
                            Overlay.DrawString("Select contact for: " & NumberToAdd, Arial10Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ButtonRectangles(0).RectangleF, CenterBothStringFormat)
                        End Using
                    Else
                        Using oi As Image = CreateButtonImage(ButtonRectangles(0).Rectangle, AppColor.mainTopLine, 4)
                            Overlay.DrawImage(oi, ButtonRectangles(0).Rectangle.X, ButtonRectangles(0).Rectangle.Y)

                            ' The caption "L" stands for the logo image instead of text.
                            If _topLineText = "L" Then
                                If IsDayMode Then
                                    Overlay.DrawImage(DayLogoImage, CInt((Me.Width / 2) - (DayLogoImage.Width / 2)), CInt((ButtonRectangles(0).Rectangle.Height / 2) - (NightLogoImage.Height / 2)))
                                Else
                                    Overlay.DrawImage(NightLogoImage, CInt((Me.Width / 2) - (NightLogoImage.Width / 2)), CInt((ButtonRectangles(0).Rectangle.Height / 2) - (NightLogoImage.Height / 2)))
                                End If
                            Else

                                ' Captions wider than the line minus 8 px (scaled) switch to the
                                ' smaller font and a shrunken box.
                                If Overlay.MeasureString(_topLineText, Font_12b).Width > ButtonRectangles(0).Rectangle.Width - 8 * ScaleFactor Then
                                    Overlay.DrawString(_topLineText, Font_12b, OrangeRedBrush, ShrinkRectangle(ButtonRectangles(0).Rectangle, 4, 12), CenterStringFormat)
                                Else
                                    Overlay.DrawString(_topLineText, Font_13b, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ButtonRectangles(0).RectangleF, CenterBothStringFormat)
                                End If
                            End If


                        End Using

                        ' The auto-reply notice is drawn only on the normal top line, not in
                        ' number-assignment modes.
                        If IsAutoSmsToMissedCall Then
                            Overlay.DrawString("Auto Reply is on", Arial7Regular, OrangeRedBrush, 5 * ScaleFactor, ButtonRectangles(0).Rectangle.Height - 15 * ScaleFactor)
                        End If
                    End If

                    Overlay.DrawImage(mi, ButtonRectangles(1).Rectangle.X, ButtonRectangles(1).Rectangle.Y)
                    Overlay.DrawString(Now.AddHours(ClockShift).ToLocalTime().ToShortTimeString(), Arial14Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), ShrinkRectangle(ButtonRectangles(1).Rectangle, 4, 12), CenterStringFormat)
                    Overlay.DrawString("Redial / Settings / About", Arial9RegularSmall, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), ShrinkRectangle(ButtonRectangles(1).Rectangle, 25, 2), CenterStringFormat)

                    Overlay.DrawImage(bi, ButtonRectangles(2).Rectangle.X, ButtonRectangles(2).Rectangle.Y)
                    Overlay.DrawString("Hide", Arial12Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ShrinkRectangle(ButtonRectangles(2).Rectangle, 6, 2), CenterStringFormat)
                    If IsDayMode Then
                        Overlay.DrawString("Phone/Skin", Arial9RegularSmall, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), ShrinkRectangle(ButtonRectangles(2).Rectangle, 25, 2), CenterStringFormat)
                    Else
                        Overlay.DrawString("Phone/Skin", Arial9RegularSmall, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), ShrinkRectangle(ButtonRectangles(2).Rectangle, 25, 2), CenterStringFormat)
                    End If


                    'Last Calls-----------------------------
                    Overlay.DrawImage(bi, ButtonRectangles(3).Rectangle.X, ButtonRectangles(3).Rectangle.Y)
                    Overlay.DrawString(ProcessDisplayName, Arial10Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ShrinkRectangle(ButtonRectangles(3).Rectangle, 8, 2), CenterStringFormat)
                    Overlay.DrawString("Calls/Auto R", Arial9RegularSmall, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), ShrinkRectangle(ButtonRectangles(3).Rectangle, 25, 2), CenterStringFormat)

                    '----------------------------
                    Overlay.DrawImage(mi, ButtonRectangles(4).Rectangle.X, ButtonRectangles(4).Rectangle.Y)
                    If ActiveCharSet = CharSet.numbers Then
                        Overlay.DrawString("Letters", Arial12Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ShrinkRectangle(ButtonRectangles(4).Rectangle, 6, 2), CenterStringFormat)
                    Else
                        Overlay.DrawString("Numbers", Arial12Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ShrinkRectangle(ButtonRectangles(4).Rectangle, 6, 2), CenterStringFormat)
                    End If
                    If IsTouchMode Then
                        Overlay.DrawString("Lan2 / Cell mode", Arial9RegularSmall, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), ShrinkRectangle(ButtonRectangles(4).Rectangle, 25, 2), CenterStringFormat)
                    Else
                        Overlay.DrawString("Lan2 / Touch mode", Arial9RegularSmall, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), ShrinkRectangle(ButtonRectangles(4).Rectangle, 25, 2), CenterStringFormat)
                    End If

                End Using
            End Using
            If IsDayMode Then
                Overlay.DrawRectangle(pen_dayC, 0, 0, DisplayWidth - 1, DisplayHeight - 1)
            Else
                Overlay.DrawRectangle(pen_NightC, 0, 0, DisplayWidth - 1, DisplayHeight - 1)
            End If
        End Using
        Return image
    End Function
#Region "Paint Main Form On URL Timer Tick"
    ''' <summary>
    ''' The caption shown on the main-menu top line, set by SelectTopLineText.
    ''' </summary>
    Private _topLineText As String
    Private _topLineCounter As Integer

    ''' <summary>
    ''' The first five builds show label 0. After that, each build picks a random label from indexes
    ''' 0 to 5 (the upper bound of Next is exclusive), unless IsFullScreen keeps label 0.
    ''' </summary>
    Private Sub SelectTopLineText()
        If _topLineCounter < 5 Then
            _topLineText = ButtonLabels(0)
            _topLineCounter += 1
        Else
            If IsFullScreen Then
                _topLineText = ButtonLabels(0)
            Else
                _topLineText = ButtonLabels(RandomGenerator.Next(0, 6))
            End If
        End If
    End Sub
#End Region
#End Region

#Region "Search main form"

    ''' <summary>
    ''' Renders the search view. Slot 0 is the top line, with the typed text, a "_" cursor and the
    ''' mode markers. With no matches, the AddNew area follows; otherwise each result row shows its
    ''' name. The colour tells no matches, all matches, or capped at four. HitRectangles must have
    ''' been built for the current CurrentResultIndex, because the loop indexes it up to that count.
    ''' </summary>
    Private Function BuildSearchImage() As Image
        Dim ag As AppColor
        Dim p As New Bitmap(Me.Width, DisplayHeight - KeypadHeight)

        If CurrentResultIndex = 0 Then
            ag = AppColor.NoResults
        Else
            If _isAllResults Then
                ag = AppColor.AllResults
            Else
                ag = AppColor.MoreResults
            End If
        End If

        Using gr As Graphics = Graphics.FromImage(p)

            For i As Integer = 0 To CurrentResultIndex
                Dim sv As StructureRectangle = HitRectangles(i)
                Dim rfNumbersOnscreen As RectangleF = sv.RectangleF

                If i = 0 Then
                    If IsSelectingContactForNumber Then
                        Using oi As Image = CreateButtonImage(ButtonRectangles(i).Rectangle, AppColor.TpoLineNumberFromCall, 4)
                            gr.DrawImage(oi, ButtonRectangles(i).Rectangle.X, ButtonRectangles(i).Rectangle.Y)
                        End Using
                    ElseIf IsNumberFromKeypad Then
                        Using oi As Image = CreateButtonImage(ButtonRectangles(i).Rectangle, AppColor.TopLineNumberFromKeboard, 4)
                            gr.DrawImage(oi, ButtonRectangles(i).Rectangle.X, ButtonRectangles(i).Rectangle.Y)
                        End Using
                    Else
                        Using oi As Image = CreateButtonImage(ButtonRectangles(i).Rectangle, AppColor.mainTopLine, 4)
                            gr.DrawImage(oi, ButtonRectangles(i).Rectangle.X, ButtonRectangles(i).Rectangle.Y)
                        End Using
                    End If

                    ' The mode line shows "Touch," or "Cell," followed by "C" for contains
                    ' matching or "S" for starts-with.
                    gr.DrawString(SearchNumber & "_", TopLineFont, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ButtonRectangles(0).RectangleF, CenterBothStringFormat)
                    Dim modeText As String
                    If IsTouchMode Then
                        modeText = "Touch,"
                    Else
                        modeText = "Cell,"
                    End If
                    Dim modeTextSize As SizeF = gr.MeasureString(modeText, Arial7Regular)
                    Dim modeTextY As Single = ButtonRectangles(0).Rectangle.Height - modeTextSize.Height - 5 * ScaleFactor
                    gr.DrawString(modeText, Arial7Regular, GrayBrush, 7 * ScaleFactor, modeTextY)
                    If IsContain Then
                        gr.DrawString("C", Arial7Regular, OrangeRedBrush, 7 * ScaleFactor + modeTextSize.Width + 1, modeTextY)
                    Else
                        gr.DrawString("S", Arial7Regular, GreenBrush, 7 * ScaleFactor + modeTextSize.Width + 1, modeTextY)
                    End If

                    If CurrentResultIndex = 0 Then
                        Using imBody As Image = CreateButtonImage(HitRectangles(1).Rectangle, ag, 4)
                            gr.DrawImage(imBody, HitRectangles(1).Rectangle.X, HitRectangles(1).Rectangle.Y)
                        End Using
                        gr.DrawString("Touch to add new", Arial12Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), HitRectangles(1).RectangleF, CenterBothStringFormat)
                        ' In number mode with phone lookup off, an extra line explains why nothing
                        ' was found.
                        If Not LookForPhone AndAlso ActiveCharSet = CharSet.numbers Then
                            gr.DrawString("(Look for number is disabled)", Arial9Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), 10 * ScaleFactor, 115 * ScaleFactor)
                        End If
                    End If

                Else


                    Using oi As Image = CreateButtonImage(sv.Rectangle, ag, 4)
                        gr.DrawImage(oi, sv.Rectangle.X, sv.Rectangle.Y)
                    End Using

                    ' Row i shows name i - 1, because slot 0 of the loop is the top line.
                    Using ft As Font = FitFont(_resultNames(i - 1), rfNumbersOnscreen)
                        gr.DrawString(_resultNames(i - 1), ft, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), rfNumbersOnscreen, CenterBothStringFormat)
                    End Using


                End If
            Next
            If IsDayMode Then
                gr.DrawRectangle(pen_dayC, 0, 0, DisplayWidth - 1, DisplayHeight - 1)
            Else
                gr.DrawRectangle(pen_NightC, 0, 0, DisplayWidth - 1, DisplayHeight - 1)
            End If
        End Using
        Return p
    End Function

    ''' <summary>
    ''' Picks a font for a result name: 22 pt for a single result, 16 pt for four, and 18 pt
    ''' otherwise. It then drops one point at a time until the truncated text width fits the row
    ''' minus 8 px or the size reaches 5. For example, a name 250 px wide at 18 pt in a 240 px row
    ''' drops until it measures 232 px or less. The caller disposes the font.
    ''' </summary>
    Private Function FitFont(ByVal textToMesure As String, ByVal RectangleFToFitTo As RectangleF) As Font
        Dim newFont As Font
        If CurrentResultIndex > 3 Then
            newFont = New Font("Arial", 16, FontStyle.Regular)
        ElseIf CurrentResultIndex = 1 Then
            newFont = New Font("Arial", 22, FontStyle.Regular)
        Else
            newFont = New Font("Arial", 18, FontStyle.Regular)
        End If

        Using gr As Graphics = Me.CreateGraphics()
            Do While (newFont.Size > 5)
                If Fix(gr.MeasureString(textToMesure, newFont).Width) <= RectangleFToFitTo.Width - 8 Then
                    Exit Do
                Else
                    Dim smallerFont As New Font(newFont.Name, newFont.Size - 1, FontStyle.Regular)
                    newFont.Dispose()
                    newFont = smallerFont
                End If
            Loop
        End Using
        Return newFont
    End Function
#End Region

#Region "Touch screen main form"

    ''' <summary>
    ''' Renders the 12-key keypad as a bitmap of KeypadHeight. Keys 0 to 8 show their labels, keys 9
    ''' and 10 use their own fonts, and key 11 shows "Fast Dial", plus " / *" on letter keyboards.
    ''' It is Shared, so other forms can reuse it.
    ''' </summary>
    Friend Shared Function BuildKeyboardImage() As Image
        Dim p As New Bitmap(DisplayWidth, KeypadHeight)

        Using z As Graphics = Graphics.FromImage(p)


            Using mn As Image = CreateButtonImage(KeyRectangles(0), AppColor.MainForm, 5)
                For i As Integer = 0 To 11
                    Dim aha As Rectangle = KeyRectangles(i)
                    ' Rectangle is a structure, so this shifts a copy from form coordinates into
                    ' bitmap coordinates and leaves KeyRectangles unchanged.
                    aha.Y -= (DisplayHeight - KeypadHeight)
                    z.DrawImage(mn, aha.X, aha.Y)
                    If i < 9 Then
                        '1to9
                        z.DrawString((KeyLabels(i)), AppState.DefaultFont, GetAccentBrush(), aha, CenterBothStringFormat)
                    ElseIf i = 9 Then
                        '*
                        If IsOfflineMode Then
                            z.DrawString((KeyLabels(i)), Arial11Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), ShrinkRectangle(aha, 5, 5), CenterStringFormat)
                        Else
                            z.DrawString((KeyLabels(i)), Arial9Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), ShrinkRectangle(aha, 5, 5), CenterStringFormat)
                        End If

                    ElseIf i = 10 Then
                        '0
                        If IsOfflineMode Then
                            z.DrawString((KeyLabels(i)), Arial14Regular, GetAccentBrush(), aha, CenterBothStringFormat)
                        Else
                            z.DrawString((KeyLabels(i)), Arial14Regular, GetAccentBrush(), aha, CenterBothStringFormat)
                        End If
                    ElseIf i = 11 Then
                        'Fast Dial/Space ' #
                        If ActiveCharSet = CharSet.numbers Then
                            'fast dial
                            z.DrawString("Fast Dial", Arial11Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), aha, CenterBothStringFormat)
                        Else
                            z.DrawString("Fast Dial" & vbCrLf & " / *", Arial9Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), ShrinkRectangle(aha, 5, 5), CenterStringFormat)
                        End If
                    End If
                Next
            End Using
            If IsDayMode Then
                z.DrawRectangle(pen_dayC, 0, 0, DisplayWidth - 1, KeypadHeight - 1)
            Else
                z.DrawRectangle(pen_NightC, 0, 0, DisplayWidth - 1, KeypadHeight - 1)
            End If
        End Using
        Return p
    End Function

    ''' <summary>
    ''' Repaints only the pressed key, then fixes key 11's caption to match the search. On a letter
    ''' keyboard with one character typed, it shows "Space". With an empty search, it shows the
    ''' fast-dial caption. This avoids rebuilding the whole keypad on every tap.
    ''' </summary>
    Private Sub PaintGreen()

        Using gr As Graphics = Me.CreateGraphics()
            Using mn As Image = CreateButtonImage(_pressedKeyRect, AppColor.MainForm, 5)
                gr.DrawImage(mn, _pressedKeyRect.X, _pressedKeyRect.Y)
                Dim pnShadow As RectangleF
                If IsOfflineMode Then
                    pnShadow = ShrinkRectangle(_pressedKeyRect, 12, 6)

                Else
                    pnShadow = ShrinkRectangle(_pressedKeyRect, 5, 6)
                End If


                ' Key 11's own caption depends on the character set and on whether text has been
                ' typed, matching what GetKeyChar will do for it.
                If PressedKeyIndex = 9 Then
                    gr.DrawString((KeyLabels(PressedKeyIndex)), Arial9Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), pnShadow, CenterStringFormat)
                ElseIf PressedKeyIndex = 10 Then
                    gr.DrawString((KeyLabels(PressedKeyIndex)), Arial14Regular, GetAccentBrush(), _pressedKeyRect, CenterBothStringFormat)
                ElseIf PressedKeyIndex = 11 Then
                    If ActiveCharSet = CharSet.numbers Then
                        If SearchNumber = String.Empty Then
                            gr.DrawString("Fast dial" & vbCrLf & " / *", Arial9Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), ShrinkRectangle(_pressedKeyRect, 5, 5), CenterStringFormat)
                        Else
                            gr.DrawString("Fast dial", Arial11Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), _pressedKeyRect, CenterBothStringFormat)
                        End If
                    Else
                        If SearchNumber = String.Empty Then
                            gr.DrawString("Fast dial" & vbCrLf & " / *", Arial9Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), ShrinkRectangle(_pressedKeyRect, 5, 5), CenterStringFormat)
                        Else
                            gr.DrawString("Space", Arial13Regular, GetAccentBrush(), _pressedKeyRect, CenterBothStringFormat)
                        End If

                    End If
                Else
                    gr.DrawString((KeyLabels(PressedKeyIndex)), AppState.DefaultFont, GetAccentBrush(), _pressedKeyRect, CenterBothStringFormat)
                End If

                If SearchNumber.Length = 1 AndAlso ActiveCharSet <> CharSet.numbers AndAlso PressedKeyIndex <> 11 Then
                    'mark space
                    ButtonStyle = 0
                    Using imspace As Image = CreateButtonImage(KeyRectangles(11), AppColor.MainForm, 5)
                        gr.DrawImage(imspace, KeyRectangles(11).X, KeyRectangles(11).Y)
                        gr.DrawString("Space", Arial13Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), KeyRectangles(11), CenterBothStringFormat)
                    End Using
                End If

                If SearchNumber = String.Empty AndAlso PressedKeyIndex <> 11 Then
                    ButtonStyle = 0
                    'fastdial
                    Using imInCaseAppended As Image = CreateButtonImage(KeyRectangles(11), AppColor.MainForm, 5)
                        gr.DrawImage(imInCaseAppended, KeyRectangles(11).X, KeyRectangles(11).Y)
                    End Using
                    If ActiveCharSet = CharSet.numbers Then
                        gr.DrawString("Fast dial", Arial11Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), KeyRectangles(11), CenterBothStringFormat)
                    Else
                        gr.DrawString("Fast dial" & vbCrLf & " / *", Arial9Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), ShrinkRectangle(KeyRectangles(11), 5, 5), CenterStringFormat)
                    End If

                End If

            End Using
            If IsDayMode Then
                gr.DrawRectangle(pen_dayC, 0, DisplayHeight - KeypadHeight, DisplayWidth - 1, KeypadHeight - 1)
            Else
                gr.DrawRectangle(pen_NightC, 0, DisplayHeight - KeypadHeight, DisplayWidth - 1, KeypadHeight - 1)
            End If

        End Using
    End Sub

#End Region

#Region "Paint Red"

    ''' <summary>
    ''' Repaints the area in _pressedButton and is the default target of _paintHandler, so each
    ''' long-press step redraws it after HoldLevel and ButtonStyle have changed. Result rows have no
    ''' case here, so for them only the border is redrawn.
    ''' </summary>
    Friend Sub RedrawPressedArea()
        Using gr As Graphics = Me.CreateGraphics()
            Select Case _pressedButton.Name
                Case MainRectangleName.Keyboard.ToString()
                    Using mi As Image = CreateButtonImage(_pressedButton.Rectangle, AppColor.MainForm, 4)
                        gr.DrawImage(mi, _pressedButton.Rectangle.X, _pressedButton.Rectangle.Y)

                        If ActiveCharSet = DefaultCharSet Then
                            gr.DrawString("Numbers", Arial12Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ShrinkRectangle(_pressedButton.Rectangle, 6, 4), CenterStringFormat)
                        Else
                            gr.DrawString("Letters", Arial12Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ShrinkRectangle(_pressedButton.Rectangle, 6, 4), CenterStringFormat)
                        End If
                        If IsTouchMode Then
                            gr.DrawString("Lan2 / Cell mode", Arial9RegularSmall, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), ShrinkRectangle(_pressedButton.Rectangle, 25, 4), CenterStringFormat)
                        Else
                            gr.DrawString("Lan2 / Touch mode", Arial9RegularSmall, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), ShrinkRectangle(_pressedButton.Rectangle, 25, 4), CenterStringFormat)
                        End If
                    End Using

                Case MainRectangleName.LastCalls.ToString()
                    Using li As Image = CreateButtonImage(_pressedButton.Rectangle, AppColor.MainForm, 4)
                        gr.DrawImage(li, _pressedButton.Rectangle.X, _pressedButton.Rectangle.Y)
                        gr.DrawString(ProcessDisplayName, Arial10Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ShrinkRectangle(_pressedButton.Rectangle, 8, 4), CenterStringFormat)
                        gr.DrawString("Calls/Auto R", Arial9RegularSmall, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), ShrinkRectangle(_pressedButton.Rectangle, 25, 4), CenterStringFormat)

                    End Using

                Case MainRectangleName.Hide.ToString()
                    Using bi As Image = CreateButtonImage(_pressedButton.Rectangle, AppColor.MainForm, 4)
                        gr.DrawImage(bi, _pressedButton.Rectangle.X, _pressedButton.Rectangle.Y)
                        gr.DrawString("Hide", Arial12Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ShrinkRectangle(_pressedButton.Rectangle, 6, 4), CenterStringFormat)
                        gr.DrawString("Phone/Skin", Arial9RegularSmall, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), ShrinkRectangle(_pressedButton.Rectangle, 25, 4), CenterStringFormat)
                    End Using

                Case MainRectangleName.TopPanel.ToString()
                    Using mi As Image = CreateButtonImage(_pressedButton.Rectangle, AppColor.MainForm, 4)
                        gr.DrawImage(mi, _pressedButton.Rectangle.X, _pressedButton.Rectangle.Y)
                        If HasSearchResults Then
                            gr.DrawString(SearchNumber, Arial12Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), _pressedButton.RectangleF, CenterBothStringFormat)
                        Else
                            gr.DrawString("O3Touch", Arial16Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), _pressedButton.RectangleF, CenterBothStringFormat)
                        End If
                    End Using
                Case MainRectangleName.Options.ToString()
                    Using oi As Image = CreateButtonImage(_pressedButton.Rectangle, AppColor.MainForm, 4)
                        gr.DrawImage(oi, _pressedButton.Rectangle.X, _pressedButton.Rectangle.Y)
                        gr.DrawString(Now.AddHours(ClockShift).ToLocalTime().ToShortTimeString(), Arial14Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), ShrinkRectangle(_pressedButton.Rectangle, 4, 4), CenterStringFormat)
                        gr.DrawString("Redial / Settings / About", Arial9RegularSmall, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), ShrinkRectangle(_pressedButton.Rectangle, 25, 2), CenterStringFormat)
                    End Using

                Case MainRectangleName.AddNew.ToString()
                    ' When held, AddNew shows which matching mode the release will switch to.
                    ' IsContain is toggled only on mouse up, so the text names the opposite of the
                    ' current mode.
                    If HoldLevel = 0 Then
                        Using bi As Image = CreateButtonImage(_pressedButton.Rectangle, AppColor.MainForm, 2)
                            gr.DrawImage(bi, _pressedButton.Rectangle.X, _pressedButton.Rectangle.Y)
                            gr.DrawString("Touch to add new", Arial12Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), HitRectangles(1).RectangleF, CenterBothStringFormat)
                        End Using
                    Else
                        Using mi As Image = CreateButtonImage(ButtonRectangles(0).Rectangle, AppColor.MainForm, 2)
                            ' HitRectangles(0) is a copy of ButtonRectangles(0), so both give the
                            ' same Y.
                            gr.DrawImage(mi, ButtonRectangles(0).Rectangle.X, HitRectangles(0).Rectangle.Y)
                            If IsContain Then
                                gr.DrawString("Swiching to start with... ", Arial12Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ButtonRectangles(0).RectangleF, CenterBothStringFormat)
                            Else
                                gr.DrawString("Swiching to contain... ", Arial12Regular, GetThemeBrush(BrushesColor.DarkBlue_LightSteelBlue), ButtonRectangles(0).RectangleF, CenterBothStringFormat)
                            End If
                        End Using

                    End If
            End Select
            If IsDayMode Then
                gr.DrawRectangle(pen_dayC, 0, 0, DisplayWidth - 1, DisplayHeight - 1)
            Else
                gr.DrawRectangle(pen_NightC, 0, 0, DisplayWidth - 1, DisplayHeight - 1)
            End If

        End Using
    End Sub

#End Region

#End Region


#Region "Create new from main screen"

    ''' <summary>
    ''' For text, it builds a contact from the name, stores it in the Pocket Outlook contacts and
    ''' inserts it into the in-memory list, then opens it. Each failing step shows an error and
    ''' stops. For a number, it remembers the number and asks whether to go on and choose a contact
    ''' for it.
    ''' </summary>
    Friend Sub AddContact(ByVal TextString As String, ByVal isNumber As Boolean)

        If isNumber = False Then
            Dim anewContact As New StructureContact
            If anewContact.NewName(TextString) = False Then
                ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, "Error with contact name")
                anewContact = Nothing
                Return
            End If
            anewContact = CreateNewContactItem(anewContact)
            ' An Id of 0 is the failure signal from CreateNewContactItem.
            If anewContact.Id = 0 Then
                ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, "Error creating Outlook contact")
                anewContact = Nothing
                Return
            End If
            Dim NewDisplaySelection As Integer = ContactListAdd(anewContact)
            If NewDisplaySelection = -1 Then
                ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, "Error adding contact to list")
                anewContact = Nothing
                Return
            End If
            ResetSearchResults()
            ContactPanelView = New ContactInfoForm(NewDisplaySelection)
            Controls.Add(ContactPanelView)
            ContactPanelView.Location = New Point(0, 0)
            ContactPanelView.BringToFront()

        Else
            NumberToAdd = SearchNumber
            IsNumberFromKeypad = True
            ShowMessageDialog(AddressOf NewNumberRoutine, 25, HjResult.[Continue], HjResult.Cancel, NumberToAdd)

        End If

    End Sub

    ''' <summary>
    ''' Opens a Pocket Outlook session, copies the three name parts into a new contact and adds it.
    ''' A numeric ItemId becomes the returned Id, and anything else gives 0.
    ''' </summary>
    Private Shared Function CreateNewContactItem(ByVal Contact As O3Touch.StructureContact) As StructureContact
        Dim newContact As Contact = New Contact
        Using OutlookSessionObject As New OutlookSession
            newContact.FirstName = Contact.FirstName
            newContact.LastName = Contact.LastName
            newContact.MiddleName = Contact.MiddleName
            OutlookSessionObject.Contacts.Items.Add(newContact)
            If IsNumeric(newContact.ItemId.ToString()) Then
                Contact.Id = CInt(newContact.ItemId.ToString())
            Else
                Contact.Id = 0
            End If
        End Using
        Return Contact
    End Function

    ''' <summary>
    ''' Inserts the contact just after the last list entry whose name sorts before the search text,
    ''' and returns that position for the contact panel. When no entry sorts earlier, FindLastIndex
    ''' gives -1 and the insert goes at 0. For example, with "Anna", "Bob", "Dan" and search "Carl",
    ''' the index is 1 and the insert goes at 2. A failed insert returns -1.
    ''' </summary>
    Private Function ContactListAdd(ByVal contact As StructureContact) As Integer

        Dim listInsertPosition As Integer
        Try
            listInsertPosition = Contacts.FindLastIndex(AddressOf IsBeforeSearchText) + 1
        Catch argNull As ArgumentNullException
            Return 0
        End Try
        Try
            Contacts.Insert(listInsertPosition, contact)
        Catch ex As ArgumentOutOfRangeException
            Return -1
        End Try
        Return listInsertPosition

    End Function

    Private Function IsBeforeSearchText(ByVal s As StructureContact) As Boolean

        ' Builds "first middle last" with the doubled space from an empty middle name removed, and
        ' compares it with SearchNumber (the text the new contact was made from), ignoring case.
        Dim t As String = Trim((s.FirstName & " " & s.MiddleName & " " & s.LastName).Replace("  ", " "))
        Dim c As String = SearchNumber
        If String.Compare(c, t, StringComparison.CurrentCultureIgnoreCase) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Continue enters the mode in which the next chosen contact receives NumberToAdd. Any other
    ''' answer leaves it. The search is reset either way.
    ''' </summary>
    Private Sub NewNumberRoutine(ByVal R As HjResult)

        If R = HjResult.[Continue] Then
            ResetSearchResults()
            IsNumberFromKeypad = True
            IsSelectingContactForNumber = True
        Else
            IsSelectingContactForNumber = False
            IsNumberFromKeypad = False
            ResetSearchResults()
        End If
    End Sub

#End Region

#Region "Name mess"

    ''' <summary>
    ''' Callback for the AddNew confirmation. Ok creates a contact from non-numeric search text, and
    ''' anything else drops the pending number.
    ''' </summary>
    Friend Sub OnAddNewResult(ByVal R As HjResult)
        If R = HjResult.Ok Then
            If IsPhoneNumber(SearchNumber) = False Then
                AddContact(SearchNumber, False)
            Else
                ShowMessageDialog(AddressOf SetResultOk, 19, HjResult.Ok)
            End If
        Else
            IsSelectingContactForNumber = False
            IsNumberFromKeypad = False
            NumberToAdd = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Behaves the same as OnAddNewResult, with a different message when the search text is a
    ''' number.
    ''' </summary>
    Friend Sub OnNewNumberResult(ByVal R As HjResult)
        If R = HjResult.Ok Then
            If IsPhoneNumber(SearchNumber) = False Then
                AddContact(SearchNumber, False)
            Else
                ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Ok, "Not a phone number")
            End If
        Else
            IsSelectingContactForNumber = False
            IsNumberFromKeypad = False
            NumberToAdd = Nothing
        End If
    End Sub


#End Region

#Region "Switch Keyboard Numbers/Letters"

    ''' <summary>
    ''' Moves between numbers and the default set. Any set other than the default goes back to the
    ''' default, including the non-default language. The keypad is then redrawn in place.
    ''' </summary>
    Friend Sub ToggleNumberMode()

        If ActiveCharSet = DefaultCharSet Then
            LoadCharSet(CharSet.numbers, False)
        Else
            LoadCharSet(DefaultCharSet, False)
        End If
        Using bi As Image = BuildKeyboardImage()
            Using gr As Graphics = Me.CreateGraphics()
                gr.DrawImage(bi, 0, DisplayHeight - KeypadHeight)
            End Using
        End Using
    End Sub

#End Region

#Region "Switch Letters English/Language2"

    ''' <summary>
    ''' English and language2 swap with each other. From numbers, it goes to whichever language is
    ''' not the default. The keypad is redrawn afterwards.
    ''' </summary>
    Friend Sub CycleLanguage()

        If ActiveCharSet = CharSet.english Then
            LoadCharSet(CharSet.language2, False)
        ElseIf ActiveCharSet = CharSet.language2 Then
            LoadCharSet(CharSet.english, False)
        Else
            If DefaultCharSet = CharSet.english Then
                LoadCharSet(CharSet.language2, False)
            Else
                LoadCharSet(CharSet.english, False)
            End If
        End If
        Using bi As Image = BuildKeyboardImage()
            Using gr As Graphics = Me.CreateGraphics()
                gr.DrawImage(bi, 0, DisplayHeight - KeypadHeight)
            End Using
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Delegate types for the long-press repaint target and for the marshalled timer tick.
    ''' </summary>
    Friend Delegate Sub PaintGreenAndRed_D()
    Friend Delegate Sub SelectOptionDelegate()

End Class
