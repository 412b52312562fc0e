Namespace TALMEBEX.SecurityController.Interface.Services

    ''' <summary>
    ''' A staff member's permission on a unit (screen), lowest to highest.
    ''' </summary>
    Public Enum Level
        None
        Read
        Update
        Admin
    End Enum

    Public Interface ISecurityService
        ''' <summary>The signed-in staff member's level on the unit; None when not granted.</summary>
        Function GetUpdatePermissionLevel(ByVal unitName As String) As Level
    End Interface

End Namespace
