Imports TALMEBEX.UserController.Interface.Services

Namespace TALMEBEX.UserController

    ''' <summary>
    ''' The user service the shell registers; the module calls none of its members.
    ''' </summary>
    Public Class UserService
        Implements IUserService
    End Class

End Namespace
