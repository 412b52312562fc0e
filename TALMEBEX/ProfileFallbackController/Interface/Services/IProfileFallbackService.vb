Namespace TALMEBEX.ProfileFallbackController.Interface.Services

    Public Interface IProfileFallbackService
        ''' <summary>
        ''' The age range in months (min, max) of the profile a special-diet package of a
        ''' participant of that age (or profile maximum age) falls back to; (-1, -1) when none.
        ''' </summary>
        Function GetProfileFallback(ByVal ageMonths As Integer) As (Integer, Integer)
    End Interface

End Namespace
