Namespace TALMEBEX.LoginController.Interface.Services

    ''' <summary>
    ''' The signed-in session.
    ''' </summary>
    Public Interface ILoginService
        ''' <summary>The signed-in staff member's ID.</summary>
        Function GetStfpID() As Guid
        Function GetSessionID() As Guid
    End Interface

End Namespace
