' Shows a full-screen panel of SMS templates in one of two modes, fixed by the constructor. In
' edit mode it stacks five multiline text boxes over Save and Close buttons. Save copies the boxes
' back into SmsTemplates and writes all ten templates to the messages XML file. Otherwise it
' paints seven owner-drawn buttons: five template rows, Close and More. Mouse down and up on the
' same button pick that template, close the panel or swap template sets. _showAnswerTemplates
' chooses which half of SmsTemplates is shown, indices 0 to 4 or 5 to 9, for both drawing and
' saving.
Imports O3Touch.Win32
Imports System.Globalization
Imports System.Xml

Friend NotInheritable Class MessagePanel
    ''' <summary>
    ''' Created only in edit mode, so ClosePanel must check it for Nothing before disabling and
    ''' disposing it.
    ''' </summary>
    Private _inputPanel As Microsoft.WindowsCE.Forms.InputPanel
    Private _isForEdit As Boolean
    Private _isForAnswerSms As Boolean
    ''' <summary>
    ''' True selects SmsTemplates 0 to 4 and False selects 5 to 9. It starts equal to
    ''' isForAnswerSms, and only the More button changes it, which happens only outside edit mode.
    ''' </summary>
    Private _showAnswerTemplates As Boolean
    Private _saveButton As Button
    Private _closeButton As Button
    Private _toName As String
    ''' <summary>
    ''' Seven hit and draw rectangles: 0 to 4 are template rows, 5 is Close and 6 is More. They are
    ''' filled only outside edit mode, and the mouse handlers read them only there.
    ''' </summary>
    Private _buttonRects() As Rectangle
    ''' <summary>
    ''' Index of the button under the last mouse down. Mouse up acts only when it lands on this same
    ''' index.
    ''' </summary>
    Private _pressedIndex As Integer

    Friend Sub New(ByVal isForEdit As Boolean, ByVal isForAnswerSms As Boolean, ByVal toName As String)
        MyBase.New()
        InitializeComponent()
        _showAnswerTemplates = isForAnswerSms
        Me._isForEdit = isForEdit
        Me._isForAnswerSms = isForAnswerSms
        Me._toName = toName
        ' The panel covers the whole display. GetButtonRectangles relies on this, because it
        ' divides Width and Height to lay out the buttons.
        Width = DisplayWidth
        Height = DisplayHeight
        Location = New Point(0, 0)
        If isForEdit Then
            _inputPanel = New Microsoft.WindowsCE.Forms.InputPanel()
            _inputPanel.Enabled = True
            SuspendLayout()
            CreateEditControls()
            ResumeLayout()
        Else
            _buttonRects = GetButtonRectangles()

            Refresh()
            RenderButtons().Dispose()
        End If
    End Sub

    Private Sub CreateEditControls()
        ' Both buttons share this size. For example, Width 240 and ScaleFactor 1 give (240 - 90) /
        ' 2 = 75 by 25 pixels.
        Dim buttonSize As New Size(CInt((Me.Width - 90 * ScaleFactor) / 2), 25 * ScaleFactor)
        _saveButton = New Button
        _closeButton = New Button
        Dim nextTop As Integer
        nextTop = 2
        For i As Integer = 0 To 4
            Dim tx As New TextBox
            With tx
                ' The names m1 to m5 are how SaveButton_Click maps each box back to its template
                ' slot.
                .Name = "m" + (i + 1).ToString(CultureInfo.InvariantCulture)
                .Font = Arial9Regular
                .Multiline = True
                .Size = New Size(DisplayWidth - 20, 36 * ScaleFactor)
                .Left = 11
                .Top = nextTop
                .ScrollBars = ScrollBars.Vertical
                .WordWrap = True
                ' Edit mode shows the same half of SmsTemplates that the panel was opened for,
                ' because _showAnswerTemplates cannot change in this mode.
                If Not _showAnswerTemplates Then
                    .Text = SmsTemplates(i + 5)
                Else
                    If i = 0 Then .BackColor = Color.LightSalmon
                    .Text = SmsTemplates(i)
                End If

                AddHandler .GotFocus, AddressOf TextBox_GotFocus
                Me.Controls.Add(tx)
                ' Boxes stack with a one-pixel gap. At ScaleFactor 1 the tops are 2, 39, 76, 113
                ' and 150.
                nextTop = .Top + .Height + 1
            End With

        Next
        _saveButton.Size = buttonSize : _closeButton.Size = buttonSize
        _saveButton.Font = Arial13Regular : _closeButton.Font = Arial13Regular
        _saveButton.BackColor = Color.Gray : _closeButton.BackColor = Color.Gray
        _saveButton.Text = "Save" : _closeButton.Text = "Close"
        With _saveButton
            ' Save sits at the bottom-left and Close at the bottom-right, both flush with the
            ' bottom edge.
            .Location = New Point(5, DisplayHeight - _saveButton.Height)
        End With
        With _closeButton
            .Location = New Point(DisplayWidth - _saveButton.Width - 5, DisplayHeight - _saveButton.Height)
        End With
        Me.Controls.Add(_saveButton)
        Me.Controls.Add(_closeButton)
        AddHandler _saveButton.Click, AddressOf SaveButton_Click
        AddHandler _closeButton.Click, AddressOf CloseButton_Click

    End Sub

    Private Sub TextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The soft input panel is re-enabled each time a box gets focus, so it reappears after
        ' being dismissed.
        _inputPanel.Enabled = True
    End Sub

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        NativeMethods.PlayAppClick(False)

        For Each ctl As Object In Me.Controls
            ' Text boxes are picked out by their full type name, so the Save and Close buttons are
            ' skipped.
            If ctl.GetType().ToString() = "System.Windows.Forms.TextBox" Then
                Dim box As TextBox = CType(ctl, TextBox)
                For i As Integer = 0 To 4
                    ' Box mN goes to slot N - 1 in the shown half. For example, m2 writes
                    ' SmsTemplates(1) for answer templates, or SmsTemplates(6) for the others.
                    If "m" + (i + 1).ToString(CultureInfo.InvariantCulture) = box.Name Then
                        If Not _showAnswerTemplates Then
                            SmsTemplates(i + 5) = box.Text
                        Else
                            SmsTemplates(i) = box.Text
                        End If
                        Exit For
                    End If
                Next
            End If
        Next
        ' SmsTemplates already holds the edited text at this point, even if writing the file
        ' fails. The panel closes in both cases.
        If Not SaveMessages() Then
            MessageBox.Show("Error saving")
            ClosePanel()
        Else
            ClosePanel()
        End If

    End Sub

    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ClosePanel()

    End Sub

    Private Sub ClosePanel()
        If Not _inputPanel Is Nothing Then
            _inputPanel.Enabled = False
            _inputPanel.Dispose()
        End If

        ' This panel must be the one held in MainForm.DialogView, because that reference
        ' is what gets disposed and cleared.
        MainForm.DialogView.Dispose() : MainForm.DialogView = Nothing
    End Sub

    Private Shared Function SaveMessages() As Boolean
        Dim FilePath As String = MessagesFilePath
        Dim rootName As String = "Messages"
        Try
            ' XmlTextWriter writes XML to a file specified when constructing the instance.
            Using writer As New XmlTextWriter(FilePath, System.Text.Encoding.UTF8)
                ' XmlTextWriter inherits WriteStartDocument from XmlWriter.
                With writer
                    .WriteStartDocument()
                    .WriteStartElement(rootName)
                    For ix As Integer = 0 To 9
                        ' Elements m0 to m9 are written in index order, so the file always carries
                        ' all ten templates from both halves.
                        .WriteElementString("m" + ix.ToString(My.Resources.Culture), SmsTemplates(ix))
                    Next
                    .WriteEndElement()
                    .WriteEndDocument()
                    .Close()
                End With
            End Using
        Catch ex As IO.IOException
            ' Only IOException is turned into False. Any other exception escapes to the caller.
            Return False
        End Try

        Return True
    End Function

    Private Sub MessagePanel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        NativeMethods.PlayAppClick(False)
        ' ButtonStyle is set to 1 here and back to 0 on mouse up, bracketing the two
        ' DrawPressedButton calls.
        ButtonStyle = 1
        If Not _isForEdit Then

            ' The seven rectangles tile the whole panel without overlap, so a press inside the
            ' panel matches exactly one of them.
            For i As Integer = 0 To 6
                If _buttonRects(i).Contains(e.X, e.Y) Then
                    _pressedIndex = i
                    DrawPressedButton()
                    Exit For
                End If
            Next

        End If
    End Sub

    Private Sub MessagePanel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ButtonStyle = 0
        If Not _isForEdit Then

            For i As Integer = 0 To 6
                If _buttonRects(i).Contains(e.X, e.Y) Then
                    ' This redraws the button at _pressedIndex, not the one under the release
                    ' point, now with ButtonStyle back at 0.
                    DrawPressedButton()


                    ' An action runs only when the release falls in the same rectangle as the
                    ' press. Sliding off a button cancels it.
                    If i = _pressedIndex Then
                        If i = 5 Then

                            ' Close in reply mode does not just close. It first opens a free-text
                            ' reply to the sender.
                            If Not _isForAnswerSms Then
                                ClosePanel()
                            Else
                                MainForm.SmsPanelView = New TextEntryControl(SenderDisplayName, SenderAddress, False)
                                MainForm.Controls.Add(MainForm.SmsPanelView)
                                MainForm.SmsPanelView.BringToFront()
                                ClosePanel()

                            End If
                        ElseIf i = 6 Then
                            ToggleTemplates()
                        Else
                            Dim templateText As String
                            If _showAnswerTemplates Then
                                ' The name placeholder is substituted, then space pairs are
                                ' collapsed once and a space before a comma is dropped. For
                                ' example, "Hi ?$? , bye" with the name Ann becomes "Hi Ann, bye".
                                ' Each Replace runs a single pass, so three spaces shrink only to
                                ' two.
                                templateText = SmsTemplates(i).Replace("?$?", _toName).Replace("  ", " ").Replace(" ,", ",")

                            Else
                                templateText = SmsTemplates(i + 5).Replace("?$?", _toName).Replace("  ", " ").Replace(" ,", ",")
                            End If


                            ' Outside reply mode, the template is written into the existing
                            ' MainForm.SmsPanelView, which must already be set.
                            If Not _isForAnswerSms Then
                                MainForm.SmsPanelView._composedText = templateText
                                SearchNumber = templateText

                            Else 'sms Reply
                                ' In reply mode, the template either prefills a new text entry or
                                ' is sent at once as the reply, depending on EditAutoReplySms.
                                If EditAutoReplySms Then
                                    MainForm.SmsPanelView = New TextEntryControl(SenderDisplayName, SenderAddress, False)
                                    MainForm.Controls.Add(MainForm.SmsPanelView)
                                    MainForm.SmsPanelView._composedText = templateText
                                    SearchNumber = templateText
                                    MainForm.SmsPanelView.BringToFront()
                                Else
                                    ShowWaitMessage(Me, Color.DarkBlue)
                                    SendReplySms(templateText)
                                End If
                            End If
                            ' Every template pick ends by closing the panel, whatever branch
                            ' handled the text.
                            ClosePanel()
                        End If
                    End If
                End If
            Next

        End If
    End Sub

    Private Function RenderButtons() As Image
        ' All seven buttons are drawn into one full-screen bitmap. The caller owns it and must
        ' dispose it.
        Dim bmp As New Bitmap(DisplayWidth, DisplayHeight)
        Using g As Graphics = Graphics.FromImage(bmp)

            For i As Integer = 0 To 6
                If i = 5 Then
                    Using iMC As Image = CreateButtonImage(_buttonRects(i), AppColor.mainTopLine, 4)
                        g.DrawImage(iMC, _buttonRects(i).X, _buttonRects(i).Y)
                        g.DrawString("Close", Arial13Regular, GetAccentBrush(), _buttonRects(i), CenterBothStringFormat)
                    End Using
                ElseIf i = 6 Then ' ABC Button
                    Using iMC As Image = CreateButtonImage(_buttonRects(i), AppColor.mainTopLine, 4)
                        g.DrawImage(iMC, _buttonRects(i).X, _buttonRects(i).Y)
                        g.DrawString("More", Arial13Regular, GetAccentBrush(), _buttonRects(i), CenterBothStringFormat)
                    End Using


                Else

                    ' The button image is sized from row 0, which works because all five template
                    ' rows share the same size.
                    Using iMC As Image = CreateButtonImage(_buttonRects(0), AppColor.MainForm, 4)
                        g.DrawImage(iMC, _buttonRects(i).X, _buttonRects(i).Y)
                        Dim templateText As String
                        If Not _showAnswerTemplates Then
                            templateText = SmsTemplates(i + 5).Replace("?$?", Me._toName).Replace("  ", " ").Replace(" ,", ",")
                        Else
                            templateText = SmsTemplates(i).Replace("?$?", Me._toName).Replace("  ", " ").Replace(" ,", ",")
                        End If
                        ' Text that is wider on one line than the panel minus a margin is drawn
                        ' inset with CenterStringFormat instead of being centred both ways in the
                        ' full row.
                        If g.MeasureString(templateText, Arial13Regular).Width > (Me.Width - 10 * ScaleFactor) Then
                            g.DrawString(templateText, Arial13Regular, GetAccentBrush(), ShrinkRectangle(_buttonRects(i), 5, 6), CenterStringFormat)
                        Else
                            g.DrawString(templateText, Arial13Regular, GetAccentBrush(), _buttonRects(i), CenterBothStringFormat)
                        End If
                    End Using
                End If
            Next

        End Using

        Return bmp


    End Function

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        If Not _isForEdit Then
            ' The whole panel is repainted from a freshly rendered bitmap on every paint, so
            ' template or set changes show up after Refresh.
            Using bmp As Image = RenderButtons()
                e.Graphics.DrawImage(bmp, 0, 0)

            End Using
        Else
            ' Edit mode paints its own solid background, since OnPaintBackground does nothing.
            e.Graphics.Clear(Color.RosyBrown)

            MyBase.OnPaint(e)
        End If

    End Sub

    ''' <summary>
    ''' Left empty so the background is not erased before OnPaint draws the full-panel bitmap. This
    ''' avoids a visible flash between the two.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub


    Private Sub DrawPressedButton()

        ' Draws straight onto the panel with CreateGraphics rather than through Refresh, so only
        ' the one button changes.
        Using g As Graphics = Me.CreateGraphics
            If Me._pressedIndex = 5 Then
                Using iMC As Image = CreateButtonImage(_buttonRects(5), AppColor.mainTopLine, 4)
                    g.DrawImage(iMC, _buttonRects(5).X, _buttonRects(5).Y)
                    g.DrawString("Close", Arial13Regular, GetAccentBrush(), _buttonRects(5), CenterBothStringFormat)
                End Using
            ElseIf Me._pressedIndex = 6 Then
                Using iMC As Image = CreateButtonImage(_buttonRects(6), AppColor.mainTopLine, 4)
                    g.DrawImage(iMC, _buttonRects(6).X, _buttonRects(6).Y)
                    g.DrawString("More", Arial13Regular, GetAccentBrush(), _buttonRects(6), CenterBothStringFormat)
                End Using
            Else
                Using iMC As Image = CreateButtonImage(_buttonRects(Me._pressedIndex), AppColor.MainForm, 4)
                    g.DrawImage(iMC, _buttonRects(Me._pressedIndex).X, _buttonRects(Me._pressedIndex).Y)
                    ' The template text is inset 5 pixels on each side of its row.
                    Dim textRect As New RectangleF(_buttonRects(Me._pressedIndex).X + 5, _buttonRects(Me._pressedIndex).Y, _buttonRects(Me._pressedIndex).Width - 10, _buttonRects(Me._pressedIndex).Height)
                    If Not _showAnswerTemplates Then
                        g.DrawString(SmsTemplates(Me._pressedIndex + 5).Replace("?$?", Me._toName).Replace("  ", " "), Arial13Regular, GetAccentBrush(), textRect, CenterBothStringFormat)
                    Else
                        g.DrawString(SmsTemplates(Me._pressedIndex).Replace("?$?", Me._toName).Replace("  ", " "), Arial13Regular, GetAccentBrush(), textRect, CenterBothStringFormat)
                    End If
                End Using
            End If
        End Using

    End Sub

    Private Sub ToggleTemplates()
        If _showAnswerTemplates Then
            _showAnswerTemplates = False

        Else
            _showAnswerTemplates = True
        End If
        ' Refresh leads to OnPaint, which re-renders all five rows from the other half of
        ' SmsTemplates.
        Refresh()

    End Sub

    ''' <summary>
    ''' Five equal template rows, then Close and More side by side along the bottom.
    ''' </summary>
    Private Function GetButtonRectangles() As Rectangle()
        Dim rects(6) As Rectangle
        ' The bottom 45 * ScaleFactor pixels are kept for Close and More, and the rest is split
        ' into five rows. For example, Height 320 at ScaleFactor 1 gives 275 \ 5 = 55, so rows
        ' start at 0, 55, 110, 165 and 220.
        Dim rowHeight As Integer = (Height - 45 * ScaleFactor) \ 5
        For i As Integer = 0 To 4
            rects(i) = New Rectangle(0, i * rowHeight, Width, rowHeight)
        Next
        ' The bottom pair takes whatever height is left, including rounding leftovers. In the
        ' example above that is 320 - 275 = 45.
        rects(5) = New Rectangle(0, 5 * rowHeight, Width \ 2, Height - 5 * rowHeight)
        ' More gets Width minus half of Width, so an odd width still tiles exactly. For example,
        ' 241 splits into 120 and 121.
        rects(6) = New Rectangle(Width \ 2, 5 * rowHeight, Width - Width \ 2, Height - 5 * rowHeight)
        Return rects
    End Function

End Class
