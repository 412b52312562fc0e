Imports TALMEBEX.FoodRuleController.Interface.Services

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom

    ''' <summary>
    ''' Prorates food rows of a full package to the 2/3 (level 2) or 1/3 (level 1) package: each
    ''' row is loaded as a FoodBenefitsProrationItem with its FI quantities, prorated, and read
    ''' back from TotalQtyOut and the FIs' _qtyOut.
    ''' </summary>
    Public Class FoodBenefitsProration

        Private ReadOnly _level As Byte
        Private ReadOnly _foodRuleService As IFoodRuleService

        Public Sub New(ByVal level As Byte, ByVal foodRuleService As IFoodRuleService)
            _level = level
            _foodRuleService = foodRuleService
        End Sub

        Public ReadOnly Property FoodItems As New List(Of FoodBenefitsProrationItem)

        ''' <summary>Adds a row to prorate and returns its index in FoodItems.</summary>
        Public Function PopulateProrationFoodItem(ByVal itemID As Guid, ByVal totalQty As Decimal, ByVal qUse As Boolean, ByVal isDirect As Boolean) As Integer
            FoodItems.Add(New FoodBenefitsProrationItem With {.ItemID = itemID, .TotalQty = totalQty, .QUse = qUse, .IsDirect = isDirect})
            Return FoodItems.Count - 1
        End Function

        Public Sub ProrateSingleRow(ByVal mixCheck As Boolean)
            Throw New NotImplementedException("Prorated views: Full, 2/3 and 1/3")
        End Sub

    End Class

    ''' <summary>
    ''' A food row being prorated: the container, its full total, whether it is a cash-value
    ''' voucher (QUse) or direct ship, its FI quantities and the prorated total.
    ''' </summary>
    Public Class FoodBenefitsProrationItem

        Public Property ItemID As Guid
        Public Property TotalQty As Decimal
        Public Property QUse As Boolean
        Public Property IsDirect As Boolean
        Public Property TotalQtyOut As Decimal
        Public ReadOnly Property FisForItem As New List(Of FoodBenefitsProrationFI)

        ''' <summary>Sets the full quantity of FI number fiIndex (1-based), adding FIs up to it.</summary>
        Public Sub PopulateProrationFoodItemFI(ByVal fiIndex As Integer, ByVal qty As Decimal)
            While FisForItem.Count < fiIndex
                FisForItem.Add(New FoodBenefitsProrationFI)
            End While
            FisForItem(fiIndex - 1)._qtyIn = qty
        End Sub

    End Class

    ''' <summary>
    ''' One FI of a prorated row: the full quantity in, the prorated quantity out.
    ''' </summary>
    Public Class FoodBenefitsProrationFI
        Public _qtyIn As Decimal
        Public _qtyOut As Decimal
    End Class

End Namespace
