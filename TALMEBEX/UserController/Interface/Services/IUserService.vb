Imports TALMEBEX.UserController.Interface.BusinessEntities

Namespace TALMEBEX.UserController.Interface.Services

    ''' <summary>
    ''' The program's users. The documentation popup's presenter is given it; the data module
    ''' names the staff who create and update packages with it.
    ''' </summary>
    Public Interface IUserService
        ''' <summary>The staff member with that ID; Nothing when unknown.</summary>
        Function GetStaffPerson(ByVal id As Guid) As cStaffPerson
    End Interface

End Namespace
