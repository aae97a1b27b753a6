' Shows a message over the whole working area with up to two texts and one button per HjResult,
' and passes the chosen result to PendingCallback. A press highlights the button under it. A
' release on that same button fires the callback, clears the shared message flags and disposes the
' form. When IsMessageShown is set at construction, a way point screen with the texts and a touch
' prompt comes first, and releases toggle between it and the button screen. Every render calls
' UpdateSize, so the form size, the button layout and the shared layout fields follow the current
' working area.
Partial Friend NotInheritable Class Hj_Message
    ''' <summary>
    ''' Index 0 is the title and 1 the body text. The constructor's array replaces this two-slot
    ''' default, and the renders check Length before reading index 1.
    ''' </summary>
    Private messageTexts() As String = New String(1) {}
    Private buttonAreas() As Rectangle
    Private results() As HjResult
    ''' <summary>
    ''' Button under the last press, or -1 when the press missed every button; a release fires only
    ''' on the button with this index.
    ''' </summary>
    Private pressedIndex As Integer
    ''' <summary>
    ''' Says which of the two screens is up; hasWayPoint, fixed by the constructor, says whether the
    ''' way point screen exists at all.
    ''' </summary>
    Private isWayPointShown As Boolean

    ''' <summary>
    ''' Layout values shared by all instances, rewritten by CalculateButtonAreas on each layout.
    ''' </summary>
    Friend Shared Gap, ButtonWidth, ButtonHeight, TextTop, TextLeft, RowSpacing, ColumnSpacing As Integer

    Private hasWayPoint As Boolean
    Friend Sub New(ByVal MessageTexsts() As String, ByVal MessageDialogResults() As HjResult)
        MyBase.New()
        InitializeComponent()
        SuspendLayout()
        ' IsMessageShown is consumed here: it turns on the way point screen for this message and
        ' is then cleared.
        If IsMessageShown Then
            hasWayPoint = True
            isWayPointShown = True
            IsMessageShown = False
        End If

        ' With no result there would be no button to close the message, so the main screen is
        ' restored instead.
        If MessageDialogResults.Length > 0 Then

            ReDim buttonAreas(MessageDialogResults.Length - 1)
            ReDim results(MessageDialogResults.Length - 1)
            messageTexts = MessageTexsts
            results = MessageDialogResults
            'resize

            UpdateSize()
            ResumeLayout()

            My.Forms.MainForm.Text = "O3Touch Message"
        Else
            'error in program
            RestoreMainScreen()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds buttonAreas from results.Length, so results must already be set.
    ''' </summary>
    Private Sub UpdateSize()
        Width = Screen.PrimaryScreen.WorkingArea.Width
        Height = Screen.PrimaryScreen.WorkingArea.Height
        buttonAreas = CalculateButtonAreas(results.Length)
    End Sub
    Private Sub Hj_Message_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        ' On the way point screen a press only clicks; the screen changes on release.
        If hasWayPoint AndAlso isWayPointShown Then
            'way point
            Win32.NativeMethods.PlayAppClick(False)
        Else
            Dim firstIndex As Integer = 0
            Dim lastIndex As Integer = buttonAreas.Length - 1
            For i As Integer = firstIndex To lastIndex
                If buttonAreas(i).Contains(e.X, e.Y) Then
                    pressedIndex = i
                    DrawPressedButton(i)
                    Return
                End If
            Next i
            'not match any button
            pressedIndex = -1
            Win32.NativeMethods.PlayAppClick(False)

        End If
    End Sub
    Private Sub Hj_Message_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
        If hasWayPoint AndAlso isWayPointShown Then
            'way point
            isWayPointShown = False
            RenderMessage()
        Else
            Dim firstIndex As Integer = 0
            Dim lastIndex As Integer = buttonAreas.Length - 1
            For i As Integer = firstIndex To lastIndex
                If buttonAreas(i).Contains(e.X, e.Y) Then
                    ' A result is chosen only when press and release land on the same button;
                    ' sliding off to another button chooses nothing.
                    If pressedIndex = i Then
                        'ok
                        SendToBack()
                        PendingCallback.Invoke(results(i))
                        If Me IsNot Nothing Then

                            ' The shared flags are cleared before disposal so the next message
                            ' starts with none of them set.
                            IsMessageShown = False
                            IsMessageQueued = False
                            IsMessageReceiving = False
                            Dispose()
                        End If

                        Return
                    End If
                End If
            Next i

            ' A release that chose nothing flips the way point screen on or off and redraws;
            ' without a way point nothing changes.
            If hasWayPoint Then
                If isWayPointShown Then
                    isWayPointShown = False
                Else
                    isWayPointShown = True
                End If
                RenderMessage()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Left empty so the background is not erased before RenderMessage draws the whole form.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    End Sub
    Protected Overrides Sub OnPaint(ByVal pe As PaintEventArgs)
        ' A queued message is dropped while the working area is taller than wide, and the main
        ' screen is restored instead of painting.
        If IsMessageQueued Then
            Dim area = Screen.PrimaryScreen.WorkingArea
            If area.Width < Screen.PrimaryScreen.WorkingArea.Height Then

                IsMessageQueued = False

                RestoreMainScreen()
                Return
            End If
        End If

        ' Draws with its own Graphics from CreateGraphics rather than pe.Graphics.
        RenderMessage()
    End Sub

    Friend Sub RenderMessage()
        UpdateSize()
        Using grp As Graphics = Me.CreateGraphics()
            If hasWayPoint Then

                ' The way point screen is the texts over one full-form background, with a prompt
                ' along the bottom and no buttons.
                If isWayPointShown Then
                    Dim rect As New Rectangle(0, 0, Me.Width, Me.Height)
                    Using image1 As Image = CreateButtonImage(rect, AppColor.MessagesButtons, 4)
                        grp.DrawImage(image1, 0, 0)
                        grp.DrawString(messageTexts(0), Font_16b, GetThemeBrush(BrushesColor.DarkRed_Yellow), New RectangleF(10 * ScaleFactor, 15 * ScaleFactor, Me.Width - 20 * ScaleFactor, Me.Height - 30 * ScaleFactor), CenterStringFormat)
                        If messageTexts.Length > 1 Then
                            grp.DrawString(messageTexts(1), Font_16b, GetThemeBrush(BrushesColor.Black_White), New RectangleF(10 * ScaleFactor, 45 * ScaleFactor, Me.Width - 20 * ScaleFactor, Me.Height - 30 * ScaleFactor), CenterStringFormat)
                        End If
                        grp.DrawString("Touch the screen to continue", Font_11b, GetThemeBrush(BrushesColor.DarkRed_Yellow), New Rectangle(10 * ScaleFactor, Me.Height - 30 * ScaleFactor, Me.Width - 20 * ScaleFactor, 20 * ScaleFactor), CenterBothStringFormat)
                    End Using
                Else
                    Using image1 As Image = CreateMessageImage()
                        grp.DrawImage(image1, 0, 0)
                    End Using
                End If
            Else

                Using image1 As Image = CreateMessageImage()
                    grp.DrawImage(image1, 0, 0)
                End Using
            End If

        End Using

    End Sub
    Private Function CreateMessageImage() As Image
        UpdateSize()
        ButtonStyle = 0
        Dim bmpOutput As New Bitmap(Me.Width, Me.Height)
        Using grp As Graphics = Graphics.FromImage(bmpOutput)
            Using image1 As Image = CreateButtonImage(New Rectangle(0, 0, Me.Width, Me.Height), AppColor.Messages, 4)
                grp.DrawImage(image1, 0, 0)
            End Using

            If messageTexts.Length > 0 Then
                grp.DrawString(messageTexts(0), Font_16b, GetThemeBrush(BrushesColor.DarkRed_Yellow), New RectangleF(10 * ScaleFactor, 15 * ScaleFactor, Me.Width - 20 * ScaleFactor, 30 * ScaleFactor), CenterStringFormat)
            End If
            If messageTexts.Length > 1 Then
                ' Longer body texts get smaller fonts: under 75 characters Font_14b, under 125
                ' Font_12b, otherwise Font_10b. A 100-character body therefore uses Font_12b.
                If messageTexts(1).Length < 75 Then
                    grp.DrawString(messageTexts(1), Font_14b, GetThemeBrush(BrushesColor.Black_White), New RectangleF(10 * ScaleFactor, 45 * ScaleFactor, Me.Width - 20 * ScaleFactor, 100 * ScaleFactor), CenterStringFormat)
                ElseIf messageTexts(1).Length < 125 Then
                    grp.DrawString(messageTexts(1), Font_12b, GetThemeBrush(BrushesColor.Black_White), New RectangleF(10 * ScaleFactor, 45 * ScaleFactor, Me.Width - 20 * ScaleFactor, 100 * ScaleFactor), CenterStringFormat)
                Else
                    grp.DrawString(messageTexts(1), Font_10b, GetThemeBrush(BrushesColor.Black_White), New RectangleF(10 * ScaleFactor, 45 * ScaleFactor, Me.Width - 20 * ScaleFactor, 100 * ScaleFactor), CenterStringFormat)
                End If

            End If
            Dim text1 As String
            For i As Integer = 0 To results.Length - 1
                Using image1 As Image = CreateButtonImage(buttonAreas(i), AppColor.MessagesButtons, 4)
                    grp.DrawImage(image1, buttonAreas(i).X, buttonAreas(i).Y)
                End Using
                Try
                    ' The caption is the enum member's name with underscores shown as spaces, e.g.
                    ' A_B becomes "A B". Any of the caught exceptions gives "Error" instead.
                    text1 = results(i).ToString.Replace("_", " ")
                Catch ex As ArgumentNullException
                    'enum is nothing
                    text1 = "Error"
                Catch ex As IndexOutOfRangeException
                    'enum is nothing
                    text1 = "Error"
                Catch ex As ArgumentException
                    'enum is nothing
                    text1 = "Error"
                End Try
                ' Tries fonts from Font_18b down to Font_13b and takes the first whose measured
                ' width plus 4 is less than the button width. Font_12b is used without measuring.
                If (grp.MeasureString(text1, Font_18b)).Width + 4.0F < buttonAreas(i).Width Then
                    grp.DrawString(text1, Font_18b, GetThemeBrush(BrushesColor.Black_White), CType(buttonAreas(i), RectangleF), CenterBothStringFormat)
                ElseIf (grp.MeasureString(text1, Font_17b)).Width + 4.0F < buttonAreas(i).Width Then
                    grp.DrawString(text1, Font_17b, GetThemeBrush(BrushesColor.Black_White), CType(buttonAreas(i), RectangleF), CenterBothStringFormat)
                ElseIf (grp.MeasureString(text1, Font_16b)).Width + 4.0F < buttonAreas(i).Width Then
                    grp.DrawString(text1, Font_16b, GetThemeBrush(BrushesColor.Black_White), CType(buttonAreas(i), RectangleF), CenterBothStringFormat)
                ElseIf (grp.MeasureString(text1, Font_15b)).Width + 4.0F < buttonAreas(i).Width Then
                    grp.DrawString(text1, Font_15b, GetThemeBrush(BrushesColor.Black_White), CType(buttonAreas(i), RectangleF), CenterBothStringFormat)
                ElseIf (grp.MeasureString(text1, Font_14b)).Width + 4.0F < buttonAreas(i).Width Then
                    grp.DrawString(text1, Font_14b, GetThemeBrush(BrushesColor.Black_White), CType(buttonAreas(i), RectangleF), CenterBothStringFormat)
                ElseIf (grp.MeasureString(text1, Font_13b)).Width + 4.0F < buttonAreas(i).Width Then
                    grp.DrawString(text1, Font_13b, GetThemeBrush(BrushesColor.Black_White), CType(buttonAreas(i), RectangleF), CenterBothStringFormat)
                Else
                    grp.DrawString(text1, Font_12b, GetThemeBrush(BrushesColor.Black_White), CType(buttonAreas(i), RectangleF), CenterBothStringFormat)
                End If

                If IsDayMode Then
                    grp.DrawRectangle(pen_dayC, buttonAreas(i))
                Else
                    grp.DrawRectangle(pen_NightC, buttonAreas(i))
                End If
            Next i
        End Using
        ' The caller owns the returned bitmap and must dispose it.
        Return bmpOutput
    End Function
    ''' <summary>
    ''' Highlights one button on screen with the TextArea background and DarkRed_Yellow text, using
    ''' the shorter font ladder 16, 14, 13. The next render draws it normally again.
    ''' </summary>
    Private Sub DrawPressedButton(ByVal RecNumber As Integer)
        Using grp As Graphics = Me.CreateGraphics()

            Using image1 As Image = CreateButtonImage(buttonAreas(RecNumber), AppColor.TextArea, 4)
                grp.DrawImage(image1, buttonAreas(RecNumber).X, buttonAreas(RecNumber).Y)
            End Using

            Dim text1 As String
            Try
                text1 = results(RecNumber).ToString.Replace("_", " ")
            Catch ex As ArgumentNullException
                'enum is nothing
                text1 = "Error"
            Catch ex As IndexOutOfRangeException
                'enum is nothing
                text1 = "Error"
            Catch ex As ArgumentException
                'enum is nothing
                text1 = "Error"
            End Try
            If (grp.MeasureString(text1, Font_16b)).Width + 4.0F < buttonAreas(RecNumber).Width Then
                grp.DrawString(text1, Font_16b, GetThemeBrush(BrushesColor.DarkRed_Yellow), CType(buttonAreas(RecNumber), RectangleF), CenterBothStringFormat)
            ElseIf (grp.MeasureString(text1, Font_14b)).Width + 4.0F < buttonAreas(RecNumber).Width Then
                grp.DrawString(text1, Font_14b, GetThemeBrush(BrushesColor.DarkRed_Yellow), CType(buttonAreas(RecNumber), RectangleF), CenterBothStringFormat)
            Else
                grp.DrawString(text1, Font_13b, GetThemeBrush(BrushesColor.DarkRed_Yellow), CType(buttonAreas(RecNumber), RectangleF), CenterBothStringFormat)
            End If

        End Using
    End Sub


    ''' <summary>
    ''' One button per result below the texts, two to a row; an odd last button takes the whole row.
    ''' </summary>
    Private Function CalculateButtonAreas(ByVal count As Integer) As Rectangle()
        ' count must be at least 1: with 0, columns is 0 and the width division throws
        ' DivideByZeroException.
        Dim buttons(count - 1) As Rectangle
        Dim columns As Integer = Math.Min(count, 2)
        Dim rows As Integer = (count + 1) \ 2
        Gap = 5 * ScaleFactor
        TextLeft = Gap
        TextTop = 150 * ScaleFactor
        ' With count 3, Width 240, Height 320 and ScaleFactor 1: ButtonWidth is (240 - 15) \ 2 =
        ' 112, and ButtonHeight is Min(50, (320 - 150 - 10) \ 2 = 80) = 50. The buttons sit at
        ' (5,150), (122,150) and (5,205), and the last is widened to 230.
        ButtonWidth = (Width - Gap * (columns + 1)) \ columns
        ButtonHeight = Math.Min(50 * ScaleFactor, (Height - TextTop - Gap * rows) \ rows)
        RowSpacing = ButtonHeight + Gap
        ColumnSpacing = ButtonWidth + Gap
        For i As Integer = 0 To count - 1
            ' Even indexes go in the left column and odd ones in the right; i \ 2 picks the row.
            buttons(i) = New Rectangle(TextLeft + (i Mod 2) * ColumnSpacing, TextTop + (i \ 2) * RowSpacing, ButtonWidth, ButtonHeight)
        Next
        If count Mod 2 = 1 Then buttons(count - 1).Width = Width - 2 * Gap
        Return buttons
    End Function

End Class 'Hj_Message
