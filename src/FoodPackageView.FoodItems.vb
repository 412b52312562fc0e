' Runs the food-package grid of the participant prescription form: it sets up cell editors, adds
' and removes food rows, adds quantity columns and loads a model package into the prescription.
' The grid is bound through bsContent to the "FoodItems" table of
' CurrentParticipantRX.RxFoodPackage. Row changes are made in step on the full, two-thirds and
' one-third datasets, and the container list is kept in line with the rows. Containers that were
' already saved move to the deleted list instead of just vanishing. Presenter validation after
' each change sets RowValid and decides whether navigation and the Add/Remove buttons are enabled.
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Food
Imports TALMEBEX.FoodRuleController.Interface
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.SecurityController.Interface
Imports System.ComponentModel
Imports System.Collections.Generic
Imports Microsoft.Practices.CompositeUI.SmartParts


Partial Public Class FoodPackageView
    Inherits BaseClass_ParticipantHeader_Navigator_Form
    Implements IFoodPackageView

#Region "Class Variables"

    ''SCR 50965

#End Region

#Region "Controls"
#End Region

#Region "Properties"


#End Region

#Region "Grid Methods"


    ''' <summary>
    ''' Prepares the editor the grid is about to show. It first revalidates the current row, then
    ''' sets rules by editor type: text boxes in "F" columns get numeric or decimal input limits,
    ''' the Direct check box and the Month and MedDoc combos record their starting value, and the
    ''' Category and Item combos are rebound to lists that are active on the prescription date.
    ''' </summary>
    Private Sub grdFoodPackage_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles grdFoodPackage.EditingControlShowing

        ' Recorded before any early Exit Sub, so the column is known even when the Direct check
        ' box branch returns.
        Me._lastColumnChanged = Me.grdFoodPackage.CurrentCell.ColumnIndex

        ' Runs only while _bBindData is set. ChildValid becomes the grid's RowValid, and
        ' ScreenValid gates both navigators, so an invalid row blocks moving to another record.
        If Me._bBindData Then
            Me.CurrentParticipantRX.DataSetChanged = True
            Me._presenter.Validate(Me.CurrentParticipantRX, Me.CurrentFoodItem, True)
            Me.grdFoodPackage.RowValid = Me._presenter.ChildValid
            Me.NavigatorControl.EnableNavigation = Me._presenter.ScreenValid
            Me.bngPrimary.EnableNavigation = Me._presenter.ScreenValid
            Me.SetVerifiedIndicators(False)
            Me.SetButtons()
        End If


        ' Counts the quantity columns, whose names start with "F" (btnAddFI names them F1, F2 and
        ' so on). The ColumnIndex test is the same for every column, so the count is either all
        ' such columns or none. Every column needs a non-empty Name because Substring(0, 1) is
        ' taken.
        Dim intFoodItemColumnCount As Integer = 0
        For Each col As DataGridViewColumn In Me.grdFoodPackage.Columns
            If Me.grdFoodPackage.CurrentCell.ColumnIndex > -1 AndAlso col.Name.Substring(0, 1) = "F" Then
                intFoodItemColumnCount += 1
            End If
        Next

        If TypeOf Me.grdFoodPackage.EditingControl Is TextBox AndAlso Me.grdFoodPackage.Columns(Me.grdFoodPackage.CurrentCell.ColumnIndex).Name.Substring(0, 1) = "F" Then

            ' _onFIColumn is updated only when the count is not exactly one, so with a single F
            ' column it keeps its previous value. ModelFoodPackageChanged resets it to Nothing.
            If Me.grdFoodPackage.CurrentCell.ColumnIndex > -1 AndAlso intFoodItemColumnCount <> 1 Then
                Me._onFIColumn = Me.grdFoodPackage.Columns(Me.grdFoodPackage.CurrentCell.ColumnIndex)
            End If

            ' Set when the EBT branch has already configured decimal input, so that the numeric
            ' default below does not overwrite it.
            Dim bDecimalOverride As Boolean = False
            Dim txtbxEditing As TextBox = CType(Me.grdFoodPackage.EditingControl, TextBox)

            ' In EBT mode, _decimalTypeTracker maps the row's ItemID to a code. Only the four
            ' listed codes switch the editor to decimal with three integer digits. An item that is
            ' not in the tracker, or has any other code, falls through to numeric input.
            If Me._presenter.EBTMode AndAlso Me.CurrentFoodItem IsNot Nothing Then

                If Me._decimalTypeTracker.ContainsKey(CType(Me.CurrentFoodItem.Item("ItemID"), Guid)) Then
                    Select Case Me._decimalTypeTracker(CType(Me.CurrentFoodItem.Item("ItemID"), Guid))
                        Case "HUND", "QRTR"
                            bDecimalOverride = True
                            Me.extBase.SetValueType(txtbxEditing, AcceptedType.AcceptedTypeDecimal)
                            Me.extBase.SetIntegerLength(txtbxEditing, 3)
                            ' A six-character limit fits three integer digits, a point and two
                            ' more characters, such as 123.45, while the five-character case
                            ' allows 123.4. The limit is set on the column rather than the editor,
                            ' so it stays on that column for later edits, and the numeric branch
                            ' does not reset it.
                            CType(Me.grdFoodPackage.Columns(Me.grdFoodPackage.CurrentCell.ColumnIndex), DataGridViewTextBoxColumn).MaxInputLength = 6
                        Case "TENS", "HALF"
                            bDecimalOverride = True
                            Me.extBase.SetValueType(txtbxEditing, AcceptedType.AcceptedTypeDecimal)
                            Me.extBase.SetIntegerLength(txtbxEditing, 3)
                            CType(Me.grdFoodPackage.Columns(Me.grdFoodPackage.CurrentCell.ColumnIndex), DataGridViewTextBoxColumn).MaxInputLength = 5
                    End Select
                End If
            End If

            If Not bDecimalOverride Then
                Me.extBase.SetValueType(txtbxEditing, AcceptedType.AcceptedTypeNumeric)
                Me.extBase.SetIntegerLength(txtbxEditing, 3)
            End If
            ' Clears only the local reference. The grid still owns the editing control.
            txtbxEditing = Nothing
        End If

        ' For the Direct column the starting check state is stored in _curDirectShip, and the
        ' handler returns before any combo handling.
        If TypeOf Me.grdFoodPackage.EditingControl Is CheckBox AndAlso Me.grdFoodPackage.CurrentCell.ColumnIndex = Me.colDirect.Index Then
            Me._curDirectShip = CType(Me.grdFoodPackage.EditingControl, CheckBox).Checked
            Exit Sub
        End If

        If TypeOf Me.grdFoodPackage.EditingControl Is ComboBox Then

            Dim cboEditing As ComboBox = CType(Me.grdFoodPackage.EditingControl, ComboBox)


            Select Case Me.grdFoodPackage.CurrentCell.ColumnIndex
                Case Me.colCategory.Index


                    ' The selected category is captured before DataSource is replaced, because
                    ' rebinding changes SelectedItem. The cell must already hold a category, since
                    ' cat.ID is read without a null check.
                    Dim cat As cFoodCategoryReadOnly = CType(cboEditing.SelectedItem, cFoodCategoryReadOnly)
                    ' The list is filtered by the prescription's EffectiveBegDt and falls back to
                    ' today's date when there is no prescription.
                    Dim refDate As DateTime = Date.Today.Date

                    If Not Me.CurrentParticipantRX Is Nothing Then
                        refDate = Me.CurrentParticipantRX.EffectiveBegDt.Date
                    End If

                    cboEditing.DataSource = Me._presenter.FoodCategoryActiveList(refDate, False)


                    Me._curFoodCategory = cat.ID

                    If cboEditing.Items.Count > 0 Then

                        ' A category whose Status is "D" is not reselected. The first entry of the
                        ' new list is selected instead, and nothing is selected when the list is
                        ' empty.
                        If cat.Status <> "D" Then
                            cboEditing.SelectedItem = cat
                        Else
                            cboEditing.SelectedIndex = 0
                        End If

                    End If


                ' Same pattern as the category case, except the item list is limited to the
                ' CategoryID of the current food row and dated the same way.
                Case Me.colItem.Index
                    Dim item As cProdContainerReadOnly = CType(cboEditing.SelectedItem, cProdContainerReadOnly)
                    Dim refDate As DateTime = Date.Today.Date

                    If Not Me.CurrentParticipantRX Is Nothing Then
                        refDate = Me.CurrentParticipantRX.EffectiveBegDt.Date
                    End If

                    cboEditing.DataSource = Me._presenter.DescriptionActiveList(Me.CurrentFoodItem.Item("CategoryID"), refDate, False)


                    Me._curItem = item.ID

                    If cboEditing.Items.Count > 0 Then

                        If item.Status <> "D" Then
                            cboEditing.SelectedItem = item
                        Else
                            cboEditing.SelectedIndex = 0
                        End If

                    End If

                ' Month and MedDoc edits only record the value the cell held when editing began.
                Case Me.colMonth.Index
                    Me._curMonth = CStr(cboEditing.SelectedValue)

                Case Me.colMedDocID.Index
                    Me._curDoc = CType(cboEditing.SelectedValue, Guid)

            End Select
        End If

    End Sub

    ''' <summary>
    ''' While the current row is invalid, entering any other row disables Add and Remove, so no row
    ''' can be added or removed until the invalid row is fixed.
    ''' </summary>
    Private Sub grdFoodPackage_RowEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdFoodPackage.RowEnter
        If Not Me.grdFoodPackage.RowValid AndAlso e.RowIndex <> Me.grdFoodPackage.RowEditing Then
            Me.btnRemoveFood.Enabled = False
            Me.btnAddFood.Enabled = False
        Else
            ' Remove also needs at least one food row and delete permission. Both buttons need
            ' _pkgSize = 3, which btnAddFI maps to the full RxFoodPackage, so rows change only
            ' while the full package is shown.
            Me.btnRemoveFood.Enabled = Me.FoodRowCount > 0 AndAlso Not Me._readOnly AndAlso Me._canEdit AndAlso Me._canDelete AndAlso Me.CurrentParticipantRX.EditableIn AndAlso Not Me.CurrentParticipantRX.DuplicateIn AndAlso Me._pkgSize = 3
            Me.btnAddFood.Enabled = Not Me._readOnly AndAlso Me._canAdd AndAlso Me.CurrentParticipantRX.EditableIn AndAlso Not Me.CurrentParticipantRX.DuplicateIn AndAlso Me._pkgSize = 3
        End If
    End Sub

    ''' <summary>
    ''' Applies the same button rules as RowEnter after rows are added, without the row-validity
    ''' check.
    ''' </summary>
    Private Sub grdFoodPackage_RowsAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles grdFoodPackage.RowsAdded
        Me.btnRemoveFood.Enabled = Me.FoodRowCount > 0 AndAlso Not Me._readOnly AndAlso Me._canEdit AndAlso Me._canDelete AndAlso Me.CurrentParticipantRX.EditableIn AndAlso Not Me.CurrentParticipantRX.DuplicateIn AndAlso Me._pkgSize = 3
        Me.btnAddFood.Enabled = Not Me._readOnly AndAlso Me._canAdd AndAlso Me.CurrentParticipantRX.EditableIn AndAlso Not Me.CurrentParticipantRX.DuplicateIn AndAlso Me._pkgSize = 3
    End Sub

    ''' <summary>
    ''' Rows are also removed while rebinding leaves no prescription, so a missing
    ''' CurrentParticipantRX disables both buttons instead of reading its flags.
    ''' </summary>
    Private Sub grdFoodPackage_RowsRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsRemovedEventArgs) Handles grdFoodPackage.RowsRemoved
        If Not Me.CurrentParticipantRX Is Nothing Then
            Me.btnRemoveFood.Enabled = Me.FoodRowCount > 0 AndAlso Not Me._readOnly AndAlso Me._canEdit AndAlso Me._canDelete AndAlso Me.CurrentParticipantRX.EditableIn AndAlso Not Me.CurrentParticipantRX.DuplicateIn AndAlso Me._pkgSize = 3
            Me.btnAddFood.Enabled = Not Me._readOnly AndAlso Me._canAdd AndAlso Me.CurrentParticipantRX.EditableIn AndAlso Not Me.CurrentParticipantRX.DuplicateIn AndAlso Me._pkgSize = 3
        Else
            Me.btnRemoveFood.Enabled = False
            Me.btnAddFood.Enabled = False
        End If

    End Sub

