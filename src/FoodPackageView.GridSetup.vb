' Builds and refreshes the food package grid and the controls around it. ChangeGridBindingSource
' points bsContent at the full, two-thirds or one-third package dataset according to _pkgSize. It
' then calls SetUpGrid, which rebuilds the grid columns from the FoodItems table and reformats the
' issuance quantity values before rebinding. BindComboBoxes and UpdateDocumentIDList fill the
' lookup lists the combo columns use to display their values. SetButtons, MakeReadOnly and
' SetPkgFieldsEnabling derive enabled and read-only states from _readOnly, _canEdit, _canAdd,
' _canDelete, _pkgSize and the current prescription record. ValidationUpdate runs the presenter's
' validation and finishes by calling SetButtons.
#Region " Imports "

Imports TALMEBEX
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.SmartParts
Imports TALMEBEX.ClinicServicesDataModule
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.Infrastructure.Layout
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities

#End Region

Partial Public Class FoodPackageView
    Inherits BaseClass_ParticipantHeader_Navigator_Form
    Implements IFoodPackageView

#Region "Private Methods"

    ''' <summary>
    ''' Rebuilds every grid column from the table's column list and rebinds the grid. _bLoadingGrid
    ''' stays True from the start of the rebuild until the grid is bound to bsContent again. The
    ''' table's rows are reformatted in place and are passed ByRef, although the reference itself is
    ''' never reassigned.
    ''' </summary>
    Private Sub SetUpGrid(ByRef table As DataTable)

        'See if we have any columns - if so, remove them
        'In addition, remove all references to the columns
        _bLoadingGrid = True

        ' Unbinding first means the columns below can be removed and re-added while the grid holds
        ' no data.
        Me.grdFoodPackage.DataSource = Nothing

        While Me.grdFoodPackage.Columns.Count > 0
            Me.grdFoodPackage.Columns.RemoveAt(0)
        End While

        ' _FIColumnMap holds only the dynamically created F columns, so it is emptied together
        ' with the grid columns.
        _FIColumnMap.Clear() 'Keyed by Column Name; value is the datagridviewcolumn

        ' Incremented for every table column not handled by a named case whose name starts with
        ' "F"; the count later decides how many FI text columns are created.
        Dim FICount As Integer = 0
        ' Shared by the combo-style columns Category, Item, Month, UOM and MedDocID; a null cell
        ' shows this literal text.
        Dim styleCell1 As New DataGridViewCellStyle
        styleCell1.NullValue = "Guid.Empty"

        ' An FI cell with no value shows as blank, and a blank cell is written back to the row as
        ' DBNull.
        Dim styleFI As New DataGridViewCellStyle
        styleFI.NullValue = String.Empty
        styleFI.DataSourceNullValue = DBNull.Value

        ' Each case only configures a column object that already exists on the form; whether a
        ' column appears in the grid is settled by the Insert calls after the loop.
        For Each col As DataColumn In table.Columns

            Select Case col.ColumnName

                Case "CategoryID"

                    'Category ID
                    With Me.colCategory
                        .DataPropertyName = col.ColumnName
                        .DefaultCellStyle = styleCell1
                        .HeaderText = "Category"
                        .Name = "colCategory"
                        .Resizable = DataGridViewTriState.True
                        .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
                        .DropDownWidth = 240
                        ' Category ends up at index 0, and freezing it keeps it in view while the
                        ' FI columns scroll horizontally.
                        .Frozen = True
                        If _presenter.EBTMode Then
                            .Width = 145
                        Else
                            .Width = 120
                        End If
                        .Visible = True
                    End With

                Case "CategoryDescription"

                    With Me.colCategoryDescription
                        ' Description columns are bound but hidden, so the row values stay
                        ' reachable through the grid without being shown.
                        .HeaderText = "Invisible"
                        .DataPropertyName = col.ColumnName
                        .Name = "colCategoryDescription"
                        .Resizable = DataGridViewTriState.True
                        .Width = 200
                        .Visible = False

                    End With

                Case "ItemID"

                    'Item
                    With Me.colItem
                        .DataPropertyName = col.ColumnName
                        .DefaultCellStyle = styleCell1
                        .Name = "colItem"
                        .Resizable = DataGridViewTriState.True
                        .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
                        .DropDownWidth = 240
                        ' In EBT mode the item column lists subcategories instead of item
                        ' descriptions, which matches the DisplayMember chosen in BindComboBoxes.
                        If _presenter.EBTMode Then
                            .HeaderText = "Subcategory"
                            .Width = 235
                        Else
                            .HeaderText = "Item Description"
                            .Width = 200
                        End If
                        .Visible = True
                    End With


                Case "ItemDescription"
                    'Item Description
                    With Me.colItemDescription
                        .HeaderText = "Invisible"
                        .DataPropertyName = col.ColumnName
                        .Name = "colItemDescription"
                        .Resizable = DataGridViewTriState.True
                        .Width = 200
                        .Visible = False
                        .SortMode = DataGridViewColumnSortMode.NotSortable
                    End With

                Case "Month"

                    'Month
                    With Me.colMonth
                        .HeaderText = "Month"
                        .DataPropertyName = col.ColumnName
                        .DefaultCellStyle = styleCell1
                        .Name = "colMonth"
                        .Resizable = DataGridViewTriState.True
                        .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
                        .Width = 50
                        .Visible = True
                    End With

                Case "Total"

                    'Total
                    With Me.colTotal
                        .HeaderText = "Total"
                        .DataPropertyName = col.ColumnName
                        .Name = "colTotal"
                        .Resizable = DataGridViewTriState.True
                        ' Total is read-only and hidden in EBT mode.
                        .MaxInputLength = 6
                        .Width = 40
                        .Visible = Not _presenter.EBTMode
                        .SortMode = DataGridViewColumnSortMode.NotSortable
                        .ReadOnly = True
                    End With

                Case "Direct"

                    'Direct
                    With Me.colDirect
                        .ThreeState = False
                        .HeaderText = "Direct"
                        .DataPropertyName = col.ColumnName
                        .Name = "colDirect"
                        .Width = 50
                        .Resizable = DataGridViewTriState.True
                        ' When Direct is supported, this column fills the remaining width. When it
                        ' is not, MedDocID (below) takes over the fill role.
                        .Visible = _presenter.SupportDirect
                        .MinimumWidth = 50
                        .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    End With
                Case "ContainerSizeCd"

                    ' UOM
                    With Me.colUOM
                        .DataPropertyName = col.ColumnName
                        .DefaultCellStyle = styleCell1
                        .HeaderText = "UOM"
                        .Name = "colUOM"
                        .Width = 64
                        .DropDownWidth = 240
                        .Resizable = DataGridViewTriState.True
                        .ReadOnly = True
                        .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
                        ' The container-size column is shown only in EBT mode and is never
                        ' editable.
                        If _presenter.EBTMode Then
                            .Visible = True
                        Else
                            .Visible = False
                        End If
                    End With
                Case "MedDocID"

                    With Me.colMedDocID
                        .DataPropertyName = col.ColumnName
                        .DefaultCellStyle = styleCell1
                        .HeaderText = "Doc ID"
                        .Name = "colMedDocID"
                        .Width = 50
                        .DropDownWidth = 50
                        .Resizable = DataGridViewTriState.True
                        ' MedDocID fills the remaining width only when the Direct column is
                        ' hidden, so exactly one of the two stretches.
                        If _presenter.SupportDirect = False Then
                            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                            .MinimumWidth = 50
                        End If
                        .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
                        .Visible = True
                    End With

                Case "MedDocNr"

                    'Supporting Document
                    With Me.colMedDocNr
                        .HeaderText = "Invisible"
                        .DataPropertyName = col.ColumnName
                        .Name = "colMedDocNr"
                        .Resizable = DataGridViewTriState.True
                        .Width = 200
                        .Visible = False
                        .SortMode = DataGridViewColumnSortMode.NotSortable
                    End With

                ' Any other name beginning with "F" counts as an FI column; the generated columns
                ' assume these are named F1 through Fn.
                Case Else
                    'Count the FI columns
                    If col.ColumnName.Substring(0, 1) = "F" Then
                        FICount += 1
                    End If

            End Select

        Next

        ' Each Insert at index 0 pushes earlier columns right, so this block finishes in the order
        ' UOM, Month, Total, MedDocID, MedDocNr, Direct.
        With Me.grdFoodPackage.Columns
            .Insert(0, colDirect)
            .Insert(0, colMedDocNr)
            .Insert(0, colMedDocID)
            .Insert(0, colTotal)
            .Insert(0, colMonth)
            .Insert(0, colUOM)
        End With


        ' Counting down while inserting at index 0 leaves the FI columns in ascending order. For
        ' example, with FICount 3 the grid holds F1, F2, F3, then UOM and the rest.
        While FICount > 0
            'FI column
            Dim dgtxtFI As New DataGridViewTextBoxColumn
            With dgtxtFI
                .Resizable = DataGridViewTriState.True
                .Width = 40
                .MaxInputLength = 4
                ' Name and DataPropertyName both equal the table column name, so each generated
                ' column binds to its F column.
                .Name = "F" + FICount.ToString
                .DefaultCellStyle = styleFI
                .DataPropertyName = "F" + FICount.ToString
                .SortMode = DataGridViewColumnSortMode.NotSortable

                ' In EBT mode the single first issuance column is labelled as a quantity instead
                ' of FI1.
                If FICount = 1 And _presenter.EBTMode Then
                    .HeaderText = "Qty"
                Else
                    .HeaderText = "FI" + FICount.ToString
                End If
            End With
            ' Recorded under its name so the FI column count can be checked later; SetButtons caps
            ' Add FI at 100 entries and needs more than 1 to allow Remove FI.
            _FIColumnMap.Add(dgtxtFI.Name, dgtxtFI)

            With Me.grdFoodPackage.Columns
                .Insert(0, dgtxtFI)
            End With
            FICount -= 1
        End While

        ' These four go in front of everything, giving the final order Category,
        ' CategoryDescription, Item, ItemDescription, F1..Fn, UOM, Month, Total, MedDocID,
        ' MedDocNr, Direct.
        With Me.grdFoodPackage.Columns
            .Insert(0, colItemDescription)
            .Insert(0, colItem)
            .Insert(0, colCategoryDescription)
            .Insert(0, colCategory)
        End With

        'Rounding of Decimals
        For Each row As DataRow In table.Rows
            ' Deleted rows are skipped because reading their current values throws.
            If Not row.RowState = DataRowState.Deleted Then
                ' In EBT mode only F1 is reformatted, and the number of decimals depends on the
                ' product's decimal issuance code.
                If _presenter.EBTMode Then
                    Dim ht As New Hashtable
                    ht.Add("ID", row("ItemID"))
                    ' Finds the list entry whose ID equals the row's ItemID, then looks up product
                    ' details by that entry's Prod_ID.
                    Dim currentItem = _presenter.DescriptionList.FindFirstInTheList(ht)
                    Dim ProductDetails = _presenter.ProductItem(currentItem.Prod_ID)

                    ' A row whose product is not found keeps F1 unchanged.
                    If ProductDetails Is Nothing = False Then
                        'Item not in the database like FFF in cModels
                        If row.Item("F1").Equals(DBNull.Value) = False Then
                            ' A null F1 is left as is. Values that do not parse as Decimal are
                            ' also left unchanged.
                            Select Case ProductDetails.DecimalBasedIssuanceCd 'DEC
                                ' One decimal place; for example, 3 becomes "3.0" and 2.5 stays
                                ' "2.5".
                                Case "HALF", "TENS"
                                    Dim F1 As Decimal
                                    If Decimal.TryParse(row("F1"), F1) Then
                                        row("F1") = F1.ToString("##0.0")
                                        ' Only the first code seen for an ItemID is kept, so
                                        ' repeated rows for the same item add nothing.
                                        If Not _decimalTypeTracker.ContainsKey(row.Item("ItemID")) Then
                                            _decimalTypeTracker.Add(row.Item("ItemID"), ProductDetails.DecimalBasedIssuanceCd)
                                        End If
                                    End If

                                ' Two decimal places; for example, 1 becomes "1.00" and 1.25 stays
                                ' "1.25".
                                Case "HUND", "QRTR"
                                    Dim F1 As Decimal
                                    If Decimal.TryParse(row("F1"), F1) Then
                                        row("F1") = F1.ToString("##0.00")
                                        If Not _decimalTypeTracker.ContainsKey(row.Item("ItemID")) Then
                                            _decimalTypeTracker.Add(row.Item("ItemID"), ProductDetails.DecimalBasedIssuanceCd)
                                        End If
                                    End If
                                ' Any other code gives a whole number, for example 2.6 becomes
                                ' "3". These items are not added to _decimalTypeTracker.
                                Case Else
                                    Dim F1 As Decimal
                                    If Decimal.TryParse(row("F1"), F1) Then
                                        row("F1") = F1.ToString("##0")
                                    End If
                            End Select
                        End If
                    End If
                Else
                    ' Outside EBT mode every FI column is reformatted to a whole number, not only
                    ' F1.
                    For Each FICol As DataColumn In table.Columns
                        Dim FIValue As Decimal
                        ' A column qualifies when it starts with "F" and its second character is a
                        ' digit. For example, "F12" qualifies and "FIDc" does not.
                        If FICol.ColumnName.Substring(0, 1) = "F" AndAlso IsNumeric(FICol.ColumnName.Substring(1, 1)) Then
                            If Not DBNull.Value.Equals(row(FICol.ColumnName)) Then
                                If Decimal.TryParse(row(FICol.ColumnName), FIValue) Then
                                    row(FICol.ColumnName) = FIValue.ToString("##0")
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next

        ' The grid is rebound only after the columns and formatted values are in place; the
        ' columns match table fields through DataPropertyName.
        Me.grdFoodPackage.DataSource = Me.bsContent
        _bLoadingGrid = False

    End Sub

    ''' <summary>
    ''' Loads the lookup lists that turn stored IDs and codes into display text. It has to run
    ''' before the combo columns can show anything other than raw values.
    ''' </summary>
    Private Sub BindComboBoxes()
        'FI Issuance Codes
        With Me.cboFBIssuance
            ' Clearing first allows the method to run again without adding a second binding for
            ' SelectedValue.
            .DataBindings.Clear()
            .DisplayMember = "LongDc"
            .ValueMember = "AssignedCd"
            ' The control receives both the full code list and the active subset.
            .MyList = _presenter.FIIssuanceCodes
            .MyActiveList = _presenter.ActiveFIIssuanceCodes
            .DataBindings.Add(New WicBinding("SelectedValue", Me.bsParticipant, "FIIssuanceCd", True))
        End With

        With Me.colCategory
            .DisplayMember = "CategoryDisplayNumberAndName"
            .ValueMember = "ID"
            .DataSource = _presenter.FoodCategoryList
        End With

        With Me.colItem
            ' The display member follows the same EBT switch as the Item column header in
            ' SetUpGrid.
            If _presenter.EBTMode Then
                .DisplayMember = "SubcategoryNumberAndName"
            Else
                .DisplayMember = "FIDc"
            End If

            .ValueMember = "ID"
            .DataSource = _presenter.DescriptionList
        End With

        With Me.colMonth
            .DisplayMember = "LongDc"
            .ValueMember = "AssignedCd"
            .DataSource = _presenter.OddEvenList
        End With

        With Me.colUOM
            .DisplayMember = "LongDc"
            .ValueMember = "AssignedCd"
            .DataSource = _presenter.ContainerSizeList
        End With
    End Sub

    ''' <summary>
    ''' Fills the model food package selector with the models for the prescription's profile.
    ''' _bLoadingSelector is True only while the lists are being replaced.
    ''' </summary>
    Private Sub LoadModelFoodPackageSelector(ByVal RX As cParticipantRX)

        'Load Model Food Package Selector
        Dim ProfileID As Guid = Guid.Empty
        _bLoadingSelector = True

        ' A prescription without a profile looks up the lists with Guid.Empty.
        If RX.PPro_ID.HasValue Then
            ProfileID = RX.PPro_ID.Value
        End If

        With Me.cboModelFoodPackageSelector
            .DisplayMember = "Name"
            .ValueMember = "ModelRxID"
            .MyActiveList = _presenter.ModelRXActiveList(ProfileID)
            .MyList = _presenter.ModelRXList(ProfileID)
        End With

        _bLoadingSelector = False

    End Sub

    ''' <summary>
    ''' When the prescription has a profile, selects the first active model marked as default and
    ''' applies it. Nothing happens when there is no profile or no default.
    ''' </summary>
    Private Sub SetDefaultForNewRecord(ByVal RX As cParticipantRX)

        If RX.PPro_ID.HasValue Then
            Dim result As ClientList(Of cModelForProfile) = _presenter.ModelRXActiveList(RX.PPro_ID.Value)
            For Each model As cModelForProfile In result
                If model.DefaultModelIn Then
                    Me.cboModelFoodPackageSelector.SelectedItem = model
                    ' Setting SelectedItem alone does not apply the model, so the change handler
                    ' is called directly.
                    ModelFoodPackageChanged()
                    Exit For
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Stores the read-only state that SetButtons and ValidationUpdate read, and switches the
    ''' header, grid, text and navigator controls to match.
    ''' </summary>
    Protected Overrides Sub MakeReadOnly(ByVal value As Boolean) Implements IFoodPackageView.MakeReadOnly

        Me._readOnly = value
        'Header fields
        Me.chkSpecialDiet.Enabled = Not value
        Me.chkSpecialDiet.TabStop = Not value
        Me.chkSelfReported.Enabled = Not value
        Me.chkSelfReported.TabStop = Not value
        Me.chkLockPackageUse.Enabled = Not value
        Me.chkLockPackageUse.TabStop = Not value
        Me.cboModelFoodPackageSelector.ReadOnly = value
        Me.cboModelFoodPackageSelector.TabStop = Not value

        ' Going read-only clears the model selection; the flag marks the change as a load rather
        ' than a user choice.
        If value Then
            _bLoadingSelector = True
            Me.cboModelFoodPackageSelector.SelectedValue = Guid.Empty
            _bLoadingSelector = False
        End If


        Me.cboFBIssuance.ReadOnly = value
        Me.cboFBIssuance.TabStop = Not value
        Me.extBase.SetRequired(Me.lblFoodIssuance, Not value)

        Me.grdFoodPackage.ReadOnly = value

        'Activity Details
        Me.txtDetails.ReadOnly = value
        Me.txtDetails.TabStop = Not value

        ' Details are required only on an editable record with Self Reported checked; Not binds
        ' tighter than And here.
        Me.extBase.SetRequired(Me.lblDetails, Not value And Me.chkSelfReported.Checked)

        'Comments
        Me.txtComment.ReadOnly = value
        Me.txtComment.TabStop = Not value
        ' The comment label is never marked required, in either state.
        Me.extBase.SetRequired(Me.lblComment, False)

        Me.NavigatorControl.PenEnabled = Not value

        ' Called last so the button states reflect the new _readOnly value.
        Me.SetButtons()

    End Sub

    Public Sub SetFocus() Implements IFoodPackageView.SetFocus
        Me.txtFocus.Focus()
    End Sub

    ''' <summary>
    ''' Binds the inherited participant header first, then applies SetSecurity.
    ''' </summary>
    Public Sub BindParticipantHeaderData() Implements IFoodPackageView.BindParticipantHeaderData
        MyBase.BindParticipantData()
        SetSecurity()
    End Sub

    ''' <summary>
    ''' Recomputes visibility and enabled state for the package buttons from mode, permissions,
    ''' validity and the current prescription; with no prescription every button is disabled.
    ''' </summary>
    Private Sub SetButtons()

        'Option to Add / Remove FI
        Me.btnAddFI.Visible = Not _presenter.EBTMode
        Me.btnRemoveFI.Visible = Not _presenter.EBTMode

        'We need to hide prorate buttons for Food Starts that do no allow prorate
        'Bug N4983: Defect 755: Add logic to food package for hours section. - start
        Me.rdoOneThird.Visible = (Not _presenter.AllowProration Is Nothing AndAlso _presenter.AllowProration.TrimEnd() = "YES")
        Me.rdoTwoThirds.Visible = (Not _presenter.AllowProration Is Nothing AndAlso _presenter.AllowProration.TrimEnd() = "YES")
        'Bug N4983: Defect 755: Add logic to food package for hours section. - end

        If Not CurrentParticipantRX Is Nothing Then

            ' Adding an FI column needs fewer than 100 existing FI columns and a grid that is
            ' either valid or on the row being edited, besides edit and add rights on an editable,
            ' non-duplicate record.
            Me.btnAddFI.Enabled = Not _readOnly AndAlso _FIColumnMap.Count < 100 AndAlso _canEdit AndAlso (_canAdd) AndAlso
                                   CurrentParticipantRX.EditableIn AndAlso Not CurrentParticipantRX.DuplicateIn AndAlso
                                   (grdFoodPackage.RowValid OrElse grdFoodPackage.CurrentRow.Index = grdFoodPackage.RowEditing)
            ' Removal needs a selected FI column and at least two FI columns. It also needs
            ' FIIsNotCVV to find no CVV row with a positive value in that column.
            Me.btnRemoveFI.Enabled = Not _readOnly AndAlso Not _onFIColumn Is Nothing AndAlso _FIColumnMap.Count > 1 AndAlso _canEdit AndAlso
                                   (_canDelete) AndAlso CurrentParticipantRX.EditableIn AndAlso Not CurrentParticipantRX.DuplicateIn AndAlso
                                   FIIsNotCVV() AndAlso
                                   (grdFoodPackage.RowValid OrElse grdFoodPackage.CurrentRow.Index = grdFoodPackage.RowEditing)
            ' Copy is allowed on a read-only record or on a valid screen, given add rights.
            Me.btnCopy.Enabled = (_canAdd) AndAlso (_readOnly OrElse _presenter.ScreenValid)

            Me.grpView.Enabled = _readOnly OrElse _presenter.PackageValid
            Me.btnVerify.Enabled = Not _readOnly AndAlso _presenter.ScreenValid AndAlso _canEdit AndAlso CurrentParticipantRX.EditableIn AndAlso
                                   Not CurrentParticipantRX.DuplicateIn

            ' Food rows can be added or removed only on the full package (_pkgSize 3).
            Me.btnRemoveFood.Enabled = FoodRowCount() > 0 AndAlso Not _readOnly AndAlso _canEdit AndAlso (_canDelete) AndAlso
                                _pkgSize = 3 AndAlso CurrentParticipantRX.EditableIn AndAlso Not CurrentParticipantRX.DuplicateIn _
                                AndAlso (grdFoodPackage.RowValid OrElse grdFoodPackage.CurrentRow.Index = grdFoodPackage.RowEditing)
            ' Adding a food row is also allowed when the grid has no food rows, even if
            ' AddRowsValid is False.
            Me.btnAddFood.Enabled = (Not _readOnly AndAlso _
                                     (_presenter.AddRowsValid Or FoodRowCount() <= 0) _
                                     AndAlso _canEdit AndAlso _
                                     (_canAdd) AndAlso _
                                     _pkgSize = 3 AndAlso _
                                     CurrentParticipantRX.EditableIn AndAlso _
                                     Not CurrentParticipantRX.DuplicateIn)
        Else
            Me.btnAddFI.Enabled = False
            Me.btnRemoveFI.Enabled = False
            Me.btnCopy.Enabled = False
            Me.grpView.Enabled = False
            Me.btnVerify.Enabled = False
            Me.btnAddFood.Enabled = False
            Me.btnRemoveFood.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Returns False when a CVV row holds a positive value in the selected FI column, which blocks
    ''' removing that column. The full package (_pkgSize 3) always returns True.
    ''' </summary>
    Private Function FIIsNotCVV() As Boolean

        Dim bIsNotCVV As Boolean = True
        If _pkgSize <> 3 Then
            ' A selected column at grid index 0 is not checked.
            If _onFIColumn.Index > 0 Then
                Dim table As DataTable
                table = CType(bsContent.DataSource, DataSet).Tables("FoodItems")
                For Each row As DataRow In table.Rows
                    ' The table column read is the grid column index plus 10. For example, a
                    ' selected column at grid index 4 reads table column 14. Deleted rows and null
                    ' values are skipped.
                    If row.RowState <> DataRowState.Deleted AndAlso row("CVV") = True AndAlso Not DBNull.Value.Equals(row(_onFIColumn.Index + 10)) AndAlso Convert.ToInt16(row(_onFIColumn.Index + 10)) > 0 Then
                        'we found a non-zero value in the same column the FI
                        'is in - so prevent the delete of the FI column
                        bIsNotCVV = False
                        Exit For
                    End If
                Next
            End If
        End If

        ' The first match ends the scan early with False.
        Return bIsNotCVV

    End Function

    ''' <summary>
    ''' Same controls as MakeReadOnly, but they are editable only with edit rights, when not
    ''' read-only and on the full package. _readOnly, the grid and the buttons are left unchanged.
    ''' </summary>
    Private Sub SetPkgFieldsEnabling()

        Dim bCanEdit As Boolean = _canEdit AndAlso Not _readOnly AndAlso _pkgSize = 3
        Dim bIsReadOnly As Boolean = Not bCanEdit

        'Header fields                
        Me.chkSpecialDiet.Enabled = bCanEdit
        Me.chkSpecialDiet.TabStop = bCanEdit
        Me.chkSelfReported.Enabled = bCanEdit
        Me.chkSelfReported.TabStop = bCanEdit
        Me.chkLockPackageUse.Enabled = bCanEdit
        Me.chkLockPackageUse.TabStop = bCanEdit
        ' Partial packages leave the header, issuance, details and comment fields read-only even
        ' when the record itself is editable.
        Me.cboModelFoodPackageSelector.ReadOnly = bIsReadOnly
        Me.cboModelFoodPackageSelector.TabStop = bCanEdit

        Me.cboFBIssuance.ReadOnly = bIsReadOnly
        Me.cboFBIssuance.TabStop = bCanEdit
        Me.extBase.SetRequired(Me.lblFoodIssuance, bCanEdit)

        'Activity Details
        Me.txtDetails.ReadOnly = bIsReadOnly
        Me.txtDetails.TabStop = bCanEdit
        ' As in MakeReadOnly, Details is required only when editable and Self Reported is checked.
        Me.extBase.SetRequired(Me.lblDetails, bCanEdit And Me.chkSelfReported.Checked)

        'Comments
        Me.txtComment.ReadOnly = bIsReadOnly
        Me.txtComment.TabStop = bCanEdit
        Me.extBase.SetRequired(Me.lblComment, False)

        Me.NavigatorControl.PenEnabled = bCanEdit

    End Sub

    ''' <summary>
    ''' Switches the grid to the package dataset chosen by _pkgSize and rebuilds the columns for it.
    ''' </summary>
    Private Sub ChangeGridBindingSource()

        ' Binding is suspended while the source is swapped, so the grid does not react to the
        ' intermediate state with no source.
        Me.bsContent.SuspendBinding()
        ' The source is cleared before DataMember is set, so the FoodItems member is applied with
        ' no source attached; each package dataset must contain a FoodItems table.
        Me.bsContent.DataSource = Nothing

        Me.bsContent.DataMember = "FoodItems"
        If Not CurrentParticipantRX Is Nothing Then
            ' 3 selects the full package, 2 the two-thirds and 1 the one-third package; any other
            ' value leaves the source empty.
            Select Case _pkgSize
                Case 3 'Full
                    Me.bsContent.DataSource = CurrentParticipantRX.RxFoodPackage
                Case 2
                    Me.bsContent.DataSource = CurrentParticipantRX.TwoThirdRxFoodPackage
                Case 1
                    Me.bsContent.DataSource = CurrentParticipantRX.OneThirdRxFoodPackage
            End Select
            ' The document ID list is refreshed for the current prescription before the grid is
            ' rebuilt.
            UpdateDocumentIDList()
        End If

        Me.bsContent.ResumeBinding()
        ' After a rebind no row is considered mid-edit.
        Me.grdFoodPackage.RowValid = True

        ' SetUpGrid runs only when a package dataset was actually attached.
        If Not CurrentParticipantRX Is Nothing AndAlso Not Me.bsContent.DataSource Is Nothing Then
            Dim pTable As DataTable
            pTable = CType(Me.bsContent.DataSource, DataSet).Tables("FoodItems")
            Me.SetUpGrid(pTable)
        End If

    End Sub

    Private Sub UpdateDocumentIDList()
        With Me.colMedDocID
            .DisplayMember = "DisplayMedDocNr"
            .ValueMember = "ID"
            ' Supplies the MedDocID combo column with the prescription's document list, shown by
            ' number and stored by ID.
            .DataSource = Me.CurrentParticipantRX.DocumentIDNrList(True)
        End With
    End Sub

    ''' <summary>
    ''' Validates the package through the presenter, then updates navigation, the verified
    ''' indicators and the buttons. It does nothing while binding is off, validation is disabled,
    ''' the record is read-only or there is no prescription.
    ''' </summary>
    Private Sub ValidationUpdate()

        If _bBindData AndAlso _enableValidate AndAlso Not _readOnly AndAlso Not CurrentParticipantRX Is Nothing Then

            'The Package may be invalid but the Screen could be fine. This happens for exampe
            'on a partially filled package: the user can visit other tabs and Save.

            If Me.grdFoodPackage.RowValid Then
                ' With no row mid-edit, the whole package is validated and no row is passed.
                _presenter.Validate(CurrentParticipantRX, Nothing, True)
            Else
                'The user may have hit the Add or Remove FI button in the middle of entering a
                'row. We need to validate the package using paremeters. 
                _presenter.Validate(CurrentParticipantRX, CType(Me.grdFoodPackage.Rows(Me.grdFoodPackage.RowEditing).DataBoundItem, DataRowView), True)
                ' RowValid changes only when the row passes validation; a failing row keeps
                ' RowValid False.
                If _presenter.ChildValid Then
                    Me.grdFoodPackage.RowValid = _presenter.ChildValid
                End If
            End If

            ' _enableValidate is False while navigation is toggled, so any nested call into this
            ' method returns at once.
            _enableValidate = False

            Me.NavigatorControl.EnableNavigation = _presenter.ScreenValid
            bngPrimary.EnableNavigation = _presenter.ScreenValid
            _enableValidate = True

            ' Either an invalid package or an invalid screen clears the verified state; And
            ' evaluates both properties.
            If Not (_presenter.PackageValid And _presenter.ScreenValid) Then
                Me.SetVerifiedIndicators(False)
            End If

            ' Buttons are refreshed last so they reflect the validation results.
            Me.SetButtons()

        End If
    End Sub

    ''' <summary>
    ''' Sets the verified flag on the prescription and shows the matching status label. It does
    ''' nothing while a delete is in progress.
    ''' </summary>
    Private Sub SetVerifiedIndicators(ByVal value As Boolean)

        If Not _currentlyDeleting Then
            ' The flag is written only on editable records, but the labels change regardless.
            If Not CurrentParticipantRX Is Nothing AndAlso CurrentParticipantRX.EditableIn Then
                CurrentParticipantRX.VerifiedIn = value
            End If

            ' Exactly one of the two status labels is visible at a time.
            Me.lblFoodPackageStatusUnVerified.Visible = Not value
            Me.lblFoodPackageStatusVerified.Visible = value
        End If

    End Sub

#End Region

End Class
