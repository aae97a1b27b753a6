' A settings screen for editing the letter groups of eight keys tagged 2 to 9, either for the
' second language or for special symbols, as chosen by the constructor flag. The constructor fills
' the text boxes from the matching AppState label array, lays them out in a grid and restores the
' direction checkbox. Saving checks every box, may write the direction flag into the config XML,
' writes all boxes to the mode's XML file and then rereads that file through the shared reader so
' the AppState array matches what was written. The screen then closes through
' Cancel_buttonCanceled. The two readers are Friend Shared, so they need no instance of this
' control.
Imports System.IO
Imports Microsoft.WindowsCE.Forms
Imports System.Xml
Imports O3Touch.Win32

Friend NotInheritable Class Len2CharSettings
    Inherits System.Windows.Forms.UserControl
#Region "Props"
    ''' <summary>
    ''' The soft keyboard panel is created in the constructor, enabled when a text box gets focus,
    ''' disabled by a tap on the background and disposed when the screen closes.
    ''' </summary>
    Private _inputPanel As InputPanel
    ''' <summary>
    ''' Set by any CheckStateChanged event. Assigning Checked in the constructor raises that event
    ''' when the stored value differs from the designer state, so the flag can be set before the
    ''' user touches anything.
    ''' </summary>
    Private _directionChanged As Boolean
    ''' <summary>
    ''' Picks the label array, the file path and the XML root for every load, save and reread.
    ''' </summary>
    Private _isSpecialSigns As Boolean
#End Region
#Region "New"
    Friend Sub New(ByVal IsSpSings As Boolean)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.Size = New Size(AppState.DisplayWidth, AppState.DisplayHeight)
        Me.Location = New Point(0, 0)
        _inputPanel = New InputPanel
        _inputPanel.Enabled = True
        _isSpecialSigns = IsSpSings
        ' Reading direction applies only to the second language, so in symbol mode the checkbox is
        ' hidden and the heading is replaced.
        If _isSpecialSigns Then
            CheckBox1.Visible = False
            Label1.Text = "Type special symbols characters"
        End If
        LoadLen2Char()
        SetLocations()
        ' Runs after the handlers are wired, so CheckStateChanged can fire here and also write
        ' AppState.IsLen2LeftToRight.
        CheckBox1.Checked = AppState.IsLen2LeftToRight

    End Sub
#End Region
#Region "LoadLen2Char"
    Private Sub LoadLen2Char()
        Dim DTexts() As String
        If _isSpecialSigns Then
            DTexts = AppState.SpecialCharLabels
        Else
            DTexts = AppState.Language2Labels
        End If

        For Each ctr As Object In Me.Controls
            Dim txt As TextBox = TryCast(ctr, TextBox)
            If txt Is Nothing Then Continue For
            ' Each box's Tag holds its key number from 2 to 9, and i - 2 maps it to array index 0
            ' to 7; for example Tag "5" reads index 3.
            Dim i As Integer = CInt(txt.Tag)
            ' Labels are kept with spaces between the characters, so "a b c" is shown for editing
            ' as "abc".
            txt.Text = DTexts(i - 2).Replace(" ", "")
        Next

    End Sub
