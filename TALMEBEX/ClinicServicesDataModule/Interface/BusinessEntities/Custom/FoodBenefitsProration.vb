Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.Services

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom

    ''' <summary>
    ''' Prorates food rows of a full package to the 2/3 (level 2) or 1/3 (level 1) package: each
    ''' row is loaded as a FoodBenefitsProrationItem with its FI quantities, prorated, and read
    ''' back from TotalQtyOut and the FIs' _qtyOut. The rule:
    ''' - An FI's share is its full quantity × level / 3, rounded to the nearest issuance unit of
    '''   the row's product (container ItemID → Prod_ID): MultiplierIssuanceNr when above 1, else
    '''   on a one-column (EBT) row the DecimalBasedIssuanceCd fraction (HALF 0.5, QRTR 0.25,
    '''   TENS 0.1, HUND 0.01), else 1. An FI that had food keeps at least the product's
    '''   MinimumIssuanceNr (at least one unit), so no FI of the full package is left empty, and
    '''   never more than its full quantity. An FI without food stays empty.
    ''' - mixCheck True: the rounding left over in one FI is carried into the row's next FI, so the
    '''   row comes out near its exact share (2, 2, 2 at 2/3 gives 1, 2, 1). mixCheck False
    '''   (formula or medical food without mixed FIs): nothing is carried, each FI is rounded on
    '''   its own (2, 2, 2 at 2/3 gives 1, 1, 1).
    ''' - A CVV row (qUse) is not prorated: each FI keeps its vouchers.
    ''' - A direct-ship row gets its prorated total (TotalQty × level / 3, rounded as above) all in
    '''   its first FI with food, as direct ship must sit in one column.
    ''' TotalQtyOut is the sum of the FIs' _qtyOut.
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

        ''' <summary>Prorates the loaded row(s) by the rule of the class summary.</summary>
        Public Sub ProrateSingleRow(ByVal mixCheck As Boolean)
            Dim containers As List(Of cProdContainerReadOnly) = _foodRuleService.GetContainers(False, False)
            For Each item As FoodBenefitsProrationItem In FoodItems
                Dim container As cProdContainerReadOnly = containers.FirstOrDefault(Function(c) c.ID = item.ItemID)
                Dim product As cProductReadOnly = If(container Is Nothing, Nothing, _foodRuleService.GetProduct(container.Prod_ID))
                Dim unit As Decimal = IssuanceUnit(product, item.FisForItem.Count = 1)
                Dim minimum As Decimal = Math.Max(unit, If(product Is Nothing, 0D, product.MinimumIssuanceNr))
                item.FisForItem.ForEach(Sub(fi) fi._qtyOut = If(item.QUse, fi._qtyIn, 0D))
                If item.IsDirect AndAlso Not item.QUse Then
                    Dim first As FoodBenefitsProrationFI = item.FisForItem.FirstOrDefault(Function(fi) fi._qtyIn > 0)
                    If first IsNot Nothing Then first._qtyOut = Prorated(item.TotalQty * _level, unit, minimum, item.TotalQty)
                ElseIf Not item.QUse Then
                    ' Shares are kept as three times their value, so carried thirds add up exactly.
                    Dim carry3 As Decimal = 0
                    For Each fi As FoodBenefitsProrationFI In item.FisForItem.Where(Function(f) f._qtyIn > 0)
                        Dim share3 As Decimal = fi._qtyIn * _level + If(mixCheck, carry3, 0D)
                        fi._qtyOut = Prorated(share3, unit, minimum, fi._qtyIn)
                        carry3 = share3 - fi._qtyOut * 3
                    Next
                End If
                item.TotalQtyOut = item.FisForItem.Sum(Function(fi) fi._qtyOut)
            Next
        End Sub

        ''' <summary>share3 / 3 to the nearest unit, within minimum..full.</summary>
        Private Shared Function Prorated(ByVal share3 As Decimal, ByVal unit As Decimal, ByVal minimum As Decimal, ByVal full As Decimal) As Decimal
            Dim rounded As Decimal = Math.Round(share3 / (3 * unit), MidpointRounding.AwayFromZero) * unit
            Return Math.Min(full, Math.Max(minimum, rounded))
        End Function

        ''' <summary>The product's issuance unit; fractions only when fractions (a one-column row).</summary>
        Private Shared Function IssuanceUnit(ByVal product As cProductReadOnly, ByVal fractions As Boolean) As Decimal
            If product Is Nothing Then Return 1D
            If product.MultiplierIssuanceNr.GetValueOrDefault() > 1 Then Return product.MultiplierIssuanceNr.Value
            If fractions Then
                Select Case If(product.DecimalBasedIssuanceCd, String.Empty).Trim.ToUpper
                    Case "HALF" : Return 0.5D
                    Case "QRTR" : Return 0.25D
                    Case "TENS" : Return 0.1D
                    Case "HUND" : Return 0.01D
                End Select
            End If
            Return 1D
        End Function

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
