' Shows a full-screen about panel drawn as a single generated bitmap. Each paint builds the bitmap
' with CreateAboutImage and draws it at the origin, while background painting is suppressed. A tap
' anywhere resets HoldLevel and disposes the control.
Partial Friend NotInheritable Class AboutForm
    Inherits Control

#Region "Override"

    ''' <summary>
    ''' The bitmap is rebuilt on every paint and disposed by Using straight after drawing, so
    ''' repeated paints do not keep bitmaps alive.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Using aboutImage As Image = CreateAboutImage()
            e.Graphics.DrawImage(aboutImage, 0, 0)
        End Using
    End Sub

    ''' <summary>
    ''' Left empty so no background erase runs; the full-size bitmap from OnPaint covers the whole
    ''' client area.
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
    Private Sub CloseOnClick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Click
        HoldLevel = 0
        Me.Dispose()
    End Sub


    Private Shared Function CreateAboutImage() As Image

        Dim updatesText As String = "For updates, visit www.o3touch.example"
        Dim copyrightText As String = ChrW(169) & " SyriVo 2008"
        Dim patentText As String = "Patent pending 61/099917"
        Dim imageWidth As Integer = DisplayWidth
        Dim imageHeight As Integer = DisplayHeight
        ' The updates line starts 20 scaled pixels plus the logo height from the top; e.g.
        ' ScaleFactor 1 and a 100-pixel logo give y = 120, five pixels below the logo drawn at y =
        ' 15.
        Dim updatesRect As RectangleF = New RectangleF(10I * ScaleFactor, 20I * ScaleFactor + AboutLogoImage.Height, imageWidth - (20I * ScaleFactor), 20I * ScaleFactor)
        ' The three bottom lines are 20 scaled pixels high and stacked at 70, 50 and 30 from the
        ' bottom, leaving a 10-pixel margin below and on each side.
        Dim copyrightRect As RectangleF = New RectangleF(10I * ScaleFactor, DisplayHeight - 70I * ScaleFactor, imageWidth - (20I * ScaleFactor), 20I * ScaleFactor)
        Dim patentRect As RectangleF = New RectangleF(10I * ScaleFactor, DisplayHeight - 50I * ScaleFactor, imageWidth - (20I * ScaleFactor), 20I * ScaleFactor)
        Dim versionRect As RectangleF = New RectangleF(10I * ScaleFactor, DisplayHeight - 30I * ScaleFactor, imageWidth - (20I * ScaleFactor), 20I * ScaleFactor)
        Dim image As Bitmap = New Bitmap(imageWidth, imageHeight)
        Using gr As Graphics = Graphics.FromImage(image)
            gr.Clear(Color.FromArgb(15, 15, 15))

            ' Centres the logo; e.g. width 240 and logo width 200 give x = 120 - 100 = 20.
            gr.DrawImage(AboutLogoImage, CInt((imageWidth / 2) - (AboutLogoImage.Width / 2)), 15I * ScaleFactor)
            gr.DrawString(updatesText, Arial9Regular, GetThemeBrush(BrushesColor.DarkGreen_LightGreen), updatesRect, CenterStringFormat)

            gr.DrawString(copyrightText, Arial11Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), copyrightRect, CenterStringFormat)
            gr.DrawString(patentText, Arial11Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), patentRect, CenterStringFormat)
            gr.DrawString(AppVersion, Arial11Regular, GetThemeBrush(BrushesColor.DarkRed_Yellow), versionRect, CenterStringFormat)
        End Using
        ' The caller owns the returned bitmap and must dispose it, as OnPaint does.
        Return image


    End Function


End Class
