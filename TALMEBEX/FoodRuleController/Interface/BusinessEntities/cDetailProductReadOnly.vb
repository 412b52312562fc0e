Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace TALMEBEX.FoodRuleController.Interface.BusinessEntities

    ''' <summary>
    ''' A UPC-level product of a container (EBT), with its UPC rebates.
    ''' </summary>
    Public Class cDetailProductReadOnly

#Region " Properties "

        ''' <summary>The container (cProdContainerReadOnly.ID).</summary>
        Public Property PCon_ID As Guid
        Public Property EffectiveDt As DateTimeOffset = DateTimeOffset.MinValue
        Public Property EndDt As DateTimeOffset = DateTimeOffset.MaxValue
        Public Property cUPCRebateRateROList As New ClientList(Of cUPCRebateRateRO)

#End Region

    End Class

End Namespace
