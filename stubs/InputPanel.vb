' Stand-in for the handheld's soft input panel (Microsoft.WindowsCE.Forms.InputPanel): there is no
' Compact Framework and no soft keyboard on this machine, so it only keeps its Enabled state.
Namespace Microsoft.WindowsCE.Forms
    Public Class InputPanel
        Implements IDisposable

        Private m_enabled As Boolean

        Public Property Enabled() As Boolean
            Get
                Return m_enabled
            End Get
            Set(ByVal Value As Boolean)
                m_enabled = Value
            End Set
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
