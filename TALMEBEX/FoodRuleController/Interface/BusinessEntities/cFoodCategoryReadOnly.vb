Namespace TALMEBEX.FoodRuleController.Interface.BusinessEntities

    ''' <summary>
    ''' A food category (e.g. "21 Infant Formula"). Status "D" = inactive.
    ''' </summary>
    Public Class cFoodCategoryReadOnly

#Region " Properties "

        Public Property ID As Guid
        Public Property CategoryNr As Integer
        ''' <summary>The category as shown in the grid: the 2-digit number and the name.</summary>
        Public Property CategoryDisplayNumberAndName As String = String.Empty
        Public Property CashValueVoucherIn As Boolean?
        Public Property FormulaIn As Boolean
        Public Property MedicalFoodIn As Boolean?
        Public Property Status As String = "A"
        Public Property EffectiveDt As DateTimeOffset = DateTimeOffset.MinValue
        Public Property EndDt As DateTimeOffset = DateTimeOffset.MaxValue

#End Region

    End Class

End Namespace
