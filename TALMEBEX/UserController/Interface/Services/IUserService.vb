Namespace TALMEBEX.UserController.Interface.Services

    ''' <summary>
    ''' The program's users. The documentation popup's presenter is given it; the module calls no
    ''' member.
    ''' </summary>
    Public Interface IUserService
    End Interface

End Namespace