#End Region


#Region "Form Methods"



#Region "Food Package Selection"


    ''' <summary>
    ''' Toggling special diet discards the current package. It rebuilds empty datasets, clears the
    ''' name labels, rebinds the grid, reloads the model selector and reapplies defaults and
    ''' validation. It does nothing while _enableValidate is false or the form is read-only.
    ''' </summary>
    Private Sub chkSpecialDiet_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSpecialDiet.CheckStateChanged
        If Not Me.CurrentParticipantRX Is Nothing AndAlso Me._enableValidate AndAlso Not Me._readOnly Then
            If Me.CurrentParticipantRX.FoodRuleService Is Nothing Then
                ' The rule service is created lazily and assigned before the datasets are rebuilt.
                Me.CurrentParticipantRX.FoodRuleService = Me._presenter.GetFoodRuleService
            End If

            Me.CurrentParticipantRX.CreateRXFoodPackageDataSets(Nothing)
            Me.CurrentParticipantRX.Name = String.Empty

            lblFoodPackagenameData.Text = String.Empty
            lblContract.Text = String.Empty
            Me.ChangeGridBindingSource()

            'CR/CC requires that the RX records have a PPro ID to be saved, but the EB Transaction
            '   Will fail if the ID is populated.
            Me.CurrentParticipantRX.PPro_ID = Me._presenter.GetParticipantProfileID(Me.CurrentParticipantRX)


            ' These steps run after the grid has been rebound to the empty package.
            Me.LoadModelFoodPackageSelector(Me.CurrentParticipantRX)
            Me.SetDefaultForNewRecord(Me.CurrentParticipantRX)
            Me.AssignBFLevelDescription(CType(Me.bsParticipant.Current, cParticipant), Me.CurrentParticipantRX)
            Me.ValidationUpdate()
        End If

    End Sub

    Private Sub cboModelFoodPackageSelector_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboModelFoodPackageSelector.SelectedValueChanged
        Me.ModelFoodPackageChanged()
    End Sub

    ''' <summary>
    ''' Replaces the prescription's package with the selected model. The mouse lock is always
    ''' released in Finally, even if loading throws. The method is skipped while _bLoadingSelector
    ''' is set, so filling the selector does not overwrite a package.
    ''' </summary>
    Private Sub ModelFoodPackageChanged()
        Try
            Me._presenter.CallLockMouse()
            If Not Me._bLoadingSelector AndAlso Not Me.CurrentParticipantRX Is Nothing Then
                If Not Me.cboModelFoodPackageSelector.SelectedItem Is Nothing Then
                    Dim mdl As cModelForProfile = CType(Me.cboModelFoodPackageSelector.SelectedItem, cModelForProfile)

                    ' Binding is suspended and the source detached while the datasets and
                    ' container list are rebuilt, so the grid does not react to a half-built
                    ' package.
                    Me.bsContent.SuspendBinding()
                    Me.bsContent.DataSource = Nothing
                    Me.bsContent.DataMember = "FoodItems"

                    'clear out the FoodPackage container list
                    Dim fiPC As cParticipantRXProdContainer

                    ' Containers that were already saved go to the deleted list so they can be
                    ' removed later, while unsaved ones are simply dropped with the Clear.
                    For Each fiPC In Me.CurrentParticipantRX.cParticipantRxProdContainerList
                        If fiPC.isNew = False Then
                            Me.CurrentParticipantRX.cParticipantRxProdContainerDeletedList.Add(fiPC)
                        End If
                    Next
                    Me.CurrentParticipantRX.cParticipantRxProdContainerList.Clear()

                    If Me.CurrentParticipantRX.FoodRuleService Is Nothing Then
                        Me.CurrentParticipantRX.FoodRuleService = Me._presenter.GetFoodRuleService
                    End If

                    ' A model with an empty name means no model. The prescription gets blank
                    ' datasets and proration of all rows is allowed.
                    If String.IsNullOrEmpty(mdl.Name) Then
                        Me.lblContract.Text = String.Empty
                        Me.CurrentParticipantRX.CreateRXFoodPackageDataSets(Nothing)
                        Me.CurrentParticipantRX.Name = String.Empty
                        Me.lblFoodPackagenameData.Text = String.Empty
                        Me._presenter.AllowProrateAll = True
                    Else
                        ' Copy duplicates the model's structure and data, so later edits to the
                        ' prescription leave the model's own datasets unchanged.
                        Dim fullds As DataSet = mdl.FullRxDataset.Copy
                        Me.CurrentParticipantRX.RxFoodPackage = fullds

                        Dim twoThirdsds As DataSet = mdl.TwoThirdRxDataset.Copy
                        Me.CurrentParticipantRX.TwoThirdRxFoodPackage = twoThirdsds

                        Dim onethirdds As DataSet = mdl.OneThirdRxDataset.Copy
                        Me.CurrentParticipantRX.OneThirdRxFoodPackage = onethirdds

                        Me.CurrentParticipantRX.Name = mdl.Name
                        'SCR 61324 set read only label to model package name
                        Me.lblFoodPackagenameData.Text = mdl.Name

                        'SCR 48328
                        Dim dFIs As DataTable = Me.CurrentParticipantRX.RxFoodPackage.Tables("FoodItems")
                        Dim drow As DataRow

                        ' Builds one container per model row, keyed by ItemID, Month and
                        ' ContainerDuplicationNr, which btnRemoveFood later uses to find the
                        ' container again.
                        For Each drow In dFIs.Rows
                            Dim rowIndex As Integer = dFIs.Rows.IndexOf(drow)
                            Dim modelPC As New cParticipantRXProdContainer(Me.CurrentParticipantRX.ID, CType(drow("ItemID"), Guid))
                            modelPC.OddEvenCd = CStr(drow("Month"))
                            'SCR 55615 checking if a default 0 containerDuplicationNr is set 
                            If rowIndex > 0 AndAlso drow("ContainerDuplicationNr") = 0 Then
                                drow("ContainerDuplicationNr") = Convert.ToInt64(rowIndex)
                            End If
                            modelPC.ContainerDuplicationNr = CType(drow("ContainerDuplicationNr"), Long)
                            Me.CurrentParticipantRX.cParticipantRxProdContainerList.Add(modelPC)
                        Next
                        Me._presenter.AllowProrateAll = False

                    End If

                    Me._presenter.OriginalFullContents = Me.CurrentParticipantRX.RxFoodPackage
                    Me._presenter.OriginalTwoThirdsContents = Me.CurrentParticipantRX.TwoThirdRxFoodPackage
                    Me._presenter.OriginalOneThirdContents = Me.CurrentParticipantRX.OneThirdRxFoodPackage

                Else
                    ' With no selector item, the saved originals are cleared, but the
                    ' prescription's current datasets are kept and rebound below.
                    Me._presenter.OriginalFullContents = Nothing
                    Me._presenter.OriginalTwoThirdsContents = Nothing
                    Me._presenter.OriginalOneThirdContents = Nothing
                End If

                Me.bsContent.DataSource = Me.CurrentParticipantRX.RxFoodPackage

                ' After a model load no row counts as user-added, so the tracker is emptied before
                ' binding resumes.
                Me._newRowTracker.Clear()

                Me.bsContent.ResumeBinding()

                Me._onFIColumn = Nothing

                ' The freshly loaded rows are treated as valid and the dataset as changed before
                ' SetUpGrid rebuilds the columns for the new FoodItems table.
                Me.grdFoodPackage.RowValid = True
                Me.CurrentParticipantRX.DataSetChanged = True
                'SCR 50965
                Me.SetUpGrid(CType(Me.bsContent.DataSource, DataSet).Tables("FoodItems"))
                ' SCR 61324 set label yes/no value based on if cparticipantRX isUnderContract=true/false
                Me.ContractField(Me.CurrentParticipantRX)
                'CR 74225
                Me.AllRowsPkgValidation()
                ' Full validation runs only when every row passes the package check, and the
                ' package is verified only when the screen is valid as well.
                If Me._presenter.AllRowsPkgValid Then
                    Me.ValidationUpdate()
                    If Me._presenter.ScreenValid Then
                        Me.VerifyFoodPackage()
                    End If
                End If
            End If
        Finally
            Me._presenter.CallUnLockMouse()
        End Try
    End Sub

