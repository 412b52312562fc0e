' Stand-in for the HIE provider (health information exchange): it answers a participant's
' demographics with the medical documentation records kept for that person in HIERecords.json.
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports TALMEBEX.HIEController.Interface.Services

Namespace TALMEBEX.HIEController

    ''' <summary>
    ''' The HIE provider over HIERecords.json: entries found by first name, last name and birth
    ''' date (yyyy-MM-dd), each with its MedicalDocRecords, or an ErrorCode and Message the
    ''' provider reports for that person.
    ''' </summary>
    Public Class HIEService
        Implements IHIEService

        Private ReadOnly _entries As JArray

        Public Sub New(ByVal dataFolder As String)
            _entries = JArray.Parse(File.ReadAllText(Path.Combine(dataFolder, "HIERecords.json")))
        End Sub

        ''' <summary>
        ''' {"ErrorCode", "Message", "MedicalDocRecords"} of the person the demographics describe;
        ''' an unknown person, or one kept without records, gives ErrorCode 0 and no MedicalDocRecords.
        ''' </summary>
        Public Function GetParticipantData(ByVal participantDemographicsXml As String) As String Implements IHIEService.GetParticipantData
            Dim person As XElement = XElement.Parse(participantDemographicsXml)
            Dim entry As JObject = _entries.OfType(Of JObject)().FirstOrDefault(
                Function(e) {"FirstName", "LastName", "BirthDate"}.All(Function(key) String.Equals(e.Value(Of String)(key), person.Element(key)?.Value, StringComparison.OrdinalIgnoreCase)))
            Dim answer As New JObject(New JProperty("ErrorCode", If(entry?("ErrorCode"), New JValue(0))),
                                      New JProperty("Message", If(entry?("Message"), New JValue(String.Empty))))
            If entry?("MedicalDocRecords") IsNot Nothing Then answer.Add("MedicalDocRecords", entry("MedicalDocRecords"))
            Return answer.ToString()
        End Function

    End Class

End Namespace
