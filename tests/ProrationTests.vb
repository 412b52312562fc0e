Imports Xunit
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.Services

''' <summary>
''' The 2/3 and 1/3 proration rule on single rows over the sample food rules, and the whole-package
''' proration and parse of the data module.
''' </summary>
Public Class ProrationTests

#Region " Sample containers "

    Private Shared ReadOnly Milk As New Guid("30000000-0000-0000-0000-000000000002")      ' HALF, minimum 1
    Private Shared ReadOnly Cheese As New Guid("30000000-0000-0000-0000-000000000003")    ' QRTR, minimum 1
    Private Shared ReadOnly Eggs As New Guid("30000000-0000-0000-0000-000000000004")      ' whole, minimum 1
    Private Shared ReadOnly Jars As New Guid("30000000-0000-0000-0000-000000000008")      ' minimum 16, multiplier 8
    Private Shared ReadOnly CVV As New Guid("30000000-0000-0000-0000-000000000009")       ' HUND
    Private Shared ReadOnly Formula As New Guid("30000000-0000-0000-0000-000000000010")   ' whole, direct-ship candidate

#End Region

#Region " Single rows "

    <Fact>
    Public Sub WholeQuantitiesCarryTheRoundingAndKeepEveryFI()
        Using shell As New ShellHarness()
            Dim rules As IFoodRuleService = shell.Root.Services.Get(Of IFoodRuleService)()
            Assert.Equal({2D, 0D, 1D}, Prorate(rules, 2, Eggs, {3D, 0D, 2D}))
            Assert.Equal({1D, 0D, 1D}, Prorate(rules, 1, Eggs, {3D, 0D, 2D}))
            Assert.Equal({1D, 2D, 1D}, Prorate(rules, 2, Eggs, {2D, 2D, 2D}))
            Assert.Equal({1D, 1D, 1D}, Prorate(rules, 1, Eggs, {1D, 1D, 1D}))
            ' Multiplier 8 and minimum 16: 32 → 21.33 → 24 at 2/3, 10.67 → 8 → 16 at 1/3.
            Assert.Equal({24D, 16D}, Prorate(rules, 2, Jars, {32D, 16D}))
            Assert.Equal({16D, 16D}, Prorate(rules, 1, Jars, {32D, 32D}))
            Assert.Equal({8D}, Prorate(rules, 1, Jars, {8D}))       ' never above the full quantity
        End Using
    End Sub

    <Fact>
    Public Sub FractionsOnlyOnAOneColumnRow()
        Using shell As New ShellHarness()
            Dim rules As IFoodRuleService = shell.Root.Services.Get(Of IFoodRuleService)()
            Assert.Equal({2.5D}, Prorate(rules, 2, Milk, {4D}))
            Assert.Equal({1.5D}, Prorate(rules, 1, Milk, {4D}))
            Assert.Equal({1.25D}, Prorate(rules, 2, Cheese, {2D}))
            Assert.Equal({2D, 1D}, Prorate(rules, 2, Milk, {3D, 2D}))
        End Using
    End Sub

    <Fact>
    Public Sub CVVKeepsItsVouchersInTheirColumns()
        Using shell As New ShellHarness()
            Dim rules As IFoodRuleService = shell.Root.Services.Get(Of IFoodRuleService)()
            Assert.Equal({0D, 1D, 0D}, Prorate(rules, 1, CVV, {0D, 1D, 0D}, cvv:=True))
            Assert.Equal({1D, 0D, 1D}, Prorate(rules, 2, CVV, {1D, 0D, 1D}, cvv:=True))
            Assert.Equal({11D}, Prorate(rules, 1, CVV, {11D}, cvv:=True))
        End Using
    End Sub

    <Fact>
    Public Sub DirectShipPutsTheProratedTotalInTheFirstFIWithFood()
        Using shell As New ShellHarness()
            Dim rules As IFoodRuleService = shell.Root.Services.Get(Of IFoodRuleService)()
            Assert.Equal({6D, 0D, 0D}, Prorate(rules, 2, Formula, {3D, 3D, 3D}, direct:=True))
            Assert.Equal({0D, 3D, 0D}, Prorate(rules, 1, Formula, {0D, 4D, 4D}, direct:=True))
        End Using
    End Sub

    <Fact>
    Public Sub MixCheckOffRoundsEachFIOnItsOwn()
        Using shell As New ShellHarness()
            Dim rules As IFoodRuleService = shell.Root.Services.Get(Of IFoodRuleService)()
            Assert.Equal({1D, 1D, 1D}, Prorate(rules, 2, Formula, {2D, 2D, 2D}, mixCheck:=False))
            Assert.Equal({1D, 2D, 1D}, Prorate(rules, 2, Formula, {2D, 2D, 2D}, mixCheck:=True))
        End Using
    End Sub

