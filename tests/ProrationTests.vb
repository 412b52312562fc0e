Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Xunit
Imports TALMEBEX.Food.FoodPackage
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.Infrastructure.Interface.Constants
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services

''' <summary>
''' The 2/3 and 1/3 proration rule on single rows over the sample food rules, the whole-package
''' proration and parse of the data module, and the Full, 2/3 and 1/3 views on the screen with
''' their Validate rules.
''' </summary>
Public Class ProrationTests

#Region " Sample containers "

    ''' <summary>
    ''' The notes beside each container record the rule it carries in the sample food rules, and the
    ''' expected quantities in the tests below are traced from those rules, so pointing a test at
    ''' another Guid changes every expected value.
    ''' </summary>
    Private Shared ReadOnly Milk As New Guid("30000000-0000-0000-0000-000000000002")      ' HALF, minimum 1
    Private Shared ReadOnly Cheese As New Guid("30000000-0000-0000-0000-000000000003")    ' QRTR, minimum 1
    Private Shared ReadOnly Eggs As New Guid("30000000-0000-0000-0000-000000000004")      ' whole, minimum 1
    Private Shared ReadOnly Jars As New Guid("30000000-0000-0000-0000-000000000008")      ' minimum 16, multiplier 8
    Private Shared ReadOnly CVV As New Guid("30000000-0000-0000-0000-000000000009")       ' HUND
    Private Shared ReadOnly Formula As New Guid("30000000-0000-0000-0000-000000000010")   ' whole, direct-ship candidate

#End Region

