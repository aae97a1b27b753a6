''' <summary>
''' The start-up checks and loader that MainForm.FirstLoad runs: l30 the trial check, LoadData the
''' loading of settings, data files, contacts and tables.
''' </summary>
Friend NotInheritable Class LicenseChecker
    Implements IDisposable

    ''' <summary>
    ''' l30 uses this for both the expiry test and the number in its message, so changing it changes
    ''' both.
    ''' </summary>
    Friend Const TrialDays As Integer = 30

    ''' <summary>
    ''' "OK" while the program may run: before the licence is accepted, and for 30 days from the
    ''' day it was (the date of the licence file). Past that, the text to show before closing.
    ''' </summary>
    Friend Shared Function l30() As String
        If Not IO.File.Exists(EulaFilePath) Then Return "OK"
        ' Now is compared with the full date and time, not only the date. Example: a licence file
        ' last written at 9:00 on day 1 gives "OK" until 9:00 on day 31.
        If Now > IO.File.GetLastWriteTime(EulaFilePath).AddDays(TrialDays) Then
            ' The count is formatted with My.Resources.Culture, and CrLf puts the closing notice
            ' on a second line.
            Return "The " & TrialDays.ToString(My.Resources.Culture) & " days trial period has ended." & ControlChars.CrLf & "O3Touch will close."
        End If
        Return "OK"
    End Function

    ''' <summary>
    ''' Loads everything the program needs and starts what the settings switch on. False when a
    ''' file can not be read or there are no contacts; then the program closes.
    ''' </summary>
    Friend Function LoadData() As Boolean
        ' Settings come first because later steps read what they set: LoadCharSet uses
        ' DefaultCharSet, and the three monitors at the end use flags from the config. Each
        ' failing step has already shown its own message before False is returned.
        If Not LoadSettings() Then Return False
        Dim xmlError As XmlErrors = Len2CharSettings.ReadLen2CharsFile()
        ' The second keyboard file is read only when the first succeeded, so the message shows the
        ' first error. The XmlErrors member name, with its underscores turned into spaces, is the
        ' text shown.
        If xmlError = XmlErrors.ok Then xmlError = Len2CharSettings.ReadSpSingsFile()
        If xmlError <> XmlErrors.ok Then
            MessageBox.Show("Keyboard files: " & xmlError.ToString().Replace("_", " "))
            Return False
        End If
        Dim fastDial As Xml.XmlDocument = LoadDataFile(FastDialFilePath)
        Dim messages As Xml.XmlDocument = LoadDataFile(MessagesFilePath)
        ' Both files are loaded before either is checked, so when both are bad the user sees two
        ' messages.
        If fastDial Is Nothing OrElse messages Is Nothing Then Return False
        ' Child i of the root fills slot i. The file needs at least RecentNumbers.Length child
        ' nodes: a missing child gives Nothing, and reading InnerText from it throws.
        For i As Integer = 0 To RecentNumbers.Length - 1
            RecentNumbers(i) = fastDial.DocumentElement.ChildNodes(i).InnerText
        Next
        ' Exactly ten templates (indices 0 to 9), so the messages file needs at least ten child
        ' nodes under its root.
        SmsTemplates = New String(9) {}
        For i As Integer = 0 To 9
            SmsTemplates(i) = messages.DocumentElement.ChildNodes(i).InnerText
        Next
        ' This runs after LoadSettings so that LoadCharSet gets the default language read from the
        ' config.
        FillTables()
        LoadCharSet(DefaultCharSet, False)

        ' Contacts is replaced by a new empty list before the load. The Using block disposes the
        ' SettingsForm on the early return too.
        Contacts = New List(Of StructureContact)
        Using loader As New SettingsForm()
            If Not loader.LoadContactsFromOutlook() Then Return False
        End Using

        ' The monitors start only after every load has succeeded, and they use the flags that
        ' LoadSettings set.
        SetMessageInterception(ShowIncomingSmsMessage)
        SetCallMonitoring(ShowIncomingCallMessage)
        SetMissedCallMonitoring(IsAutoSmsToMissedCall)
        Return True
    End Function

    Private Shared Function LoadDataFile(ByVal path As String) As Xml.XmlDocument
        Dim doc As New Xml.XmlDocument()
        ' On success the filled document is returned. On failure the file name and the error are
        ' shown, and Nothing tells the caller to stop.
        Dim xmlError As XmlErrors = LoadXmlDocument(doc, path, True)
        If xmlError = XmlErrors.ok Then Return doc
        MessageBox.Show(IO.Path.GetFileName(path) & ": " & xmlError.ToString().Replace("_", " "))
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads o3Xconfig.xml: each child of the root into the field that the matching setting row
    ''' of SettingsForm writes, then rebuilds the fonts from them.
    ''' </summary>
    Private Shared Function LoadSettings() As Boolean
        Dim config As Xml.XmlDocument = LoadDataFile(ConfigFilePath)
        If config Is Nothing Then Return False
        ' Elements whose names match no Case are ignored, and settings missing from the file keep
        ' their current values. The order of the elements does not matter.
        For Each node As Xml.XmlNode In config.DocumentElement.ChildNodes
            Dim value As String = node.InnerText
            ' Only the exact text "1" counts as on. "true", " 1" or an empty element all read as
            ' off.
            Dim isOn As Boolean = (value = "1")
            Select Case node.Name
                ' Any value other than "2", an empty one included, selects english.
                Case "DefualtLanguage" : DefaultCharSet = If(value = "2", CharSet.language2, CharSet.english)
                Case "IsTouchMode" : IsTouchMode = isOn
                ' CInt rounds a decimal string, so "2.5" gives 2. Non-numeric text throws instead
                ' of returning False.
                Case "Touch_Interval" : TouchInterval = CInt(value)
                Case "Cell_TimeOut" : CellTimerPeriod = CInt(value)
                Case "StartHide" : IsStartHide = isOn
                Case "ShowIncomingCallMessage" : ShowIncomingCallMessage = isOn
                Case "IncomingSmsMessage" : ShowIncomingSmsMessage = isOn
                Case "ConfirmSendAndDial" : ConfirmSendAndDial = isOn
                Case "SmsDirectSend" : SendSmsDirectly = isOn
                Case "UseMessageForm" : UseMessageForm = isOn
                Case "IsoutoSmsToMissedCall" : IsAutoSmsToMissedCall = isOn
                Case "IsContain" : IsContain = isOn
                Case "LookForPhone" : LookForPhone = isOn
                Case "AskToAddPhone" : AskToAddPhone = isOn
                Case "IsToShowBigLetter" : IsToShowBigLetter = isOn
                Case "EditAutoReplySms" : EditAutoReplySms = isOn
                Case "FontTypeName" : FontTypeName = value
                Case "FontTypeStyle" : FontTypeStyle = CType(CInt(value), FontStyle)
                ' CByte throws on values below 0 or above 255. The same holds for the other font
                ' sizes and BeepLevel.
                Case "KeyBoardFontSize" : KeyBoardFontSize = CByte(value)
                Case "TopLineFontSize" : TopLineFontSize = CByte(value)
                Case "EmailFontSize" : TextFontSize = CByte(value)
                Case "IsToBeep" : IsToBeep = isOn
                Case "UseAppBeep" : IsUseAppBeep = isOn
                Case "BeepLevel"
                    BeepLevel = CByte(value)
                    ' Only levels 2 and 3 have their own sound. Any other number, including 0, 1
                    ' and 4, plays s1.
                    If BeepLevel = 2 Then
                        ClickSound = My.Resources.s2
                    ElseIf BeepLevel = 3 Then
                        ClickSound = My.Resources.s3
                    Else
                        ClickSound = My.Resources.s1
                    End If
                Case "HebReplaceLetters" : ReplaceLastLetters = isOn
                Case "DaylightsSavingTimeShift" : ClockShift = CInt(value)
                Case "EmailAccount" : EmailAccount = value
                Case "FirstClickOn0" : FirstClickOn0 = value
                Case "ProcessDisplayName" : ProcessDisplayName = value
                Case "ProcessName" : ProcessName = value
                Case "ProcessArgs" : ProcessArgs = value
                Case "Is3d" : Is3d = isOn
                ' Unlike the other settings, this one is read from the element's first attribute,
                ' so the element must carry at least one attribute.
                Case "IsLen2LrftToRight" : IsLen2LeftToRight = (node.Attributes(0).Value = "1")
            End Select
        Next
        ' The fonts are built after the loop, so the name, style and sizes come from wherever they
        ' appear in the file. The free-text font is always Regular, whatever FontTypeStyle says.
        TopLineFont = New Font(FontTypeName, TopLineFontSize, FontTypeStyle)
        DefaultFont = New Font(FontTypeName, KeyBoardFontSize, FontTypeStyle)
        freeTextFont = New Font(FontTypeName, TextFontSize, FontStyle.Regular)
        Return True
    End Function

    ''' <summary>
    ''' The message dialogs' texts (column 0 the title, column 1 the body with ?x1 and ?x2), the
    ''' language 2 letters with their final forms, and the top line's logo label.
    ''' </summary>
    Private Shared Sub FillTables()
        ' A 2-D array has no keys, so each of these 36 rows can be reached only by its index, 0 to
        ' 35. Inserting, removing or reordering a row shifts every row after it.
        Dim texts As String(,) = {
            {"O3Touch", "?x1?x2"},
            {"O3Touch", "?x1"},
            {"O3Touch", "?x1"},
            {"O3Touch", "?x1"},
            {"Error", "?x1"},
            {"O3Touch", "?x1"},
            {"Dial", "Dial ?x1 ?"},
            {"O3Touch", "?x1"},
            {"O3Touch", "?x1"},
            {"O3Touch", "?x1"},
            {"Contact", "?x1"},
            {"No e-mail account", "Choose the e-mail account in Settings, page 7"},
            {"O3Touch", "?x1"},
            {"Delete contact", "Delete ?x1 from the phone?"},
            {"Fast dial", "Remove ?x1 from fast dial?"},
            {"Call failed", "Could not call ?x1 at ?x2"},
            {"Replace number", "Replace the ?x1 number?"},
            {"O3Touch", "?x1"},
            {"Outlook contact", "?x1?x2"},
            {"Not a name", "A phone number can not be a contact name"},
            {"Number", "Sms or dial ?x1 ?"},
            {"Send e-mail", "To ?x1" & vbCrLf & "?x2"},
            {"Send SMS", "To ?x1?x2"},
            {"Unknown number", "Add ?x1 to a contact?"},
            {"Add number", "Add ?x1 to this contact?"},
            {"Add number", "Search and select the contact for ?x1"},
            {"Delete data", "?x1"},
            {"All results shown", "Every contact for ""?x1"" is on the screen"},
            {"No results", "No contact for ""?x1"""},
            {"Fast dial file", "?x1?x2"},
            {"Incoming SMS", "?x1"},
            {"Update data", "?x1"},
            {"O3Touch", "?x1"},
            {"Add contact", "Add a new contact named ?x1 ?"},
            {"Last call", "?x1"},
            {"Send SMS", "Write an SMS to ?x1 ?"}}
        MessageTexts = texts
        CharGrid = New Char(,) {{"כ"c, "ך"c}, {"מ"c, "ם"c}, {"נ"c, "ן"c}, {"פ"c, "ף"c}, {"צ"c, "ץ"c}}
        ButtonLabels(0) = "L"
    End Sub

    ''' <summary>
    ''' There is nothing to release, because the class holds no instance fields.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