#End Region

#Region " Whole package "

    <Fact>
    Public Sub ProrateAndParseRxDatasetProratesEveryRowAndRefreshesTheContainers()
        Using shell As New ShellHarness()
            Dim data As IClinicServicesDataModuleService = shell.Root.Services.Get(Of IClinicServicesDataModuleService)()
            Dim rx As cParticipantRX = data.BenefitFamily.AllParticipants(0).cParticipantRXList(1)
            Dim full As DataTable = rx.RxFoodPackage.Tables(0)
            full.Rows(5).Delete()                                   ' beans
            full.Rows(2)("MedDocID") = New Guid("75000000-0000-0000-0000-000000000009")

            data.ProrateAndParseRxDataset(rx, rx.RxFoodPackage, String.Empty, True)
            Assert.Equal("Fully Breastfeeding Standard", rx.Name)
            Assert.False(rx.DataSetChanged)
            Assert.Equal(6, rx.cParticipantRxProdContainerList.Count)

            data.ProrateAndParseRxDataset(rx, rx.RxFoodPackage, "Model X", False)
            Dim twoThird As DataTable = rx.TwoThirdRxFoodPackage.Tables(0)
            Dim oneThird As DataTable = rx.OneThirdRxFoodPackage.Tables(0)
            Assert.Equal(6, twoThird.Rows.Count)
            Assert.Equal(DataRowState.Deleted, oneThird.Rows(5).RowState)
            ' CVV 1 stays; milk 3, 3 → 2, 2 and 1, 1; cheese 2 → 1 and 1; eggs 1, 1 stay.
            Assert.Equal({1D, 4D, 1D, 2D, 1D}, Enumerable.Range(0, 5).Select(Function(i) CDec(twoThird.Rows(i)("Total"))).ToArray())
            Assert.Equal({1D, 2D, 1D, 2D, 1D}, Enumerable.Range(0, 5).Select(Function(i) CDec(oneThird.Rows(i)("Total"))).ToArray())
            Assert.Equal(DBNull.Value, oneThird.Rows(1)("F1"))

            Assert.Equal("Model X", rx.Name)
            Assert.True(rx.DataSetChanged)
            Assert.Equal({0L, 1L, 2L, 3L, 4L}, rx.cParticipantRxProdContainerList.Select(Function(c) c.ContainerDuplicationNr.Value).ToArray())
            Assert.Equal(New Guid("75000000-0000-0000-0000-000000000009"), rx.cParticipantRxProdContainerList(2).MedDoc_ID)
            Assert.Equal(New Guid("30000000-0000-0000-0000-000000000006"), rx.cParticipantRxProdContainerDeletedList.Single().PCon_ID)
        End Using
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>Prorates one row as the presenter does and returns the FI outputs (checking TotalQtyOut).</summary>
    Private Shared Function Prorate(ByVal rules As IFoodRuleService, ByVal level As Byte, ByVal itemID As Guid, ByVal qtys As Decimal(),
                                    Optional ByVal cvv As Boolean = False, Optional ByVal direct As Boolean = False, Optional ByVal mixCheck As Boolean = True) As Decimal()
        Dim proration As New FoodBenefitsProration(level, rules)
        Dim index As Integer = proration.PopulateProrationFoodItem(itemID, qtys.Sum(), cvv, direct)
        For fi As Integer = 1 To qtys.Length
            proration.FoodItems(index).PopulateProrationFoodItemFI(fi, qtys(fi - 1))
        Next
        proration.ProrateSingleRow(mixCheck)
        Dim result As Decimal() = proration.FoodItems(index).FisForItem.Select(Function(f) f._qtyOut).ToArray()
        Assert.Equal(result.Sum(), proration.FoodItems(index).TotalQtyOut)
        Return result
    End Function

#End Region

End Class
