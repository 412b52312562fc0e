Namespace TALMEBEX.HIEController.Interface.Services

    ''' <summary>
    ''' The health information exchange: the medical documentation records of a participant.
    ''' </summary>
    Public Interface IHIEService
        ''' <summary>
        ''' Answers the participant's demographics (XML) with JSON
        ''' {"ErrorCode", "Message", "MedicalDocRecords": [...]}.
        ''' </summary>
        Function GetParticipantData(ByVal participantDemographicsXml As String) As String
    End Interface

End Namespace
