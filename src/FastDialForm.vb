' Shows a full-screen grid of fast-dial slots: ten contact slots per page across three pages,
' which map to RecentNumbers entries 0 to 29, plus Left, Close and Right buttons. Constructors lay
' out the shared rectangles and load the names for the current page. OnPaint renders the whole
' screen through CreateImage, while RedrawPressedSlot repaints only the touched rectangle on press
' and release. MouseDown records pressedIndex and may start a long-touch timer, and MouseUp acts
' on that index: it changes page, closes, calls, or opens contact details when HoldLevel is
' non-zero. In assign mode, the first plain tap on a slot stores assignContactId there through
' SaveSlot, which updates both RecentNumbers and the XML file at FastDialFilePath.
Imports System.Xml
Imports System.IO
Partial Friend NotInheritable Class FastDialForm
    Inherits Control

#Region "Cosntructors"

    ''' <summary>
    ''' Assign-mode constructor: the next plain tap on a slot stores ContactId there instead of
    ''' calling it.
    ''' </summary>
    Public Sub New(ByVal ContactId As Integer)
        InitializeComponent()
        assignContactId = ContactId
        MainForm._paintHandler = AddressOf RedrawPressedSlot
        Me.Size = New Size(DisplayWidth, DisplayHeight)
        assignMode = True
        MainForm.Text = "Fast dial members"
        ButtonStyle = 0
        CalculateSlotRectangles()
        LoadSlotNames()
    End Sub


    Public Sub New()
        InitializeComponent()
        Me.Size = New Size(DisplayWidth, DisplayHeight)
        LoadSlotNames()
        MainForm.Text = "Fast dial"
        ButtonStyle = 0
        CalculateSlotRectangles()
        LoadSlotNames()
    End Sub

#End Region

