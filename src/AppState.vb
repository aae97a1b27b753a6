' Holds the application's shared state in module-level fields, together with the helpers that act
' on it: theme lookups, message dialogs, contact lookups, keypad captions, screen layout, button
' painting, XML loading, and SMS and call monitoring. CheckScreenAndLayout has to run first,
' because it sizes the keypad and then calls InitializeFormats, which fills the colour table,
' pens, fonts and key captions that the painting helpers read. Dialogs go through
' ShowMessageDialog, which fills title and body from MessageTexts and keeps a RoutMessage callback
' in PendingCallback for the chosen HjResult. Incoming SMS, incoming calls and missed calls reach
' handlers that SetMessageInterception, SetCallMonitoring and SetMissedCallMonitoring attach and
' detach, and the sender details pass to the reply code through the Sender fields. The colour,
' brush and pen lookups switch on IsDayMode between a day and a night variant.
Imports System.Xml
Imports Microsoft.WindowsMobile.PocketOutlook
Imports Microsoft.WindowsMobile.PocketOutlook.MessageInterception
Imports Microsoft.WindowsMobile.Status

Module AppState

    Friend AppVersion As String = "Ver 3.1"
    Friend PlaceholderText As String = String.Empty
    ''' <summary>
    ''' Clock timer period in milliseconds. ResetToClock hands it to SetTimerState, and
    ''' AnswerIncomingSms_A uses it as both due time and repeat period when it has to create
    ''' ClockTimer2.
    ''' </summary>
    Friend TimerPeriod As Integer = 2000
    Friend IsMessageShown As Boolean
    ''' <summary>
    ''' Created and released by SetMessageInterception. Its MessageReceived event is wired there
    ''' with AddHandler, not with a Handles clause.
    ''' </summary>
    Friend WithEvents MessageInterceptor As Microsoft.WindowsMobile.PocketOutlook.MessageInterception.MessageInterceptor
    ''' <summary>
    ''' Callback for ClockTimer2. AnswerIncomingSms_A passes it when it creates that timer, so it
    ''' must already be assigned by then.
    ''' </summary>
    Friend ClockTick As System.Threading.TimerCallback
    Friend ClockTimer2 As System.Threading.Timer
    Friend IsTimerActive As Boolean
    Friend KeyCharCount As Integer
    Friend LastKeyChar As Char
    Friend NightLogoImage As Image, DayLogoImage As Image, AboutLogoImage As Image
    ''' <summary>
    ''' Records which timer mode is running. AnswerIncomingSms_A sets it back to ClockTimer after an
    ''' SMS dialog is answered.
    ''' </summary>
    Friend CurrentTimerAction As TimerAction

    ''' <summary>
    ''' Starts and ends with a backslash, so each path below is just the resource folder, this
    ''' folder and a file name joined together.
    ''' </summary>
    Friend XmlDataFolder As String = "\O3Touch\XmlData\"
    Friend EulaFilePath As String = My.Resources.ProgramFilesFolderPath & XmlDataFolder & "o3TouchEULA.txt"
    Friend ConfigFilePath As String = My.Resources.ProgramFilesFolderPath & XmlDataFolder & "o3Xconfig.xml"
    Friend FastDialFilePath As String = My.Resources.ProgramFilesFolderPath & XmlDataFolder & "o3FastDial.xml"
    Friend SpecialSignsFilePath As String = My.Resources.ProgramFilesFolderPath & XmlDataFolder & "o3SpSing.xml"
    Friend Language2FilePath As String = My.Resources.ProgramFilesFolderPath & XmlDataFolder & "o3len2.xml"
    Friend MessagesFilePath As String = My.Resources.ProgramFilesFolderPath & XmlDataFolder & "o3Messages.xml"

    ''' <summary>
    ''' Both formats are built in InitializeFormats and stay Nothing until CheckScreenAndLayout has
    ''' accepted the screen.
    ''' </summary>
    Friend CenterStringFormat As StringFormat
    Friend CenterBothStringFormat As StringFormat

#Region "Fonts"
    ''' <summary>
    ''' Point sizes read once by InitializeGraphics to build DefaultFont, freeTextFont and
    ''' TopLineFont. Changing them later has no effect until those fonts are rebuilt.
    ''' </summary>
    Friend KeyBoardFontSize As Byte = 13
    Friend TextFontSize As Byte = 14
    Friend TopLineFontSize As Byte = 16
    Friend DefaultFont As Font
    Friend freeTextFont As Font
    Friend TopLineFont As Font
    ''' <summary>
    ''' Fixed Arial fonts, created when the module is first used and shared by all painting code for
    ''' the life of the program.
    ''' </summary>
    Friend Arial7Regular As New Font("Arial", 7, FontStyle.Regular)
    Friend Arial9RegularSmall As New Font("Arial", 9, FontStyle.Regular)
    Friend Arial9Regular As New Font("Arial", 9, FontStyle.Regular)
    Friend Font_9b As New Font("Arial", 9, FontStyle.Bold)
    Friend Arial10Regular As New Font("Arial", 10, FontStyle.Regular)
    Friend Font_10b As New Font("Arial", 10, FontStyle.Bold)
    Friend Arial11Regular As New Font("Arial", 11, FontStyle.Regular)
    Friend Font_11b As New Font("Arial", 11, FontStyle.Bold)
    Friend Arial12Regular As New Font("Arial", 12, FontStyle.Regular)
    Friend Font_12b As New Font("Arial", 12, FontStyle.Bold)
    Friend Arial13Regular As New Font("Arial", 13, FontStyle.Regular)
    Friend Font_13b As New Font("Arial", 13, FontStyle.Bold)
    Friend Font_14b As New Font("Arial", 14, FontStyle.Bold)
    Friend Arial14Regular As New Font("Arial", 14, FontStyle.Regular)
    Friend Font_15b As New Font("Arial", 16, FontStyle.Bold)
    Friend Arial16Regular As New Font("Arial", 16, FontStyle.Regular)
    Friend Font_16b As New Font("Arial", 16, FontStyle.Bold)
    Friend Arial46Regular As New Font("Arial", 46, FontStyle.Regular)
    Friend Font_17b As New Font("Arial", 17, FontStyle.Bold)
    Friend Font_18b As New Font("Arial", 18, FontStyle.Bold)

    ''' <summary>
    ''' Seven brushes per theme, looked up by BrushesColor value through GetThemeBrush. The order of
    ''' each array must therefore match the enum values 0 to 6, and the two brushes at one index are
    ''' the day and night form of the same role.
    ''' </summary>
    Private DayBrushes() As SolidBrush = {New SolidBrush(Color.Black), New SolidBrush(Color.White), New SolidBrush(Color.DarkRed), New SolidBrush(Color.DarkGreen), New SolidBrush(Color.DimGray), New SolidBrush(Color.FromArgb(12, 12, 35)), New SolidBrush(Color.RosyBrown)}
    Private NightBrushes() As SolidBrush = {New SolidBrush(Color.White), New SolidBrush(Color.Black), New SolidBrush(Color.Wheat), New SolidBrush(Color.LightGreen), New SolidBrush(Color.LightGray), New SolidBrush(Color.WhiteSmoke), New SolidBrush(Color.RosyBrown)}

    ''' <summary>
    ''' Each name gives the day colour and then the night colour found at that index in DayBrushes
    ''' and NightBrushes.
    ''' </summary>
    Public Enum BrushesColor As Integer
        Black_White = 0
        White_Black = 1
        DarkRed_Yellow = 2
        DarkGreen_LightGreen = 3
        DarkGray_LightGray = 4
        DarkBlue_LightSteelBlue = 5
        RosyBrown = 6
    End Enum
