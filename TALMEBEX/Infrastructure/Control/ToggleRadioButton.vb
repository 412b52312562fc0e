Namespace TALMEBEX.Infrastructure.Control

    ''' <summary>
    ''' A radio button that can be switched off again by clicking it when CanBeNull is set, and
    ''' that ignores clicks while ReadOnly.
    ''' </summary>
    Public Class ToggleRadioButton
        Inherits RadioButton

#Region " Properties "

        Public Property CanBeNull As Boolean
        Public Property [ReadOnly] As Boolean

        ''' <summary>
        ''' True during the Click event of a click that switches the button off.
        ''' </summary>
        Public Property Toggling As Boolean

        ' Kept for the designer code; they have no effect here.
        Public Property ChildControl As System.Windows.Forms.Control
        Public Property ControlName As String
        Public Property StillToggling As Boolean

#End Region

        ''' <summary>
        ''' A click on a checked button that CanBeNull unchecks it once the Click event has been
        ''' raised (Toggling is True during that event).
        ''' </summary>
        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            If [ReadOnly] Then Return
            Toggling = Checked AndAlso CanBeNull
            MyBase.OnClick(e)
            If Toggling Then Checked = False
            Toggling = False
        End Sub

    End Class

End Namespace
