' Stand-in for Microsoft.WindowsCE.Forms.InputPanel, the phone's soft keyboard: there is none here,
' so Enabled only holds its value; like the real one, it cannot be used once disposed.
Namespace Microsoft.WindowsCE.Forms
    Public Class InputPanel
        Implements IDisposable

        Private _enabled, _disposed As Boolean

        Public Property Enabled() As Boolean
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                If _disposed Then Throw New ObjectDisposedException("InputPanel")
                _enabled = value
            End Set
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub
    End Class
End Namespace