#End Region

    Friend IsFullScreen As Boolean = True
    Friend DefaultDpi As Integer = 72
    Friend ButtonSizes(1) As Integer
    Friend OrangeRedBrush As New SolidBrush(Color.OrangeRed)
    Friend GrayBrush As New SolidBrush(Color.Gray)
    Friend GreenBrush As New SolidBrush(Color.Green)
    Friend CreamBrush As New SolidBrush(Color.FromArgb(250, 240, 200))
    Friend BrownBrush As New SolidBrush(Color.FromArgb(65, 35, 14))
    ''' <summary>
    ''' Seven labels, indices 0 to 6.
    ''' </summary>
    Friend ButtonLabels(6) As String
    ''' <summary>
    ''' Returned by GetAccentBrush according to IsDayMode. This module only reads them.
    ''' </summary>
    Friend DayAccentBrush As SolidBrush
    Friend NightAccentBrush As SolidBrush
    ''' <summary>
    ''' Pens A, B and C for each theme, created in InitializeColors and handed out by GetPen.
    ''' CreateButtonImage frames every button with pen C.
    ''' </summary>
    Friend pen_dayA As Pen
    Friend pen_NightA As Pen
    Friend pen_dayB As Pen
    Friend pen_NightB As Pen
    Friend pen_dayC As Pen
    Friend pen_NightC As Pen
    ''' <summary>
    ''' Thirty rows, one per AppColor value; column 0 is the day colour and column 1 the night
    ''' colour. InitializeColors fills it, and GetAppColor and CreateButtonImage read it.
    ''' </summary>
    Friend AppColors(29, 1) As Color
    ''' <summary>
    ''' Theme switch read by every Get lookup below and by CreateButtonImage.
    ''' </summary>
    Friend IsDayMode As Boolean
    ''' <summary>
    ''' Set by StartCall to the number and name that were just dialled.
    ''' </summary>
    Friend DialNumber As String
    Friend DialName As String
    Friend CopiedName As String
    Friend CopiedMobile As String
    Friend CopiedWork As String
    ''' <summary>
    ''' Digits typed for the contact search. ResetSearchResults empties it, and ContainsSearchNumber
    ''' matches phone numbers against it.
    ''' </summary>
    Friend SearchNumber As String = String.Empty
    ''' <summary>
    ''' Saved search and key set that ResetToClock restores into SearchNumber and the keypad.
    ''' </summary>
    Friend PreviousSearchNumber As String
    Friend PreviousCharSet As CharSet = CharSet.english
    ''' <summary>
    ''' Search counters, zeroed by ResetSearchResults together with the rebuilt ContactIndexMap.
    ''' </summary>
    Friend SearchResultIndex As Integer
    Friend HasSearchResults As Boolean
    Friend CurrentResultIndex As Integer
    Friend IsSelectingContactForNumber As Boolean
    Friend IsNumberFromKeypad As Boolean
    Friend NumberToAdd As String
    Friend RandomGenerator As New Random()
    Friend HoldLevel As Integer
    Friend MaxHoldLevel As Integer
    Friend EmailAccount As String = String.Empty
    Friend IsToShowBigLetter As Boolean = True
    Friend LookForPhone As Boolean
    Friend IsToBeep As Boolean = True
    Friend IsUseAppBeep As Boolean = True
    Friend IsLen2LeftToRight As Boolean
    Friend SendSmsDirectly As Boolean
    Friend AskToAddPhone As Boolean = True
    Friend ReplaceLastLetters As Boolean = True
    Friend IsSameKeyPressed As Boolean = True
    Friend BeepLevel As Byte = 1
    Friend IsStartHide As Boolean
    Friend UseMessageForm As Boolean
    Friend ShowIncomingCallMessage As Boolean
    Friend ConfirmSendAndDial As Boolean
    Friend IsTouchMode As Boolean = True
    ''' <summary>
    ''' Touch interval in milliseconds. LongTouchInterval derives the long-touch value from it.
    ''' </summary>
    Friend TouchInterval As Integer = 300
    ''' <summary>
    ''' Period in milliseconds that StartTimerForScreen gives to both cell timer modes.
    ''' </summary>
    Friend CellTimerPeriod As Integer = 450
    ''' <summary>
    ''' Key set loaded by InitializeFormats at start-up and again by RestoreMainScreen.
    ''' </summary>
    Friend DefaultCharSet As CharSet = CharSet.english
    Friend FontTypeName As String = "Arial"
    Friend FontTypeStyle As FontStyle = FontStyle.Regular
    Friend EditAutoReplySms As Boolean
    ''' <summary>
    ''' Caption text for the first press of key 10 in dialling mode. LoadCharSet shows "_ +" when it
    ''' is empty.
    ''' </summary>
    Friend FirstClickOn0 As String = "0"
    Friend IsSearchMode As Boolean
    Friend ShowIncomingSmsMessage As Boolean
    Friend IsAutoSmsToMissedCall As Boolean = True
    Friend IsContain As Boolean
    Friend ClockShift As Integer
    Friend Is3d As Boolean

#Region "Process Running"
    Friend ProcessDisplayName As String = "Messaging"
    Friend ProcessName As String = "tmail.exe"
    Friend ProcessArgs As String = "-service ""SMS"""
#End Region

    ''' <summary>
    ''' Set at the start of each LoadCharSet call. The caption of key 10 is then chosen from it.
    ''' </summary>
    Friend ActiveCharSet As CharSet = CharSet.english
    Friend LastKeyPressType As KeyPressType
    Friend KeyCharIndex As Integer
    Friend PressedKeyIndex As Integer
    ''' <summary>
    ''' Two columns per message number: column 0 is the title, and column 1 is the body, which may
    ''' hold the ?x1 and ?x2 placeholders that BuildMessageTexts fills in.
    ''' </summary>
    Friend MessageTexts(,) As String
    ''' <summary>
    ''' Thirty entries, indices 0 to 29.
    ''' </summary>
    Friend RecentNumbers(29) As String
    ''' <summary>
    ''' Rebuilt by ResetSearchResults with one row per contact and two columns.
    ''' </summary>
    Friend ContactIndexMap(,) As Integer
    ''' <summary>
    ''' Searched front to back by the Find helpers. An Id of 0 is their not-found value:
    ''' FindContactIdByPhone returns it and FindContactIndex rejects it.
    ''' </summary>
    Friend Contacts As List(Of StructureContact)
    Friend ClickSound As Byte() = My.Resources.s1
    Friend KeypadSound As Byte() = My.Resources.s0
    Friend ByteChunks As List(Of Byte())
    ''' <summary>
    ''' One Char array per key, rebuilt by LoadCharSet from KeyLabels in the same order.
    ''' </summary>
    Friend KeyLabelChars As New List(Of Char())
    ''' <summary>
    ''' Twelve key captions, which CheckScreenAndLayout lays out three per row. Keys 0 to 8 hold the
    ''' character groups, 9 is clear, 10 is the zero key and 11 is star or space.
    ''' </summary>
    Friend KeyLabels(11) As String
    Friend WordSeparators() As Char = {" "c, ","c, "."c, "?"c, ControlChars.Cr, ControlChars.Lf, "!"c}
    Friend CharGrid(,) As Char
    ''' <summary>
    ''' Eight captions each. LoadCharSet copies them into keys 1 to 8 when language2 or spChars is
    ''' loaded.
    ''' </summary>
    Friend Language2Labels(7) As String
    Friend SpecialCharLabels(7) As String
    ''' <summary>
    ''' Entry 0 is the missed-call reply used by OnMissedCall, where ?$? marks the place for the
    ''' caller's first name.
    ''' </summary>
    Friend SmsTemplates() As String
    Friend KeyRectangles(11) As Rectangle
    ''' <summary>
    ''' Five named areas of the upper screen, set by CheckScreenAndLayout in MainRectangleName
    ''' order.
    ''' </summary>
    Friend ButtonRectangles(4) As StructureRectangle
    Friend HitRectangles() As StructureRectangle
    ''' <summary>
    ''' An 80 by 80 area, scaled by ScaleFactor and centred horizontally under the top line.
    ''' TextBounds starts as a copy of it.
    ''' </summary>
    Friend ScreenBounds As Rectangle
    Friend TextBounds As RectangleF
    ''' <summary>
    ''' Starting values only. CheckScreenAndLayout replaces them with the short screen side and the
    ''' longer working-area side.
    ''' </summary>
    Friend DisplayWidth As Integer = 240
    Friend DisplayHeight As Integer = 294
    Friend IsOfflineMode As Boolean
    ''' <summary>
    ''' Set by CheckScreenAndLayout to 1 on 240-pixel screens and 2 on 480-pixel screens. Pixel
    ''' offsets in drawing and layout are multiplied by it.
    ''' </summary>
    Friend ScaleFactor As Integer = 1
    Friend IsNumberAdded As Boolean
    Friend KeypadHeight As Integer
    Friend ButtonStyle As Integer
    ''' <summary>
    ''' Callback stored by ShowMessage. Each new dialog replaces the one stored before it.
    ''' </summary>
    Friend PendingCallback As RoutMessage
    ''' <summary>
    ''' Used by StartCall to place every call.
    ''' </summary>
    Friend Phone As New Microsoft.WindowsMobile.Telephony.Phone()
    Friend SignalState As SystemState
    Friend IncomingCallState As SystemState
    Friend MissedCallState As SystemState
    Friend IsWaitingReply As Boolean
    Friend IsMessageQueued As Boolean

#Region "Imgae"
    ''' <summary>
    ''' Colours and polygon corners written on every CreateButtonImage call. The arrays are reused
    ''' rather than reallocated, so each call overwrites the coordinates of the one before.
    ''' </summary>
    Friend MainColor As Color
    Friend leftColor As Color
    Friend TopColor As Color
    Friend RightColor As Color
    Friend BottomShadeColor As Color
    ''' <summary>
    ''' Four corners per bevel. Entries that CreateButtonImage never assigns keep their 0 start
    ''' value, which puts those corners on the bitmap's left or top edge.
    ''' </summary>
    Friend LeftPoints() As Point = {New Point(0, 0), New Point(0, 0), New Point(0, 0), New Point(0, 0)}
    Friend TopPoints() As Point = {New Point(0, 0), New Point(0, 0), New Point(0, 0), New Point(0, 0)}
    Friend RightPoints() As Point = {New Point(0, 0), New Point(0, 0), New Point(0, 0), New Point(0, 0)}
    Friend BottomPoints() As Point = {New Point(0, 0), New Point(0, 0), New Point(0, 0), New Point(0, 0)}
#End Region

    ''' <summary>
    ''' Sender details filled by OnMessageReceived and read later, when the user answers, by
    ''' AnswerIncomingSms_A, AnswerIncomingSms_B and SendReplySms.
    ''' </summary>
    Friend SenderFirstName As String
    Friend SenderDisplayName As String = String.Empty
    Friend SenderAddress As String = String.Empty
    Friend SenderPhoneNumber As String = String.Empty
    ''' <summary>
    ''' Set by OnMessageReceived and cleared by both answer handlers.
    ''' </summary>
    Friend IsMessageReceiving As Boolean

    ''' <summary>
    ''' Returns the shared brush at the enum index from the current theme's array. The same object
    ''' is handed to every caller, so callers must not dispose it.
    ''' </summary>
    Function GetThemeBrush(ByVal Color As BrushesColor) As SolidBrush
        If IsDayMode Then Return DayBrushes(Color) Else Return NightBrushes(Color)
    End Function

    ''' <summary>
    ''' Reads column 0 of AppColors in day mode and column 1 at night. Before InitializeColors runs,
    ''' every entry is the default empty Color.
    ''' </summary>
    Function GetAppColor(ByVal Color As AppColor) As Color
        If IsDayMode Then Return AppColors(Color, 0) Else Return AppColors(Color, 1)
    End Function

    Function GetAccentBrush() As SolidBrush
        If IsDayMode Then Return DayAccentBrush Else Return NightAccentBrush
    End Function

    ''' <summary>
    ''' Pen types 1, 2 and 3 map to pens A, B and C of the current theme, and any other value falls
    ''' back to A. All six pens are Nothing until InitializeColors has run.
    ''' </summary>
    Function GetPen(ByVal PenType As Integer) As Pen
        If IsDayMode Then
            If PenType = 1 Then Return pen_dayA
            If PenType = 2 Then Return pen_dayB
            If PenType = 3 Then Return pen_dayC
            Return pen_dayA
        Else
            If PenType = 1 Then Return pen_NightA
            If PenType = 2 Then Return pen_NightB
            If PenType = 3 Then Return pen_NightC
            Return pen_NightA
        End If
    End Function

    ''' <summary>
    ''' 50 milliseconds above TouchInterval, so 350 with the default of 300.
    ''' </summary>
    Friend ReadOnly Property LongTouchInterval() As Integer
        Get
            Return TouchInterval + 50
        End Get
    End Property

    ''' <summary>
    ''' Records the name and number before dialling, then passes the number to Phone.Talk. It
    ''' returns True whenever Talk returns without throwing.
    ''' </summary>
    Friend Function StartCall(ByVal number As String, ByVal name As String) As Boolean
        DialName = name
        DialNumber = number
        Phone.Talk(number)
        Return True
    End Function

    Friend Sub ResetToClock()
        ' Restores the previous search and keypad, switches the timer back to the clock and
        ' discards any open SMS panel.
        SearchNumber = PreviousSearchNumber
        ' Passing False selects the dialling captions for keys 0, 10 and 11.
        LoadCharSet(PreviousCharSet, False)
        MainForm.SetTimerState(TimerAction.ClockTimer, TimerPeriod, 0, True)
        ' Disposing takes the panel off the form, and clearing the field lets later code test
        ' whether a panel is open.
        If My.Forms.MainForm.SmsPanelView IsNot Nothing Then
            My.Forms.MainForm.SmsPanelView.Dispose()
            My.Forms.MainForm.SmsPanelView = Nothing
        End If
    End Sub

    Friend Sub ResetSearchResults()
        ' One row per contact and two columns. With an empty contact list the first dimension has
        ' length 0. Contacts must not be Nothing here.
        ContactIndexMap = New Integer(Contacts.Count - 1, 1) {}
        SearchResultIndex = 0
        SearchNumber = String.Empty
        HasSearchResults = False
        CurrentResultIndex = 0
    End Sub

    Friend Sub StartTimerForScreen(ByVal fromScreen As screensname)
        ' Both branches use the same CellTimerPeriod. Only the TimerAction differs: CellTimer for
        ' the main menu and TextBoxCellMode for every other screen.
        If fromScreen = screensname.MaianMenu Then
            IsTimerActive = True
            MainForm.SetTimerState(TimerAction.CellTimer, CellTimerPeriod, 0, False)
        Else
            IsTimerActive = True
            MainForm.SetTimerState(TimerAction.TextBoxCellMode, CellTimerPeriod, 0, False)
        End If
    End Sub

    Public Sub SetResultOk(ByVal K As HjResult)
        K = HjResult.Ok
    End Sub

    Private Sub ShowMessage(ByVal NextSub As RoutMessage, ByVal MessageTexts() As String, ByVal btnsOptions() As HjResult)
        Dim i As Integer
        ' Counts down because disposing a control removes it from Controls; counting up would skip
        ' the control that moves into the freed index. Every earlier message box is removed, so
        ' only the one added below remains.
        For i = My.Forms.MainForm.Controls.Count - 1 To 0 Step -1
            If My.Forms.MainForm.Controls(i).ToString() = "O3Touch.Hj_Message" AndAlso My.Forms.MainForm.Controls(i) IsNot Nothing Then
                My.Forms.MainForm.Controls(i).Dispose()
            End If
        Next
        PendingCallback = NextSub
        My.Forms.MainForm.MessageView = New Hj_Message(MessageTexts, btnsOptions)
        With My.Forms.MainForm.MessageView
            ' The new box sits at the form's top-left corner and is brought in front of the other
            ' controls.
            .Location = New Point(0, 0)
        End With
        My.Forms.MainForm.Controls.Add(My.Forms.MainForm.MessageView)
        My.Forms.MainForm.MessageView.BringToFront()
    End Sub

    ''' <summary>
    ''' Builds the pair {title, body}. The body is filled only when Text1 is non-empty; otherwise
    ''' the dialog gets an empty body even if text2 is given. Example: body "Call ?x1 at ?x2" with
    ''' "Ann" and "home" gives "Call Ann at home".
    ''' </summary>
    Private Function BuildMessageTexts(ByVal MessageNumber As Byte, ByVal Text1 As String, ByVal text2 As String) As String()
        Dim texts() As String = {MessageTexts(MessageNumber, 0), String.Empty}
        If Text1 <> String.Empty Then
            texts(1) = MessageTexts(MessageNumber, 1).Replace("?x1", Text1)
        End If
        If text2 <> String.Empty Then
            texts(1) = texts(1).Replace("?x2", text2)
        End If
        Return texts
    End Function

    ''' <summary>
    ''' Like the three-argument overload, but also removes any ?x2 placeholder. Example: body "Saved
    ''' ?x1?x2" with "Ann" gives "Saved Ann".
    ''' </summary>
    Private Function BuildMessageTexts(ByVal MessageNumber As Byte, ByVal Text1 As String) As String()
        Dim texts() As String = {MessageTexts(MessageNumber, 0), String.Empty}
        If Text1 <> String.Empty Then
            texts(1) = MessageTexts(MessageNumber, 1).Replace("?x1", Text1).Replace("?x2", "")
        End If
        Return texts
    End Function

    Private Function BuildMessageTexts(ByVal MessageNumber As Byte) As String()
        ' Title and body are returned unchanged, with any placeholders still in them.
        Dim texts() As String = {MessageTexts(MessageNumber, 0), MessageTexts(MessageNumber, 1)}
        Return texts
    End Function

    ''' <summary>
    ''' The overloads differ only in how many HjResult buttons, one to five, come before the insert
    ''' texts, and each packs them in that order. For example, SendSms2 passes one Close button and
    ''' two texts, so message 0's body gets its ?x1 and ?x2 replaced.
    ''' </summary>
    Public Sub ShowMessageDialog(ByVal NextSub As RoutMessage, ByVal MessageNumber As Byte, ByVal btn1 As HjResult, ByVal btn2 As HjResult, ByVal btn3 As HjResult, ByVal btn4 As HjResult, ByVal btn5 As HjResult, ByVal InsertText1 As String)
        Dim buttons() As HjResult = {btn1, btn2, btn3, btn4, btn5}
        ShowMessage(NextSub, BuildMessageTexts(MessageNumber, InsertText1), buttons)
    End Sub

    Public Sub ShowMessageDialog(ByVal NextSub As RoutMessage, ByVal MessageNumber As Byte, ByVal btn1 As HjResult, ByVal btn2 As HjResult, ByVal btn3 As HjResult, ByVal btn4 As HjResult, ByVal InsertText1 As String)
        Dim buttons() As HjResult = {btn1, btn2, btn3, btn4}
        ShowMessage(NextSub, BuildMessageTexts(MessageNumber, InsertText1), buttons)
    End Sub

    Public Sub ShowMessageDialog(ByVal NextSub As RoutMessage, ByVal MessageNumber As Byte, ByVal btn1 As HjResult, ByVal btn2 As HjResult, ByVal btn3 As HjResult, ByVal InsertText1 As String)
        Dim buttons() As HjResult = {btn1, btn2, btn3}
        ShowMessage(NextSub, BuildMessageTexts(MessageNumber, InsertText1), buttons)
    End Sub

    Public Sub ShowMessageDialog(ByVal NextSub As RoutMessage, ByVal MessageNumber As Byte, ByVal btn1 As HjResult, ByVal btn2 As HjResult, ByVal InsertText1 As String, ByVal InsertText2 As String)
        Dim buttons() As HjResult = {btn1, btn2}
        ShowMessage(NextSub, BuildMessageTexts(MessageNumber, InsertText1, InsertText2), buttons)
    End Sub

    Public Sub ShowMessageDialog(ByVal NextSub As RoutMessage, ByVal MessageNumber As Byte, ByVal btn1 As HjResult, ByVal InsertText1 As String, ByVal InsertText2 As String)
        Dim buttons() As HjResult = {btn1}
        ShowMessage(NextSub, BuildMessageTexts(MessageNumber, InsertText1, InsertText2), buttons)
    End Sub

    Public Sub ShowMessageDialog(ByVal NextSub As RoutMessage, ByVal MessageNumber As Byte, ByVal btn1 As HjResult, ByVal btn2 As HjResult, ByVal InsertText1 As String)
        Dim buttons() As HjResult = {btn1, btn2}
        ShowMessage(NextSub, BuildMessageTexts(MessageNumber, InsertText1), buttons)
    End Sub

    Public Sub ShowMessageDialog(ByVal NextSub As RoutMessage, ByVal MessageNumber As Byte, ByVal btn1 As HjResult, ByVal InsertText1 As String)
        Dim buttons() As HjResult = {btn1}
        ShowMessage(NextSub, BuildMessageTexts(MessageNumber, InsertText1), buttons)
    End Sub

    Public Sub ShowMessageDialog(ByVal NextSub As RoutMessage, ByVal MessageNumber As Byte, ByVal btn1 As HjResult)
        Dim buttons() As HjResult = {btn1}
        ShowMessage(NextSub, BuildMessageTexts(MessageNumber), buttons)
    End Sub

    ''' <summary>
    ''' Numbers longer than 8 characters are cut to their last 9, so a number with a country prefix
    ''' can still match a stored local form. Example: "+15551234567" becomes "551234567". Returns
    ''' the Id of the first contact whose Mobile, Work or Home contains that text, checked in that
    ''' order, or 0 if none does.
    ''' </summary>
    Friend Function FindContactIdByPhone(ByVal phoneNumber As String) As Integer
        Dim searchText As String
        If phoneNumber.Length > 8 Then
            searchText = phoneNumber.Substring(phoneNumber.Length - 9)
        Else
            searchText = phoneNumber
        End If
        For Each contact As StructureContact In Contacts
            If contact.Mobile.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return contact.Id
            If contact.Work.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return contact.Id
            If contact.Home.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) <> -1 Then Return contact.Id
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Linear search by Id. When no contact matches it returns Nothing, and CallContact then tests
    ''' the result's Id against 0.
    ''' </summary>
    Friend Function FindContactById(ByVal ContactIntId As Integer) As StructureContact
        For Each contact As StructureContact In Contacts
            If contact.Id = ContactIntId Then Return contact
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when no contact has the Id.
    ''' </summary>
    Friend Function GetContactFullName(ByVal ContactIntId As Integer) As String
        For Each contact As StructureContact In Contacts
            If contact.Id = ContactIntId Then Return contact.FullName
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives the position in the Contacts list, which differs from the Id. Id 0, or an Id not in
    ''' the list, gives -1.
    ''' </summary>
    Friend Function FindContactIndex(ByVal ContactIntId As Integer) As Integer
        If ContactIntId <> 0 AndAlso ContactIntId <> 0 Then
            For i As Integer = 0 To Contacts.Count - 1
                If Contacts(i).Id = ContactIntId Then Return i
            Next
        End If
        Return -1
    End Function

    Friend Sub ShowWaitMessage(ByVal sender As Control, ByVal TextColor As Color)
        ' Draws straight onto the control's surface without invalidating it, so the text stays
        ' only until the control next repaints. The Graphics, font and brush are created for this
        ' call and disposed here.
        Using g As Graphics = sender.CreateGraphics()
            Using waitFont As New Font("Arial", 32, FontStyle.Bold)
                Using textBrush As New SolidBrush(TextColor)
                    g.DrawString("Wait", waitFont, textBrush, 20, 70)
                End Using
            End Using
        End Using
    End Sub

    Friend Function CreateButtonImage(ByVal r As Rectangle, ByVal MainbuttonColor As AppColor, ByVal ofs As Integer) As Image
        Dim height As Integer = r.Height
        Dim bmp As Bitmap
        Dim width As Integer = r.Width
        bmp = New Bitmap(width, height)
        ' Flat path: fills with the AppColor's theme colour unless ButtonStyle 1 to 3 replaces it
        ' with a fixed colour, draws a frame with pen C, and returns before any bevel code runs.
        If Not Is3d Then
            Using fillBrush As New SolidBrush(GetAppColor(MainbuttonColor))
                If ButtonStyle = 1 Then
                    fillBrush.Color = Color.DarkSeaGreen
                ElseIf ButtonStyle = 2 Then
                    fillBrush.Color = Color.Tomato
                ElseIf ButtonStyle = 3 Then
                    fillBrush.Color = Color.DarkRed
                End If
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.FillRectangle(fillBrush, 0, 0, width, height)
                    g.DrawRectangle(GetPen(3), 0, 0, width, height)
                    ' Returning inside the Using blocks still disposes the Graphics and brush. The
                    ' bitmap itself goes to the caller, who owns it.
                    Return bmp
                End Using
            End Using
        End If

        ' ofs is the bevel width. Style 0 scales the caller's value, while styles 1, 2 and 3
        ' replace it with 4, 3 and 2 times ScaleFactor. With any other ButtonStyle, colorParts
        ' stays 0 and the clamp below lifts it to 25.
        ofs = ofs * ScaleFactor
        Dim colorParts(2) As Byte
        If ButtonStyle = 0 Then
            If IsDayMode Then
                colorParts(0) = AppColors(MainbuttonColor, 0).R
                colorParts(1) = AppColors(MainbuttonColor, 0).G
                colorParts(2) = AppColors(MainbuttonColor, 0).B
            Else
                colorParts(0) = AppColors(MainbuttonColor, 1).R
                colorParts(1) = AppColors(MainbuttonColor, 1).G
                colorParts(2) = AppColors(MainbuttonColor, 1).B
            End If
        ElseIf ButtonStyle = 1 Then
            ofs = 4 * ScaleFactor
            If IsDayMode Then
                colorParts(0) = 95
                colorParts(1) = 95
                colorParts(2) = 230
            Else
                colorParts(0) = 40
                colorParts(1) = 40
                colorParts(2) = 155
            End If
        ElseIf ButtonStyle = 2 Then
            ofs = 3 * ScaleFactor
            If IsDayMode Then
                colorParts(0) = Color.Tomato.R
                colorParts(1) = Color.Tomato.G
                colorParts(2) = Color.Tomato.B
            Else
                colorParts(0) = Color.Tomato.R
                colorParts(1) = Color.Tomato.G
                colorParts(2) = Color.Tomato.B
            End If
        ElseIf ButtonStyle = 3 Then
            ofs = 2 * ScaleFactor
            If IsDayMode Then
                colorParts(0) = Color.Red.R
                colorParts(1) = Color.Red.G
                colorParts(2) = Color.Red.B
            Else
                colorParts(0) = Color.Red.R
                colorParts(1) = Color.Red.G
                colorParts(2) = Color.Red.B
            End If
        End If

        ' The 25 to 230 clamp keeps the shades below, up to 25 above or below the base, inside 0
        ' to 255, so FromArgb cannot throw. Example: a red of 240 becomes 230, giving a top shade
        ' of 255; a red of 10 becomes 25, giving a bottom shade of 0.
        If colorParts(0) < 25 Then colorParts(0) = 25
        If colorParts(1) < 25 Then colorParts(1) = 25
        If colorParts(2) < 25 Then colorParts(2) = 25
        If colorParts(0) > 230 Then colorParts(0) = 230
        If colorParts(1) > 230 Then colorParts(1) = 230
        If colorParts(2) > 230 Then colorParts(2) = 230

        MainColor = Color.FromArgb(colorParts(0), colorParts(1), colorParts(2))
        ' The left and top bevels are lighter (+18, +25) and the right and bottom bevels darker
        ' (-18, -25), which gives a raised look.
        leftColor = Color.FromArgb(colorParts(0) + 18, colorParts(1) + 18, colorParts(2) + 18)
        TopColor = Color.FromArgb(colorParts(0) + 25, colorParts(1) + 25, colorParts(2) + 25)
        RightColor = Color.FromArgb(colorParts(0) - 18, colorParts(1) - 18, colorParts(2) - 18)
        BottomShadeColor = Color.FromArgb(colorParts(0) - 25, colorParts(1) - 25, colorParts(2) - 25)

        ' Trace for width 80, height 60, ofs 4: left (0,0)(4,4)(4,56)(0,60); top
        ' (0,0)(80,0)(76,4)(4,4); right (80,0)(80,60)(76,56)(76,4); bottom
        ' (0,60)(4,56)(76,56)(80,60). The centre fill below then covers (4,4) with size 72 by 52.
        LeftPoints(1).X = ofs
        LeftPoints(1).Y = ofs
        LeftPoints(2).X = ofs
        LeftPoints(2).Y = height - ofs
        LeftPoints(3).Y = height

        TopPoints(1).X = width
        TopPoints(2).X = width - ofs
        TopPoints(2).Y = ofs
        TopPoints(3).X = ofs
        TopPoints(3).Y = ofs

        RightPoints(0).X = width
        RightPoints(1).X = width
        RightPoints(1).Y = height
        RightPoints(2).X = width - ofs
        RightPoints(2).Y = height - ofs
        RightPoints(3).X = width - ofs
        RightPoints(3).Y = ofs

        BottomPoints(0).Y = height
        BottomPoints(1).X = ofs
        BottomPoints(1).Y = height - ofs
        BottomPoints(2).X = width - ofs
        BottomPoints(2).Y = height - ofs
        BottomPoints(3).X = width
        BottomPoints(3).Y = height

        ' The centre is filled first, then the four bevels, then the frame with the theme's pen C.
        ' Using disposes the Graphics and all five brushes; the bitmap is returned.
        Using g As Graphics = Graphics.FromImage(bmp), mainBrush As New SolidBrush(MainColor), leftBrush As New SolidBrush(leftColor), topBrush As New SolidBrush(TopColor), rightBrush As New SolidBrush(RightColor), bottomBrush As New SolidBrush(BottomShadeColor)
            g.FillRectangle(mainBrush, ofs, ofs, width - 2 * ofs, height - 2 * ofs)
            g.FillPolygon(leftBrush, LeftPoints)
            g.FillPolygon(topBrush, TopPoints)
            g.FillPolygon(rightBrush, RightPoints)
            g.FillPolygon(bottomBrush, BottomPoints)
            If IsDayMode Then
                g.DrawRectangle(pen_dayC, 0, 0, width, height)
            Else
                g.DrawRectangle(pen_NightC, 0, 0, width, height)
            End If
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' When isFromPath is True, path is a file path to load; when False, path is itself XML text to
    ''' parse. The result is loaded into XdOC in place.
    ''' </summary>
    Friend Function LoadXmlDocument(ByVal XdOC As XmlDocument, ByVal path As String, ByVal isFromPath As Boolean) As XmlErrors
        Try
            If isFromPath Then
                XdOC.Load(path)
            Else
                XdOC.LoadXml(path)
            End If
        Catch ex As XmlException
            Return XmlErrors.load_or_parse_error
        Catch ex As ArgumentNullException
            Return XmlErrors.Invalid_file_name
        Catch ex As ArgumentException
            Return XmlErrors.Invalid_file_name
        Catch ex As IO.PathTooLongException
            Return XmlErrors.Invalid_file_name
        Catch ex As IO.DirectoryNotFoundException
            Return XmlErrors.Directory_not_found
        Catch ex As IO.FileNotFoundException
            Return XmlErrors.File_not_found
        Catch ex As IO.IOException
            Return XmlErrors.Error_opening_file
        Catch ex As Security.SecurityException
            Return XmlErrors.Permission_error
        Catch ex As UnauthorizedAccessException
            Return XmlErrors.Unauthorized_action
        Catch ex As NotSupportedException
            Return XmlErrors.Invalid_file_format
        Catch ex As Exception
            Throw
        End Try
        Return XmlErrors.ok
    End Function

    Friend Sub LoadCharSet(ByVal setToLoad As CharSet, ByVal isForText As Boolean)
        ' ActiveCharSet is set before the captions because key 10's caption is chosen from it
        ' further down.
        ActiveCharSet = setToLoad
        ' numbers and capitalEnglish leave key 0's caption set by an earlier call, capitalEnglish
        ' only for key 0, and CharSet.None matches no case, so keys 0 to 8 keep their earlier
        ' captions.
        Select Case setToLoad
            Case CharSet.english
                If isForText Then
                    KeyLabels(0) = ". , ? !"
                Else
                    KeyLabels(0) = "' . ,"
                End If
                KeyLabels(1) = "a b c"
                KeyLabels(2) = "d e f"
                KeyLabels(3) = "g h i"
                KeyLabels(4) = "j k l"
                KeyLabels(5) = "m n o"
                KeyLabels(6) = "p q r s"
                KeyLabels(7) = "t u v"
                KeyLabels(8) = "w x y z"
            Case CharSet.language2
                If isForText Then
                    KeyLabels(0) = ". , ? !"
                Else
                    KeyLabels(0) = "' . ,"
                End If
                KeyLabels(1) = Language2Labels(0)
                KeyLabels(2) = Language2Labels(1)
                KeyLabels(3) = Language2Labels(2)
                KeyLabels(4) = Language2Labels(3)
                KeyLabels(5) = Language2Labels(4)
                KeyLabels(6) = Language2Labels(5)
                KeyLabels(7) = Language2Labels(6)
                KeyLabels(8) = Language2Labels(7)
            Case CharSet.numbers
                KeyLabels(0) = "1"
                KeyLabels(1) = "2"
                KeyLabels(2) = "3"
                KeyLabels(3) = "4"
                KeyLabels(4) = "5"
                KeyLabels(5) = "6"
                KeyLabels(6) = "7"
                KeyLabels(7) = "8"
                KeyLabels(8) = "9"
            Case CharSet.spChars
                If isForText Then
                    KeyLabels(0) = ". , ? !"
                Else
                    KeyLabels(0) = "' . ,"
                End If
                KeyLabels(1) = SpecialCharLabels(0)
                KeyLabels(2) = SpecialCharLabels(1)
                KeyLabels(3) = SpecialCharLabels(2)
                KeyLabels(4) = SpecialCharLabels(3)
                KeyLabels(5) = SpecialCharLabels(4)
                KeyLabels(6) = SpecialCharLabels(5)
                KeyLabels(7) = SpecialCharLabels(6)
                KeyLabels(8) = SpecialCharLabels(7)
            Case CharSet.capitalEnglish
                KeyLabels(1) = "A B C"
                KeyLabels(2) = "D E F"
                KeyLabels(3) = "G H I"
                KeyLabels(4) = "J K L"
                KeyLabels(5) = "M N O"
                KeyLabels(6) = "P Q R S"
                KeyLabels(7) = "T U V"
                KeyLabels(8) = "W X Y Z"
        End Select
        ' Keys 9, 10 and 11 are set for every key set. Text mode uses "0 -" for numbers and "0 -
        ' @" otherwise, with key 11 as space and new line. Dialling mode uses "0 -" for numbers,
        ' otherwise FirstClickOn0 or "_", then "+", with key 11 as star.
        KeyLabels(9) = "Clear /" & vbCrLf & "Clear all"
        If isForText Then
            If ActiveCharSet = CharSet.numbers Then
                KeyLabels(10) = "0 -"
            Else
                KeyLabels(10) = "0 - @"
            End If
            KeyLabels(11) = "Space /" & vbCrLf & "New line"
        Else
            If ActiveCharSet = CharSet.numbers Then
                KeyLabels(10) = "0 -"
            ElseIf FirstClickOn0 = String.Empty Then
                KeyLabels(10) = "_ +"
            Else
                KeyLabels(10) = FirstClickOn0 & " +"
            End If
            KeyLabels(11) = "* *"
        End If

        ' Each caption is split on single spaces, and CChar takes the first character of each
        ' part. Example: "p q r s" gives p, q, r, s, while "Clear /" + CRLF + "Clear all" splits
        ' into "Clear", "/" + CRLF + "Clear" and "all", giving C, /, a.
        KeyLabelChars.Clear()
        Dim chars() As Char
        Dim parts() As String
        Dim j As Integer
        Dim starChars() As Char
        For keyIndex As Integer = 0 To 11
            parts = Split(KeyLabels(keyIndex), " ")
            chars = New Char(parts.Length - 1) {}
            For j = 0 To parts.Length - 1
                chars(j) = CChar(parts(j))
            Next
            KeyLabelChars.Add(chars)
        Next
        ' In text mode key 11's caption would split into S, /, l, so those characters are replaced
        ' by two stars.
        If isForText Then
            starChars = New Char() {"*"c, "*"c}
            KeyLabelChars(11) = starChars
        End If
    End Sub

    Friend Function IsPhoneNumber(ByVal TextString As String) As Boolean
        ' Nothing or empty gives False. One leading 0 or * is removed, then brackets, hyphens and
        ' spaces are stripped before IsNumeric decides. Example: "0(52) 123-4567" is tested as
        ' "521234567", which gives True.
        If TextString = Nothing OrElse TextString = String.Empty Then Return False
        If TextString.StartsWith("0", StringComparison.CurrentCultureIgnoreCase) Then
            TextString = TextString.Remove(0, 1)
        ElseIf TextString.StartsWith("*", StringComparison.CurrentCultureIgnoreCase) Then
            TextString = TextString.Remove(0, 1)
        End If
        Return IsNumeric(TextString.Replace("(", String.Empty).Replace(")", String.Empty).Replace("-", String.Empty).Replace(" ", String.Empty))
    End Function

    Friend Function ShrinkRectangle(ByVal r As Rectangle, ByVal topOffset As Integer, ByVal sideOffset As Integer) As Rectangle
        ' Insets both sides by sideOffset and top and bottom by topOffset, all scaled. Example
        ' with ScaleFactor 2: (0,0,80,40) with top 2 and side 3 becomes (6,4,68,32).
        Return New Rectangle(r.X + sideOffset * ScaleFactor, r.Y + topOffset * ScaleFactor, r.Width - sideOffset * ScaleFactor * 2, r.Height - topOffset * ScaleFactor * 2)
    End Function

    Friend Sub SendSms2(ByVal m As SmsMessage)
        ' Each listed failure shows message 0 with one Close button and a reason in the second
        ' text, with SetResultOk as the callback. Exceptions not listed are rethrown to the
        ' caller.
        Try
            m.Send()
        Catch ex As ServiceCenterException
            ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, "Sending Sms failed" & vbCrLf, "service center error")
        Catch ex As InvalidSmsRecipientException
            ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, "Sending Sms failed" & vbCrLf, "recipient is invalid")
        Catch ex As PocketOutlookException
            ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, "Sending Sms failed" & vbCrLf, "ItemId invalid")
        Catch ex As SmsException
            ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, "Sending Sms failed" & vbCrLf, "errors in sending")
        Catch ex As System.ComponentModel.Win32Exception
            ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, "Sending Sms failed" & vbCrLf, "no support for SMS")
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the contact and dials its first non-empty number, trying Mobile, then Work, then
    ''' Home. After dialling, FastDialView is disposed and cleared, so it must be open whenever a
    ''' number is found. With no number, nothing is dialled and the view stays open.
    ''' </summary>
    Friend Sub CallContact(ByVal ContactID As Integer)
        Dim contact As StructureContact
        Dim fullName As String
        Dim number As String = String.Empty
        fullName = String.Empty
        contact = FindContactById(ContactID)
        If contact.Id <> 0 Then
            If contact.Mobile <> String.Empty Then
                number = contact.Mobile
            ElseIf contact.Work <> String.Empty Then
                number = contact.Work
            ElseIf contact.Home <> String.Empty Then
                number = contact.Home
            End If
            fullName = contact.FullName
        End If
        If number <> String.Empty Then
            If StartCall(number, fullName) Then
                My.Forms.MainForm.FastDialView.Dispose()
                My.Forms.MainForm.FastDialView = Nothing
            Else
                My.Forms.MainForm.FastDialView.Dispose()
                My.Forms.MainForm.FastDialView = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called only from CheckScreenAndLayout. The order is string formats, then colours and pens,
    ''' then logos and fonts, then key captions for DefaultCharSet in dialling mode.
    ''' </summary>
    Private Sub InitializeFormats()
        CenterStringFormat = New StringFormat(StringFormatFlags.NoClip)
        CenterStringFormat.Alignment = StringAlignment.Center
        CenterBothStringFormat = New StringFormat(StringFormatFlags.NoClip)
        CenterBothStringFormat.Alignment = StringAlignment.Center
        CenterBothStringFormat.LineAlignment = StringAlignment.Center
        InitializeColors()
        InitializeGraphics()
        LoadCharSet(DefaultCharSet, False)
    End Sub

    ''' <summary>
    ''' Checks the screen against the supported sizes, 240x320, 480x640, 240x400 and 480x800 in
    ''' either orientation, and lays out the main screen for it: the keypad in the lower half; above
    ''' it the top line, the clock and Numbers buttons with Hide and Messaging beside them; the
    ''' big-letter box.
    ''' </summary>
    Friend Function CheckScreenAndLayout() As Boolean
        ' Accepts only a short side of 240 or 480 and a 4:3 or 5:3 ratio, in either orientation.
        ' Example: 240x320 passes because 320*3 = 240*4 = 960. Anything else returns False before
        ' any layout field changes.
        Dim screenSize As Rectangle = Screen.PrimaryScreen.Bounds
        Dim shortSide As Integer = Math.Min(screenSize.Width, screenSize.Height)
        Dim longSide As Integer = Math.Max(screenSize.Width, screenSize.Height)
        If Not ((shortSide = 240 OrElse shortSide = 480) AndAlso (longSide * 3 = shortSide * 4 OrElse longSide * 3 = shortSide * 5)) Then Return False
        ScaleFactor = shortSide \ 240
        DisplayWidth = shortSide
        ' The working area is measured with Max so orientation does not matter. The screen is then
        ' split in half, with the keypad in the lower half.
        DisplayHeight = Math.Max(Screen.PrimaryScreen.WorkingArea.Width, Screen.PrimaryScreen.WorkingArea.Height)
        KeypadHeight = DisplayHeight \ 2
        Dim topHeight As Integer = DisplayHeight - KeypadHeight
        Dim keyHeight As Integer = KeypadHeight \ 4
        Dim keyWidth As Integer = DisplayWidth \ 3
        ' Trace for width 240 and height 294: KeypadHeight and topHeight are 147, keys are 80 wide
        ' and 36 high, and key i sits in column i Mod 3 and row i \ 3. So key 4 is at (80,183) and
        ' key 11 at (160,255).
        For i As Integer = 0 To 11
            KeyRectangles(i) = New Rectangle((i Mod 3) * keyWidth, topHeight + (i \ 3) * keyHeight, keyWidth, keyHeight)
        Next
        ' Same trace: rowHeight = 147*3\8 = 55 and lineHeight = 147-110 = 37. TopPanel is
        ' (0,0,240,37), Options (0,37,160,55), Hide (160,37,80,55), LastCalls (160,92,80,55) and
        ' Keyboard (0,92,160,55).
        Dim rowHeight As Integer = topHeight * 3 \ 8
        Dim lineHeight As Integer = topHeight - 2 * rowHeight
        Dim names() As MainRectangleName = {MainRectangleName.TopPanel, MainRectangleName.Options, MainRectangleName.Hide, MainRectangleName.LastCalls, MainRectangleName.Keyboard}
        Dim areas() As Rectangle = {New Rectangle(0, 0, DisplayWidth, lineHeight), New Rectangle(0, lineHeight, 2 * keyWidth, rowHeight), New Rectangle(2 * keyWidth, lineHeight, DisplayWidth - 2 * keyWidth, rowHeight), New Rectangle(2 * keyWidth, lineHeight + rowHeight, DisplayWidth - 2 * keyWidth, rowHeight), New Rectangle(0, lineHeight + rowHeight, 2 * keyWidth, rowHeight)}
        For i As Integer = 0 To 4
            ButtonRectangles(i).Rectangle = areas(i)
            ButtonRectangles(i).Name = names(i).ToString()
        Next
        ' Same trace: an 80 by 80 square from (80,37), its top edge on the line under the top
        ' panel.
        ScreenBounds = New Rectangle(DisplayWidth \ 2 - 40 * ScaleFactor, lineHeight, 80 * ScaleFactor, 80 * ScaleFactor)
        TextBounds = ScreenBounds
        InitializeFormats()
        Return True
    End Function

    ''' <summary>
    ''' The day (column 0) and night (column 1) colour of every AppColor, and the pens: A thin, B
    ''' thick, C the screen frame.
    ''' </summary>
    Private Sub InitializeColors()
        ' Thirty values each, in AppColor order. They carry no alpha byte, so FromArgb(int) alone
        ' would give transparent colours; the outer FromArgb forces alpha to 255.
        Dim day() As Integer = {&HC8D7EB, &HD7E6D2, &HE6E1CD, &HDCE1F0, &HEBD7C8, &HF0EBD2, &HD7DCE6, &HC8E6C8, &HEBE1B4, &HEBC8C8, &HB4C8E6, &HB4D2B4, &HBEBED2, &HDCBEAA, &HFAFAF0, &HD2C8E6, &HC8D2E1, &HDCD2AA, &HB4BED2, &HBEBED2, &HDC7878, &HF0C896, &HC8E6F0, &H0, &H0C0C23, &H8B0000, &H6400, &H808080, &HC0C0C0, &HA9A9A9}
        Dim night() As Integer = {&H28324B, &H284128, &H3C372D, &H2D3246, &H46372D, &H41412D, &H32373C, &H285028, &H504B23, &H502828, &H1E2D4B, &H1E3C1E, &H2D2D41, &H4B3223, &H141414, &H372D4B, &H2D3746, &H463C1E, &H232D41, &H2D2D41, &H641E1E, &H5A3C14, &H1E4650, &HFFFFFF, &HB0C4DE, &HF5DEB3, &H90EE90, &H808080, &H696969, &HA9A9A9}
        For i As Integer = 0 To 29
            AppColors(i, 0) = Color.FromArgb(255, Color.FromArgb(day(i)))
            AppColors(i, 1) = Color.FromArgb(255, Color.FromArgb(night(i)))
        Next
        pen_dayA = New Pen(Color.Black)
        pen_NightA = New Pen(Color.White)
        pen_dayB = New Pen(Color.DimGray, 2)
        pen_NightB = New Pen(Color.LightGray, 2)
        pen_dayC = New Pen(Color.Gray)
        pen_NightC = New Pen(Color.DimGray)
    End Sub

    ''' <summary>
    ''' The logo images (day, night and the About screen) and the fonts that painting needs before
    ''' the settings are loaded.
    ''' </summary>
    Private Sub InitializeGraphics()
        DayLogoImage = My.Resources.LogoDay
        NightLogoImage = My.Resources.LogoNight
        AboutLogoImage = My.Resources.AboutLogo
        ' The keyboard and top-line fonts use FontTypeStyle, while the free-text font is always
        ' Regular.
        DefaultFont = New Font(FontTypeName, KeyBoardFontSize, FontTypeStyle)
        TopLineFont = New Font(FontTypeName, TopLineFontSize, FontTypeStyle)
        freeTextFont = New Font(FontTypeName, TextFontSize, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Closes every open panel and shows the main screen with a cleared search.
    ''' </summary>
    Friend Sub RestoreMainScreen()
        With My.Forms.MainForm
            ' Every control on the main form is disposed, counting down so the indices stay valid
            ' while disposed controls leave the collection.
            For i As Integer = .Controls.Count - 1 To 0 Step -1
                .Controls(i).Dispose()
            Next
            ' Resetting to style 0 makes CreateButtonImage use the theme's AppColor again.
            ButtonStyle = 0
            ResetSearchResults()
            LoadCharSet(DefaultCharSet, False)
            .Refresh()
        End With
    End Sub

    ''' <summary>
    ''' Each non-empty phone loses one leading 0 and its brackets, hyphens and spaces, and
    ''' SearchNumber loses one leading 0. A plain substring test follows. Example: "054-123" with
    ''' search "0541" compares "54123" with "541", which matches. An empty search matches every
    ''' non-empty phone, since IndexOf of an empty string is 0.
    ''' </summary>
    Friend Function ContainsSearchNumber(ByVal phonesStrings() As String) As Boolean
        Dim candidate As String, searchText As String
        For i As Integer = 0 To phonesStrings.Length - 1
            If phonesStrings(i) = String.Empty Then Continue For
            candidate = phonesStrings(i)
            If candidate.StartsWith("0", StringComparison.CurrentCultureIgnoreCase) Then
                candidate = candidate.Remove(0, 1)
            End If
            candidate = candidate.Replace("(", String.Empty).Replace(")", String.Empty).Replace("-", String.Empty).Replace(" ", String.Empty)
            searchText = SearchNumber
            If SearchNumber.StartsWith("0", StringComparison.CurrentCultureIgnoreCase) Then
                searchText = SearchNumber.Substring(1)
            End If
            Try
                If candidate.IndexOf(searchText, StringComparison.CurrentCultureIgnoreCase) <> -1 Then Return True
            Catch ex As ArgumentNullException
            Catch ex As ArgumentException
            End Try
        Next
        Return False
    End Function

    Private Sub OnMessageReceived(ByVal sender As Object, ByVal e As MessageInterceptorEventArgs)
        Dim sms As SmsMessage
        Dim closeIndex, openIndex As Integer
        ' Only SMS messages are handled, detected by the full type name. Other message types pass
        ' through without any effect.
        Dim messageType As String = e.Message.GetType().ToString()
        If messageType = "Microsoft.WindowsMobile.PocketOutlook.SmsMessage" Then
            sms = CType(e.Message, SmsMessage)
            If sms IsNot Nothing Then
                IsMessageReceiving = True
                ' When the address is Nothing, the Sender fields keep the values from the previous
                ' message.
                If sms.From.Address IsNot Nothing Then
                    ' When name and address are equal, the address is the number itself and there
                    ' is no first name.
                    If sms.From.Address = sms.From.Name Then
                        SenderDisplayName = sms.From.Name
                        SenderAddress = sms.From.Address
                        SenderPhoneNumber = sms.From.Address
                        SenderFirstName = String.Empty
                    Else
                        SenderDisplayName = sms.From.Name
                        SenderAddress = sms.From.Address
                        ' The number is taken from between angle brackets when both are present in
                        ' order. Example: "Ann <5551234>" gives "5551234"; otherwise the whole
                        ' address is used.
                        openIndex = sms.From.Address.IndexOf("<", StringComparison.CurrentCultureIgnoreCase)
                        closeIndex = sms.From.Address.IndexOf(">", StringComparison.CurrentCultureIgnoreCase)
                        If openIndex <> -1 AndAlso closeIndex > openIndex Then
                            SenderPhoneNumber = sms.From.Address.Substring(openIndex + 1, closeIndex - openIndex - 1)
                        Else
                            SenderPhoneNumber = sms.From.Address
                        End If
                        If SenderDisplayName IsNot Nothing AndAlso SenderDisplayName <> String.Empty Then
                            ' With a comma, the part after the first comma becomes the first name.
                            ' Example: "Smith, Ann" gives " Ann", keeping the leading space.
                            ' Without a comma, the whole display name is used.
                            If SenderDisplayName.IndexOf(",", StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                                SenderFirstName = Split(SenderDisplayName, ",")(1)
                            Else
                                SenderFirstName = SenderDisplayName
                            End If
                        Else
                            SenderFirstName = String.Empty
                        End If
                    End If
                End If
                My.Forms.MainForm.Activate()
                IsMessageReceiving = True
                IsMessageShown = True
                ' In portrait the five-button dialog with Reply and More is shown and answered by
                ' AnswerIncomingSms_A. In landscape the three-button dialog is shown and answered
                ' by AnswerIncomingSms_B. Both use message 30 with the sender name and body on two
                ' lines.
                If Screen.PrimaryScreen.WorkingArea.Width < Screen.PrimaryScreen.WorkingArea.Height Then
                    ShowMessageDialog(AddressOf AnswerIncomingSms_A, 30, HjResult.Ok, HjResult.Close, HjResult.Dial, HjResult.Reply, HjResult.More, Trim(sms.From.Name) & vbLf & Trim(sms.Body))
                Else
                    ShowMessageDialog(AddressOf AnswerIncomingSms_B, 30, HjResult.Ok, HjResult.Close, HjResult.Dial, Trim(sms.From.Name) & vbLf & Trim(sms.Body))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restores the clock timer first. Then an empty SenderAddress shows an error dialog and stops
    ''' before the choice is acted on. Close does nothing more, Dial calls the sender, Ok sends a
    ''' reply, More opens a message panel and Reply opens a text entry panel for the sender.
    ''' </summary>
    Private Sub AnswerIncomingSms_A(ByVal R As HjResult)
        IsMessageReceiving = False
        CurrentTimerAction = TimerAction.ClockTimer
        ' Creates ClockTimer2 with due time and period both TimerPeriod if none exists yet;
        ' otherwise switches the running timer through SetTimerState.
        If ClockTimer2 Is Nothing Then
            ClockTimer2 = New System.Threading.Timer(ClockTick, 0, TimerPeriod, TimerPeriod)
        Else
            MainForm.SetTimerState(TimerAction.ClockTimer, TimerPeriod, 0, True)
        End If
        IsWaitingReply = False
        If SenderAddress = String.Empty Then
            ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, "Sms Number is not valid")
            Return
        End If
        If R = HjResult.Close Then Return
        If R = HjResult.Dial Then
            StartCall(SenderPhoneNumber, SenderDisplayName)
        ElseIf R = HjResult.Ok Then
            ' HjResult.Ok.ToString() is "Ok", so the reply body is "Ok". The Replace would turn
            ' underscores in a result name into spaces.
            SendReplySms(R.ToString().Replace("_", " "))
        ElseIf R = HjResult.More Then
            My.Forms.MainForm.DialogView = New MessagePanel(False, True, SenderFirstName)
            My.Forms.MainForm.Controls.Add(My.Forms.MainForm.DialogView)
            My.Forms.MainForm.DialogView.BringToFront()
        ElseIf R = HjResult.Reply Then
            My.Forms.MainForm.SmsPanelView = New TextEntryControl(SenderDisplayName, SenderAddress, False)
            With My.Forms.MainForm.SmsPanelView
                .Location = New Point(0, 0)
            End With
            My.Forms.MainForm.Controls.Add(My.Forms.MainForm.SmsPanelView)
            My.Forms.MainForm.SmsPanelView.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the portrait handler, it does not touch the timer. Close, Dial and Ok each call
    ''' Get_Desktop before acting, and any other result does nothing.
    ''' </summary>
    Private Sub AnswerIncomingSms_B(ByVal R As HjResult)
        IsMessageReceiving = False
        If SenderAddress = String.Empty Then
            ShowMessageDialog(AddressOf SetResultOk, 0, HjResult.Close, "Sms Number is not valid")
            Return
        End If
        If R = HjResult.Close Then
            Win32.NativeMethods.Get_Desktop()
        ElseIf R = HjResult.Dial Then
            Win32.NativeMethods.Get_Desktop()
            StartCall(SenderPhoneNumber, SenderDisplayName)
        ElseIf R = HjResult.Ok Then
            Win32.NativeMethods.Get_Desktop()
            SendReplySms(R.ToString().Replace("_", " "))
        End If
    End Sub

    Friend Sub SendReplySms(ByVal ReplyText As String)
        ' The recipient is built from the stored Sender fields. SendSmsDirectly chooses between
        ' sending at once and opening the compose form for the user.
        Using replyRecipient As New Recipient(SenderDisplayName, SenderAddress)
            Dim sms As New SmsMessage()
            sms.Body = ReplyText
            sms.To.Add(replyRecipient)
            If SendSmsDirectly Then
                SendSms2(sms)
            Else
                MessagingApplication.DisplayComposeForm(sms)
            End If
        End Using
    End Sub

    Friend Sub SetMessageInterception(ByVal isToEnable As Boolean)
        ' True creates the interceptor only once but runs AddHandler on every call, so each True
        ' call needs a matching False to avoid handling each message more than once. False
        ' unsubscribes, disposes and clears the field, so the next True builds a new interceptor.
        If isToEnable Then
            If MessageInterceptor Is Nothing Then
                MessageInterceptor = New Microsoft.WindowsMobile.PocketOutlook.MessageInterception.MessageInterceptor(CType(0, InterceptionAction))
            End If
            AddHandler MessageInterceptor.MessageReceived, AddressOf OnMessageReceived
        ElseIf MessageInterceptor IsNot Nothing Then
            RemoveHandler MessageInterceptor.MessageReceived, AddressOf OnMessageReceived
            MessageInterceptor.Dispose()
            MessageInterceptor = Nothing
        End If
    End Sub

    Friend Sub SetCallMonitoring(ByVal isToEnable As Boolean)
        ' Same pattern as SetMessageInterception: True creates the state watcher once and
        ' subscribes, and False unsubscribes, disposes and clears it.
        If isToEnable Then
            If IncomingCallState Is Nothing Then
                IncomingCallState = New SystemState(CType(73, SystemProperty))
            End If
            AddHandler IncomingCallState.Changed, AddressOf OnCallStateChanged
        ElseIf IncomingCallState IsNot Nothing Then
            RemoveHandler IncomingCallState.Changed, AddressOf OnCallStateChanged
            IncomingCallState.Dispose()
            IncomingCallState = Nothing
        End If
    End Sub

    Friend Sub OnCallStateChanged(ByVal sender As Object, ByVal args As ChangeEventArgs)
        ' In landscape the handler returns at once, so nothing is opened or closed there.
        If Screen.PrimaryScreen.WorkingArea.Width > Screen.PrimaryScreen.WorkingArea.Height Then Return
        ' On an incoming call any existing call form is disposed before a new one is shown, so at
        ' most one call form exists. When the call state ends, the form is disposed and cleared.
        If SystemState.PhoneIncomingCall Then
            If My.Forms.MainForm.IncomingCallView IsNot Nothing Then
                My.Forms.MainForm.IncomingCallView.Dispose()
                My.Forms.MainForm.IncomingCallView = Nothing
            End If
            My.Forms.MainForm.IncomingCallView = New IncomingCallForm()
            My.Forms.MainForm.IncomingCallView.BringToFront()
            My.Forms.MainForm.IncomingCallView.Show()
        ElseIf My.Forms.MainForm.IncomingCallView IsNot Nothing Then
            My.Forms.MainForm.IncomingCallView.Dispose()
            My.Forms.MainForm.IncomingCallView = Nothing
        End If
    End Sub

    Friend Sub SetMissedCallMonitoring(ByVal isToEnable As Boolean)
        ' Same create-once, subscribe, and dispose-on-False pattern as SetCallMonitoring.
        If isToEnable Then
            If MissedCallState Is Nothing Then
                MissedCallState = New SystemState(CType(52, SystemProperty))
            End If
            AddHandler MissedCallState.Changed, AddressOf OnMissedCall
        ElseIf MissedCallState IsNot Nothing Then
            RemoveHandler MissedCallState.Changed, AddressOf OnMissedCall
            MissedCallState.Dispose()
            MissedCallState = Nothing
        End If
    End Sub

    Friend Sub OnMissedCall(ByVal sender As Object, ByVal args As ChangeEventArgs)
        ' Replies only when a missed call is flagged and the last caller is a known contact with a
        ' mobile number longer than 8 characters; shorter numbers get no reply.
        If SystemState.PhoneMissedCall Then
            Dim caller As Contact = SystemState.PhoneLastIncomingCallerContact
            If caller Is Nothing Then Return
            Dim mobileNumber As String = caller.MobileTelephoneNumber
            If mobileNumber IsNot Nothing AndAlso mobileNumber IsNot String.Empty AndAlso mobileNumber.Length > 8 Then
                Dim replyText As String
                Try
                    ' The template's ?$? gets the first name when the contact has a non-empty last
                    ' name, and is removed otherwise. If building from the template throws an
                    ' argument exception, a fixed text is sent instead.
                    If caller.LastName <> String.Empty Then
                        replyText = SmsTemplates(0).Replace("?$?", caller.FirstName)
                    Else
                        replyText = SmsTemplates(0).Replace("?$?", "")
                    End If
                Catch ex As ArgumentNullException
                    replyText = "Can't answer right now, I will call you latter"
                Catch ex As ArgumentException
                    replyText = "Can't answer right now, I will call you latter"
                End Try
                ' Sent straight through SendSms2 regardless of SendSmsDirectly, so send failures
                ' appear as dialogs.
                Using missedRecipient As New Recipient(caller.FileAs, mobileNumber)
                    Dim sms As New SmsMessage()
                    sms.Body = replyText
                    sms.To.Add(missedRecipient)
                    SendSms2(sms)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each value is a row of AppColors and a position in both arrays in InitializeColors. Adding a
    ''' value needs an entry in both arrays and a larger AppColors.
    ''' </summary>
    Public Enum AppColor As Integer
        MainForm = 0
        Contact = 1
        WriteTextForm = 2
        AddressBook = 3
        FastDial = 4
        Messages = 5
        Options = 6
        AllResults = 7
        MoreResults = 8
        NoResults = 9
        mainTopLine = 10
        ContactToopLine = 11
        ContactBottomLine = 12
        FastDialToopLine = 13
        TextArea = 14
        TextEditControls = 15
        TextControls = 16
        MessagesButtons = 17
        OptionsTopLine = 18
        OptionsBottomLine = 19
        RedBottom = 20
        TpoLineNumberFromCall = 21
        TopLineNumberFromKeboard = 22
        FontColor1 = 23
        FontColor2 = 24
        FontColor3 = 25
        FontColor4 = 26
        GridColor1 = 27
        GridColor2 = 28
        GridColor3 = 29
    End Enum

    ''' <summary>
    ''' LoadCharSet handles every value except None.
    ''' </summary>
    Friend Enum CharSet As Integer
        None = 0
        english = 1
        language2 = 2
        numbers = 3
        spChars = 4
        capitalEnglish = 5
    End Enum

    Friend Enum ContactDataType As Integer
        Name = 0
        Home = 1
        Work = 2
        Mobile = 3
        Email = 4
        Sms = 5
        Close = 6
        NewFastDial = 7
        More = 8
        Address = 9
        Fax = 10
        Category = 11
        Other = 12
        Note = 13
    End Enum

    ''' <summary>
    ''' Passed to RoutMessage callbacks as the chosen button. AnswerIncomingSms_A and
    ''' AnswerIncomingSms_B use ToString of the value as reply text for Ok.
    ''' </summary>
    Friend Enum HjResult As Integer
        Ok = 0
        Cancel = 1
        Yes = 2
        No = 3
        Delete = 4
        Edit = 5
        Later = 6
        More = 7
        Dial = 8
        Add = 9
        Close = 10
        ClearNoDialog = 11
        SendEmail = 12
        SendSms = 13
        Update = 14
        Accept = 15
        [Continue] = 16
        Retry = 17
        [Erase] = 18
        Speaker = 19
        Open = 20
        Skip = 21
        Reply = 22
        [Select] = 24
        Note = 25
        Copy = 26
        Sms = 27
        Switch_to_Horizontal = 28
    End Enum

    Friend Enum KeyPressType As Integer
        OutOfRange = 0
        Letter = 1
        Number = 2
        FastDial = 3
        FirstClickOn_0 = 4
        Backspace = 5
        AddSpace = 6
        EraseAll = 7
        Paste = 8
        ChargeReturnLinefeed = 10
        Linefeed = 11
        ChargeReturn = 12
        SwToNumbers = 13
        NotSpecified = 20
        [Error] = 21
        Star = 23
        Pound = 24
    End Enum

    ''' <summary>
    ''' CheckScreenAndLayout uses the first five values in this order for ButtonRectangles and
    ''' stores their names as strings.
    ''' </summary>
    Friend Enum MainRectangleName As Integer
        TopPanel = 0
        Options = 1
        Hide = 2
        LastCalls = 3
        Keyboard = 4
        AddNew = 5
        Result1 = 6
        Result2 = 7
        Result3 = 8
        Result4 = 9
    End Enum

    ''' <summary>
    ''' Callback signature for ShowMessageDialog. It receives the HjResult of the chosen button.
    ''' </summary>
    Friend Delegate Sub RoutMessage(ByVal R As HjResult)

    Public Enum TextFor As Integer
        Sms = 0
        Email = 1
        Memo = 2
        ReplySms = 3
        EditData = 4
    End Enum

    ''' <summary>
    ''' Passed to SetTimerState and stored in CurrentTimerAction.
    ''' </summary>
    Public Enum TimerAction As Integer
        ClockTimer = 0
        MainTimer = 1
        TouchTimer = 2
        CellTimer = 4
        TextBoxMain = 5
        TextBoxTouchMode = 6
        TextBoxCellMode = 7
        PagingMain = 8
        PagingPage = 9
        ContactMain = 10
        FastDialMain = 11
        ApplicationStart = 12
        DoNothing = 13
    End Enum

    ''' <summary>
    ''' Values 11 to 18 are the ones LoadXmlDocument returns for load failures.
    ''' </summary>
    Friend Enum XmlErrors As Integer
        ok = 0
        Wrong_File_Format = 1
        Wrong_Attributes_name_or_value = 2
        Wrong_text_length = 3
        Wrong_text_Number_value = 4
        Error_spliting_1 = 5
        Error_spliting_2 = 6
        Error_reading_file = 7
        Xml_Error = 8
        load_or_parse_error = 11
        Invalid_file_name = 12
        Directory_not_found = 13
        File_not_found = 14
        Error_opening_file = 15
        Permission_error = 16
        Invalid_file_format = 17
        Unauthorized_action = 18
        Error_saving_file = 19
    End Enum

    ''' <summary>
    ''' StartTimerForScreen treats MaianMenu apart from all other screens.
    ''' </summary>
    Public Enum screensname As Integer
        None = 0
        MaianMenu = 1
        Contact = 2
        TextBox = 3
        Paging = 4
        FastDial = 5
    End Enum

End Module
