Imports System.IO
Imports Newtonsoft.Json.Linq
Imports TALMEBEX.UserController.Interface.BusinessEntities
Imports TALMEBEX.UserController.Interface.Services

Namespace TALMEBEX.UserController

    ''' <summary>
    ''' The staff members read once from Staff.json.
    ''' </summary>
    Public Class UserService
        Implements IUserService

        Private ReadOnly _staff As List(Of cStaffPerson)

        Public Sub New(ByVal dataFolder As String)
            ' Reads only the Staff array of Staff.json, the file SecurityService also reads. Keys
            ' that cStaffPerson lacks, such as Permissions, are ignored.
            _staff = JObject.Parse(File.ReadAllText(Path.Combine(dataFolder, "Staff.json")))("Staff").ToObject(Of List(Of cStaffPerson))()
        End Sub

        Public Function GetStaffPerson(ByVal id As Guid) As cStaffPerson Implements IUserService.GetStaffPerson
            ' Returns the first member with that ID, or Nothing when none matches.
            Return _staff.FirstOrDefault(Function(s) s.ID = id)
        End Function

    End Class

End Namespace