#Region "Methods And Functions"

    ''' <summary>
    ''' Fills slotNames from RecentNumbers entries page*10 to page*10+9; e.g. page 2 reads entries
    ''' 20 to 29.
    ''' </summary>
    Private Sub LoadSlotNames()

        Dim slotValue As String
        For i As Integer = 0 To 9I
            slotValue = RecentNumbers(page * 10I + i)
            ' In VB, comparing a String to Nothing with = treats Nothing as empty, so both tests
            ' match a missing entry.
            If slotValue = Nothing OrElse slotValue = String.Empty Then
                slotNames(i) = String.Empty
            Else
                ' Non-empty entries must be numeric text, because CInt throws otherwise. A lookup
                ' that yields Nothing becomes empty so that later comparisons and measuring get a
                ' string.
                Dim contactID As Integer = CInt(RecentNumbers(page * 10I + i))
                slotNames(i) = GetContactFullName(contactID)
                If slotNames(i) = Nothing Then slotNames(i) = String.Empty
            End If
        Next

    End Sub

    ''' <summary>
    ''' The indexes are 0 to 9 for the slots, 10 for Left, 11 for Close and 12 for Right. Only the
    ''' first matching rectangle is handled. A tap that misses every rectangle sets pressedIndex
    ''' to -1, and its release does nothing.
    ''' </summary>
    Private Sub FastDialForm_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseDown
        ' HoldLevel is cleared on every press, and MouseUp treats any non-zero value at release as
        ' a hold.
        HoldLevel = 0
        pressedIndex = -1
        For i As Integer = 0 To slotRectangles.Length - 1
            If slotRectangles(i).Contains(e.X, e.Y) Then
                ' ButtonStyle stays 1 until MouseUp sets it back to 0 and redraws the same
                ' rectangle.
                ButtonStyle = 1
                pressedIndex = i
                pressedRectangle = slotRectangles(i)
                RedrawPressedSlot()
                Win32.NativeMethods.PlayAppClick(False)
                ' The long-touch timer starts only for slots 0 to 9 that show a name; navigation
                ' buttons and empty slots never start it.
                If i < 10 Then
                    If slotNames(i) <> String.Empty Then
                        MainForm.SetTimerState(TimerAction.FastDialMain, LongTouchInterval, 1, True)
                    End If
                End If
                Return
            End If
        Next
    End Sub

    Private Sub FastDialForm_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseUp
        ' The timer is switched back to ClockTimer on every release, including releases that
        ' missed all rectangles.
        MainForm.SetTimerState(TimerAction.ClockTimer, TimerPeriod, 0, False)
        If pressedIndex = -1 Then Return
        ButtonStyle = 0
        RedrawPressedSlot()

        Dim KeyId As Integer
        If pressedIndex = 10 Then
            ChangePage(True)
            Refresh()
        ElseIf pressedIndex = 11I Then
            ' Close disposes this control, clears MainForm's reference to it and resets the search
            ' results.
            Dispose()
            MainForm.FastDialView = Nothing
            ResetSearchResults()
        ElseIf pressedIndex = 12 Then
            ChangePage(False)
            Refresh()
        Else
            ' Converts the on-page slot into a RecentNumbers index; e.g. page 1, slot 3 gives
            ' KeyId 13.
            KeyId = page * 10I + pressedIndex
            Dim idLabel As String = RecentNumbers(KeyId)
            ' A HoldLevel of 0 means a plain tap. Any other value opens the contact's details
            ' instead of calling.
            If HoldLevel = 0 Then

                ' Assign mode is cleared before saving, so it serves a single tap and later taps
                ' call as usual.
                If assignMode = True Then
                    assignMode = False
                    SaveSlot(KeyId)
                    LoadSlotNames()
                    Refresh()

                Else
                    ' A tap on a filled slot calls the contact whose ID it stores; a tap on an
                    ' empty slot only resets the search results.
                    If idLabel IsNot Nothing AndAlso idLabel <> String.Empty Then
                        CallContact(CInt(idLabel))
                    Else
                        ResetSearchResults()
                    End If

                End If


            Else
                ' A hold on an empty slot does nothing, and the form stays open.
                If idLabel = Nothing Then
                    Return
                End If
                If idLabel = String.Empty Then Return


                ' Any existing contact panel is disposed first, so MainForm holds only one at a
                ' time.
                If MainForm.ContactPanelView IsNot Nothing Then
                    MainForm.ContactPanelView.Dispose()
                    MainForm.ContactPanelView = Nothing
                End If

                MainForm.ContactPanelView = New ContactInfoForm(FindContactIndex(CInt(idLabel)))
                MainForm.Controls.Add(MainForm.ContactPanelView)
                MainForm.ContactPanelView.Location = New Point(0I, 0I)
                MainForm.ContactPanelView.BringToFront()

                ' The contact panel is shown before this control disposes itself and MainForm's
                ' reference is cleared.
                Me.Dispose()
                MainForm.FastDialView = Nothing
            End If
        End If


    End Sub
    ''' <summary>
    ''' Returns True on success. On a missing file or an XML error it shows a message and returns
    ''' Nothing, which reads as False; any other exception is shown and rethrown. RecentNumbers and
    ''' the contact panel are updated before the file is touched, so they stay changed even when
    ''' saving fails.
    ''' </summary>
    Private Function SaveSlot(ByVal position As Integer) As Boolean

        RecentNumbers(position) = CStr(assignContactId)
        ' Requires MainForm.ContactPanelView to exist. SetFastDialNumber takes the 1-based slot number.
        MainForm.ContactPanelView.SetFastDialNumber(position + 1)
        Try
            Dim doc As New XmlDocument()
            doc.Load(FastDialFilePath)
            ' The root's child nodes map one-to-one to global slot indexes; e.g. KeyId 13 writes
            ' the 14th child. With too few children, ChildNodes yields Nothing, and the resulting
            ' NullReferenceException reaches the general catch and is rethrown.
            doc.DocumentElement.ChildNodes(position).InnerText = CStr(assignContactId)
            doc.Save(FastDialFilePath)
            doc = Nothing
        Catch ex As FileNotFoundException
            ShowMessageDialog(AddressOf SetResultOk, 29, HjResult.Close, ex.Message)
            Return Nothing
        Catch ex As XmlException
            ShowMessageDialog(AddressOf SetResultOk, 29, HjResult.Close, ex.Message)
            Return Nothing
        Catch ex As Exception
            ShowMessageDialog(AddressOf SetResultOk, 29, HjResult.Close, ex.Message)
            Throw
        End Try

        Return True


    End Function
    ''' <summary>
    ''' Cycles through pages 0, 1 and 2 with wraparound: forward from 2 goes to 0, and backward from
    ''' 0 goes to 2. Left (index 10) passes True and Right (index 12) passes False.
    ''' </summary>
    Private Sub ChangePage(ByVal isNext As Boolean)
        If isNext = True Then
            If page = 0I Then
                page = 1
            ElseIf page = 1 Then
                page = 2I
            Else
                page = 0
            End If
        Else
            If page = 0I Then
                page = 2
            ElseIf page = 1I Then
                page = 0
            Else
                page = 1
            End If
        End If
        LoadSlotNames()
    End Sub

    ''' <summary>
    ''' Shared by all instances and recomputed by each constructor.
    ''' </summary>
    Shared slotRectangles As Rectangle()
    ''' <summary>
    ''' The only rectangle that RedrawPressedSlot repaints.
    ''' </summary>
    Dim pressedRectangle As Rectangle
    Dim assignMode As Boolean
    Dim page As Integer
    Dim slotNames(9I) As String
    ''' <summary>
    ''' Holds -1 when no rectangle was hit, otherwise 0 to 12.
    ''' </summary>
    Dim pressedIndex As Integer
    Dim assignContactId As Integer

