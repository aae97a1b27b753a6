
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program once for all tests, as its users do: from a fresh run folder (the XmlData
''' defaults and a copy of the stand-in phone's sample data), on its own UI thread, through the
''' licence pages to the main screen. Tests act on that UI thread through OnUi.
''' </summary>
Friend Module TestHost
    Friend ReadOnly RunFolder As String = Path.Combine(Path.GetTempPath(), "o3touch-tests-" & Guid.NewGuid().ToString("N"))
    Friend ReadOnly PhoneFolder As String = Path.Combine(RunFolder, "Phone")
    Friend LicenceFirstPage, LicenceSecondPage As Boolean
    Private _form As MainForm

    Friend ReadOnly Property Form() As MainForm
        Get
            If _form Is Nothing Then Start()
            Return _form
        End Get
    End Property

    Private Sub Start()
        Dim xmlFolder As String = Path.Combine(RunFolder, "O3Touch", "XmlData")
        Directory.CreateDirectory(xmlFolder)
        For Each dataFile As String In Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "O3Touch", "XmlData"))
            File.Copy(dataFile, Path.Combine(xmlFolder, Path.GetFileName(dataFile)))
        Next
        Directory.CreateDirectory(Path.Combine(PhoneFolder, "Inbox"))
        For Each dataFile As String In Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "PhoneData"))
            File.Copy(dataFile, Path.Combine(PhoneFolder, Path.GetFileName(dataFile)))
        Next
        Environment.SetEnvironmentVariable("O3TOUCH_PHONE", PhoneFolder)
        Environment.CurrentDirectory = RunFolder
        Dim shown As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 _form = O3Touch.My.MyProject.Forms.MainForm
                                 AddHandler _form.Shown, Sub() shown.Set()
                                 Application.Run(_form)
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        If Not shown.WaitOne(30000) Then Throw New TimeoutException("The main window did not show")
        ' The licence: its first page, Next page, the second page, I agree.
        WaitFor(Function() CurrentTimerAction = TimerAction.DoNothing)
        Dim pages() As Rectangle = CType(Field(_form, "_eulaRectangles"), Rectangle())
        LicenceFirstPage = Not File.Exists(EulaFilePath) AndAlso Not OnUi(Function() CBool(Field(_form, "_isEulaSecondPage")))
        Tap(_form, pages(1))
        LicenceSecondPage = OnUi(Function() CBool(Field(_form, "_isEulaSecondPage")))
        Tap(_form, pages(2))
        WaitFor(Function() IsSearchMode, 30)
    End Sub

    Friend Sub OnUi(ByVal action As Action)
        Form.Invoke(action)
    End Sub

    Friend Function OnUi(Of T)(ByVal func As Func(Of T)) As T
        Return CType(Form.Invoke(func), T)
    End Function

    Friend Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10)
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do Until OnUi(condition)
            If Now > deadline Then Throw New TimeoutException("Waited in vain")
            Thread.Sleep(50)
        Loop
    End Sub

    Friend Function Field(ByVal owner As Object, ByVal name As String) As Object
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public
        Dim backing As FieldInfo = owner.GetType().GetField(name, flags)
        If backing IsNot Nothing Then Return backing.GetValue(owner)
        Return owner.GetType().GetProperty(name, flags).GetValue(owner, Nothing)
    End Function

    ''' <summary>A touch at the centre of the area: the finger goes down and up; held (holdSteps above 0) the press reaches that HoldLevel first.</summary>
    Friend Sub Tap(ByVal target As Control, ByVal area As Rectangle, Optional ByVal holdSteps As Integer = 0)
        Dim x As Integer = area.X + area.Width \ 2, y As Integer = area.Y + area.Height \ 2
        OnUi(Sub()
                 Raise(target, "OnMouseDown", x, y)
                 If holdSteps > 0 Then HoldLevel = holdSteps
                 Raise(target, "OnMouseUp", x, y)
             End Sub)
    End Sub

    Private Sub Raise(ByVal target As Control, ByVal handler As String, ByVal x As Integer, ByVal y As Integer)
        Dim args As New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
        GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, New Object() {args})
        If handler = "OnMouseUp" Then GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>Answers the open message dialog with the button of that result.</summary>
    Friend Sub Answer(ByVal result As HjResult)
        Dim dialog As Hj_Message = OnUi(Function() Form.MessageView)
        Dim results() As HjResult = CType(Field(dialog, "results"), HjResult())
        Dim areas() As Rectangle = CType(Field(dialog, "buttonAreas"), Rectangle())
        Tap(dialog, areas(Array.IndexOf(results, result)))
    End Sub

    ''' <summary>The title and body of the open message dialog, Nothing when none is open.</summary>
    Friend Function DialogTexts() As String()
        Return OnUi(Function() If(Form.MessageView Is Nothing OrElse Form.MessageView.IsDisposed, Nothing, CType(Field(Form.MessageView, "messageTexts"), String())))
    End Function

    ''' <summary>Back to the main screen with an empty search, as the user leaves every screen.</summary>
    Friend Sub Home()
        OnUi(Sub()
                 RestoreMainScreen()
                 IsSelectingContactForNumber = False
                 IsNumberFromKeypad = False
             End Sub)
    End Sub

    ''' <summary>
    ''' Types on the keypad of the screen: in touch mode a character is the key held for as many timer
    ''' steps as its place on the key; in cell mode the key is tapped that many times, and the cell
    ''' timer then ends the character. A space is the star key, a line feed the star key held,
    ''' ChrW(8) the clear key and ChrW(24) the clear key held.
    ''' </summary>
    Friend Sub TypeOnKeypad(ByVal target As Control, ByVal text As String)
        For Each ch As Char In text
            Dim key As Integer = 11, place As Integer = If(ch = vbLf OrElse ch = ChrW(24), 1, 0)
            If ch = ChrW(8) OrElse ch = ChrW(24) Then key = 9
            If key = 11 AndAlso ch <> " "c AndAlso ch <> vbLf Then
                key = OnUi(Function() KeyLabelChars.FindIndex(Function(chars) Array.IndexOf(chars, ch) >= 0))
                place = OnUi(Function() Array.IndexOf(KeyLabelChars(key), ch))
            End If
            Dim area As Rectangle = KeyRectangles(key)
            Dim x As Integer = area.X + area.Width \ 2, y As Integer = area.Y + area.Height \ 2
            OnUi(Sub()
                     If IsTouchMode Then
                         Raise(target, "OnMouseDown", x, y)
                         For i As Integer = 1 To place
                             Form.OnTimerTick()
                         Next
                         Raise(target, "OnMouseUp", x, y)
                     Else
                         For i As Integer = 0 To place
                             Raise(target, "OnMouseDown", x, y)
                             Raise(target, "OnMouseUp", x, y)
                         Next
                         Form.OnTimerTick()
                     End If
                 End Sub)
        Next
    End Sub

    ''' <summary>Opens the contact card of that contact as a search result does.</summary>
    Friend Function OpenCard(ByVal fullName As String) As ContactInfoForm
        Home()
        OnUi(Sub() GetType(MainForm).GetMethod("OpenContact", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, New Object() {Contacts.FindIndex(Function(c) c.FullName = fullName)}))
        Return OnUi(Function() Form.ContactPanelView)
    End Function

    ''' <summary>The card's button of that kind.</summary>
    Friend Function CardButton(ByVal card As ContactInfoForm, ByVal kind As ContactDataType) As Rectangle
        Return CType(Field(card, "_buttonRects"), StructureRectangle())(kind).Rectangle
    End Function

    ''' <summary>The text entry's area: 0 Close/Edit, 1 Numbers, 2 language, 3 the text, 7 to 9 the word-edit buttons.</summary>
    Friend Function EntryArea(ByVal index As Integer) As Rectangle
        Return CType(Field(OnUi(Function() Form.SmsPanelView), "_areas"), StructureRectangle())(index).Rectangle
    End Function

    ''' <summary>Sets one line of the stand-in phone's state file, as the phone does when a call comes or goes.</summary>
    Friend Sub SetPhoneState(ByVal name As String, ByVal value As String)
        Dim statePath As String = Path.Combine(PhoneFolder, "state.txt")
        Dim lines As List(Of String) = File.ReadAllLines(statePath).Where(Function(line) Not line.StartsWith(name & "=")).ToList()
        lines.Add(name & "=" & value)
        File.WriteAllLines(statePath, lines)
    End Sub

    ''' <summary>
    ''' The window state that the action asks of the window system. Mono keeps the asked state until
    ''' it reads the window back, and bare Xvfb has no window manager to minimise a window.
    ''' </summary>
    Friend Function AskedWindowState(ByVal action As Action) As FormWindowState
        Return OnUi(Function()
                        action()
                        Dim asked As Object = GetType(Form).GetField("window_state", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form)
                        Form.WindowState = FormWindowState.Normal
                        Return CType(asked, FormWindowState)
                    End Function)
    End Function

    Friend Function PhoneFile(ByVal name As String) As String
        Dim filePath As String = Path.Combine(PhoneFolder, name)
        Return If(File.Exists(filePath), File.ReadAllText(filePath), String.Empty)
    End Function
End Module
