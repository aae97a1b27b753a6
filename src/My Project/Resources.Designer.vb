'------------------------------------------------------------------------------
' The program's resources: the strings of Resources.resx, and the click sounds and logo images
' embedded from the Resources folder (blank placeholders for the original art and sounds).
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("O3Touch.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property ProgramFilesFolderPath() As String
            Get
                Return ResourceManager.GetString("ProgramFilesFolderPath", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property O3TouchEULA() As String
            Get
                Return ResourceManager.GetString("O3TouchEULA", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property s0() As Byte()
            Get
                Return ReadEmbedded("s0.wav")
            End Get
        End Property

        Friend ReadOnly Property s1() As Byte()
            Get
                Return ReadEmbedded("s1.wav")
            End Get
        End Property

        Friend ReadOnly Property s2() As Byte()
            Get
                Return ReadEmbedded("s2.wav")
            End Get
        End Property

        Friend ReadOnly Property s3() As Byte()
            Get
                Return ReadEmbedded("s3.wav")
            End Get
        End Property

        Friend ReadOnly Property LogoDay() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(New Global.System.IO.MemoryStream(ReadEmbedded("LogoDay.png")))
            End Get
        End Property

        Friend ReadOnly Property LogoNight() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(New Global.System.IO.MemoryStream(ReadEmbedded("LogoNight.png")))
            End Get
        End Property

        Friend ReadOnly Property AboutLogo() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(New Global.System.IO.MemoryStream(ReadEmbedded("AboutLogo.png")))
            End Get
        End Property

        Private Function ReadEmbedded(ByVal name As String) As Byte()
            Using stream As Global.System.IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream("O3Touch." & name)
                Dim bytes(CInt(stream.Length) - 1) As Byte
                stream.Read(bytes, 0, bytes.Length)
                Return bytes
            End Using
        End Function
    End Module
End Namespace