#End Region


#Region "Enum"

    Private Enum FastDialDataType
        Header
        item1
        item2
        item3
        item4
        Back
        Close
        [Next]

    End Enum

#End Region

#Region "Override Methods"

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Re-registered on every paint, so MainForm's handler points at this instance even when
        ' the parameterless constructor was used.
        MainForm._paintHandler = AddressOf RedrawPressedSlot
        Using im As Image = CreateImage()
            e.Graphics.DrawImage(im, 0, 0)
        End Using
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub
#End Region

#Region "Methods"

    Private Function CreateImage() As Image
        Dim image As Bitmap = New Bitmap(Width, Height)
        Dim baseColor As AppColor
        ' Each page uses its own base colour for the slot buttons.
        If page = 0 Then
            baseColor = AppColor.FastDial
        ElseIf page = 1 Then
            baseColor = AppColor.MainForm
        Else
            baseColor = AppColor.mainTopLine
        End If

        Using gr As Graphics = Graphics.FromImage(image)

            ' One image built from slot 0 serves all ten slots, which is valid because
            ' CalculateSlotRectangles gives them the same size.
            Using slotImage As Image = CreateButtonImage(slotRectangles(0), baseColor, 4I)
                For i As Integer = 0 To 9I
                    gr.DrawImage(slotImage, slotRectangles(i).X, slotRectangles(i).Y)
                    ' The text area is the slot inset by 5 scaled pixels at the top and left, 10
                    ' narrower and 8 shorter. Clipping keeps each name inside it.
                    Dim titleR As Rectangle = New Rectangle(slotRectangles(i).X + (5I * ScaleFactor), slotRectangles(i).Y + (5I * ScaleFactor), slotRectangles(i).Width - (10I * ScaleFactor), slotRectangles(i).Height - (8I * ScaleFactor))
                    Dim reg As Region = New Region(titleR)
                    gr.Clip = reg
                    ' A name too wide even at 13 bold is drawn at 13 bold into a slightly shrunk
                    ' rectangle. Otherwise the sizes 18, 17, 16, 15 and 14 are tried in turn and
                    ' the first that fits is used, with 13 as the fallback; e.g. a name that fits
                    ' at 16 but not at 17 is drawn at 16.
                    Dim nameSize As SizeF = gr.MeasureString(slotNames(i), Font_13b)
                    If nameSize.Width > titleR.Width Then
                        gr.DrawString(slotNames(i), Font_13b, GetAccentBrush(), ShrinkRectangle(slotRectangles(i), 1, 1), CenterStringFormat)
                    Else
                        nameSize = gr.MeasureString(slotNames(i), Font_18b)
                        If nameSize.Width > titleR.Width Then

                            Dim nameSize17 As SizeF = gr.MeasureString(slotNames(i), Font_17b)
                            If nameSize17.Width > titleR.Width Then

                                Dim nameSize16 As SizeF = gr.MeasureString(slotNames(i), Font_16b)
                                If nameSize16.Width > titleR.Width Then

                                    Dim nameSize15 As SizeF = gr.MeasureString(slotNames(i), Font_15b)
                                    If nameSize15.Width > titleR.Width Then

                                        If gr.MeasureString(slotNames(i), Font_14b).Width > titleR.Width Then
                                            gr.DrawString(slotNames(i), Font_13b, GetAccentBrush(), slotRectangles(i), CenterBothStringFormat)

                                        Else
                                            gr.DrawString(slotNames(i), Font_14b, GetAccentBrush(), slotRectangles(i), CenterBothStringFormat)
                                        End If


                                    Else
                                        gr.DrawString(slotNames(i), Font_15b, GetAccentBrush(), slotRectangles(i), CenterBothStringFormat)
                                    End If

                                Else
                                    gr.DrawString(slotNames(i), Font_16b, GetAccentBrush(), slotRectangles(i), CenterBothStringFormat)
                                End If

                            Else
                                gr.DrawString(slotNames(i), Font_17b, GetAccentBrush(), slotRectangles(i), CenterBothStringFormat)
                            End If


                        Else
                            gr.DrawString(slotNames(i), Font_18b, GetAccentBrush(), slotRectangles(i), CenterBothStringFormat)
                        End If
                    End If
                    ' The clip is reset each pass so the next slot and the navigation buttons are
                    ' not limited to this slot's region.
                    gr.ResetClip()
                    reg.Dispose()
                Next


            End Using

            ' Rectangles 10 to 12 share the same size, so one image serves all three buttons.
            Using navigationImage As Image = CreateButtonImage(slotRectangles(10), AppColor.FastDialToopLine, 4I)
                gr.DrawImage(navigationImage, slotRectangles(10).X, slotRectangles(10).Y)
                gr.DrawImage(navigationImage, slotRectangles(11).X, slotRectangles(11).Y)
                gr.DrawImage(navigationImage, slotRectangles(12).X, slotRectangles(12).Y)
            End Using
            gr.DrawString("Left", Arial13Regular, GetAccentBrush(), slotRectangles(10), CenterBothStringFormat)
            gr.DrawString("Close", Arial13Regular, GetAccentBrush(), slotRectangles(11), CenterBothStringFormat)
            gr.DrawString("Right", Arial13Regular, GetAccentBrush(), slotRectangles(12), CenterBothStringFormat)


            ' The -1 keeps the right and bottom border lines inside the bitmap.
            If IsDayMode = True Then
                gr.DrawRectangle(pen_dayC, 0I, 0I, DisplayWidth - 1I, DisplayHeight - 1I)
            Else
                gr.DrawRectangle(pen_NightC, 0I, 0I, DisplayWidth - 1I, DisplayHeight - 1I)
            End If
        End Using
        Return image


    End Function

    ''' <summary>
    ''' Draws straight onto the control with CreateGraphics and repaints only pressedRectangle, not
    ''' the whole screen. Callers need a pressedIndex from 0 to 12, because any other value reaches
    ''' slotNames with an invalid index. A slot name wider than the rectangle minus 12 scaled pixels
    ''' is drawn into a shrunk rectangle.
    ''' </summary>
    Friend Sub RedrawPressedSlot()
        Dim baseColor As AppColor
        If page = 0 Then
            baseColor = AppColor.FastDial
        ElseIf page = 1 Then
            baseColor = AppColor.MainForm
        Else
            baseColor = AppColor.mainTopLine
        End If
        Using gr As Graphics = CreateGraphics()
            Using buttonImage As Image = CreateButtonImage(pressedRectangle, baseColor, 4I)
                gr.DrawImage(buttonImage, pressedRectangle.X, pressedRectangle.Y)
            End Using
            If pressedIndex = 10 Then
                gr.DrawString("Left", Arial14Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), pressedRectangle, CenterBothStringFormat)
            ElseIf pressedIndex = 11 Then
                gr.DrawString("Close", Arial14Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), pressedRectangle, CenterBothStringFormat)
            ElseIf pressedIndex = 12I Then
                gr.DrawString("Right", Arial14Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), pressedRectangle, CenterBothStringFormat)
            Else
                If gr.MeasureString(slotNames(pressedIndex), Arial13Regular).Width > pressedRectangle.Width - (12I * ScaleFactor) Then

                    gr.DrawString(slotNames(pressedIndex), Arial13Regular, GetAccentBrush(), ShrinkRectangle(pressedRectangle, 4I, 5I), CenterStringFormat)
                Else
                    gr.DrawString(slotNames(pressedIndex), Arial13Regular, GetAccentBrush(), pressedRectangle, CenterBothStringFormat)
                End If

            End If
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Ten equal slots in two columns and five rows, then Left, Close and Right along the bottom.
    ''' </summary>
    Private Shared Sub CalculateSlotRectangles()
        ' The five rows share the height above a bottom strip, and the integer-division remainder
        ' goes to that strip; e.g. height 320 at ScaleFactor 1 gives slotHeight 56, rows ending at
        ' 280, and buttons 40 high.
        Dim slotHeight As Integer = (DisplayHeight - 40 * ScaleFactor) \ 5
        Dim slotWidth As Integer = DisplayWidth \ 2
        slotRectangles = New Rectangle(12) {}
        For i As Integer = 0 To 9
            ' Even indexes go in the left column and odd ones in the right; e.g. slot 5 is column
            ' 1, row 2.
            slotRectangles(i) = New Rectangle((i Mod 2) * slotWidth, (i \ 2) * slotHeight, slotWidth, slotHeight)
        Next
        For i As Integer = 0 To 2
            ' Each button is DisplayWidth \ 3 wide; e.g. width 240 gives 80, and any remainder
            ' pixels on the right fall outside every button.
            slotRectangles(10 + i) = New Rectangle(i * (DisplayWidth \ 3), 5 * slotHeight, DisplayWidth \ 3, DisplayHeight - 5 * slotHeight)
        Next
    End Sub

End Class
