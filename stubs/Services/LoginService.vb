' Stand-in for the sign-in (login) service: no sign-in screen is shown; it returns the staff
' member configured as signed in (SignedInStaffID in Staff.json) and a new session id.
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports TALMEBEX.LoginController.Interface.Services

Namespace TALMEBEX.LoginController

    ''' <summary>
    ''' The signed-in session of the configured staff member.
    ''' </summary>
    Public Class LoginService
        Implements ILoginService

        Private ReadOnly _stfpID As Guid
        Private ReadOnly _sessionID As Guid = Guid.NewGuid()

        Public Sub New(ByVal dataFolder As String)
            _stfpID = Guid.Parse(JObject.Parse(File.ReadAllText(Path.Combine(dataFolder, "Staff.json"))).Value(Of String)("SignedInStaffID"))
        End Sub

        Public Function GetStfpID() As Guid Implements ILoginService.GetStfpID
            Return _stfpID
        End Function

        Public Function GetSessionID() As Guid Implements ILoginService.GetSessionID
            Return _sessionID
        End Function

    End Class

End Namespace
