' Stand-in for Microsoft.WindowsCE.Forms.InputPanel, the phone's soft keyboard: there is none here,
' so Enabled only holds its value.
Namespace Microsoft.WindowsCE.Forms
    Public Class InputPanel
        Implements IDisposable

        Public Property Enabled() As Boolean

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
