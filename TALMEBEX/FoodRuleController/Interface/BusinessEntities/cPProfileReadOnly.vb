Namespace TALMEBEX.FoodRuleController.Interface.BusinessEntities

    ''' <summary>
    ''' A participant profile: the participant type, breastfeeding level (blank = any), special
    ''' diet, multiples and age range (months; none = any age) a group of model packages is for.
    ''' </summary>
    Public Class cPProfileReadOnly

#Region " Properties "

        Public Property ID As Guid
        Public Property Name As String
        Public Property ParticipantTypeCd As String
        Public Property BFLevelCd As String
        Public Property SpecialDietIn As Boolean
        Public Property MultiplesIn As Boolean
        Public Property MinAgeMoNr As Byte?
        Public Property MaxAgeMoNr As Byte?

#End Region

    End Class

End Namespace
