Imports System.IO
Imports Newtonsoft.Json
Imports TALMEBEX.SecurityController.Interface.Services

Namespace TALMEBEX.SecurityController

    ''' <summary>
    ''' The signed-in staff member's permissions per unit, read once from Staff.json.
    ''' </summary>
    Public Class SecurityService
        Implements ISecurityService

        Private Class StaffData
            ''' <summary>
            ''' Selects whose permissions are loaded; the other staff members in the file are
            ''' ignored.
            ''' </summary>
            Public SignedInStaffID As Guid
            Public Staff As New List(Of StaffMember)
        End Class

        Private Class StaffMember
            Public ID As Guid
            ''' <summary>
            ''' Uses the default comparer, so unit names are matched case-sensitively.
            ''' </summary>
            Public Permissions As New Dictionary(Of String, Level)
        End Class

        Private ReadOnly _permissions As Dictionary(Of String, Level)

        Public Sub New(ByVal dataFolder As String)
            ' There is no existence check here, so a missing Staff.json makes construction throw.
            Dim data As StaffData = JsonConvert.DeserializeObject(Of StaffData)(File.ReadAllText(Path.Combine(dataFolder, "Staff.json")))
            ' If the signed-in ID is not in the list, the permissions are empty and every unit
            ' yields None.
            Dim member As StaffMember = data.Staff.FirstOrDefault(Function(s) s.ID = data.SignedInStaffID)
            _permissions = If(member Is Nothing, New Dictionary(Of String, Level), member.Permissions)
        End Sub

        Public Function GetUpdatePermissionLevel(ByVal unitName As String) As Level Implements ISecurityService.GetUpdatePermissionLevel
            Dim result As Level = Level.None
            ' On a miss, TryGetValue sets result to the default Level, which is None (0), so
            ' unknown units come back as None.
            _permissions.TryGetValue(unitName, result)
            Return result
        End Function

    End Class

End Namespace
