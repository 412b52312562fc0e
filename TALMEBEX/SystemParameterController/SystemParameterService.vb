Imports System.IO
Imports Newtonsoft.Json
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface.Services

Namespace TALMEBEX.SystemParameterController

    ''' <summary>
    ''' The system parameters read once from SystemParameters.json.
    ''' </summary>
    Public Class SystemParameterService
        Implements ISystemParameterService

        Private ReadOnly _parameters As List(Of cSystemParameter)

        Public Sub New(ByVal dataFolder As String)
            ' The whole file is a JSON array of parameters, read once. An entry without
            ' IntegerValue gets 0, and one without CharacterValue gets Nothing.
            _parameters = JsonConvert.DeserializeObject(Of List(Of cSystemParameter))(File.ReadAllText(Path.Combine(dataFolder, "SystemParameters.json")))
        End Sub

        Public Function GetSystemParameter(ByVal name As String) As cSystemParameter Implements ISystemParameterService.GetSystemParameter
            ' Matches names ignoring case. When names repeat, the first entry in the file wins; an
            ' unknown name returns Nothing.
            Return _parameters.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

End Namespace
