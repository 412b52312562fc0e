Namespace TALMEBEX.Infrastructure.Interface.Constants

    ''' <summary>
    ''' Names of the shell's commands; the modules' CommandNames inherit them.
    ''' </summary>
    Public Class CommandNames
        Public Const Save As String = "Save"
        Public Const Close As String = "Close"
        Public Const Refresh As String = "Refresh"
    End Class

    ''' <summary>
    ''' Event topics the shell and the modules share; the modules' EventTopicNames inherit them.
    ''' </summary>
    Public Class EventTopicNames
        Public Const StatusUpdate As String = "StatusUpdate"
        Public Const SystemMessages As String = "SystemMessages"
        Public Const FoodBenefitsAlerts As String = "FoodBenefitsAlerts"
        Public Const PaperOnlyFoodPackage As String = "nodeClinicServicesFoodsPaperOnlyFoodPackage"
        Public Const EBTOnlyFoodPackage As String = "nodeClinicServicesFoodsEBTOnlyFoodPackage"
    End Class

    ''' <summary>
    ''' Extension sites of the shell; the modules' UIExtensionSiteNames inherit them.
    ''' </summary>
    Public Class UIExtensionSiteNames
    End Class

    ''' <summary>
    ''' Workspaces of the shell; the modules' WorkspaceNames inherit them.
    ''' </summary>
    Public Class WorkspaceNames
        Public Const MainWorkspace As String = "MainWorkspace"
        Public Const ModalWindows As String = "ModalWindows"
    End Class

End Namespace
