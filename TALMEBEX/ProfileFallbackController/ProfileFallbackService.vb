Imports System.IO
Imports Newtonsoft.Json
Imports TALMEBEX.ProfileFallbackController.Interface.Services

Namespace TALMEBEX.ProfileFallbackController

    ''' <summary>
    ''' The profile fallbacks read once from FoodRules.json ("ProfileFallbacks"): an age range and
    ''' the age range of the profile it falls back to.
    ''' </summary>
    Public Class ProfileFallbackService
        Implements IProfileFallbackService

        ''' <summary>
        ''' The root object of FoodRules.json; Json.NET fills it by matching the JSON keys to these
        ''' field names.
        ''' </summary>
        Private Class FallbackData
            ''' <summary>
            ''' The list starts out empty, so it stays empty rather than Nothing when the JSON has
            ''' no ProfileFallbacks key.
            ''' </summary>
            Public ProfileFallbacks As New List(Of Fallback)
        End Class

        Private Class Fallback
            Public MinAgeMoNr As Integer
            Public MaxAgeMoNr As Integer
            Public FallbackMinAgeMoNr As Integer
            Public FallbackMaxAgeMoNr As Integer
        End Class

        Private ReadOnly _fallbacks As List(Of Fallback)

        Public Sub New(ByVal dataFolder As String)
            Dim rules As String = Path.Combine(dataFolder, "FoodRules.json")
            ' The file is read only here. When the file is missing, the list is empty and every
            ' lookup returns (-1, -1).
            _fallbacks = If(File.Exists(rules), JsonConvert.DeserializeObject(Of FallbackData)(File.ReadAllText(rules)).ProfileFallbacks, New List(Of Fallback))
        End Sub

        Public Function GetProfileFallback(ByVal ageMonths As Integer) As (Integer, Integer) Implements IProfileFallbackService.GetProfileFallback
            ' Both bounds are inclusive, and the first entry in file order wins when ranges
            ' overlap. For example, with a single entry 0–11 falling back to 12–23, age 11 gives
            ' (12, 23) and age 12 gives (-1, -1).
            Dim match As Fallback = _fallbacks.FirstOrDefault(Function(f) ageMonths >= f.MinAgeMoNr AndAlso ageMonths <= f.MaxAgeMoNr)
            Return If(match Is Nothing, (-1, -1), (match.FallbackMinAgeMoNr, match.FallbackMaxAgeMoNr))
        End Function

    End Class

End Namespace