#Region " Single rows "

    ''' <summary>
    ''' Each case prorates one row at level 2 (the 2/3 package) or level 1 (the 1/3 package) and
    ''' compares the per-FI outputs, while Prorate also checks that TotalQtyOut equals their sum.
    ''' </summary>
    <Fact>
    Public Sub WholeQuantitiesCarryTheRoundingAndKeepEveryFI()
        Using shell As New ShellHarness()
            Dim rules As IFoodRuleService = shell.Root.Services.Get(Of IFoodRuleService)()
            ' Full total 5 at 2/3 is 3.33; the expected outputs 2, 0 and 1 sum to 3, and the FI
            ' that was 0 in the full package stays 0.
            Assert.Equal({2D, 0D, 1D}, Prorate(rules, 2, Eggs, {3D, 0D, 2D}))
            Assert.Equal({1D, 0D, 1D}, Prorate(rules, 1, Eggs, {3D, 0D, 2D}))
            ' Full total 6 at 2/3 is exactly 4; the expected 1, 2 and 1 put the unit left over
            ' after rounding each FI down into the middle FI.
            Assert.Equal({1D, 2D, 1D}, Prorate(rules, 2, Eggs, {2D, 2D, 2D}))
            ' At 1/3 the full total 3 would be 1, yet every FI is expected to keep its 1, so the
            ' output sum of 3 is above a third of the full quantity.
            Assert.Equal({1D, 1D, 1D}, Prorate(rules, 1, Eggs, {1D, 1D, 1D}))
            ' Multiplier 8 and minimum 16: 32 → 21.33 → 24 at 2/3, 10.67 → 8 → 16 at 1/3.
            Assert.Equal({24D, 16D}, Prorate(rules, 2, Jars, {32D, 16D}))
            ' Each FI of 32 is expected to come out at the minimum of 16, so two FIs give 32 for a
            ' full total of 64.
            Assert.Equal({16D, 16D}, Prorate(rules, 1, Jars, {32D, 32D}))
            Assert.Equal({8D}, Prorate(rules, 1, Jars, {8D}))       ' never above the full quantity
        End Using
    End Sub

    ''' <summary>
    ''' Milk and Cheese rows may come out in halves or quarters only when the row has a single FI
    ''' column. With two columns the results stay whole.
    ''' </summary>
    <Fact>
    Public Sub FractionsOnlyOnAOneColumnRow()
        Using shell As New ShellHarness()
            Dim rules As IFoodRuleService = shell.Root.Services.Get(Of IFoodRuleService)()
            ' 4 at 2/3 is 2.67 and is expected as 2.5, while 4 at 1/3 is 1.33 and is expected as
            ' 1.5, so the fraction is not always taken from the same side.
            Assert.Equal({2.5D}, Prorate(rules, 2, Milk, {4D}))
            Assert.Equal({1.5D}, Prorate(rules, 1, Milk, {4D}))
            Assert.Equal({1.25D}, Prorate(rules, 2, Cheese, {2D}))
            ' The same Milk item with two FIs, total 5 at 2/3 (3.33), is expected as whole units 2
            ' and 1.
            Assert.Equal({2D, 1D}, Prorate(rules, 2, Milk, {3D, 2D}))
        End Using
    End Sub

    ''' <summary>
    ''' Rows passed with cvv:=True are expected back exactly as entered at either level, so each
    ''' voucher stays in its own FI and a single FI of 11 is not reduced.
    ''' </summary>
    <Fact>
    Public Sub CVVKeepsItsVouchersInTheirColumns()
        Using shell As New ShellHarness()
            Dim rules As IFoodRuleService = shell.Root.Services.Get(Of IFoodRuleService)()
            Assert.Equal({0D, 1D, 0D}, Prorate(rules, 1, CVV, {0D, 1D, 0D}, cvv:=True))
            Assert.Equal({1D, 0D, 1D}, Prorate(rules, 2, CVV, {1D, 0D, 1D}, cvv:=True))
            Assert.Equal({11D}, Prorate(rules, 1, CVV, {11D}, cvv:=True))
        End Using
    End Sub

    ''' <summary>
    ''' With direct:=True the whole prorated total is expected in the first FI whose full quantity
    ''' is not 0. For 3, 3, 3 the total 9 at 2/3 gives 6 in F1, and for 0, 4, 4 the total 8 at 1/3
    ''' (2.67) gives 3 in F2.
    ''' </summary>
    <Fact>
    Public Sub DirectShipPutsTheProratedTotalInTheFirstFIWithFood()
        Using shell As New ShellHarness()
            Dim rules As IFoodRuleService = shell.Root.Services.Get(Of IFoodRuleService)()
            Assert.Equal({6D, 0D, 0D}, Prorate(rules, 2, Formula, {3D, 3D, 3D}, direct:=True))
            Assert.Equal({0D, 3D, 0D}, Prorate(rules, 1, Formula, {0D, 4D, 4D}, direct:=True))
        End Using
    End Sub

    ''' <summary>
    ''' The same row of 2, 2, 2 at 2/3: with mixCheck False each FI rounds 1.33 down to 1 on its
    ''' own, for a sum of 3; with True the sum is 4, as for Eggs.
    ''' </summary>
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
            ' The second package of the first participant in the sample family; the row indexes
            ' used below depend on the sample data.
            Dim rx As cParticipantRX = data.BenefitFamily.AllParticipants(0).cParticipantRXList(1)
            Dim full As DataTable = rx.RxFoodPackage.Tables(0)
            ' Delete only marks the row, so the test can see the Deleted state carried into the
            ' prorated tables and the container moved to the deleted list.
            full.Rows(5).Delete()                                   ' beans
            ' This MedDocID is expected on the refreshed container at the same position.
            full.Rows(2)("MedDocID") = New Guid("75000000-0000-0000-0000-000000000009")

            ' With an empty name and True, the assertions expect the package name kept,
            ' DataSetChanged left false and six containers.
            data.ProrateAndParseRxDataset(rx, rx.RxFoodPackage, String.Empty, True)
            Assert.Equal("Fully Breastfeeding Standard", rx.Name)
            Assert.False(rx.DataSetChanged)
            Assert.Equal(6, rx.cParticipantRxProdContainerList.Count)

            ' With a name and False, the call is expected to take the name, set DataSetChanged and
            ' rebuild the containers from the rows that are not deleted.
            data.ProrateAndParseRxDataset(rx, rx.RxFoodPackage, "Model X", False)
            Dim twoThird As DataTable = rx.TwoThirdRxFoodPackage.Tables(0)
            Dim oneThird As DataTable = rx.OneThirdRxFoodPackage.Tables(0)
            ' The prorated copies keep the deleted row, so they still have six rows, and row 5 can
            ' only be checked by its RowState.
            Assert.Equal(6, twoThird.Rows.Count)
            Assert.Equal(DataRowState.Deleted, oneThird.Rows(5).RowState)
            ' CVV 1 stays; milk 3, 3 → 2, 2 and 1, 1; cheese 2 → 1 and 1; eggs 1, 1 stay.
            Assert.Equal({1D, 4D, 1D, 2D, 1D}, Enumerable.Range(0, 5).Select(Function(i) CDec(twoThird.Rows(i)("Total"))).ToArray())
            Assert.Equal({1D, 2D, 1D, 2D, 1D}, Enumerable.Range(0, 5).Select(Function(i) CDec(oneThird.Rows(i)("Total"))).ToArray())
            ' That cell is expected to stay DBNull, not 0, so Qty cannot be used to read it.
            Assert.Equal(DBNull.Value, oneThird.Rows(1)("F1"))

            Assert.Equal("Model X", rx.Name)
            Assert.True(rx.DataSetChanged)
            ' After the delete, the five remaining containers are numbered 0 to 4 with no gap.
            Assert.Equal({0L, 1L, 2L, 3L, 4L}, rx.cParticipantRxProdContainerList.Select(Function(c) c.ContainerDuplicationNr.Value).ToArray())
            Assert.Equal(New Guid("75000000-0000-0000-0000-000000000009"), rx.cParticipantRxProdContainerList(2).MedDoc_ID)
            ' Exactly one container, the one for the deleted row, is expected on the deleted list.
            Assert.Equal(New Guid("30000000-0000-0000-0000-000000000006"), rx.cParticipantRxProdContainerDeletedList.Single().PCon_ID)
        End Using
    End Sub

    <Fact>
    Public Sub FormulaRowsMixTheirFIsOnlyWhenTheRegisteredParameterSaysSo()
        Using shell As New ShellHarness()
            Dim data As IClinicServicesDataModuleService = shell.Root.Services.Get(Of IClinicServicesDataModuleService)()
            Dim rx As cParticipantRX = data.BenefitFamily.AllParticipants(1).cParticipantRXList(0)
            Dim full As DataTable = rx.RxFoodPackage.Tables(0)
            ' Row 0 gets 2 in each of its three FIs, a full total of 6.
            For n As Integer = 1 To 3
                full.Rows(0)("F" & n) = 2D
            Next
            ' ImportRow appends a copy of row 0, so the table holds two identical rows.
            full.ImportRow(full.Rows(0))
            ' A function rather than a variable, so each call reads whatever 2/3 DataSet the rx
            ' holds at that moment, even if proration replaced it.
            Dim twoThird As Func(Of Decimal()) = Function() Enumerable.Range(1, 3).Select(Function(n) CDec(rx.TwoThirdRxFoodPackage.Tables(0).Rows(0)("F" & n))).ToArray()
            data.ProrateAndParseRxDataset(rx, rx.RxFoodPackage, String.Empty, True)
            Assert.Equal({1D, 1D, 1D}, twoThird())
            ' With this parameter at "yes" the same row gives 1, 2, 1 instead of 1, 1, 1, the same
            ' results as mixCheck True and False in the single-row test.
            shell.Root.Services.Get(Of ISystemParameterService)().GetSystemParameter("Food.FormulaMixedFIs").CharacterValue = "yes"
            data.ProrateAndParseRxDataset(rx, rx.RxFoodPackage, String.Empty, True)
            Assert.Equal({1D, 2D, 1D}, twoThird())
        End Using
    End Sub

#End Region

#Region " Screen "

    <Fact>
    Public Sub TwoThirdAndOneThirdShowTheProratedTablesForQuantityEditsOnlyAndFullReturns()
        ' The views show without the FI.ProrateAllowed parameter too.
        Using shell As ShellHarness = Start(Nothing, """FI.ProrateAllowed""", """FI.Other""")
            Dim view As FoodPackageView = Edit(shell)
            Dim rx As cParticipantRX = Current(view)
            Dim cells As WICDataGridView = Grid(view)
            ' Both prorated views are offered even though the parameter is missing.
            Assert.True(Ctl(Of RadioButton)(view, "rdoTwoThirds").Visible AndAlso Ctl(Of RadioButton)(view, "rdoOneThird").Visible)
            Show(view, "rdoTwoThirds")
            ' The grid binds to the rx's own 2/3 DataSet, so grid edits write straight into it.
            Assert.Same(rx.TwoThirdRxFoodPackage, Source(view))
            Assert.Equal("2", cells.Rows(1).Cells("F2").FormattedValue)
            ' In a prorated view the food list, the checkboxes and the details text cannot be
            ' changed.
            Assert.False(Enabled(view, "btnAddFood") OrElse Enabled(view, "btnRemoveFood") OrElse Enabled(view, "chkSelfReported") OrElse Enabled(view, "chkSpecialDiet"))
            Assert.True(Ctl(Of TextBox)(view, "txtDetails").ReadOnly)
            ' Each pair is a column and a row index. Item, month and F1 on row 0 refuse to enter
            ' edit mode, while F2 on row 1 is edited below.
            For Each locked As Object() In {New Object() {"colItem", 1}, New Object() {"colMonth", 1}, New Object() {"F1", 0}}
                ClickCell(cells, CStr(locked(0)), CInt(locked(1)))
                Assert.False(cells.BeginEdit(True))
            Next
            Enter(cells, "F2", 1, "1")
            ' The edit changes only the 2/3 table; the full package keeps its 3.
            Assert.Equal({1D, 3D}, {Qty(rx.TwoThirdRxFoodPackage, 1, "F2"), Qty(rx.RxFoodPackage, 1, "F2")})
            Show(view, "rdoOneThird")
            Assert.Same(rx.OneThirdRxFoodPackage, Source(view))
            ' The 1/3 table still shows its own prorated value, untouched by the 2/3 edit.
            Assert.Equal("1", cells.Rows(1).Cells("F2").FormattedValue)
            Show(view, "rdoFull")
            Assert.Same(rx.RxFoodPackage, Source(view))
            Assert.True(Enabled(view, "btnAddFood") AndAlso Enabled(view, "chkSelfReported"))
            ' The 2/3 edit is saved as made.
            shell.Answering(DialogResult.OK, Sub() shell.Form.Fire(CommandNames.Save))
            ' Reads the saved Family.json to show that saving kept the edited 2/3 quantity rather
            ' than prorating the package again.
            Assert.Equal(1D, CDec(JObject.Parse(File.ReadAllText(Path.Combine(shell.DataFolder, "Family.json")))("AllParticipants")(0)("cParticipantRXList")(1)("TwoThirdRxFoodPackage")("Rows")(1)("F2")))
        End Using
    End Sub

    <Fact>
    Public Sub AddedRowsAreProratedOneByOneAndChangedColumnsWholeOnSave()
        Using shell As ShellHarness = Start(Nothing)
            Dim view As FoodPackageView = Edit(shell)
            Dim rx As cParticipantRX = Current(view)
            Dim cells As WICDataGridView = Grid(view)
            Show(view, "rdoTwoThirds")
            ' A manual 2/3 edit on row 1 that the row-by-row proration below must leave alone.
            Enter(cells, "F2", 1, "1")
            Show(view, "rdoFull")
            Dim row As Integer = AddFood(view, 1, 1, "ALL")
            ' A full quantity of 3 on the new row; the assertions expect only that row prorated,
            ' to 2 at 2/3 and 1 at 1/3, while row 1 keeps its edited 1.
            Enter(cells, "F2", row, "3")
            Show(view, "rdoTwoThirds")
            Assert.Equal({1D, 2D}, {Qty(rx.TwoThirdRxFoodPackage, 1, "F2"), Qty(rx.TwoThirdRxFoodPackage, row, "F2")})
            Show(view, "rdoOneThird")
            Assert.Equal(1D, Qty(rx.OneThirdRxFoodPackage, row, "F2"))
            ' A new FI column: on save the whole package is prorated again.
            Show(view, "rdoFull")
            ' Adding an FI column makes the save prorate the whole package, so row 1 returns to 2,
            ' dropping the manual edit, and F4 of 3 on row 5 becomes 2.
            Click(view, "btnAddFI")
            Enter(cells, "F4", 5, "3")
            shell.Answering(DialogResult.OK, Sub() shell.Form.Fire(CommandNames.Save))
            Assert.Equal({2D, 2D, 2D}, {Qty(rx.TwoThirdRxFoodPackage, 1, "F2"), Qty(rx.TwoThirdRxFoodPackage, row, "F2"), Qty(rx.TwoThirdRxFoodPackage, 5, "F4")})
        End Using
    End Sub

    <Fact>
    Public Sub APackageCreatedOnTheScreenIsProratedWhole()
        Using shell As New ShellHarness()
            ' btnAdd starts a new package instead of editing the current one.
            Dim view As FoodPackageView = Edit(shell, "btnAdd")
            Dim rx As cParticipantRX = Current(view)
            Dim selector As ComboBox = Ctl(Of ComboBox)(view, "cboModelFoodPackageSelector")
            selector.SelectedItem = selector.Items.Cast(Of Object)().First(Function(m) String.IsNullOrEmpty(m.Name))   ' no model
            Enter(Grid(view), "F1", AddFood(view, 3, 4, "ALL"), "3")
            ' Kept so the test can tell whether showing 2/3 replaced the DataSet or edited it in
            ' place.
            Dim before As DataSet = rx.TwoThirdRxFoodPackage
            Show(view, "rdoTwoThirds")
            ' A new DataSet means the whole package was prorated: 3 in F1 gives 2 at 2/3 and 1 at
            ' 1/3.
            Assert.NotSame(before, rx.TwoThirdRxFoodPackage)
            Assert.Equal({2D, 1D}, {Qty(rx.TwoThirdRxFoodPackage, 0, "F1"), Qty(rx.OneThirdRxFoodPackage, 0, "F1")})
        End Using
    End Sub

    <Fact>
    Public Sub ProrateAllowedNoHidesTheViewsAndSaveRegeneratesAProratedTableWithAnEmptyFI()
        Using shell As ShellHarness = Start(Sub(data) Strip(data, "TwoThirdRxFoodPackage", "F3"), """FI.ProrateAllowed"", ""CharacterValue"": ""YES""", """FI.ProrateAllowed"", ""CharacterValue"": ""NO""")
            Dim view As FoodPackageView = Edit(shell)
            Dim rx As cParticipantRX = Current(view)
            Assert.True(Ctl(Of RadioButton)(view, "rdoFull").Visible)
            ' With the parameter set to NO, only the Full view is offered.
            Assert.False(Ctl(Of RadioButton)(view, "rdoTwoThirds").Visible OrElse Ctl(Of RadioButton)(view, "rdoOneThird").Visible)
            shell.Answering(DialogResult.OK, Sub() shell.Form.Fire(CommandNames.Save))
            ' Save rebuilds the 2/3 table, so the F3 removed from the stored data is filled again:
            ' 2 on row 1 and 1 on row 5.
            Assert.Equal({2D, 1D}, {Qty(rx.TwoThirdRxFoodPackage, 1, "F3"), Qty(rx.TwoThirdRxFoodPackage, 5, "F3")})
        End Using
    End Sub

    <Fact>
    Public Sub ProratedTablesRaise10405And4831InTheOtherViews()
        Using shell As ShellHarness = Start(Sub(data)
                                                For Each size As String In {"TwoThirdRxFoodPackage", "OneThirdRxFoodPackage"}
                                                    Strip(data, size, "F3")
                                                    ' The stored 2/3 and 1/3 tables get 1 in F1 of row
                                                    ' 2, and F3 is removed from both before the screen
                                                    ' loads.
                                                    Rx(data)(size)("Rows")(2)("F1") = 1   ' cheese beside the CVV
                                                Next
                                            End Sub)
            Dim view As FoodPackageView = Edit(shell)
            ' {0} is filled with "2/3" or "1/3" for the message of each prorated view.
            Dim unvalidated As String = "Updates to the {0} package have not been validated. Cancel the screen and complete an update for {0} and perform all edits or forward to your supervisor who can complete the edit."
            Dim twoThird As String() = {String.Format(unvalidated, "2/3"), "In the 2/3 view, FI3: no quantity has been entered."}
            Dim oneThird As String() = {String.Format(unvalidated, "1/3"), "In the 1/3 view, FI3: no quantity has been entered."}
            ' With neither prorated view shown, Messages is expected to hold exactly these four
            ' messages, the 2/3 pair before the 1/3 pair.
            Assert.Equal(twoThird.Concat(oneThird), Messages(shell))
            ' The shown view is checked by the package rules instead.
            Show(view, "rdoTwoThirds")
            ' Intersect is used so that other messages in the list do not fail these checks: none
            ' of the 2/3 messages remain and both 1/3 messages do.
            Assert.Empty(twoThird.Intersect(Messages(shell)))
            Assert.Equal(oneThird, oneThird.Intersect(Messages(shell)))
        End Using
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>Maria's current package in the family data.</summary>
    Private Shared Function Rx(ByVal data As JObject) As JToken
        ' Fixed indexes into the JSON; they must match AllParticipants(0).cParticipantRXList(1),
        ' which the screen tests read through Current.
        Return data("AllParticipants")(0)("cParticipantRXList")(1)
    End Function

    Private Shared Sub Strip(ByVal data As JObject, ByVal size As String, ByVal fi As String)
        ' Removes the FI property from every row of the named table, so that cell has no value
        ' when the data loads.
        For Each row As JObject In Rx(data)(size)("Rows")
            row.Remove(fi)
        Next
    End Sub

    ''' <summary>Opens the screen on Maria's current package and clicks the navigator's Edit (or button).</summary>
    Private Shared Function Edit(ByVal shell As ShellHarness, Optional ByVal button As String = "btnEdit") As FoodPackageView
        ' Opens the screen, moves the navigator to the next item and clicks the button with Yes as
        ' the answer to any dialog the click raises.
        Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
        Dim navigator As NavigatorUserControl = Ctl(Of NavigatorUserControl)(view, "baseNavigatorUserControl")
        navigator.OnMoveNextItemClick()
        shell.Answering(DialogResult.Yes, Sub() Ctl(Of Button)(navigator, button).PerformClick())
        ' Lets the queued UI messages from the click run before the test reads the view.
        Application.DoEvents()
        Return view
    End Function

    Private Shared Function Source(ByVal view As FoodPackageView) As Object
        ' Reads the view's bsContent member so tests can compare the bound DataSet by identity
        ' with those on the rx.
        Return CType(ShellHarness.Member(view, "bsContent"), BindingSource).DataSource
    End Function

    Private Shared Function Qty(ByVal ds As DataSet, ByVal row As Integer, ByVal fi As String) As Decimal
        ' Reads only the first table; CDec fails on a DBNull cell, so use it only where a value is
        ' expected.
        Return CDec(ds.Tables(0).Rows(row)(fi))
    End Function

    ''' <summary>Clicks a view's radio button (Full, 2/3 or 1/3).</summary>
    Private Shared Sub Show(ByVal view As FoodPackageView, ByVal name As String)
        ' Checking the radio button raises its change event, and DoEvents lets the view finish
        ' switching before the next assertion.
        Ctl(Of RadioButton)(view, name).Checked = True
        Application.DoEvents()
    End Sub

    ''' <summary>Prorates one row as the presenter does and returns the FI outputs (checking TotalQtyOut).</summary>
    Private Shared Function Prorate(ByVal rules As IFoodRuleService, ByVal level As Byte, ByVal itemID As Guid, ByVal qtys As Decimal(),
                                    Optional ByVal cvv As Boolean = False, Optional ByVal direct As Boolean = False, Optional ByVal mixCheck As Boolean = True) As Decimal()
        Dim proration As New FoodBenefitsProration(level, rules)
        ' The item is registered with the sum of the FI quantities as its full total, and the
        ' returned index selects it in FoodItems.
        Dim index As Integer = proration.PopulateProrationFoodItem(itemID, qtys.Sum(), cvv, direct)
        ' FI numbers start at 1 while the array starts at 0, so FI n takes qtys(n - 1).
        For fi As Integer = 1 To qtys.Length
            proration.FoodItems(index).PopulateProrationFoodItemFI(fi, qtys(fi - 1))
        Next
        proration.ProrateSingleRow(mixCheck)
        Dim result As Decimal() = proration.FoodItems(index).FisForItem.Select(Function(f) f._qtyOut).ToArray()
        ' Each call also checks that the item's TotalQtyOut agrees with the FI outputs it returns.
        Assert.Equal(result.Sum(), proration.FoodItems(index).TotalQtyOut)
        Return result
    End Function

#End Region

End Class
