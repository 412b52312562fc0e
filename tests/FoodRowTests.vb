Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Xunit
Imports TALMEBEX.Food.FoodPackage
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.Infrastructure.Interface.Constants
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

''' <summary>
''' Editing food rows and FI columns of an editable package (opened with the navigator's Edit),
''' and the package rules with their messages on the shell.
''' </summary>
Public Class FoodRowTests

#Region " Helpers "

    ''' <summary>
    ''' Builds a category ID by writing nr as the twelve-digit last group, so Cat(1) ends in
    ''' 000000000001; Item uses another first group, so an item ID never equals a category ID with
    ''' the same number.
    ''' </summary>
    Private Shared Function Cat(nr As Integer) As Guid
        Return New Guid("10000000-0000-0000-0000-" & nr.ToString("000000000000"))
    End Function

    Private Shared Function Item(nr As Integer) As Guid
        Return New Guid("30000000-0000-0000-0000-" & nr.ToString("000000000000"))
    End Function

    ''' <summary>
    ''' Walks the sample JSON handed to the Start callbacks: the participant-th entry of
    ''' AllParticipants, then the package-th entry of its cParticipantRXList, so a test can change
    ''' one package before the screen reads it.
    ''' </summary>
    Private Shared Function Rx(data As JObject, participant As Integer, package As Integer) As JToken
        Return data("AllParticipants")(participant)("cParticipantRXList")(package)
    End Function

    ''' <summary>Opens the screen, moves to the participant's last package and clicks Edit.</summary>
    Private Shared Function Edit(shell As ShellHarness, Optional participant As Integer = 0, Optional topic As String = EventTopicNames.PaperOnlyFoodPackage) As FoodPackageView
        ' Opens the screen on the requested topic; by default this is the paper-only one.
        Dim view As FoodPackageView = shell.Open(topic)
        ' Each click on the primary navigator's next button moves one participant forward, so
        ' participant 0 stays on the first one and participant 2 takes two clicks.
        For i As Integer = 1 To participant
            Ctl(Of NavigatorUserControl)(view, "bngPrimary").OnMoveNextItemClick()
        Next
        Dim navigator As NavigatorUserControl = Ctl(Of NavigatorUserControl)(view, "baseNavigatorUserControl")
        ' The loop runs from 2 to the package count, so three packages take two clicks and end on
        ' the last one; with zero or one package it does not run and the first package stays
        ' current.
        For i As Integer = 2 To CType(ShellHarness.Member(view, "bsParticipantRX"), BindingSource).Count
            navigator.OnMoveNextItemClick()
        Next
        ' Processes queued window messages so the navigation has taken effect before Edit is
        ' pressed.
        Application.DoEvents()
        ' Yes is queued as the answer to any message box that Edit raises, so the click cannot
        ' block on a dialog.
        shell.Answering(DialogResult.Yes, Sub() Ctl(Of Button)(navigator, "btnEdit").PerformClick())
        Application.DoEvents()
        Return view
    End Function

    ''' <summary>Types keys into the cell's editor as the keyboard does; returns its text.</summary>
    Private Shared Function Typed(grid As DataGridView, column As String, row As Integer, keys As String) As String
        ' Selects the cell first, so the keys go to the editor of that cell and not to the one
        ' that was current before.
        ClickCell(grid, column, row)
        If Not grid.IsCurrentCellInEditMode Then grid.BeginEdit(True)
        ' The cast throws if the column's editor is not a TextBox, so this helper suits only the
        ' text and quantity columns.
        Dim box As TextBox = CType(grid.EditingControl, TextBox)
        ' Clearing the box first means the returned text comes only from the keys typed here.
        box.Text = String.Empty
        For Each key As Char In keys
            Dim e As New KeyPressEventArgs(key)
            ' OnKeyPress is protected and is called through reflection, so the KeyPress handlers
            ' attached to the editor run as they would for real typing; a handler rejects a key by
            ' setting Handled.
            GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, {e})
            ' Only unhandled keys are appended, as the default key handling would do. For example,
            ' "a1234" returns "123" when the handlers reject the letter and the fourth digit.
            If Not e.Handled Then box.AppendText(key)
        Next
        Return box.Text
    End Function

#End Region

