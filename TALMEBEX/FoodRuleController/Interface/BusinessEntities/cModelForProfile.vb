Namespace TALMEBEX.FoodRuleController.Interface.BusinessEntities

    ''' <summary>
    ''' A model food package of a profile, with its full, 2/3 and 1/3 food package DataSets.
    ''' A blank Name (ModelRxID Guid.Empty) is the "no model" entry.
    ''' </summary>
    Public Class cModelForProfile

#Region " Properties "

        Public Property ModelRxID As Guid
        Public Property PPro_ID As Guid
        Public Property Name As String = String.Empty
        Public Property DisplaySeqNr As Integer
        Public Property DefaultModelIn As Boolean
        Public Property EffectiveDt As DateTimeOffset = DateTimeOffset.MinValue
        Public Property EndDt As DateTimeOffset = DateTimeOffset.MaxValue
        Public Property FullRxDataset As DataSet
        Public Property TwoThirdRxDataset As DataSet
        Public Property OneThirdRxDataset As DataSet

#End Region

    End Class

End Namespace
