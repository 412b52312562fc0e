Namespace TALMEBEX.FoodRuleController.Interface.BusinessEntities

    ''' <summary>
    ''' An FI rebate (contract) period of a container; no end date = open-ended.
    ''' </summary>
    Public Class cFIRebateRateRO
        Public Property EffectiveDt As DateTimeOffset?
        Public Property EndDt As DateTimeOffset?
    End Class

    ''' <summary>
    ''' A UPC rebate (contract) period of a detail product; no end date = open-ended.
    ''' </summary>
    Public Class cUPCRebateRateRO
        Public Property EffectiveDt As DateTimeOffset?
        Public Property EndDt As DateTimeOffset?
    End Class

End Namespace
