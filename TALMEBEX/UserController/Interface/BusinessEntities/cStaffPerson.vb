Namespace TALMEBEX.UserController.Interface.BusinessEntities

    ''' <summary>
    ''' A staff member (user) of the program.
    ''' </summary>
    Public Class cStaffPerson
    End Class

End Namespace
