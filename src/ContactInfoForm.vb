Option Strict On
Option Explicit On
Option Infer Off

Partial Friend NotInheritable Class ContactInfoForm
    ''' <summary>
    ''' Position of the shown contact in the shared Contacts list. ActiveContact reads and writes
    ''' through it, so it has to stay valid for as long as this form uses ActiveContact.
    ''' </summary>
    Dim _contactIndex As Integer
    '------------------

    Dim _buttonRects(8) As StructureRectangle
    '----------------
    Dim _skipMouseUp As Boolean
    ''' <summary>
    ''' Index of the button that was last pressed. With ButtonStyle 1 or 2, the paint routines
    ''' redraw only this button.
    ''' </summary>
    Dim _selectedIndex As Integer
    ''' <summary>
    ''' The pressed button's index cast to ContactDataType. MouseUp, ReplaceNumberResult and the
    ''' name-edit entry read it after MouseDown has set it.
    ''' </summary>
    Dim _selectedType As AppState.ContactDataType
    ''' <summary>
    ''' One-based fast dial slot holding this contact, or 0 when there is none. DrawButtons shows it
    ''' on button 7, and ToggleFastDial uses it to choose between adding and removing.
    ''' </summary>
    Dim _fastDialNumber As Integer
    ''' <summary>
    ''' Value and type waiting for a confirmation dialog. SaveNewData stores them, and
    ''' ConfirmSaveResult passes them to SaveData if the user accepts.
    ''' </summary>
    Dim _pendingValue As String
    Dim _pendingType As AppState.ContactDataType
    '----------------------
    Friend Property ActiveContact() As StructureContact
        Get
            ' Every read goes back to the shared list. Callers that edit a field copy the result
            ' into a local, change the local, and assign it back through the setter so the list
            ' entry is replaced.
            Return Contacts(_contactIndex)
        End Get
        Set(ByVal value As StructureContact)
            Contacts(_contactIndex) = value
        End Set
    End Property

    ''' <summary>
    ''' Order matters here: Width and Height are set before LayoutButtons, which divides the form
    ''' size into button rectangles. The paint handler is registered last, once the rectangles
    ''' exist.
    ''' </summary>
    Friend Sub New(ByVal contactIndex As Integer)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        'פעולות האתחול יש להוסיף אחרי קריאת InitializeComponent

        _contactIndex = contactIndex
        ActiveContact = Contacts(_contactIndex)
        ' The fast dial slot is looked up once, at construction. Later changes reach this form
        ' only through SetFastDialNumber or RemoveFastDialResult.
        _fastDialNumber = FindFastDialNumber(ActiveContact.Id)

        Width = DisplayWidth
        Height = DisplayHeight
        MainForm.Text = "Contact Info"
        LayoutButtons()
        MainForm._paintHandler = AddressOf PaintButtons
        ButtonStyle = 0
    End Sub

    ''' <summary>
    ''' Searches RecentNumbers for the contact id written as text and returns the slot position plus
    ''' one. For example, id 57 stored at RecentNumbers(2) gives 3. A result of 0 means the contact
    ''' is not in fast dial.
    ''' </summary>
    Private Shared Function FindFastDialNumber(ByVal id As Integer) As Integer
        ' For an Integer, Nothing is 0, so both tests reject an id of zero before any search is
        ' made.
        If id = 0 OrElse id = Nothing Then Return 0
        For i As Integer = 0 To RecentNumbers.Length - 1
            ' The first matching slot wins, and the comparison is by text formatted with
            ' My.Resources.Culture, not by number.
            If RecentNumbers(i) = id.ToString(My.Resources.Culture) Then
                Return CInt(i + 1)
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' ButtonStyle 1 makes PaintButtons redraw only the touched button, giving it its pressed look.
    ''' The button index is used directly as the ContactDataType value.
    ''' </summary>
    Private Sub ContactInfoForm_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ButtonStyle = 1
        For I As Integer = 0 To _buttonRects.Length - 1
            If _buttonRects(I).Rectangle.Contains(e.X, e.Y) Then
                ' Indexes run from 0 to 8, so the Byte conversion never overflows.
                _selectedIndex = CByte(I)
                _selectedType = CType(I, AppState.ContactDataType)
                PaintButtons()

                ' In number-picking mode only buttons 1, 2, 3 and 8 react, and they go to
                ' ConfirmReplaceNumber. Other buttons do not set _skipMouseUp, so MouseUp still
                ' handles them in the usual way.
                If IsSelectingContactForNumber OrElse IsNumberFromKeypad Then
                    If I = 1 OrElse I = 2 OrElse I = 3 OrElse I = 8 Then
                        ConfirmReplaceNumber(_selectedType)
                    End If
                Else
                    OnButtonPressed(_selectedType)
                End If
                ' Only the first rectangle that contains the point is used. LayoutButtons places
                ' the rectangles so they do not overlap.
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Plays the click sound, then arms the ContactMain timer, but only for Mobile, Work, Home or
    ''' Email buttons that hold data, and for Close. Other buttons leave the timer alone. MouseUp
    ''' sets the clock timer again.
    ''' </summary>
    Private Sub OnButtonPressed(ByVal dataType As AppState.ContactDataType)
        Win32.NativeMethods.PlayAppClick(False)

        Dim DataExist As Boolean

        Select Case dataType
            Case AppState.ContactDataType.Mobile
                If ActiveContact.Mobile <> String.Empty Then DataExist = True
            Case AppState.ContactDataType.Work
                If ActiveContact.Work <> String.Empty Then DataExist = True
            Case AppState.ContactDataType.Home
                If ActiveContact.Home <> String.Empty Then DataExist = True
            Case AppState.ContactDataType.Email
                If ActiveContact.Email <> String.Empty Then DataExist = True
            Case AppState.ContactDataType.Close
                DataExist = True
        End Select

        If DataExist Then MainForm.SetTimerState(AppState.TimerAction.ContactMain, TouchInterval, 1, True)
    End Sub

    ''' <summary>
    ''' The timer and ButtonStyle are reset before anything else, so a later PaintButtons redraws
    ''' all buttons in their normal style.
    ''' </summary>
    Private Sub ContactInfoForm_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        MainForm.SetTimerState(AppState.TimerAction.ClockTimer, TimerPeriod, 0, False)
        ButtonStyle = 0
        ' Set by ConfirmReplaceNumber. This swallows the release that follows a replace-number
        ' choice, so the same touch does not also start a call or an edit.
        If _skipMouseUp Then
            _skipMouseUp = False
            Exit Sub
        End If
        ' Close removes MainForm.ContactPanelView. Search results are also reset when HoldLevel is
        ' not 0, or when SearchNumber is a single digit. So "5" resets them, but "55" or "ab" with
        ' HoldLevel 0 does not.
        If _selectedType = AppState.ContactDataType.Close Then
            If HoldLevel = 0 Then
                If SearchNumber.Length = 1 AndAlso IsNumeric(SearchNumber) Then
                    MainForm.ContactPanelView.Dispose()
                    MainForm.ContactPanelView = Nothing
                    ResetSearchResults()
                Else
                    MainForm.ContactPanelView.Dispose()
                    MainForm.ContactPanelView = Nothing
                End If
            Else
                MainForm.ContactPanelView.Dispose()
                MainForm.ContactPanelView = Nothing
                ResetSearchResults()
            End If
        Else
            Select Case _selectedType
                Case AppState.ContactDataType.Name
                    ' Opens the name menu (Note, Copy, Edit, Delete, Cancel). The choice comes
                    ' back to NameMenuResult.
                    ShowMessageDialog(AddressOf NameMenuResult, 10, AppState.HjResult.Note, AppState.HjResult.Copy, AppState.HjResult.Edit, AppState.HjResult.Delete, AppState.HjResult.Cancel, ActiveContact.FullName)
                Case AppState.ContactDataType.Mobile
                    ' The number buttons share one pattern. When HoldLevel is 0, an empty field
                    ' opens entry to add it and a filled one is called. When HoldLevel is not 0,
                    ' edit entry opens with the current value already filled in.
                    If HoldLevel = 0 Then
                        If ActiveContact.Mobile = String.Empty Then
                            ShowTextEntry("", AppState.ContactDataType.Mobile, "Save Mobile", ActiveContact.Mobile)
                        Else
                            Try
                                StartCall(ActiveContact.Mobile, ActiveContact.FullName)
                            Catch ex As Exception
                                ' The dialog is shown before the exception is rethrown, so the
                                ' user sees the failing name and number. The exception still
                                ' propagates afterwards.
                                ShowMessageDialog(AddressOf SetResultOk, 15, AppState.HjResult.Close, ActiveContact.FullName, ActiveContact.Mobile)
                                Throw
                            End Try
                        End If
                    Else
                        ShowTextEntry(ActiveContact.Mobile, AppState.ContactDataType.Mobile, "Edit Mobile", ActiveContact.Mobile)
                    End If
                Case AppState.ContactDataType.Work
                    If HoldLevel = 0 Then
                        If ActiveContact.Work = String.Empty Then
                            ShowTextEntry("", AppState.ContactDataType.Work, "Save Work", ActiveContact.Work)
                        Else
                            Try
                                StartCall(ActiveContact.Work, ActiveContact.FullName)
                            Catch ex As Exception
                                ShowMessageDialog(AddressOf SetResultOk, 15, AppState.HjResult.Close, ActiveContact.FullName, ActiveContact.Work)
                                Throw
                            End Try
                        End If
                    Else
                        ShowTextEntry(ActiveContact.Work, AppState.ContactDataType.Work, "Edit Work", ActiveContact.Work)
                    End If
                Case AppState.ContactDataType.Home
                    If HoldLevel = 0 Then
                        If ActiveContact.Home = String.Empty Then
                            ShowTextEntry("", AppState.ContactDataType.Home, "Save Home", ActiveContact.Home)
                        Else
                            Try
                                StartCall(ActiveContact.Home, ActiveContact.FullName)
                            Catch ex As Exception
                                ShowMessageDialog(AddressOf SetResultOk, 15, AppState.HjResult.Close, ActiveContact.FullName, ActiveContact.Home)
                                Throw
                            End Try
                        End If
                    Else
                        ShowTextEntry(ActiveContact.Home, AppState.ContactDataType.Home, "Edit Home", ActiveContact.Home)
                    End If
                Case AppState.ContactDataType.Sms
                    ' SMS needs a mobile number. UseMessageForm chooses between the system compose
                    ' form and the in-app TextEntryControl.
                    If ActiveContact.Mobile <> String.Empty Then
                        If UseMessageForm Then
                            ShowComposeForm(True)
                        Else
                            ShowTextEntry(TextFor.Sms)
                        End If
                    Else
                        ShowMessageDialog(AddressOf SetResultOk, 1, AppState.HjResult.Close, "First add mobile phone number")
                    End If
                Case AppState.ContactDataType.Email
                    If HoldLevel = 0 Then
                        ' E-mail follows the same pattern as the number buttons, except that a
                        ' filled address opens a compose form instead of starting a call.
                        If ActiveContact.Email = String.Empty Then
                            ShowTextEntry("", AppState.ContactDataType.Email, "Save Email", ActiveContact.Email)
                        Else
                            If UseMessageForm Then
                                ShowComposeForm(False)
                            Else
                                ShowTextEntry(TextFor.Email)
                            End If
                        End If
                    Else
                        ShowTextEntry(ActiveContact.Email, AppState.ContactDataType.Email, "Edit Email", ActiveContact.Email)
                    End If
                Case AppState.ContactDataType.NewFastDial
                    ' Fast dial and Outlook do not depend on HoldLevel.
                    ToggleFastDial()
                Case AppState.ContactDataType.More
                    ShowOutlookContact()

            End Select

        End If
    End Sub

    ''' <summary>
    ''' For SMS, a recipient is built from the full name and mobile number, and an empty message
    ''' opens in the system compose form. For e-mail, only EmailAccount and the address are passed.
    ''' </summary>
    Private Sub ShowComposeForm(ByVal IsSms As Boolean)
        If IsSms Then
            ' The recipient is disposed when the Using block ends, after DisplayComposeForm has
            ' returned.
            Using recip As New Microsoft.WindowsMobile.PocketOutlook.Recipient(ActiveContact.FullName, ActiveContact.Mobile)
                Dim oSmsMessage As New Microsoft.WindowsMobile.PocketOutlook.SmsMessage

                oSmsMessage.To.Add(recip)

                oSmsMessage.Body = String.Empty

                ' Display the SMS message
                Microsoft.WindowsMobile.PocketOutlook.MessagingApplication.DisplayComposeForm(oSmsMessage)
            End Using
        Else
            Microsoft.WindowsMobile.PocketOutlook.MessagingApplication.DisplayComposeForm(EmailAccount, ActiveContact.Email)
        End If
    End Sub

    ''' <summary>
    ''' _skipMouseUp is set first, so the release of this touch is ignored however the choice is
    ''' handled. A filled field asks for confirmation. An empty one is replaced at once, as if Yes
    ''' had been chosen.
    ''' </summary>
    Private Sub ConfirmReplaceNumber(ByVal dataType As AppState.ContactDataType)
        _skipMouseUp = True
        Select Case dataType
            Case AppState.ContactDataType.Mobile
                If ActiveContact.Mobile <> String.Empty Then
                    ShowMessageDialog(AddressOf ReplaceNumberResult, 16, AppState.HjResult.Yes, AppState.HjResult.Cancel, "Mobile")
                Else
                    ReplaceNumberResult(AppState.HjResult.Yes)
                End If
            Case AppState.ContactDataType.Work
                If ActiveContact.Work <> String.Empty Then
                    ShowMessageDialog(AddressOf ReplaceNumberResult, 16, AppState.HjResult.Yes, AppState.HjResult.Cancel, "Work")
                Else
                    ReplaceNumberResult(AppState.HjResult.Yes)
                End If
            Case AppState.ContactDataType.Home
                If ActiveContact.Home <> String.Empty Then
                    ShowMessageDialog(AddressOf ReplaceNumberResult, 16, AppState.HjResult.Yes, AppState.HjResult.Cancel, "Home")
                Else
                    ReplaceNumberResult(AppState.HjResult.Yes)
                End If
            ' Close leaves number-picking mode and clears _skipMouseUp, so the following MouseUp
            ' runs the normal Close handling.
            Case AppState.ContactDataType.Close
                IsSelectingContactForNumber = False
                IsNumberFromKeypad = False
                _skipMouseUp = False
        End Select
    End Sub

    ''' <summary>
    ''' Handles the name menu. Delete asks again before deleting, Edit and Note open text entry, and
    ''' Copy stores the contact's details in the shared Copied fields. Cancel and any other result
    ''' do nothing.
    ''' </summary>
    Private Sub NameMenuResult(ByVal result As AppState.HjResult)
        If result = AppState.HjResult.Delete Then
            ShowMessageDialog(AddressOf DeleteContactResult, 13, AppState.HjResult.Delete, AppState.HjResult.Cancel, ActiveContact.FullName)
        ElseIf result = AppState.HjResult.Edit Then
            ' _selectedType is Name at this point, because only the name button opens this menu.
            ShowTextEntry(ActiveContact.FullName, _selectedType, "Edit Name", ActiveContact.FullName)
        ElseIf result = AppState.HjResult.Note Then
            ShowTextEntry(TextFor.Memo)
        ElseIf result = AppState.HjResult.Copy Then
            Dim hasNumberToSms As Boolean
            ' CopiedName is set on every Copy. CopiedMobile and CopiedWork are set only when this
            ' contact has those numbers, otherwise they keep earlier values.
            CopiedName = ActiveContact.FullName
            ' In VB string comparison Nothing equals an empty string, so this passes only for a
            ' non-empty number. The home number is not copied.
            If ActiveContact.Mobile <> Nothing AndAlso ActiveContact.Mobile <> String.Empty Then
                hasNumberToSms = True
                CopiedMobile = ActiveContact.Mobile
            End If
            If ActiveContact.Work <> Nothing AndAlso ActiveContact.Work <> String.Empty Then
                hasNumberToSms = True
                CopiedWork = ActiveContact.Work
            End If
            If hasNumberToSms = False Then
                ShowMessageDialog(AddressOf SetResultOk, 1, AppState.HjResult.Close, "Contact dose not have a work or Mobile phone Number")
            Else
                ResetSearchResults()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Only a Delete answer acts. Id and name are captured before RemoveContactFromList, because
    ''' after removal _contactIndex no longer points at this contact. The list entry goes first and
    ''' the Outlook contact second, so an Outlook failure leaves the contact already out of the
    ''' list.
    ''' </summary>
    Private Sub DeleteContactResult(ByVal result As AppState.HjResult)
        If result = AppState.HjResult.Delete Then
            ShowWaitMessage(Me, Color.DarkRed)
            Dim CId As Integer = ActiveContact.Id
            Dim CName As String = ActiveContact.FullName
            Dim DeleteResult As Boolean
            If Not RemoveContactFromList() Then
                ShowMessageDialog(AddressOf CloseAfterMessage, 0, AppState.HjResult.Close, "Fail deleting contact")
            Else
                Using OlSession As New Microsoft.WindowsMobile.PocketOutlook.OutlookSession
                    Dim OlContact As Microsoft.WindowsMobile.PocketOutlook.Contact
                    For I As Integer = 0 To OlSession.Contacts.Items.Count - 1
                        OlContact = OlSession.Contacts.Items(I)
                        ' Only items whose ItemId text is numeric can match. The first match is
                        ' deleted and the scan stops.
                        If IsNumeric(OlContact.ItemId.ToString) Then
                            If CInt(OlContact.ItemId.ToString) = CId Then
                                Try
                                    OlContact.Delete()
                                    DeleteResult = True
                                Catch ex As ComponentModel.Win32Exception
                                    DeleteResult = False
                                    ShowMessageDialog(AddressOf CloseAfterMessage, 18, AppState.HjResult.Close, CName)
                                    ' Returning here leaves the Using block, so the Outlook
                                    ' session is still disposed.
                                    Return
                                End Try
                                Exit For
                            End If
                        End If
                    Next
                End Using
                ' DeleteResult stays False when no Outlook item matched the id, and that case
                ' shows the same failure dialog as a failed delete.
                If DeleteResult Then
                    Dispose()
                    ResetSearchResults()
                Else
                    ShowMessageDialog(AddressOf CloseAfterMessage, 18, AppState.HjResult.Close, CName)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False when RemoveAt rejects the index. Other exceptions are rethrown.
    ''' ResetSearchResults runs only after a successful removal.
    ''' </summary>
    Private Function RemoveContactFromList() As Boolean
        Try
            Contacts.RemoveAt(_contactIndex)
            ResetSearchResults()
        Catch ex As ArgumentOutOfRangeException
            Return False
        Catch ex As ArgumentNullException
            Return False
        Catch ex As Exception
            Throw
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Whatever the result, the form is disposed and the search results are reset.
    ''' </summary>
    Private Sub CloseAfterMessage(ByVal result As AppState.HjResult)
        If result = AppState.HjResult.Close Then
            Dispose()
            ResetSearchResults()
        Else
            Dispose()
            ResetSearchResults()
        End If
    End Sub

    ''' <summary>
    ''' The field to change comes from _selectedType, not from a parameter, so this must run while
    ''' the MouseDown selection is still current. IsNumberAdded is cleared first, so Name, Email and
    ''' other types change nothing.
    ''' </summary>
    Private Sub ReplaceNumberResult(ByVal result As AppState.HjResult)
        IsNumberAdded = False
        If result = AppState.HjResult.Yes Then
            Dim contact As StructureContact = ActiveContact
            With contact
                Select Case _selectedType
                    Case AppState.ContactDataType.Home
                        ' NumberToAdd is the number being assigned while in number-picking mode.
                        .Home = NumberToAdd
                        IsNumberAdded = True
                    Case AppState.ContactDataType.Work
                        .Work = NumberToAdd
                        IsNumberAdded = True
                    Case AppState.ContactDataType.Mobile
                        .Mobile = NumberToAdd
                        IsNumberAdded = True
                End Select
                ' On success, picking mode ends, the edited local is written back, Outlook is
                ' updated, and all nine buttons are redrawn at once without waiting for a Paint
                ' event. Any answer other than Yes leaves picking mode on.
                If IsNumberAdded Then
                    IsSelectingContactForNumber = False
                    IsNumberFromKeypad = False
                    IsNumberAdded = False
                    ActiveContact = contact
                    ShowWaitMessage(Me, Color.DarkGreen)

                    If Not UpdateOutlookContact() Then
                        ShowMessageDialog(AddressOf SetResultOk, 18, AppState.HjResult.Close, "Fail updating data to " & vbCrLf, ActiveContact.FullName)
                    End If
                    ButtonStyle = 0
                    Using G1 As Graphics = CreateGraphics
                        ' DrawButtons(0, 8) draws every button, so the whole surface is repainted
                        ' in the normal style.
                        Using I1 As Image = DrawButtons(0, 8)
                            G1.DrawImage(I1, 0, 0)
                        End Using
                    End Using
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Stores the slot number shown on the fast dial button. It does not repaint; the new text
    ''' appears on the next paint.
    ''' </summary>
    Friend Sub SetFastDialNumber(ByVal newNumber As Integer)
        _fastDialNumber = newNumber
    End Sub

    ''' <summary>
    ''' SaveNewData branches on these values, not on their order. The member names become user
    ''' messages through ToString with underscores replaced, so renaming a member changes what the
    ''' user reads.
    ''' </summary>
    Public Enum NewDataCheckResults
        DoNotneedToSave = 0
        Email_string_looks_incorrect = 1
        Confirm_deleting_data = 2
        Confirm_editing_data = 6
        Phone_number_looks_too_short = 3
        Phone_number_looks_incorrect = 7
        Can_not_save_empty_name = 4
        Contact_name_Too_small = 5
        Save = 9
    End Enum
    ''' <summary>
    ''' Every result except Save, DoNotneedToSave and the two name errors ends in a dialog. Those
    ''' dialogs keep the value in the pending fields, so ConfirmSaveResult can still save it. The
    ''' phone and e-mail warnings can therefore be overridden with Update.
    ''' </summary>
    Friend Sub SaveNewData(ByVal value As String, ByVal DataType As AppState.ContactDataType)
        Dim SaveNewDataResults As NewDataCheckResults = CheckNewData(value, DataType)
        If SaveNewDataResults = NewDataCheckResults.Save Then
            SaveData(value, DataType)
        ElseIf SaveNewDataResults = NewDataCheckResults.DoNotneedToSave Then
            BringToFront()
            ResetToClock()
        ElseIf SaveNewDataResults = NewDataCheckResults.Contact_name_Too_small OrElse SaveNewDataResults = NewDataCheckResults.Can_not_save_empty_name Then
            ShowMessageDialog(AddressOf SetResultOk, 0, AppState.HjResult.Close, SaveNewDataResults.ToString.Replace("_", " "))
        ElseIf SaveNewDataResults = NewDataCheckResults.Confirm_editing_data Then
            _pendingValue = value
            _pendingType = DataType
            ShowMessageDialog(AddressOf ConfirmSaveResult, 31, AppState.HjResult.Update, AppState.HjResult.Cancel, MainForm.ContactPanelView.ActiveContact.FullName & vbCrLf & DataType.ToString & vbCrLf & "New data: " & value & vbCrLf & vbCrLf & SaveNewDataResults.ToString.Replace("_", " "))
        ElseIf SaveNewDataResults = NewDataCheckResults.Confirm_deleting_data Then
            _pendingValue = value
            _pendingType = DataType
            ShowMessageDialog(AddressOf ConfirmSaveResult, 26, AppState.HjResult.Delete, AppState.HjResult.Cancel, MainForm.ContactPanelView.ActiveContact.FullName & vbCrLf & DataType.ToString & vbCrLf & vbCrLf & SaveNewDataResults.ToString.Replace("_", " "))
        Else
            Dim Msg2 As String = "The new data:" & vbCrLf & """" & value & """" & " (" & DataType.ToString & ") " & vbCrLf & "for " & vbCrLf & MainForm.ContactPanelView.ActiveContact.FullName & vbCrLf
            Dim Msg3 As String = "generate the follow worning: " & vbCrLf & SaveNewDataResults.ToString.Replace("_", " ") & """"
            _pendingValue = value
            _pendingType = DataType
            ShowMessageDialog(AddressOf ConfirmSaveResult, 0, AppState.HjResult.Update, AppState.HjResult.Cancel, Msg2 & Msg3)

        End If
    End Sub

    ''' <summary>
    ''' Compares against MainForm.ContactPanelView.ActiveContact rather than this instance, because
    ''' the method is Shared. The phone checks run in a fixed order: unchanged, then cleared, then
    ''' IsPhoneNumber, then length under 8, then replacing an existing value. For example, an empty
    ''' Home field and "" gives DoNotneedToSave, while "0312345678" replaced by "" gives
    ''' Confirm_deleting_data.
    ''' </summary>
    Friend Shared Function CheckNewData(ByVal value As String, ByVal DataType As AppState.ContactDataType) As NewDataCheckResults
        Select Case DataType
            Case AppState.ContactDataType.Home
                If MainForm.ContactPanelView.ActiveContact.Home = value Then
                    Return NewDataCheckResults.DoNotneedToSave
                ElseIf MainForm.ContactPanelView.ActiveContact.Home <> String.Empty AndAlso value = String.Empty Then
                    Return NewDataCheckResults.Confirm_deleting_data
                ElseIf Not IsPhoneNumber(value) Then
                    Return NewDataCheckResults.Phone_number_looks_incorrect
                ElseIf value.Length < 8 Then
                    Return NewDataCheckResults.Phone_number_looks_too_short
                ElseIf MainForm.ContactPanelView.ActiveContact.Home <> String.Empty AndAlso value <> String.Empty Then
                    Return NewDataCheckResults.Confirm_editing_data
                End If
                Return NewDataCheckResults.Save
            Case AppState.ContactDataType.Work
                If MainForm.ContactPanelView.ActiveContact.Work = value Then
                    Return NewDataCheckResults.DoNotneedToSave
                ElseIf MainForm.ContactPanelView.ActiveContact.Work <> String.Empty AndAlso value = String.Empty Then
                    Return NewDataCheckResults.Confirm_deleting_data
                ElseIf Not IsPhoneNumber(value) Then
                    Return NewDataCheckResults.Phone_number_looks_incorrect
                ElseIf value.Length < 8 Then
                    Return NewDataCheckResults.Phone_number_looks_too_short
                ElseIf MainForm.ContactPanelView.ActiveContact.Work <> String.Empty AndAlso value <> String.Empty Then
                    Return NewDataCheckResults.Confirm_editing_data
                End If
                Return NewDataCheckResults.Save
            Case AppState.ContactDataType.Mobile
                If MainForm.ContactPanelView.ActiveContact.Mobile = value Then
                    Return NewDataCheckResults.DoNotneedToSave
                ElseIf MainForm.ContactPanelView.ActiveContact.Mobile <> String.Empty AndAlso value = String.Empty Then
                    Return NewDataCheckResults.Confirm_deleting_data
                ElseIf Not IsPhoneNumber(value) Then
                    Return NewDataCheckResults.Phone_number_looks_incorrect
                ElseIf value.Length < 8 Then
                    Return NewDataCheckResults.Phone_number_looks_too_short
                ElseIf MainForm.ContactPanelView.ActiveContact.Mobile <> String.Empty AndAlso value <> String.Empty Then
                    Return NewDataCheckResults.Confirm_editing_data
                End If
                Return NewDataCheckResults.Save
            Case AppState.ContactDataType.Email
                If MainForm.ContactPanelView.ActiveContact.Email = value Then
                    Return NewDataCheckResults.DoNotneedToSave
                ElseIf MainForm.ContactPanelView.ActiveContact.Email <> String.Empty AndAlso value = String.Empty Then
                    Return NewDataCheckResults.Confirm_deleting_data
                ElseIf value.LastIndexOf("@", StringComparison.Ordinal) = -1 OrElse value.LastIndexOf(".", StringComparison.Ordinal) = -1 Then
                    Return NewDataCheckResults.Email_string_looks_incorrect
                ElseIf MainForm.ContactPanelView.ActiveContact.Email <> String.Empty AndAlso value <> String.Empty Then
                    Return NewDataCheckResults.Confirm_editing_data
                End If
                Return NewDataCheckResults.Save
            Case AppState.ContactDataType.Name
                ' An empty name is rejected before the equality test, so it fails even if the
                ' current name is also empty. A one-character name is rejected as too small.
                If value = String.Empty Then
                    Return NewDataCheckResults.Can_not_save_empty_name
                ElseIf MainForm.ContactPanelView.ActiveContact.FullName = value Then
                    Return NewDataCheckResults.DoNotneedToSave
                ElseIf value.Length < 2 Then
                    Return NewDataCheckResults.Contact_name_Too_small
                ElseIf MainForm.ContactPanelView.ActiveContact.FullName <> String.Empty AndAlso value <> String.Empty Then
                    Return NewDataCheckResults.Confirm_editing_data
                ElseIf MainForm.ContactPanelView.ActiveContact.FullName = value Then
                    Return NewDataCheckResults.DoNotneedToSave
                End If
                Return NewDataCheckResults.Save
        End Select
        ' Types not handled above return Nothing, which is 0 (DoNotneedToSave). SaveNewData then
        ' only returns to the clock.
        Return Nothing
    End Function

    ''' <summary>
    ''' Cancel does nothing and leaves the pending value where it is. The next SaveNewData
    ''' overwrites it.
    ''' </summary>
    Private Sub ConfirmSaveResult(ByVal result As AppState.HjResult)
        If result = AppState.HjResult.Delete OrElse result = AppState.HjResult.Edit OrElse result = AppState.HjResult.Update Then
            SaveData(_pendingValue, _pendingType)
        End If
    End Sub

    ''' <summary>
    ''' Returns to the clock view first. It then edits a local copy of the contact and writes it
    ''' back through ActiveContact before UpdateOutlookContact reads it. Refresh repaints only when
    ''' the Outlook update succeeded.
    ''' </summary>
    Private Sub SaveData(ByVal value As String, ByVal DataType As AppState.ContactDataType)
        BringToFront()
        ResetToClock()
        Dim contact As StructureContact = ActiveContact
        With contact
            Select Case DataType
                Case AppState.ContactDataType.Home
                    .Home = value
                Case AppState.ContactDataType.Work
                    .Work = value
                Case AppState.ContactDataType.Mobile
                    .Mobile = value
                Case AppState.ContactDataType.Email
                    .Email = value
                Case AppState.ContactDataType.Name
                    .NewName(value)
            End Select
            ' The wait message goes on MainForm.ContactPanelView, not on Me.
            ShowWaitMessage(MainForm.ContactPanelView, Color.DarkGreen)
            ActiveContact = contact
        End With
        If Not UpdateOutlookContact() Then
            ShowMessageDialog(AddressOf SetResultOk, 18, AppState.HjResult.Close, ActiveContact.FullName & vbCrLf & "Fail saveing data")
        Else
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Finds the Outlook contact whose numeric ItemId equals the contact's Id. It appends a blank
    ''' line, the current short date and time, a line break, and the text to the end of the Body.
    ''' Returns False when no item matches or Outlook rejects the update.
    ''' </summary>
    Friend Function AppendNote(ByVal TextToSave As String) As Boolean
        Dim UpdateContact As Boolean
        Using O1 As New Microsoft.WindowsMobile.PocketOutlook.OutlookSession
            Dim OC1 As Microsoft.WindowsMobile.PocketOutlook.Contact = Nothing
            For I As Integer = 0 To O1.Contacts.Items.Count - 1
                If IsNumeric(O1.Contacts.Items(I).ItemId.ToString) Then
                    If CInt(O1.Contacts.Items(I).ItemId.ToString) = ActiveContact.Id Then
                        OC1 = O1.Contacts.Items(I)
                        UpdateContact = True
                        Exit For
                    End If
                End If
            Next
            If UpdateContact = False Then
                Return False
            Else
                Try
                    ' Earlier notes are kept. For Body "x" and text "call back", the result is
                    ' "x", a blank line, the date-and-time line, then "call back".
                    Dim OldBody As String = OC1.Body
                    OC1.Body = OldBody & vbCrLf & vbCrLf & Now().ToShortDateString & " " &
                        Now().ToShortTimeString & vbCrLf & TextToSave
                    OC1.Update()
                Catch ex As Microsoft.WindowsMobile.PocketOutlook.PocketOutlookException
                    Return False
                End Try
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Pushes every name part, the e-mail and all three numbers from ActiveContact in a single
    ''' Update, so empty fields in the contact clear the matching Outlook fields. Returns False when
    ''' no item matches or Outlook throws.
    ''' </summary>
    Friend Function UpdateOutlookContact() As Boolean
        Dim UpdateContact As Boolean
        Using O1 As New Microsoft.WindowsMobile.PocketOutlook.OutlookSession
            Dim OC1 As Microsoft.WindowsMobile.PocketOutlook.Contact = Nothing
            For I As Integer = 0 To O1.Contacts.Items.Count - 1
                If IsNumeric(O1.Contacts.Items(I).ItemId.ToString) Then
                    If CInt(O1.Contacts.Items(I).ItemId.ToString) = ActiveContact.Id Then
                        OC1 = O1.Contacts.Items(I)
                        UpdateContact = True
                        Exit For
                    End If
                End If
            Next
            If UpdateContact = False Then
                Return False
            Else
                Try
                    OC1.LastName = ActiveContact.LastName
                    OC1.MiddleName = ActiveContact.MiddleName
                    OC1.FirstName = ActiveContact.FirstName
                    OC1.Email1Address = ActiveContact.Email
                    OC1.MobileTelephoneNumber = ActiveContact.Mobile
                    OC1.BusinessTelephoneNumber = ActiveContact.Work
                    OC1.HomeTelephoneNumber = ActiveContact.Home
                    OC1.Update()
                Catch ex As Microsoft.WindowsMobile.PocketOutlook.PocketOutlookException
                    Return False

                End Try


            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Places a new TextEntryControl over the whole MainForm and records the starting text in
    ''' SearchNumber. The overload that takes only a TextFor leaves SearchNumber unchanged.
    ''' </summary>
    Private Shared Sub ShowTextEntry(ByVal data As String, ByVal dataType As AppState.ContactDataType, ByVal helpText As String, ByVal oldText As String)
        MainForm.SmsPanelView = New TextEntryControl(data, helpText, oldText, dataType)
        MainForm.SmsPanelView.Location = New Point(0, 0)
        MainForm.Controls.Add(MainForm.SmsPanelView)
        SearchNumber = data
        MainForm.SmsPanelView.BringToFront()
    End Sub

    Private Shared Sub ShowTextEntry(ByVal textboxFor As AppState.TextFor)
        MainForm.SmsPanelView = New TextEntryControl(textboxFor)
        MainForm.SmsPanelView.Location = New Point(0, 0)
        MainForm.Controls.Add(MainForm.SmsPanelView)
        MainForm.SmsPanelView.BringToFront()
    End Sub

    ''' <summary>
    ''' Opens the system contact dialog for the first Outlook item whose numeric ItemId equals the
    ''' contact's Id, then repaints. If nothing matches, a dialog with the contact's name is shown.
    ''' </summary>
    Private Sub ShowOutlookContact()
        Dim Match As Boolean = False
        Using olSession As New Microsoft.WindowsMobile.PocketOutlook.OutlookSession
            Dim OlItemsCount As Integer = olSession.Contacts.Items.Count
            Dim id As Integer = ActiveContact.Id
            For I As Integer = 0 To OlItemsCount - 1
                Dim OlContact As Microsoft.WindowsMobile.PocketOutlook.Contact = olSession.Contacts.Items(I)
                If IsNumeric(OlContact.ItemId.ToString) Then
                    If CInt(OlContact.ItemId.ToString) = id Then
                        Match = True
                        OlContact.ShowDialog()
                        Refresh()
                        Exit For
                    End If
                End If
            Next
        End Using
        If Match = False Then ShowMessageDialog(AddressOf SetResultOk, 18, AppState.HjResult.Close, ActiveContact.FullName)

    End Sub

    ''' <summary>
    ''' A contact already in fast dial is offered for removal. Otherwise at least one phone number
    ''' is required before FastDialForm opens for this contact's Id.
    ''' </summary>
    Private Sub ToggleFastDial()
        If _fastDialNumber > 0 Then
            ShowMessageDialog(AddressOf RemoveFastDialResult, 14, AppState.HjResult.Delete, AppState.HjResult.Cancel, ActiveContact.FullName)
            Exit Sub
        End If
        If ActiveContact.Mobile = String.Empty AndAlso ActiveContact.Work = String.Empty AndAlso ActiveContact.Home = String.Empty Then
            ShowMessageDialog(AddressOf SetResultOk, 1, AppState.HjResult.Close, ActiveContact.FullName & " dose not have any phone number!")
        Else
            MainForm.FastDialView = New FastDialForm(ActiveContact.Id)
            MainForm.Controls.Add(MainForm.FastDialView)
            MainForm.FastDialView.BringToFront()
            MainForm.FastDialView.Refresh()

        End If
    End Sub

    ''' <summary>
    ''' Works on slot _fastDialNumber minus one, so slot 3 clears the third child of the document
    ''' element. Only its text is emptied; the node stays, so the other slots keep their positions.
    ''' </summary>
    Private Sub RemoveFastDialResult(ByVal result As AppState.HjResult)
        If _fastDialNumber < 1 Then
            Refresh()
            Exit Sub
        End If

        Dim FastDialPos As Integer = _fastDialNumber - 1
        If result = AppState.HjResult.Delete Then
            Try
                Dim xmlSpeedDial As New Xml.XmlDocument
                ' With no resolver, external resources referenced by the file are not fetched
                ' while it loads.
                xmlSpeedDial.XmlResolver = Nothing
                xmlSpeedDial.Load(FastDialFilePath)
                xmlSpeedDial.DocumentElement.ChildNodes(FastDialPos).InnerText = String.Empty
                xmlSpeedDial.Save(FastDialFilePath)
                xmlSpeedDial = Nothing
            Catch ex As IO.FileNotFoundException
                ShowMessageDialog(AddressOf SetResultOk, 29, AppState.HjResult.Close, "co550" & vbCrLf, ex.Message)
                Exit Sub
            Catch ex As Xml.XmlException
                ShowMessageDialog(AddressOf SetResultOk, 29, AppState.HjResult.Close, "co556" & vbCrLf, ex.Message)
                Exit Sub
            Catch ex As Exception
                ShowMessageDialog(AddressOf SetResultOk, 29, AppState.HjResult.Close, "co567" & vbCrLf, ex.Message)
                Throw

            End Try
            ' The in-memory list and the button text are cleared only after the file was saved.
            RecentNumbers(FastDialPos) = Nothing
            _fastDialNumber = 0
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Left empty, so the background is not erased before Paint draws a bitmap the size of the form
    ''' at the origin.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub

    ''' <summary>
    ''' Re-registers the paint handler with MainForm on every paint. With ButtonStyle 1, only the
    ''' selected button is copied, clipped to its rectangle. Otherwise all nine buttons are drawn,
    ''' followed by a one-pixel border in the day or night pen.
    ''' </summary>
    Private Sub ContactInfoForm_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        MainForm._paintHandler = AddressOf PaintButtons
        ' PaintRectangle is the first index drawn and StartPaint the last, as passed to
        ' DrawButtons.
        Dim PaintRectangle, StartPaint As Integer
        If ButtonStyle = 1 Then
            PaintRectangle = _selectedIndex
            StartPaint = _selectedIndex
        Else
            PaintRectangle = 0
            StartPaint = _buttonRects.Length - 1
        End If

        Using SI As Image = DrawButtons(PaintRectangle, StartPaint)
            If ButtonStyle = 1 Then
                Using Re As New Region(_buttonRects(PaintRectangle).Rectangle)
                    e.Graphics.Clip = Re
                    e.Graphics.DrawImage(SI, 0, 0)
                    e.Graphics.ResetClip()
                End Using
            Else
                e.Graphics.DrawImage(SI, 0, 0)
            End If
            If IsDayMode Then
                e.Graphics.DrawRectangle(pen_dayC, 0, 0, Width - 1, Height - 1)
            Else
                e.Graphics.DrawRectangle(pen_NightC, 0, 0, Width - 1, Height - 1)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Draws straight to the form through CreateGraphics, outside a Paint event. ButtonStyle 1 or 2
    ''' redraws only the selected button. Unlike the Paint handler, it draws no border.
    ''' </summary>
    Friend Sub PaintButtons()
        Dim PaintRectangle, StartPaint As Integer
        Dim OnePaint As Boolean = (ButtonStyle = 1 OrElse ButtonStyle = 2)
        If OnePaint Then
            PaintRectangle = _selectedIndex
            StartPaint = _selectedIndex
        Else
            PaintRectangle = 0
            StartPaint = _buttonRects.Length - 1
        End If

        Using G1 As Graphics = CreateGraphics

            Using I1 As Image = DrawButtons(PaintRectangle, StartPaint)
                If OnePaint Then
                    ' The bitmap is the size of the form. Clipping to the button rectangle copies
                    ' only the freshly drawn button and leaves the rest of the screen untouched.
                    Using Re As New Region(_buttonRects(PaintRectangle).Rectangle)
                        G1.Clip = Re
                        G1.DrawImage(I1, 0, 0)
                        G1.ResetClip()
                    End Using
                Else
                    G1.DrawImage(I1, 0, 0)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns a new bitmap the size of the form, with buttons fromRectangle through toRectangle
    ''' inclusive drawn at their layout positions. The caller owns the image and disposes it.
    ''' </summary>
    Private Function DrawButtons(ByVal fromRectangle As Integer, ByVal toRectangle As Integer) As Image

        Dim buttonsImage As New Bitmap(Width, Height)

        Dim textBrush As SolidBrush = GetAccentBrush()
        Dim grayBrush As SolidBrush = GetThemeBrush(AppState.BrushesColor.DarkGray_LightGray)
        Using G1 As Graphics = Graphics.FromImage(buttonsImage)
            Using letterFont As New Font("Arial", 18, FontStyle.Bold)
                For I As Integer = fromRectangle To toRectangle
                    Dim Re As StructureRectangle = _buttonRects(I)
                    ' Indexes 6 to 8 form the bottom row and index 0 the name line. Each gets its
                    ' own button colour, and the rest use the contact colour.
                    If I > 5 Then
                        Using I1 As Image = CreateButtonImage(Re.Rectangle, AppState.AppColor.ContactBottomLine, 4)
                            G1.DrawImage(I1, Re.Rectangle.X, Re.Rectangle.Y)
                        End Using
                    ElseIf I = 0 Then
                        Using I1 As Image = CreateButtonImage(Re.Rectangle, AppState.AppColor.ContactToopLine, 4)
                            G1.DrawImage(I1, Re.Rectangle.X, Re.Rectangle.Y)
                        End Using
                    Else
                        Using I1 As Image = CreateButtonImage(Re.Rectangle, AppState.AppColor.Contact, 4)
                            G1.DrawImage(I1, Re.Rectangle.X, Re.Rectangle.Y)
                        End Using
                    End If

                    Select Case I
                        Case 0
                            ' The company line is drawn under the name. When the company equals
                            ' the last name, a note about the Outlook company field appears in its
                            ' place. Without a company, the name is centred in the whole button.
                            If ActiveContact.CompanyName <> String.Empty Then
                                ' The two text areas overlap: the name spans 0 to 32 and the
                                ' company 24 to 41, both in scaled units.
                                Dim textName As New RectangleF(0, 0, 239 * ScaleFactor, 32 * ScaleFactor)
                                Dim textCompanyName As New RectangleF(0, 24 * ScaleFactor, 239 * ScaleFactor, 17 * ScaleFactor)

                                If ActiveContact.CompanyName <> ActiveContact.LastName Then
                                    G1.DrawString(ActiveContact.FullName, TopLineFont, textBrush, textName, CenterBothStringFormat)
                                    G1.DrawString(ActiveContact.CompanyName, Arial11Regular, GetAccentBrush, textCompanyName, CenterBothStringFormat)
                                Else
                                    G1.DrawString(ActiveContact.FullName, TopLineFont, textBrush, textName, CenterBothStringFormat)
                                    G1.DrawString("(Outlook company field)", Arial10Regular, GetThemeBrush(AppState.BrushesColor.DarkRed_Yellow), textCompanyName, CenterBothStringFormat)
                                End If
                            Else
                                G1.DrawString(ActiveContact.FullName, TopLineFont, textBrush, Re.RectangleF, CenterBothStringFormat)

                            End If
                        Case 1
                            ' The letter is drawn 10 by 15 scaled units from the button's corner.
                            ' An empty field shows a grey "add" prompt instead of the number.
                            G1.DrawString("H", letterFont, GetThemeBrush(AppState.BrushesColor.RosyBrown), Re.Rectangle.X + 10 * ScaleFactor, Re.Rectangle.Y + 15 * ScaleFactor)
                            If ActiveContact.Home = String.Empty Then
                                G1.DrawString("Add Home No'", Arial14Regular, grayBrush, Re.RectangleF, CenterBothStringFormat)
                            Else
                                G1.DrawString(ActiveContact.Home, Arial14Regular, textBrush, Re.RectangleF, CenterBothStringFormat)
                            End If
                        Case 2
                            G1.DrawString("W", letterFont, GetThemeBrush(AppState.BrushesColor.RosyBrown), Re.Rectangle.X + 10 * ScaleFactor, Re.Rectangle.Y + 15 * ScaleFactor)
                            If ActiveContact.Work = String.Empty Then
                                G1.DrawString("Add Work No'", Arial14Regular, grayBrush, Re.RectangleF, CenterBothStringFormat)
                            Else
                                G1.DrawString(ActiveContact.Work, Arial14Regular, textBrush, Re.RectangleF, CenterBothStringFormat)
                            End If
                        Case 3
                            G1.DrawString("M", letterFont, GetThemeBrush(AppState.BrushesColor.RosyBrown), Re.Rectangle.X + 10 * ScaleFactor, Re.Rectangle.Y + 15 * ScaleFactor)
                            If ActiveContact.Mobile = String.Empty Then
                                G1.DrawString("Add Mobile No'", Arial14Regular, grayBrush, Re.RectangleF, CenterBothStringFormat)
                            Else
                                G1.DrawString(ActiveContact.Mobile, Arial14Regular, textBrush, Re.RectangleF, CenterBothStringFormat)
                            End If

                        Case 4
                            If ActiveContact.Email = String.Empty Then
                                G1.DrawString("Add Email", Arial14Regular, grayBrush, Re.RectangleF, CenterBothStringFormat)
                            Else
                                G1.DrawString("Email", Arial14Regular, textBrush, Re.RectangleF, CenterBothStringFormat)
                            End If
                        Case 5
                            ' Greyed when there is no mobile number, matching the check MouseUp
                            ' makes before opening SMS.
                            If ActiveContact.Mobile = String.Empty Then
                                G1.DrawString("Sms", Arial14Regular, grayBrush, Re.RectangleF, CenterBothStringFormat)
                            Else
                                G1.DrawString("Sms", Arial14Regular, textBrush, Re.RectangleF, CenterBothStringFormat)
                            End If
                        Case 8
                            G1.DrawString("Outlook", Arial13Regular, textBrush, Re.RectangleF, CenterBothStringFormat)
                        Case 7
                            ' Offline mode uses different ShrinkRectangle arguments for the fast
                            ' dial caption. The slot number is shown when the contact has one.
                            If IsOfflineMode Then
                                If _fastDialNumber = 0 Then
                                    G1.DrawString("Add to fast dial", Arial11Regular, textBrush, ShrinkRectangle(Re.Rectangle, 9, 6), CenterStringFormat)
                                Else
                                    G1.DrawString("In fast dial " & _fastDialNumber.ToString(Globalization.CultureInfo.CurrentCulture), Arial11Regular, GetAccentBrush, ShrinkRectangle(Re.Rectangle, 9, 6), CenterStringFormat)
                                End If
                            Else
                                If _fastDialNumber = 0 Then
                                    G1.DrawString("Add to fast dial", Arial11Regular, textBrush, ShrinkRectangle(Re.Rectangle, 3, 6), CenterStringFormat)
                                Else
                                    G1.DrawString("In fast dial " & _fastDialNumber.ToString(Globalization.CultureInfo.CurrentCulture), Arial11Regular, GetAccentBrush, ShrinkRectangle(Re.Rectangle, 3, 6), CenterStringFormat)
                                End If
                            End If

                        Case 6
                            G1.DrawString("Close", Arial13Regular, textBrush, Re.RectangleF, CenterBothStringFormat)

                    End Select
                Next
            End Using

        End Using
        Return buttonsImage

    End Function

    ''' <summary>
    ''' The buttons by ContactDataType: the name and the three numbers full width, e-mail and SMS
    ''' side by side, then Close, fast dial and Outlook along the bottom.
    ''' </summary>
    Private Sub LayoutButtons()
        ' The form is split into six rows with integer division, and the bottom row takes the
        ' remainder. For 240 by 320, rows are 53 high and start at 0, 53, 106, 159 and 212. The
        ' bottom row starts at 265 and is 55 high, with three buttons 80 wide.
        Dim rowHeight As Integer = Height \ 6
        Dim halfWidth As Integer = Width \ 2
        Dim thirdWidth As Integer = Width \ 3
        For i As Integer = 0 To 3
            _buttonRects(i).Rectangle = New Rectangle(0, i * rowHeight, Width, rowHeight)
        Next
        ' These rectangles are indexed by enum value, while DrawButtons draws the Email and Sms
        ' captions at 4 and 5. The two line up only when those enum values are 4 and 5.
        _buttonRects(AppState.ContactDataType.Email).Rectangle = New Rectangle(0, 4 * rowHeight, halfWidth, rowHeight)
        _buttonRects(AppState.ContactDataType.Sms).Rectangle = New Rectangle(halfWidth, 4 * rowHeight, Width - halfWidth, rowHeight)
        For i As Integer = 6 To 8
            _buttonRects(i).Rectangle = New Rectangle((i - 6) * thirdWidth, 5 * rowHeight, thirdWidth, Height - 5 * rowHeight)
        Next
    End Sub

End Class