#End Region


#Region "Food Items"


    ''' <summary>
    ''' Adds a blank food row. If the row being edited fails validation, the cursor returns to its
    ''' Category cell and nothing is added. Otherwise a matching row is added to copies of all three
    ''' datasets and the copies replace the prescription's datasets.
    ''' </summary>
    Private Sub btnAddFood_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddFood.Click
        Me.SetFocus()

        ''SCR 36485 Change current edit item to row content for validation
        If Not Me.grdFoodPackage.CurrentEditItem(Of DataRowView) Is Nothing AndAlso Me.grdFoodPackage.RowEditing > -1 Then
            Me._presenter.Validate(Me.CurrentParticipantRX, Me.grdFoodPackage.CurrentEditItem(Of DataRowView), True)
            Me.grdFoodPackage.RowValid = Me._presenter.ChildValid
        End If

        If Not Me.grdFoodPackage.RowValid Then
            Me.grdFoodPackage.CurrentCell = Me.grdFoodPackage.Item(Me.colCategory.Index, Me.grdFoodPackage.CurrentCell.RowIndex)
        Else

            ' The full dataset is copied from the grid's binding source, and the other two from
            ' the prescription. The copies are assigned back afterwards, which also rebinds
            ' bsContent.
            Dim ds As DataSet = CType(Me.bsContent.DataSource, DataSet).Copy
            Dim twoThirdds As DataSet = CurrentParticipantRX.TwoThirdRxFoodPackage.Copy
            Dim oneThirdds As DataSet = CurrentParticipantRX.OneThirdRxFoodPackage.Copy

            Dim foodItems As DataTable = ds.Tables("FoodItems")
            Dim twoThirdsFoodItems As DataTable = twoThirdds.Tables("FoodItems")
            Dim oneThirdFoodItems As DataTable = oneThirdds.Tables("FoodItems")

            Dim drow As DataRow = foodItems.NewRow
            Dim twoThirdRow As DataRow = twoThirdsFoodItems.NewRow
            Dim oneThirdRow As DataRow = oneThirdFoodItems.NewRow

            drow("CategoryID") = Guid.Empty
            twoThirdRow("CategoryID") = Guid.Empty
            oneThirdRow("CategoryID") = Guid.Empty
            drow("CategoryDescription") = String.Empty
            twoThirdRow("CategoryDescription") = String.Empty
            oneThirdRow("CategoryDescription") = String.Empty
            drow("ItemID") = Guid.Empty
            twoThirdRow("ItemID") = Guid.Empty
            oneThirdRow("ItemID") = Guid.Empty
            drow("ItemDescription") = String.Empty
            twoThirdRow("ItemDescription") = String.Empty
            oneThirdRow("ItemDescription") = String.Empty
            drow("Month") = String.Empty
            twoThirdRow("Month") = String.Empty
            oneThirdRow("Month") = String.Empty
            drow("CanDirect") = False
            twoThirdRow("CanDirect") = False
            oneThirdRow("CanDirect") = False
            drow("Direct") = False
            twoThirdRow("Direct") = False
            oneThirdRow("Direct") = False
            drow("UOM") = String.Empty
            twoThirdRow("UOM") = String.Empty
            oneThirdRow("UOM") = String.Empty
            drow("ContainerSizeCd") = String.Empty
            twoThirdRow("ContainerSizeCd") = String.Empty
            oneThirdRow("ContainerSizeCd") = String.Empty
            drow("CVV") = False
            twoThirdRow("CVV") = False
            oneThirdRow("CVV") = False
            drow("MedDocID") = Guid.Empty
            twoThirdRow("MedDocID") = Guid.Empty
            oneThirdRow("MedDocID") = Guid.Empty
            '76191 - need to add a MedDoc number default value.
            drow("MedDocNr") = DBNull.Value
            twoThirdRow("MedDocNr") = DBNull.Value
            oneThirdRow("MedDocNr") = DBNull.Value
            ' Taken before the Add, so it equals the new row's index. With four existing rows the
            ' new row gets 4 in all three tables, which keeps the tables aligned by position and
            ' number.
            Dim containerDuplicationNr As Int64 = Convert.ToInt64(foodItems.Rows.Count)
            drow("ContainerDuplicationNr") = containerDuplicationNr
            twoThirdRow("ContainerDuplicationNr") = containerDuplicationNr
            oneThirdRow("ContainerDuplicationNr") = containerDuplicationNr

            foodItems.Rows.Add(drow)
            twoThirdsFoodItems.Rows.Add(twoThirdRow)
            oneThirdFoodItems.Rows.Add(oneThirdRow)
            Me.bsContent.DataSource = ds
            Me.bsContent.DataMember = "FoodItems"

            Me.CurrentParticipantRX.RxFoodPackage = ds
            Me.CurrentParticipantRX.TwoThirdRxFoodPackage = twoThirdds
            Me.CurrentParticipantRX.OneThirdRxFoodPackage = oneThirdds
            Me.CurrentParticipantRX.DataSetChanged = True

            'SCR 50965
            Dim newRowKey As Integer = foodItems.Rows.Count - 1
            ' A Hashtable returns Nothing for a missing key, so the key is added the first time
            ' and overwritten otherwise. The key is the new row's index.
            If Me._newRowTracker(newRowKey) Is Nothing Then
                Me._newRowTracker.Add(newRowKey, True)
            Else
                Me._newRowTracker(newRowKey) = True
            End If

            ' The new row is last, so the cursor moves to its Category cell, where entry starts.
            Me.grdFoodPackage.CurrentCell = Me.grdFoodPackage.Item(Me.colCategory.Index, Me.grdFoodPackage.Rows.Count - 1)


            Dim pc As New cParticipantRXProdContainer(Me.CurrentParticipantRX.ID, CType(drow("ItemID"), Guid))
            pc.ContainerDuplicationNr = containerDuplicationNr
            If CType(drow("ItemID"), Guid) <> Guid.Empty Then
                Me.CurrentParticipantRX.cParticipantRxProdContainerList.Add(pc)
            End If

            Me._rowCountChanged = True

        End If

        ' Runs whether or not a row was added. BeginEdit then opens the editor in whichever cell
        ' is current, which is the Category cell in both branches.
        AdjustName(Me.CurrentParticipantRX)

        Me.CurrentParticipantRX.DataSetChanged = True
        Me.grdFoodPackage.BeginEdit(True)

    End Sub
    ''' <summary>
    ''' Removes the current food row after the user confirms. iRow is its index in the full table,
    ''' taken before removal, and it is used to delete the same position in the two-thirds and
    ''' one-third tables, which relies on the three tables keeping the same row order.
    ''' </summary>
    Private Sub btnRemoveFood_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveFood.Click
        If Not Me.CurrentFoodItem Is Nothing AndAlso Me._presenter.ConfirmDeletion("Food") Then

            Dim iRow As Integer = Me.CurrentParticipantRX.RxFoodPackage.Tables(0).Rows.IndexOf(Me.CurrentFoodItem.Row)
            Dim pCount As Integer = Me.CurrentParticipantRX.RxFoodPackage.Tables(0).Rows.Count
            ' The container is found by the row's ItemID, ContainerDuplicationNr and Month,
            ' matching how containers are built in ModelFoodPackageChanged and btnAddFood.
            Dim fiPC As cParticipantRXProdContainer = Me.CurrentParticipantRXProdContainer(CType(Me.CurrentFoodItem.Item("ItemID"), Guid), CType(Me.CurrentFoodItem.Item("ContainerDuplicationNr"), Long), CStr(Me.CurrentFoodItem.Item("Month")))

            If Not fiPC Is Nothing Then

                If fiPC.isNew = False Then
                    Me.CurrentParticipantRX.cParticipantRxProdContainerDeletedList.Add(fiPC)
                End If

                Me.CurrentParticipantRX.cParticipantRxProdContainerList.Remove(fiPC)

            End If

            Me.bsContent.Remove(Me.CurrentFoodItem)
            'CR Tac #77015 -Remove the corresponding rows from the TwoThirdRxFoodPackage and OneThirdRxFoodPackage datasets.
            Me.CurrentParticipantRX.TwoThirdRxFoodPackage.Tables(0).Rows(iRow).Delete()
            Me.CurrentParticipantRX.OneThirdRxFoodPackage.Tables(0).Rows(iRow).Delete()
            Me.grdFoodPackage.RowValid = True

            ' The tracker is reindexed only when the removed row actually left the Rows
            ' collection, not when it was only marked deleted.
            If Me.CurrentParticipantRX.RxFoodPackage.Tables(0).Rows.Count < pCount Then

                Me._rowCountChanged = True

                'SCR 50965
                Dim curRow As Integer = pCount - 1
                ' Rebuilds the tracker: entries above iRow shift down by one, entries below stay
                ' and the entry for iRow is dropped. For example, with pCount 5, iRow 2 and
                ' tracked rows {1, 3}, row 3 becomes 2 and row 1 stays, giving {1, 2}.
                Dim shadowTracker As New Hashtable
                While curRow >= 0

                    If Not Me._newRowTracker(curRow) Is Nothing AndAlso Me._newRowTracker(curRow) = True Then
                        If curRow > iRow Then
                            If curRow > 0 Then
                                shadowTracker.Add(curRow - 1, True)
                            End If
                        ElseIf curRow < iRow Then
                            shadowTracker.Add(curRow, True)
                        End If
                    End If
                    curRow -= 1
                End While

                Me._newRowTracker.Clear()
                Me._newRowTracker = shadowTracker


            End If


            ' The whole prescription is revalidated (no single row). The result gates both
            ' navigators and grpView, and the buttons are reset only when no food rows remain.
            Me._presenter.Validate(Me.CurrentParticipantRX, Nothing, True)
            Me.NavigatorControl.EnableNavigation = Me._presenter.ScreenValid
            Me.bngPrimary.EnableNavigation = Me._presenter.ScreenValid
            Me.grpView.Enabled = Me._presenter.PackageValid
            Me.CurrentParticipantRX.DataSetChanged = True
            AdjustName(Me.CurrentParticipantRX)
            If Me.FoodRowCount <= 0 Then
                Me.SetButtons()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Adds a quantity column named "F" plus one more than the mapped count, so with F1 and F2
    ''' mapped the new one is F3. The column is added to a copy of the bound dataset while the grid
    ''' is detached, and the copy is then rebound. The table must have a Total column with an
    ''' expression and must not already contain a column of that name.
    ''' </summary>
    Private Sub btnAddFI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddFI.Click


        Dim ds As DataSet = CType(Me.bsContent.DataSource, DataSet).Copy

        Me.bsContent.DataSource = Nothing

        Dim foodItems As DataTable = ds.Tables("FoodItems")

        Dim fiName As String = "F" & (Me._FIColumnMap.Count + 1).ToString
        foodItems.Columns.Add(fiName, GetType(Decimal))
        ' Total starts as "0" and grows with each column, for example "ISNULL(F1, 0) + ISNULL(F2,
        ' 0)". ISNULL makes an empty quantity count as zero.
        If foodItems.Columns("Total").Expression.Equals("0") Then
            foodItems.Columns("Total").Expression = "ISNULL(" & fiName & ", 0)"
        Else
            foodItems.Columns("Total").Expression &= " + ISNULL(" & fiName & ", 0)"
        End If

        Dim newCol As New DataGridViewTextBoxColumn

        newCol.Resizable = DataGridViewTriState.True
        newCol.Width = 40
        newCol.Name = "F" & (Me._FIColumnMap.Count + 1).ToString
        newCol.DataPropertyName = "F" & (Me._FIColumnMap.Count + 1).ToString
        ' In EBT mode the first quantity column is headed "Qty". Every other column is headed "FI"
        ' with its number.
        If Me._FIColumnMap.Count = 0 AndAlso Me._presenter.EBTMode Then
            newCol.HeaderText = "Qty"
        Else
            newCol.HeaderText = "FI" & (Me._FIColumnMap.Count + 1).ToString

        End If
        Me._FIColumnMap.Add(newCol.Name, newCol)

        ' Computed after the column is mapped, so the first quantity column goes to grid index 4,
        ' the second to 5, and so on, keeping them in order.
        Dim insertLoc As Integer = Me._FIColumnMap.Count + 3

        Me.grdFoodPackage.Columns.Insert(insertLoc, newCol)

        Me.bsContent.DataSource = ds
        Me.bsContent.DataMember = "FoodItems"

        ' Rebinding resets the position, so the cursor is put back on the row being edited when
        ' that index is still in range.
        If Me.grdFoodPackage.RowEditing <> -1 AndAlso Me.grdFoodPackage.RowEditing < Me.grdFoodPackage.Rows.Count Then
            Me.bsContent.Position = Me.grdFoodPackage.RowEditing
        End If

        Me.SetButtons()
        ' The copy with the new column replaces only the dataset for the size on screen (3 full, 2
        ' two-thirds, 1 one-third). The other two keep their old schema, and isRxSchemaChanged
        ' marks the change before validation is forced.
        Select Case Me._pkgSize
            Case 3
                Me.CurrentParticipantRX.RxFoodPackage = ds
            Case 2
                Me.CurrentParticipantRX.TwoThirdRxFoodPackage = ds
            Case 1
                Me.CurrentParticipantRX.OneThirdRxFoodPackage = ds
        End Select

        Me.CurrentParticipantRX.isRxSchemaChanged = True
        Me.CurrentParticipantRX.DataSetChanged = True
        Me.ForceValidation()

    End Sub

#End Region

#End Region


End Class