#End Region
#Region "Cancel_button"
    ''' <summary>
    ''' The input panel is disposed and this control is removed from the hosting settings screen,
    ''' MainForm.SettingsPanelView, before Me.Dispose, so the host no longer holds a disposed child.
    ''' </summary>
    Private Sub Cancel_buttonCanceled()
        NativeMethods.PlayAppClick(False)
        If Not _inputPanel Is Nothing Then
            _inputPanel.Dispose()
        End If
        MainForm.SettingsPanelView.BringToFront()
        MainForm.SettingsPanelView.Controls.Remove(Me)
        MainForm.SettingsPanelView.RefreshScreen()
        Me.Dispose()
    End Sub
    Private Sub Cancel_Button(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Cancel_buttonCanceled()
    End Sub
#End Region
#Region "Save_Button"
    Private Sub Save_Button(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        NativeMethods.PlayAppClick(False)
        Dim allOK As Boolean = True
        Dim letters As String
        ' Checking stops at the first failing box, which gets a warning color. Boxes checked
        ' before it are reset to the main form color, and nothing is saved.
        For Each ctr As Object In Me.Controls
            Dim txt As TextBox = TryCast(ctr, TextBox)
            If txt Is Nothing Then Continue For
            letters = txt.Text.Replace(" ", "")
            If letters.Length = 0 Then
                txt.BackColor = Color.Tomato
                MessageBox.Show("Type some letters")
                allOK = False
                Exit For
            End If
            ' Four characters is also the most the readers accept, since they allow at most four
            ' parts after splitting.
            If letters.Length > 4 Then
                txt.BackColor = Color.Orange
                MessageBox.Show("Too many letters")
                allOK = False
                Exit For
            End If

            ' A semicolon is the separator inside the saved Text attribute, so a typed one would
            ' split a key's group wrongly when reread.
            If Not Ch_Symbols(letters) Then
                txt.BackColor = Color.Orange
                MessageBox.Show("Do not use "";"" Chr")
                allOK = False
                Exit For
            End If
            txt.BackColor = AppState.GetAppColor(AppState.AppColor.MainForm)
        Next
        If allOK Then
            ' The config file is rewritten only when the checkbox was toggled.
            If _directionChanged Then SaveLang2IsLeftToRight()
            ' The reader's result is not checked here; it reloads the AppState array from the file
            ' just written.
            If SaveToXmlFile() Then
                If _isSpecialSigns Then
                    ReadSpSingsFile()
                Else
                    ReadLen2CharsFile()
                End If
                Cancel_buttonCanceled()
            Else
                MessageBox.Show("Error saving")
                ' The screen closes even when saving reports failure.
                Cancel_buttonCanceled()
            End If
        End If

    End Sub
#End Region
#Region "Save IsLen2LrftToRight"
    ''' <summary>
    ''' Writes "1" or "0" into the first attribute of the first root child named IsLen2LrftToRight.
    ''' If there is no such child, the document is still saved without changes.
    ''' </summary>
    Private Sub SaveLang2IsLeftToRight()
        AppState.IsLen2LeftToRight = CheckBox1.Checked
        Dim XmlDoc As New System.Xml.XmlDocument
        Dim xmlError As AppState.XmlErrors
        If System.IO.File.Exists(AppState.ConfigFilePath) Then
            ' On a load error this reports through ShowMessageDialog and leaves the config file untouched.
            xmlError = AppState.LoadXmlDocument(XmlDoc, AppState.ConfigFilePath, True)
            If xmlError <> AppState.XmlErrors.ok Then
                AppState.ShowMessageDialog(AddressOf AppState.SetResultOk, 0, AppState.HjResult.Close, xmlError.ToString.Replace("_", " "))
                Exit Sub
            End If
        Else
            MessageBox.Show("Xml config file not found")
            Exit Sub
        End If
        ' first we find a place to start
        For Each nd As System.Xml.XmlNode In XmlDoc.DocumentElement.ChildNodes
            If nd.Name = "IsLen2LrftToRight" Then
                'we write the data
                If CheckBox1.Checked Then
                    nd.Attributes(0).Value = "1"
                Else
                    nd.Attributes(0).Value = "0"
                End If
                Exit For
            End If
        Next
        ' we save the changed xml file to file
        XmlDoc.Save(AppState.ConfigFilePath)
        XmlDoc = Nothing
    End Sub
    ''' <summary>
    ''' Returns False as soon as a semicolon is found, and True for an empty string.
    ''' </summary>
    Private Shared Function Ch_Symbols(ByVal t As String) As Boolean
        Dim symbol As Char
        For Each symbol In t.ToCharArray
            If symbol = ";" Then Return False
        Next
        Return True
    End Function
#End Region
#Region "Save In Xml File"
    ''' <summary>
    ''' Overwrites the mode's file with one element "n" + Tag per text box, holding Number = Tag and
    ''' Text = the characters joined by semicolons. For example, Tag 4 with "abc" gives n4
    ''' Number="4" Text="a;b;c". It also strips spaces from the boxes themselves.
    ''' </summary>
    Private Function SaveToXmlFile() As Boolean
        Dim filePath As String
        Dim root As String
        If _isSpecialSigns Then
            filePath = AppState.SpecialSignsFilePath
            root = "SpSing"
        Else
            filePath = AppState.Language2FilePath
            root = "Len2"
        End If
        ' Save data of labels and textboxes 
        Dim xtxtWriter As New XmlTextWriter(filePath, System.Text.Encoding.UTF8)
        With xtxtWriter
            .WriteStartDocument()
            .WriteStartElement(root)

            For Each ctr As Object In Me.Controls
                Dim txt As TextBox = TryCast(ctr, TextBox)

                If Not txt Is Nothing Then
                    txt.Text = txt.Text.Replace(" ", "")
                    Dim tagText As String = txt.Tag.ToString
                    Dim joined As String = String.Empty
                    Dim count As Integer = 0
                    Dim length As Integer = txt.Text.Length()
                    Dim chars As Char() = txt.Text.ToCharArray
                    .WriteStartElement("n" + tagText.ToString)
                    .WriteAttributeString("Number", tagText)
                    For Each ch As Char In chars
                        count += 1
                        joined += ch
                        ' No separator follows the last character, so "ab" becomes "a;b", not
                        ' "a;b;".
                        If count < length Then joined += ";"
                    Next
                    .WriteAttributeString("Text", joined)
                    .WriteEndElement()
                End If
            Next

            .WriteEndElement()
            .WriteEndDocument()

            .Close()
        End With
        ' Returns True whenever the writer did not throw.
        Return True
    End Function
#End Region
#Region "ReadSpSings -Len2 FromFile"
    ''' <summary>
    ''' Checks each root child in turn and returns the first error found. Nodes before a bad one
    ''' have already been copied into AppState.Language2Labels, so a bad file can leave the array
    ''' partly updated.
    ''' </summary>
    Friend Shared Function ReadLen2CharsFile() As AppState.XmlErrors
        If Not File.Exists(AppState.Language2FilePath) Then Return AppState.XmlErrors.Error_reading_file
        Dim XmlDoc As New System.Xml.XmlDocument
        Dim result As AppState.XmlErrors = AppState.LoadXmlDocument(XmlDoc, AppState.Language2FilePath, True)
        If result <> AppState.XmlErrors.ok Then
            Return result
        End If
        '--------------- Start reading XMl file
        For Each nod As System.Xml.XmlNode In XmlDoc.DocumentElement.ChildNodes
            Dim nodAtt As System.Xml.XmlAttributeCollection = nod.Attributes
            If nodAtt.Count <> 2 Then
                Return AppState.XmlErrors.Wrong_File_Format
            End If
            ''we check that the names of attributes are correct
            If nodAtt(0).Name <> "Number" OrElse nodAtt(1).Name <> "Text" OrElse nodAtt(0).Value.Length <> 1 OrElse Not IsNumeric(nodAtt(0).Value) Then
                Return AppState.XmlErrors.Wrong_Attributes_name_or_value
            End If
            Dim TxtI As Integer = CInt(nodAtt(0).Value)
            If TxtI < 2 OrElse TxtI > 9 Then
                Return AppState.XmlErrors.Wrong_text_Number_value
            End If
            Dim textValue As String = nodAtt(1).Value.ToString
            ' Seven characters is the longest valid value: four characters and three separators,
            ' as in "a;b;c;d".
            If textValue.Length > 7 OrElse textValue.Length = 0 Then
                Return AppState.XmlErrors.Wrong_text_length
            End If
            Dim parts() As String = Split(textValue, ";")
            If parts.Length < 1 OrElse parts.Length > 4 Then
                Return AppState.XmlErrors.Error_spliting_1
            End If
            For Each part As String In parts
                ' An empty part comes from a doubled, leading or trailing separator, as in "a;;b".
                ' A part longer than one character means a separator is missing.
                If part.Length > 1 OrElse part.Length = 0 Then Return AppState.XmlErrors.Error_spliting_2
            Next
            ' The separators are stored as spaces, so "a;b;c" becomes "a b c".
            AppState.Language2Labels(TxtI - 2) = textValue.Replace(";", " ")
        Next
        XmlDoc = Nothing
        Return AppState.XmlErrors.ok
    End Function
    ''' <summary>
    ''' Runs the same checks as ReadLen2CharsFile but fills AppState.SpecialCharLabels from the
    ''' special symbols file.
    ''' </summary>
    Friend Shared Function ReadSpSingsFile() As AppState.XmlErrors
        If Not File.Exists(AppState.SpecialSignsFilePath) Then Return AppState.XmlErrors.Error_reading_file
        Dim XmlDoc As New System.Xml.XmlDocument
        Dim result As AppState.XmlErrors = AppState.LoadXmlDocument(XmlDoc, AppState.SpecialSignsFilePath, True)
        If result <> AppState.XmlErrors.ok Then
            Return result
        End If
        '--------------- Start reading XMl file
        For Each nod As System.Xml.XmlNode In XmlDoc.DocumentElement.ChildNodes
            Dim nodAtt As System.Xml.XmlAttributeCollection = nod.Attributes
            If nodAtt.Count <> 2 Then
                Return AppState.XmlErrors.Wrong_File_Format
            End If
            ''we check that the names of attributes are correct
            If nodAtt(0).Name <> "Number" OrElse nodAtt(1).Name <> "Text" OrElse nodAtt(0).Value.Length <> 1 OrElse Not IsNumeric(nodAtt(0).Value) Then
                Return AppState.XmlErrors.Wrong_Attributes_name_or_value
            End If
            Dim TxtI As Integer = CInt(nodAtt(0).Value)
            If TxtI < 2 OrElse TxtI > 9 Then
                Return AppState.XmlErrors.Wrong_text_Number_value
            End If
            Dim textValue As String = nodAtt(1).Value.ToString
            If textValue.Length > 7 OrElse textValue.Length = 0 Then
                Return AppState.XmlErrors.Wrong_text_length
            End If
            Dim parts() As String = Split(textValue, ";")
            If parts.Length < 1 OrElse parts.Length > 4 Then
                Return AppState.XmlErrors.Error_spliting_1
            End If
            For Each part As String In parts
                If part.Length > 1 OrElse part.Length = 0 Then Return AppState.XmlErrors.Error_spliting_2
            Next
            AppState.SpecialCharLabels(TxtI - 2) = textValue.Replace(";", " ")
        Next
        XmlDoc = Nothing

        Return AppState.XmlErrors.ok
    End Function
#End Region
#Region "Input Panel Enable-Disable"
    Private Sub TextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) _
                    Handles TextBox2.GotFocus, TextBox3.GotFocus, TextBox4.GotFocus,
                    TextBox5.GotFocus, TextBox6.GotFocus, TextBox7.GotFocus,
                    TextBox8.GotFocus, TextBox9.GotFocus

        ' Focus in any of the eight boxes brings the soft keyboard back after a background tap has
        ' disabled it.
        _inputPanel.Enabled = True

    End Sub
#End Region
#Region "SetLocations"
    Private Sub SetLocations()
        ' Three columns fit in the width after two 10-unit side margins and two 5-unit gaps, all
        ' scaled. With Width 240 and scale 1, nWidth = 70, and the third column spans x = 160 to
        ' 230.
        Dim nWidth As Integer = (Me.Width - 30 * AppState.ScaleFactor) / 3
        With Me
            .Label1.Width = .Width - 20 * AppState.ScaleFactor
            .Label1.Location = New Point(10 * AppState.ScaleFactor, 10 * AppState.ScaleFactor)
            .CheckBox1.Width = .Width - 20 * AppState.ScaleFactor
            .CheckBox1.Location = New Point(10 * AppState.ScaleFactor, .Label1.Bottom + 5 * AppState.ScaleFactor)
            For Each ctr As Object In Me.Controls
                Dim txt As TextBox = TryCast(ctr, TextBox)
                If txt Is Nothing Then Continue For
                Dim LeftPos As Integer
                Dim Row As Integer
                txt.Width = nWidth
                Dim i As Integer = CInt(txt.Tag)
                ' Keys 2 and 3 sit in the top row at columns 1 and 2, leaving column 0 empty. Keys
                ' 4 to 6 and 7 to 9 fill the next two rows from left to right.
                Select Case i
                    Case 2, 3
                        Row = 0
                    Case 4, 5, 6
                        Row = 1
                    Case 7, 8, 9
                        Row = 2
                End Select
                Select Case i
                    Case 4, 7
                        LeftPos = 0
                    Case 2, 5, 8
                        LeftPos = 1
                    Case 3, 6, 9
                        LeftPos = 2
                End Select
                ' The top of each row is below the checkbox and steps down by one box height plus
                ' 3 scaled units. At scale 1 with height 21, row 2 starts 48 units below the first
                ' row.
                txt.Location = New Point(10 * AppState.ScaleFactor + LeftPos * (5 * AppState.ScaleFactor + nWidth), .CheckBox1.Bottom + 5 * AppState.ScaleFactor + (3 * AppState.ScaleFactor + txt.Height) * Row)
            Next
            ' Two buttons share the width after a 10-unit left margin, a 5-unit gap and a 10-unit
            ' right margin.
            Dim sBut As New Size((.Width - 25 * AppState.ScaleFactor) / 2, 30 * AppState.ScaleFactor)
            .Button1.Size = sBut
            .Button2.Size = sBut
            ' The buttons are placed below TextBox7.
            .Button1.Location = New Point(10 * AppState.ScaleFactor, TextBox7.Bottom + 5 * AppState.ScaleFactor)
            .Button2.Location = New Point(15 * AppState.ScaleFactor + .Button1.Width, TextBox7.Bottom + 5 * AppState.ScaleFactor)
        End With
    End Sub
#End Region
#Region "Into the panel"
    Private Sub Len2CharSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Click
        NativeMethods.PlayAppClick(False)
        ' A tap on the control's background hides the soft keyboard.
        _inputPanel.Enabled = False
    End Sub
#End Region
#Region "Check_State"
    Private Sub CheckBox1_CheckStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBox1.CheckStateChanged
        NativeMethods.PlayAppClick(False)
        ' Any toggle marks the direction for saving. AppState.IsLen2LeftToRight changes at once and
        ' is not restored on Cancel.
        _directionChanged = True
        If CheckBox1.Checked Then
            AppState.IsLen2LeftToRight = True
        Else
            AppState.IsLen2LeftToRight = False
        End If
    End Sub
#End Region

End Class