#Region " Screen actions "

    <Fact>
    Public Sub AddFoodAddsAnEmptyNewRowToTheThreeTablesOnItsCategoryCell()
        Using shell As ShellHarness = Start(Nothing)
            Dim view As FoodPackageView = Edit(shell)
            Dim cells As WICDataGridView = Grid(view)
            ' The package has no messages before the click, so every message asserted afterwards
            ' comes from Add Food.
            Assert.Empty(Messages(shell))
            Click(view, "btnAddFood")
            Dim rx As cParticipantRX = Current(view)
            ' Each of the three datasets gains a seventh row at index 6 with an empty category and
            ' item, a blank month, and a ContainerDuplicationNr of 6, which equals its row index;
            ' the 6L is needed because that column holds a Long.
            For Each table As DataSet In {rx.RxFoodPackage, rx.TwoThirdRxFoodPackage, rx.OneThirdRxFoodPackage}
                Dim r As DataRow = table.Tables(0).Rows(6)
                Assert.Equal({7, Guid.Empty, Guid.Empty, "", 6L}, {table.Tables(0).Rows.Count, r("CategoryID"), r("ItemID"), r("Month"), r("ContainerDuplicationNr")})
            Next
            ' The tracker is keyed by row index, and entry 6 marks the added row as new.
            Assert.True(CBool(CType(ShellHarness.Member(view, "_newRowTracker"), Hashtable)(6)))
            ' Focus jumps to the category cell of the new row, which is already in edit mode, so
            ' the user can pick a category at once.
            Assert.Equal({"colCategory", "6", "True"}, {cells.CurrentCell.OwningColumn.Name, cells.CurrentCell.RowIndex.ToString(), cells.IsCurrentCellInEditMode.ToString()})
            Assert.Equal({"Category is required.", "Item Description is required.", "Month is required."}, Messages(shell))
            ' Add Food stays disabled while the new row still fails its required values.
            Assert.False(Enabled(view, "btnAddFood"))
        End Using
    End Sub

    <Fact>
    Public Sub EditingARowFillsItAndItsContainerAndThePartialRowsFollow()
        Using shell As ShellHarness = Start(Nothing)
            Dim view As FoodPackageView = Edit(shell)
            Dim cells As WICDataGridView = Grid(view)
            Dim rx As cParticipantRX = Current(view)
            Click(view, "btnAddFood")
            Enter(cells, "colCategory", 6, Cat(1))
            Dim row As DataRow = rx.RxFoodPackage.Tables(0).Rows(6)
            ' Choosing a category writes its description to the data row, and the grid cell shows
            ' the same text.
            Assert.Equal({"01 Milk", "01 Milk"}, {row("CategoryDescription"), cells.Rows(6).Cells("colCategory").FormattedValue})
            Enter(cells, "colItem", 6, Item(1))
            Assert.Equal({"Milk, Whole, Gallon", "GAL", False, False}, {row("ItemDescription"), row("ContainerSizeCd"), row("CanDirect"), row("CVV")})
            ' Choosing an item creates exactly one container keyed by the item ID; it is new and
            ' takes the row index 6 as its duplication number.
            Dim container As cParticipantRXProdContainer = rx.cParticipantRxProdContainerList.Single(Function(c) c.PCon_ID = Item(1))
            Assert.True(container.isNew AndAlso container.ContainerDuplicationNr = 6)
            Enter(cells, "colMonth", 6, "EVEN")
            ' The same container is looked up again because the month must update its OddEvenCd
            ' and must not add a second container.
            container = rx.cParticipantRxProdContainerList.Single(Function(c) c.PCon_ID = Item(1))
            Assert.Equal({"EVEN", "6"}, {container.OddEvenCd, container.ContainerDuplicationNr.ToString()})
            ' Once category, item and month are set, the only message left is the one about the
            ' missing quantity.
            Assert.Equal({"Milk, Whole, Gallon has no quantity on the full, 2/3 or 1/3 package. Enter a quantity or remove the item."}, Messages(shell))
            Enter(cells, "F2", 6, "2")
            Enter(cells, "F3", 6, "3")
            ' Total is computed from the FI columns, so 2 in F2 plus 3 in F3 gives 5D in the row
            ' and "5" in the grid.
            Assert.Equal({5D, "5"}, {row("Total"), cells.Rows(6).Cells("colTotal").FormattedValue})
            ' Index 6 of the 2/3 and 1/3 tables mirrors the full row's category, item, month and
            ' description.
            For Each part As DataRow In {rx.TwoThirdRxFoodPackage.Tables(0).Rows(6), rx.OneThirdRxFoodPackage.Tables(0).Rows(6)}
                Assert.Equal({Cat(1), Item(1), "EVEN", "Milk, Whole, Gallon"}, {part("CategoryID"), part("ItemID"), part("Month"), part("ItemDescription")})
            Next
            ' Checks two things: the edited package now has the tailored name, and the name label
            ' shows that same name.
            Assert.Equal({"Tailored Fully Breastfeeding Standard", rx.Name}, {rx.Name, Ctl(Of Label)(view, "lblFoodPackagenameData").Text})
            Assert.Empty(Messages(shell))
            ' With the row complete, Add Food and Verify are enabled again.
            Assert.True(Enabled(view, "btnAddFood") AndAlso Enabled(view, "btnVerify"))
            ' A new category clears the item.
            Enter(cells, "colCategory", 6, Cat(3))
            ' The new category leaves the item empty: ItemID is Guid.Empty and the description is
            ' blank, which raises the item-required message again.
            Assert.Equal({"03 Eggs", Guid.Empty, ""}, {row("CategoryDescription"), row("ItemID"), row("ItemDescription")})
            Assert.Equal({"Item Description is required."}, Messages(shell))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveFoodAsksAndOnYesRemovesTheRowAndItsSavedContainer()
        Using shell As ShellHarness = Start(Nothing)
            Dim view As FoodPackageView = Edit(shell)
            Dim cells As WICDataGridView = Grid(view)
            Dim rx As cParticipantRX = Current(view)
            ClickCell(cells, "colItem", 2)
            ' Answering No must leave the six grid rows and the deleted-container list unchanged.
            shell.Answering(DialogResult.No, Sub() Click(view, "btnRemoveFood"))
            Assert.Equal({"Delete Confirmation: Are you sure you want to delete this Food?"}, shell.MessageBoxes)
            Assert.Equal(6, cells.Rows.Count)
            Assert.Empty(rx.cParticipantRxProdContainerDeletedList)
            ClickCell(cells, "colItem", 2)
            shell.Answering(DialogResult.Yes, Sub() Click(view, "btnRemoveFood"))
            ' After Yes the grid shows five rows. The data rows stay at index 2 in all three
            ' tables, marked Deleted, so the table row counts do not change.
            Assert.Equal(5, cells.Rows.Count)
            For Each table As DataSet In {rx.RxFoodPackage, rx.TwoThirdRxFoodPackage, rx.OneThirdRxFoodPackage}
                Assert.Equal(DataRowState.Deleted, table.Tables(0).Rows(2).RowState)
            Next
            ' The removed row's item was Item(3). Its container moves from the container list to
            ' the deleted list, so a save can remove it.
            Assert.Equal(Item(3), rx.cParticipantRxProdContainerDeletedList.Single().PCon_ID)
            Assert.DoesNotContain(rx.cParticipantRxProdContainerList, Function(c) c.PCon_ID = Item(3))
            Assert.Empty(Messages(shell))
        End Using
    End Sub

    <Fact>
    Public Sub AddFIAndRemoveFIChangeTheQuantityColumnsAndTotal()
        Using shell As ShellHarness = Start(Nothing)
            Dim view As FoodPackageView = Edit(shell)
            Dim cells As WICDataGridView = Grid(view)
            Dim table As DataTable = Current(view).RxFoodPackage.Tables(0)
            ' Lists the header texts of the visible columns whose names start with F, in column
            ' order; these are the FI quantity columns.
            Dim headers As Func(Of String) = Function() String.Join(",", cells.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible AndAlso c.Name.StartsWith("F")).Select(Function(c) c.HeaderText))
            ' On the 2/3 view the CVV column cannot be removed.
            Ctl(Of RadioButton)(view, "rdoTwoThirds").Checked = True
            ' On the 2/3 view, F1 holds the CVV, so Remove FI is disabled on F1 and enabled on F2.
            ClickCell(cells, "F1", 1)
            Assert.False(Enabled(view, "btnRemoveFI"))
            ClickCell(cells, "F2", 1)
            Assert.True(Enabled(view, "btnRemoveFI"))
            Ctl(Of RadioButton)(view, "rdoFull").Checked = True
            ' The view is set back to full before the FI is added. The table is fetched again
            ' after each schema change so the asserts see the columns as they now stand.
            Click(view, "btnAddFI")
            table = Current(view).RxFoodPackage.Tables(0)
            Assert.Equal("FI1,FI2,FI3,FI4", headers())
            ' The Total expression is rebuilt to cover the new F4, and ISNULL makes an empty FI
            ' count as 0.
            Assert.Equal("ISNULL(F1, 0) + ISNULL(F2, 0) + ISNULL(F3, 0) + ISNULL(F4, 0)", table.Columns("Total").Expression)
            Assert.True(Current(view).isRxSchemaChanged)
            Assert.Equal({"FI4: no quantity has been entered."}, Messages(shell))
            Enter(cells, "F4", 3, "2")
            ' With 2 in F4, row 3 totals 4, so its first three FIs hold 2 between them.
            Assert.Equal(4D, table.Rows(3)("Total"))
            Assert.Empty(Messages(shell))
            ClickCell(cells, "F2", 3)
            Click(view, "btnRemoveFI")
            table = Current(view).RxFoodPackage.Tables(0)
            Assert.Equal("FI1,FI2,FI3", headers())
            ' The FI columns start at table column 14 and stay named F1 to F3 with no gap after
            ' the removal.
            Assert.Equal({"F1", "F2", "F3"}, table.Columns.Cast(Of DataColumn)().Skip(14).Select(Function(c) c.ColumnName))
            ' Removing FI2 drops its quantity of 1 and renumbers the later columns down. Row 3
            ' goes from empty,1,1,2 (total 4) to empty,1,2 (total 3), with the old F4 value now in
            ' F3.
            Assert.Equal({1D, 2D, 3D}, {table.Rows(3)("F2"), table.Rows(3)("F3"), table.Rows(3)("Total")})
            Assert.Equal("ISNULL(F1, 0) + ISNULL(F2, 0) + ISNULL(F3, 0)", table.Columns("Total").Expression)
            ' Removing F3 and then F2 from row 0 leaves only FI1.
            For Each column As String In {"F3", "F2"}
                ClickCell(cells, column, 0)
                Click(view, "btnRemoveFI")
            Next
            Assert.Equal("FI1", headers())
            ClickCell(cells, "F1", 0)
            ' The last remaining FI cannot be removed, so the button is disabled on F1.
            Assert.False(Enabled(view, "btnRemoveFI"))
        End Using
    End Sub

