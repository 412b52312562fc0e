Namespace TALMEBEX.UserController.Interface.BusinessEntities

    ''' <summary>
    ''' A staff member (user) of the program.
    ''' </summary>
    Public Class cStaffPerson
        Public Property ID As Guid
        Public Property Name As String
    End Class

End Namespace
