Namespace TALMEBEX.Infrastructure.Control

    ''' <summary>
    ''' A panel that lets its parent's background show through, used to group controls without a
    ''' visible frame.
    ''' </summary>
    Public Class WICTransparentPanel
        Inherits Panel

        Public Sub New()
            SetStyle(ControlStyles.SupportsTransparentBackColor, True)
            BackColor = Color.Transparent
        End Sub

    End Class

End Namespace