#End Region

#Region " Rules "

    <Fact>
    Public Sub PastDateSecondPackageOnTheDateAndNoProfileLockTheScreenUntilTheDateMoves()
        Using shell As ShellHarness = Start(Sub(data)
                                                ' Package 0 becomes editable, and both packages
                                                ' begin yesterday, which breaks the past-date rule
                                                ' and the rule that allows one package per begin
                                                ' date.
                                                Rx(data, 0, 0)("EditableIn") = True
                                                Rx(data, 0, 0)("EffectiveBegDt") = Date.Today.AddDays(-1).ToString("s")
                                                Rx(data, 0, 1)("EffectiveBegDt") = Date.Today.AddDays(-1).ToString("s")
                                                Dim types As JToken = data("AllParticipants")(0)("cParticipantTypeList")
                                                ' The existing type's breastfeeding level becomes
                                                ' PART. A new FULL type is recorded a month ahead,
                                                ' so no profile matches on the current date.
                                                types(1)("BFLevelCd") = "PART"
                                                types.Last.AddAfterSelf(New JObject(New JProperty("ParticipantTypeCD", "B"), New JProperty("RecordedDt", Date.Today.AddMonths(1).ToString("s")), New JProperty("BFLevelCd", "FULL")))
                                            End Sub)
            Dim view As FoodPackageView = Edit(shell)
            Assert.Equal({"Effective Date cannot be before today.", "Another food package already begins on this date.", "No participant profile matches this food package. Verify the participant type, breastfeeding level and age."}, Messages(shell))
            Dim navigator As NavigatorUserControl = Ctl(Of NavigatorUserControl)(view, "baseNavigatorUserControl")
            ' While these rules fail, navigation to another package or participant is blocked, and
            ' Verify, Copy, Add Food and the view group are disabled.
            Assert.False(Enabled(navigator, "btnPrevious") OrElse Enabled(Ctl(Of Control)(view, "bngPrimary"), "btnNext"))
            Assert.False(Enabled(view, "btnVerify") OrElse Enabled(view, "btnCopy") OrElse Enabled(view, "btnAddFood") OrElse Enabled(view, "grpView"))
            ' A later date with a profile: the package starts over empty for that profile.
            Click(navigator, "btnPen")
            ' A date two months ahead falls after the new FULL type, so a profile matches, the
            ' rows are cleared, and only the at-least-one-food rule remains.
            Ctl(Of DateTimePicker)(navigator, "dtpEntry").Value = Date.Today.AddMonths(2)
            Click(navigator, "btnDateOk")
            Assert.Equal({"At Least One Food Item is required."}, Messages(shell))
            Assert.True(Enabled(view, "btnAddFood"))
        End Using
    End Sub

    <Fact>
    Public Sub RequiredValuesDuplicatesAndDocumentsRaiseTheirMessages()
        Using shell As ShellHarness = Start(Nothing)
            Dim view As FoodPackageView = Edit(shell)
            Dim cells As WICDataGridView = Grid(view)
            ' The row added here repeats a category, item and month that the package already has,
            ' so the duplicate rule fires and the grid marks the row invalid.
            Dim row As Integer = AddFood(view, 2, 3, "ALL")
            Assert.Contains("This category, item and month are already on the food package.", Messages(shell))
            Assert.False(cells.RowValid)
            ' Moving the row to category 31 and item 12 ends the duplicate and brings in the Doc
            ' ID rule that applies to category 31.
            Enter(cells, "colCategory", row, Cat(31))
            Enter(cells, "colItem", row, Item(12))
            Assert.Contains("Doc ID is required when Special Diet is selected and Category 21, 31, or 41.", Messages(shell))
            Assert.DoesNotContain("This category, item and month are already on the food package.", Messages(shell))
            ' Removing the offending row clears every message.
            shell.Answering(DialogResult.Yes, Sub() Click(view, "btnRemoveFood"))
            Assert.Empty(Messages(shell))
            ' Ticking Self Reported makes Details required and shows its label in bold.
            Ctl(Of CheckBox)(view, "chkSelfReported").CheckState = CheckState.Checked
            Assert.Equal({"Details is required."}, Messages(shell))
            Assert.True(Ctl(Of Label)(view, "lblDetails").Font.Bold)
            Dim details As TextBox = Ctl(Of TextBox)(view, "txtDetails")
            details.Text = "Reported by the mother"
            ' WriteValue pushes the text through the binding without leaving the box, which clears
            ' the message.
            details.DataBindings("Text").WriteValue()
            Assert.Empty(Messages(shell))
            Ctl(Of CheckBox)(view, "chkSpecialDiet").CheckState = CheckState.Checked
            Assert.Contains("Medical Documentation is required.", Messages(shell))
            ' Special diet raises the documentation rule, and the package also reports that it
            ' needs at least one food item.
            Assert.Contains("At Least One Food Item is required.", Messages(shell))
            Ctl(Of CheckBox)(view, "chkSpecialDiet").CheckState = CheckState.Unchecked
            ' Clearing Special Diet withdraws the documentation message.
            Assert.DoesNotContain("Medical Documentation is required.", Messages(shell))
        End Using
    End Sub

    <Fact>
    Public Sub AnItemChosenAfterTheRowsEditEndedIsTakenOnce()
        Using shell As ShellHarness = Start(Nothing)
            Dim view As FoodPackageView = Edit(shell)
            Dim cells As WICDataGridView = Grid(view)
            Dim rx As cParticipantRX = Current(view)
            Click(view, "btnAddFood")
            Enter(cells, "colCategory", 6, Cat(2))
            ' Closing the item list by a click elsewhere ends the row's edit while the cell is still
            ' in edit, so each value that the item change writes raises ItemChanged at once.
            ClickCell(cells, "colItem", 6)
            ' BeginEdit is called only when the click has not already put the cell into edit mode.
            If Not cells.IsCurrentCellInEditMode Then Assert.True(cells.BeginEdit(True))
            ' Ending the edit of the current DataRowView while the combo still edits imitates a
            ' click elsewhere; each value the item change writes then raises ItemChanged at once.
            CType(CType(ShellHarness.Member(view, "bsContent"), BindingSource).Current, DataRowView).EndEdit()
            ' Setting SelectedValue on the combo chooses Item(3) as a pick from the list would.
            CType(cells.EditingControl, ComboBox).SelectedValue = Item(3)
            Assert.True(cells.EndEdit())
            Dim row As DataRow = rx.RxFoodPackage.Tables(0).Rows(6)
            Assert.Equal({Item(3), "Cheese, 16 oz"}, {row("ItemID"), row("ItemDescription")})
            ' The container is checked with Single, so writing several row values must still leave
            ' exactly one container for Item(3) under duplication number 6.
            Assert.Single(rx.cParticipantRxProdContainerList.Where(Function(c) c.PCon_ID = Item(3) AndAlso c.ContainerDuplicationNr = 6))
            ' Only the first two messages are compared: the duplicate of an existing row, then the
            ' blank month.
            Assert.Equal({"This category, item and month are already on the food package.", "Month is required."}, Messages(shell).Take(2))
        End Using
    End Sub

    <Fact>
    Public Sub FIQuantitiesFollowTheProductAndFIRules()
        Using shell As ShellHarness = Start(Nothing, """IntegerValue"": 6", """IntegerValue"": 4")
            Dim view As FoodPackageView = Edit(shell)
            Dim cells As WICDataGridView = Grid(view)
            Dim row As Integer = AddFood(view, 12, 8, "ALL")
            Assert.Equal({"Infant Fruits/Veg, 4 oz jars has no quantity on the full, 2/3 or 1/3 package. Enter a quantity or remove the item."}, Messages(shell))
            ' The editor rejects the letter and the fourth digit, so "a1234" shows as "123".
            Assert.Equal("123", Typed(cells, "F3", row, "a1234"))
            cells.CancelEdit()
            ' CancelEdit discards the typed text before EndEdit, so the later Enter calls start
            ' from the stored value.
            cells.EndEdit()
            Dim food As String = " for 12 Infant Fruits and Vegetables / Infant Fruits/Veg, 4 oz jars."
            Enter(cells, "F3", row, "8")
            ' 8 is below the minimum of 16 for this product.
            Assert.Equal({"FI3: the quantity must be at least 16" & food}, Messages(shell))
            Enter(cells, "F3", row, "20")
            ' 20 meets the minimum but is not a multiple of 8, while 16 meets both rules.
            Assert.Equal({"FI3: the quantity must be a multiple of 8" & food}, Messages(shell))
            Enter(cells, "F3", row, "16")
            Assert.Empty(Messages(shell))
            Enter(cells, "F2", row, "16")
            ' A quantity in F2 adds a food line over the allowed count, and clearing F2 removes
            ' the message.
            Assert.Equal({"FI2: there are more food lines than allowed."}, Messages(shell))
            Enter(cells, "F2", row, "")
            Assert.Empty(Messages(shell))
            Click(view, "btnAddFI")
            Click(view, "btnAddFI")
            ' After two Add FI clicks there are five FIs; that is more than allowed per month, and
            ' the two new FIs are empty.
            Assert.Equal({"The number of FIs is more than the maximum allowed per month.", "FI4: no quantity has been entered.", "FI5: no quantity has been entered."}, Messages(shell))
            ClickCell(cells, "F5", row)
            Click(view, "btnRemoveFI")
            ' Removing F5 brings the count back within the maximum, so only the empty FI4 is still
            ' reported.
            Assert.Equal({"FI4: no quantity has been entered."}, Messages(shell))
        End Using
    End Sub

    <Fact>
    Public Sub DirectShipMustFillItsOwnFirstFI()
        Using shell As ShellHarness = Start(Nothing)
            ' The test works on the second participant's last package.
            Dim view As FoodPackageView = Edit(shell, 1)
            Dim cells As WICDataGridView = Grid(view)
            Dim cereal As Integer = AddFood(view, 11, 7, "ALL")
            Enter(cells, "F1", cereal, "1")
            Assert.Empty(Messages(shell))
            ' Ticking Direct Ship on row 0 sets DirectShipIn on that row's container, Item(10).
            ' Because other quantities then share FI1 and the diaper total does not match, two
            ' messages appear.
            Enter(cells, "colDirect", 0, True)
            Assert.True(Current(view).cParticipantRxProdContainerList.Single(Function(c) c.PCon_ID = Item(10)).DirectShipIn)
            Assert.Equal({"Incorrect number of total diapers on the direct ship row. Verify that the total diapers on this row is equal to the number of diapers indicated as Direct Ship.",
                          "Incorrect sequencing of direct ship item in FI 1. No other food may be issued in the direct ship FI."}, Messages(shell))
            ' Each triple is column, row and value. Clearing F2 and F3 of row 0 and moving row 1
            ' out of F1 into F2 and F3 leaves FI1 for the direct-ship row alone.
            For Each cell As String() In {({"F2", "0", ""}), ({"F3", "0", ""}), ({"F1", "1", ""}), ({"F2", "1", "1"}), ({"F3", "1", "1"})}
                Enter(cells, cell(0), CInt(cell(1)), cell(2))
            Next
            Assert.Empty(Messages(shell))
            ' Row 0 moves to F3 only, and row 1 takes F1, so the direct ship no longer comes
            ' first.
            For Each cell As String() In {({"F3", "0", "3"}), ({"F1", "0", ""}), ({"F3", "1", ""}), ({"F1", "1", "1"})}
                Enter(cells, cell(0), CInt(cell(1)), cell(2))
            Next
            Assert.Equal({"Incorrect sequencing: The Direct Ship must be issued in the first FIs, before the other foods."}, Messages(shell))
        End Using
    End Sub

    <Fact>
    Public Sub ARowWithoutAContainerGetsOneUnderItsOwnRowNumber()
        Using shell As ShellHarness = Start(Sub(data)
                                                For Each name As String In {"RxFoodPackage", "TwoThirdRxFoodPackage", "OneThirdRxFoodPackage"}
                                                    ' Works on package 0 of the second participant, in
                                                    ' each of the three tables in turn.
                                                    Dim rows As JArray = CType(Rx(data, 1, 0)(name)("Rows"), JArray)
                                                    For Each month As String In {"EVEN", "ODD"}
                                                        ' Row 0 is cloned twice, as EVEN and ODD with an
                                                        ' empty MedDocID. ContainerDuplicationNr takes the
                                                        ' row count before each add (1, then 2), so the new
                                                        ' rows sit at indexes 1 and 2 without containers.
                                                        Dim food As JObject = CType(rows(0).DeepClone(), JObject)
                                                        food("Month") = month
                                                        food("MedDocID") = Guid.Empty
                                                        food("ContainerDuplicationNr") = rows.Count
                                                        rows.Add(food)
                                                    Next
                                                Next
                                            End Sub)
            Dim view As FoodPackageView = Edit(shell, 1)
            Dim rx As cParticipantRX = Current(view)
            ' Ticking Direct Ship on row 1 and choosing a document on row 2 each make a container
            ' under that row's own number, as the expected list shows.
            Enter(Grid(view), "colDirect", 1, True)
            Enter(Grid(view), "colMedDocID", 2, rx.cMedicalDocumentationList(0).ID)
            Assert.Equal({"ALL 0 False", "EVEN 1 True", "ODD 2 False"}, rx.cParticipantRxProdContainerList.Select(Function(c) c.OddEvenCd & " " & c.ContainerDuplicationNr & " " & c.DirectShipIn))
            Assert.Equal(rx.cMedicalDocumentationList(0).ID, rx.cParticipantRxProdContainerList(2).MedDoc_ID)
        End Using
    End Sub

    <Fact>
    Public Sub CashValueVoucherIsOneUnitAloneInTheFirstFI()
        Using shell As ShellHarness = Start(Nothing)
            Dim view As FoodPackageView = Edit(shell)
            Dim cells As WICDataGridView = Grid(view)
            ' Row 0 holds the CVV, and a quantity of 2 breaks the single-unit rule and marks the
            ' row invalid.
            Enter(cells, "F1", 0, "2")
            Assert.Equal({"F1: Cash Value Vouchers (CVV) can only be issued in single units, please adjust the quantity of this item to 1."}, Messages(shell))
            Assert.False(cells.RowValid)
            Enter(cells, "F1", 0, "1")
            Assert.Empty(Messages(shell))
            ' A CVV quantity on row 1 as well gives two CVVs in one package.
            Enter(cells, "F1", 1, "1")
            Assert.Equal({"Participants can only receive one CVV per package. Verify that you are not assigning another Cash Value Voucher (CVV) to this package."}, Messages(shell))
            Enter(cells, "F1", 1, "")
            Assert.Empty(Messages(shell))
            Enter(cells, "F1", 0, "")
            ' Moving the CVV from F1 to F3 puts it after other foods, which breaks the first-FI
            ' sequencing rule.
            Enter(cells, "F3", 0, "1")
            Assert.Contains("Incorrect sequencing: A Cash Value Voucher must be issued in the first FIs, before the other foods.", Messages(shell))
        End Using
    End Sub

    <Fact>
    Public Sub EBTQuantitiesFollowMinimumMultiplierAndIssuanceUnits()
        Using shell As ShellHarness = Start(Sub(data)
                                                For Each name As String In {"RxFoodPackage", "TwoThirdRxFoodPackage", "OneThirdRxFoodPackage"}
                                                    ' Package 1 of the first participant is changed to a
                                                    ' single FI. F1 receives the sum of the old F1 to
                                                    ' F3, with missing values counted as 0, and F2 and
                                                    ' F3 are removed.
                                                    Rx(data, 0, 1)(name)("FIs") = 1
                                                    For Each food As JObject In Rx(data, 0, 1)(name)("Rows")
                                                        food("F1") = {"F1", "F2", "F3"}.Sum(Function(f) If(food(f) Is Nothing, 0, CInt(food(f))))
                                                        food.Remove("F2")
                                                        food.Remove("F3")
                                                    Next
                                                Next
                                            End Sub, """FI""", """EBT""", "ProrateAllowed"", ""CharacterValue"": ""YES", "ProrateAllowed"", ""CharacterValue"": ""NO")
            ' Opens the EBT-only screen; this is the first participant's last package.
            Dim view As FoodPackageView = Edit(shell, 0, EventTopicNames.EBTOnlyFoodPackage)
            Dim cells As WICDataGridView = Grid(view)
            Dim rx As cParticipantRX = Current(view)
            Assert.Empty(Messages(shell))
            Enter(cells, "F1", 0, "3")
            ' The grid shows 3 as "3.00", and the same 3 reaches F1 of the 2/3 and 1/3 tables.
            Assert.Equal({"3.00", "3", "3"}, {CStr(cells.Rows(0).Cells("F1").FormattedValue), rx.TwoThirdRxFoodPackage.Tables(0).Rows(0)("F1").ToString(), rx.OneThirdRxFoodPackage.Tables(0).Rows(0)("F1").ToString()})
            Enter(cells, "F1", 1, "2.3")
            ' Row 1's product issues in half units, so 2.3 is rejected, and 3 displays with one
            ' decimal as "3.0".
            Assert.Equal({"Qty 2.3 is not valid. The quantity must be in Half units."}, Messages(shell))
            Enter(cells, "F1", 1, "3")
            Assert.Equal("3.0", cells.Rows(1).Cells("F1").FormattedValue)
            Enter(cells, "F1", 2, "1.3")
            ' Row 2 issues in quarter units and displays two decimals, so 1.3 shows as 1.30 and is
            ' rejected, while 1.25 passes.
            Assert.Equal({"Qty 1.30 is not valid. The quantity must be in Quarter units."}, Messages(shell))
            Enter(cells, "F1", 2, "1.25")
            Assert.Empty(Messages(shell))
            Dim row As Integer = AddFood(view, 12, 8, "ALL")
            ' On EBT the messages carry no FI prefix, and the product's description differs from
            ' the paper screen.
            Assert.Equal({"001 Infant Fruits/Veg 4 oz Jars has no quantity. Enter a quantity or remove the item."}, Messages(shell))
            Dim food As String = " for 12 Infant Fruits and Vegetables / 001 Infant Fruits/Veg 4 oz Jars."
            Enter(cells, "F1", row, "8")
            Assert.Equal({"The quantity must be at least 16" & food}, Messages(shell))
            Enter(cells, "F1", row, "20")
            Assert.Equal({"The quantity must be a multiple of 8" & food}, Messages(shell))
            ' 24 passes: it is at least 16 and equals 3 times 8.
            Enter(cells, "F1", row, "24")
            Assert.Empty(Messages(shell))
        End Using
    End Sub

#End Region

End Class
