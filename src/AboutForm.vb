Partial Friend NotInheritable Class AboutForm
    Inherits Control

#Region "Override"

    ''' <summary>
    ''' The about image is rebuilt on every paint and disposed right after it is drawn, so nothing
    ''' is cached between paints.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Using bu51 As Image = CreateAboutImage()
            e.Graphics.DrawImage(bu51, 0, 0)
        End Using
    End Sub

    ''' <summary>
    ''' Left empty because OnPaint draws a DisplayWidth by DisplayHeight image over the whole
    ''' control, so erasing the background first would only add a second paint.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub
#End Region

    Public Sub New()
        InitializeComponent()
        Width = DisplayWidth
        Height = DisplayHeight
        ButtonStyle = 0
        Text = "About O3Touch"
    End Sub

    ''' <summary>
    ''' A tap anywhere on the screen closes it. HoldLevel is reset before the control disposes
    ''' itself.
    ''' </summary>
    Private Sub JoKey(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Click
        HoldLevel = 0
        Me.Dispose()
    End Sub


    Private Shared Function CreateAboutImage() As Image

        Dim ob168 As String = "For updates, visit www.o3touch.example"
        Dim ob169 As String = ChrW(169) & " SyriVo 2008"
        Dim ob170 As String = "Patent pending 61/099917"
        Dim ob171 As String = AppVersion
        Dim imageWidth As Integer = DisplayWidth
        Dim imageHeight As Integer = DisplayHeight
        ' The text line starts 5 scaled pixels below the logo's bottom edge, because the logo is
        ' drawn at 15 and this line at 20 plus the logo height. With ScaleFactor 2 and width 480,
        ' x is 20 and width is 440.
        Dim i397 As RectangleF = New RectangleF(10I * ScaleFactor, 20I * ScaleFactor + LargeButtonImage.Height, imageWidth - (20I * ScaleFactor), 20I * ScaleFactor)
        ' The three bottom lines sit 20 scaled pixels apart, and the last one ends 10 scaled
        ' pixels above the bottom edge.
        Dim i432 As RectangleF = New RectangleF(10I * ScaleFactor, DisplayHeight - 70I * ScaleFactor, imageWidth - (20I * ScaleFactor), 20I * ScaleFactor)
        Dim i433 As RectangleF = New RectangleF(10I * ScaleFactor, DisplayHeight - 50I * ScaleFactor, imageWidth - (20I * ScaleFactor), 20I * ScaleFactor)
        Dim i434 As RectangleF = New RectangleF(10I * ScaleFactor, DisplayHeight - 30I * ScaleFactor, imageWidth - (20I * ScaleFactor), 20I * ScaleFactor)
        Dim bs172 As Bitmap = New Bitmap(imageWidth, imageHeight)
        Using gr333 As Graphics = Graphics.FromImage(bs172)
            gr333.Clear(Color.FromArgb(15, 15, 15))

            gr333.DrawImage(LargeButtonImage, CInt((imageWidth / 2) - (LargeButtonImage.Width / 2)), 15I * ScaleFactor)
            gr333.DrawString(ob168, Arial9Regular, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), i397, CenterStringFormat)

            gr333.DrawString(ob169, Arial11Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), i432, CenterStringFormat)
            gr333.DrawString(ob170, Arial11Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), i433, CenterStringFormat)
            gr333.DrawString(ob171, Arial11Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), i434, CenterStringFormat)
        End Using
        Return bs172


    End Function


End Class
