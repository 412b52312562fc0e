Namespace TALMEBEX.Infrastructure.Library.UI

    ''' <summary>
    ''' The shell's window workspace: a window stays open while CanClose is False.
    ''' </summary>
    Public Class WindowWorkspace
        Inherits Microsoft.Practices.CompositeUI.WinForms.WindowWorkspace

        Private _canClose As Boolean = True

        Public Sub New(ByVal owner As IWin32Window)
            MyBase.New(owner)
        End Sub

        Public Property CanClose() As Boolean
            Get
                Return _canClose
            End Get
            Set(ByVal value As Boolean)
                _canClose = value
            End Set
        End Property

        Protected Overrides Sub OnWindowClosing(ByVal smartPart As Object, ByVal e As FormClosingEventArgs)
            If Not _canClose Then e.Cancel = True
            MyBase.OnWindowClosing(smartPart, e)
        End Sub

    End Class

    ''' <summary>
    ''' Window options of a dialog shown in the window workspace.
    ''' </summary>
    Public Class DialogSmartPartInfo
        Inherits Microsoft.Practices.CompositeUI.WinForms.WindowSmartPartInfo
    End Class

End Namespace
