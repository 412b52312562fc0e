Imports TALMEBEX.UserController.Interface.BusinessEntities

Namespace TALMEBEX.UserController.Interface.Services

    Public Interface IUserService
        ''' <summary>The staff member with that ID; Nothing when unknown.</summary>
        Function GetStaffPerson(ByVal id As Guid) As cStaffPerson
    End Interface

End Namespace
