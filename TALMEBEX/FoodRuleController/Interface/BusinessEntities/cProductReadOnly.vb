Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace TALMEBEX.FoodRuleController.Interface.BusinessEntities

    ''' <summary>
    ''' A food product of a category, with its issuance rules and its containers. Status "D" =
    ''' inactive.
    ''' </summary>
    Public Class cProductReadOnly

#Region " Properties "

        Public Property ID As Guid
        ''' <summary>The food category (cFoodCategoryReadOnly.ID).</summary>
        Public Property FC_ID As Guid
        Public Property MinimumIssuanceNr As Decimal
        Public Property MultiplierIssuanceNr As Decimal?
        ''' <summary>"HALF", "QRTR", "TENS", "HUND" for fractional quantities; blank = whole units.</summary>
        Public Property DecimalBasedIssuanceCd As String = String.Empty
        Public Property Status As String = "A"
        Public Property EffectiveDt As DateTimeOffset = DateTimeOffset.MinValue
        Public Property EndDt As DateTimeOffset = DateTimeOffset.MaxValue
        Public Property cProdContainerReadOnlyList As New ClientList(Of cProdContainerReadOnly)

#End Region

    End Class

End Namespace
