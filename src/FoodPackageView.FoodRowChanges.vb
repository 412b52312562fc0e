' Keeps each food row of the current prescription's package grid in step with the prescription's
' product-container records. It also controls which grid cells can be edited. Row commits reach
' bsContent_ListChanged, which checks _lastColumnChanged against snapshots of the row's previous
' key values (_curItem, _curMonth, _curDoc, _curDuplicationNr) to decide which fields to refresh.
' It then adds, repoints or removes container records, sending saved ones to the deleted list.
' When _pkgSize is 3, each change is copied by row index into the two-thirds and one-third
' datasets, the presenter validates, and navigation is enabled only while the screen is valid.
' _bLoadingGrid and _bStopEventLoop stop the handler's own writes and ResetCurrentItem calls from
' re-entering it.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Constants
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface
Imports System.Windows.Forms

Partial Public Class FoodPackageView
    Inherits TALMEBEX.ClinicServicesDataModule.BaseClass_ParticipantHeader_Navigator_Form
    Implements IFoodPackageView

    ''' <summary>
    ''' When a prescription is added or deleted, the presenter recomputes the dates. If the current
    ''' prescription then has no effective end date, the label is blanked so it does not keep its
    ''' previous text.
    ''' </summary>
    Private Sub bsParticipantRX_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles bsParticipantRX.ListChanged
        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded OrElse
                e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
            _presenter.AdjustDates()

            If Not CurrentParticipantRX Is Nothing AndAlso Not CurrentParticipantRX.EffectiveEndDt.HasValue Then
                Me.lblPackageEndDateData.Text = String.Empty
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each branch below runs only for the column recorded in _lastColumnChanged, so a single
    ''' commit updates one kind of key. Branches that find a real change set bKeyChanged, which
    ''' later triggers the copy into the reduced packages.
    ''' </summary>
    Private Sub bsContent_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles bsContent.ListChanged
        ' ItemChanged also fires while the grid is loaded or a value is reformatted, and for each
        ' value written below once the row's edit has ended; _bLoadingGrid skips the container
        ' sync and validation in those cases.
        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged AndAlso
            Not CurrentParticipantRX Is Nothing AndAlso
            Not CurrentFoodItem Is Nothing AndAlso
            Not _bLoadingGrid Then
            Dim bKeyChanged As Boolean = False
            ' Set before the first write to CurrentFoodItem, so every ItemChanged raised by the
            ' writes below returns immediately. It is reset just before the handler ends.
            _bLoadingGrid = True

            '****************************************************************************************************************************************
            'get description from cProductContainerReadOnly list and
            '               Container Size from Product RO list by Select query to database with arguments Category, Prod_ID and Active date to RX??

            'Category was changed
            If _lastColumnChanged = colCategory.Index AndAlso Not _curFoodCategory.Equals(CurrentFoodItem.Item("CategoryID")) Then
                ' The category has changed. Its display text is refreshed by looking the category
                ' up by ID, and the item-level fields are cleared because the old item belonged to
                ' the old category.
                Dim searchCriteria As Hashtable

                searchCriteria = New Hashtable
                searchCriteria.Add("ID", CurrentFoodItem.Item("CategoryID"))

                CurrentFoodItem.Item("CategoryDescription") = _presenter.FoodCategoryList.FindFirstInTheList(searchCriteria).CategoryDisplayNumberAndName

                ' The old item and duplication number are kept before the row is cleared, so
                ' UpdatePconID can still find the container record under its previous key.
                _curItem = CurrentFoodItem.Item("ItemID")
                _curDuplicationNr = CurrentFoodItem.Item("ContainerDuplicationNr")
                ' With ItemID set to Guid.Empty, UpdatePconID below takes its removal branch.
                CurrentFoodItem.Item("ItemID") = Guid.Empty
                CurrentFoodItem.Item("ItemDescription") = String.Empty
                CurrentFoodItem.Item("Direct") = False
                CurrentFoodItem.Item("CanDirect") = False
                CurrentFoodItem.Item("CVV") = False
                ' The duplication number is the row's position in table 0; for example, the third
                ' row gets 2. Two rows with the same item and month therefore map to separate
                ' container records.
                CurrentFoodItem.Item("ContainerDuplicationNr") = CurrentParticipantRX.RxFoodPackage.Tables(0).Rows.IndexOf(CurrentFoodItem.Row)
                UpdatePconID()

                ' Flags the change so the same row is copied into the reduced packages further
                ' down.
                bKeyChanged = True

            End If

            ' The item branch sets bKeyChanged even when the item is unchanged, so every commit on
            ' the item column resyncs the reduced packages.
            If _lastColumnChanged = colItem.Index Then
                If Not _curItem.Equals(CurrentFoodItem.Item("ItemID")) Then
                    Dim searchCriteria As Hashtable

                    'Remove the currently selected Item from the PRC list.
                    Dim oPRC As cParticipantRXProdContainer = Me.CurrentParticipantRXProdContainer(_curItem, CLng(CurrentFoodItem.Item("ContainerDuplicationNr")), CStr(CurrentFoodItem.Item("Month")))

                    ' The old record is looked up by the previous item and the row's current
                    ' duplication number and month. A record that was already saved goes to the
                    ' deleted list so it is removed on save; a new one is simply dropped.
                    If Not oPRC Is Nothing Then
                        If Not oPRC.isNew Then CurrentParticipantRX.cParticipantRxProdContainerDeletedList.Add(oPRC)
                        CurrentParticipantRX.cParticipantRxProdContainerList.Remove(oPRC)
                    End If

                    ' The chosen ID is resolved to a display text, which differs by mode:
                    ' subcategory number and name in EBT mode, FIDc otherwise.
                    searchCriteria = New Hashtable
                    searchCriteria.Add("ID", CurrentFoodItem.Item("ItemID"))

                    If _presenter.EBTMode Then
                        CurrentFoodItem.Item("ItemDescription") = _presenter.DescriptionList.FindFirstInTheList(searchCriteria).SubcategoryNumberAndName
                    Else
                        CurrentFoodItem.Item("ItemDescription") = _presenter.DescriptionList.FindFirstInTheList(searchCriteria).FIDc
                    End If

                    ' The description is matched back against product containers in the row's
                    ' category that are active on the prescription's begin date. The first match
                    ' replaces ItemID and _curItem with that entry's ID; with no match, the
                    ' selected ID stays.
                    For Each oProdContRO As cProdContainerReadOnly In _presenter.DescriptionActiveList(CType(CurrentFoodItem.Item("CategoryID"), Guid), CurrentParticipantRX.EffectiveBegDt.Date, False)

                        If _presenter.EBTMode Then
                            If oProdContRO.SubcategoryNumberAndName = CStr(CurrentFoodItem.Item("ItemDescription")) AndAlso _
                                oProdContRO.FoodCategoryID = CType(CurrentFoodItem.Item("CategoryID"), Guid) Then
                                ' In EBT mode, the product's decimal issuance code is cached once
                                ' per container ID for CellEndEdit's F1 formatting. If the product
                                ' lookup returns Nothing, nothing is cached and F1 is left
                                ' unformatted.
                                If _decimalTypeTracker.ContainsKey(oProdContRO.ID) = False Then
                                    Dim oProdRO As cProductReadOnly = _presenter(oProdContRO.Prod_ID)
                                    If Not oProdRO Is Nothing Then _decimalTypeTracker.Add(oProdContRO.ID, oProdRO.DecimalBasedIssuanceCd)
                                End If
                                CurrentFoodItem.Item("ItemID") = oProdContRO.ID
                                _curItem = oProdContRO.ID
                                Exit For
                            End If
                        ElseIf oProdContRO.FIDc = CStr(CurrentFoodItem.Item("ItemDescription")) AndAlso _
                               oProdContRO.FoodCategoryID = CType(CurrentFoodItem.Item("CategoryID"), Guid) Then
                            CurrentFoodItem.Item("ItemID") = oProdContRO.ID
                            _curItem = oProdContRO.ID
                            Exit For
                        End If
                    Next

                    ' The duplication number is recomputed from the row's position and copied to
                    ' _curDuplicationNr, so UpdatePconID and later edits use the same key.
                    CurrentFoodItem.Item("ContainerDuplicationNr") = CurrentParticipantRX.RxFoodPackage.Tables(0).Rows.IndexOf(CurrentFoodItem.Row)
                    _curDuplicationNr = CurrentFoodItem.Item("ContainerDuplicationNr")

                    CurrentFoodItem.Item("ContainerSizeCd") = _presenter.FoodItemContainerSize(CType(CurrentFoodItem.Item("CategoryID"), Guid), CType(CurrentFoodItem.Item("ItemID"), Guid), CurrentParticipantRX.EffectiveBegDt.Date)

                    ' When the item cannot be shipped directly, Direct is cleared as well, so a
                    ' row never keeps Direct set without CanDirect.
                    If _presenter.FoodItemCanDirect(CType(CurrentFoodItem.Item("CategoryID"), Guid), CType(CurrentFoodItem.Item("ItemID"), Guid), CurrentParticipantRX.EffectiveBegDt.Date) Then
                        CurrentFoodItem.Item("CanDirect") = True
                    Else
                        CurrentFoodItem.Item("Direct") = False
                        CurrentFoodItem.Item("CanDirect") = False
                    End If

                    ' CVV depends only on the category and the begin date. A CVV row blocks cell
                    ' edits in CellBeginEdit when _pkgSize is not 3.
                    If _presenter.FoodItemCVV(CType(CurrentFoodItem.Item("CategoryID"), Guid), CurrentParticipantRX.EffectiveBegDt.Date) Then
                        CurrentFoodItem.Item("CVV") = True
                    Else
                        CurrentFoodItem.Item("CVV") = False
                    End If

                    ' Either repoints a record found under _curItem, _curDuplicationNr and
                    ' _curMonth to the row's new item, or adds a new record built from the row.
                    UpdatePconID()

                End If
                bKeyChanged = True
            End If
            '****************************************************************************************************************************************

            '****************************************************************************************************************************************
            If _lastColumnChanged = colMonth.Index Then
                ' The month has changed: the record under the old month (_curMonth) is removed,
                ' then one for the new month is found or created.
                If Not _curMonth.Equals(CurrentFoodItem.Item("Month")) Then
                    'Remove the currently selected Item from the PRC list.
                    Dim oPRC As cParticipantRXProdContainer = Me.CurrentParticipantRXProdContainer(CType(CurrentFoodItem.Item("ItemID"), Guid), CLng(CurrentFoodItem.Item("ContainerDuplicationNr")), _curMonth)

                    If Not oPRC Is Nothing Then
                        If Not oPRC.isNew Then CurrentParticipantRX.cParticipantRxProdContainerDeletedList.Add(oPRC)
                        CurrentParticipantRX.cParticipantRxProdContainerList.Remove(oPRC)
                    End If

                    'Add the new PRC to the list.
                    Dim firstCI As cParticipantRXProdContainer = Me.CurrentParticipantRXProdContainer(CType(CurrentFoodItem.Item("ItemID"), Guid), CLng(CurrentFoodItem.Item("ContainerDuplicationNr")), CStr(CurrentFoodItem.Item("Month")))
                    ' An existing record only has its month reset. Otherwise a record is created
                    ' only for EVEN, ODD or ALL, so any other value leaves the row without a
                    ' record. For example, going from ODD to EVEN removes the ODD record and adds
                    ' an EVEN one that copies Direct and MedDocID.
                    If Not firstCI Is Nothing Then
                        firstCI.OddEvenCd = CStr(CurrentFoodItem.Item("Month"))
                    ElseIf CurrentFoodItem.Item("Month").ToString.IsEqual("EVEN") Or _
                        CurrentFoodItem.Item("Month").ToString.IsEqual("ODD") Or _
                        CurrentFoodItem.Item("Month").ToString.IsEqual("ALL") Then

                        Dim newPRCI As cParticipantRXProdContainer = New cParticipantRXProdContainer(CurrentParticipantRX.ID, CType(CurrentFoodItem.Item("ItemID"), Guid))
                        newPRCI.ContainerDuplicationNr = CLng(CurrentFoodItem.Item("ContainerDuplicationNr"))
                        newPRCI.DirectShipIn = CBool(CurrentFoodItem.Item("Direct"))
                        newPRCI.OddEvenCd = CStr(CurrentFoodItem.Item("Month"))
                        newPRCI.MedDoc_ID = CType(CurrentFoodItem.Item("MedDocID"), Guid)
                        CurrentParticipantRX.cParticipantRxProdContainerList.Add(newPRCI)

                    End If
                End If
                bKeyChanged = True
            End If
            '****************************************************************************************************************************************

            '****************************************************************************************************************************************
            If _lastColumnChanged = colMedDocID.Index Then
                ' An existing record takes the new document. Without one, a record is created only
                ' for a non-empty document, so clearing the document on a row without a record
                ' adds nothing.
                If Not _curDoc.Equals(CurrentFoodItem.Item("MedDocID")) Then
                    Dim firstCI As cParticipantRXProdContainer = Me.CurrentParticipantRXProdContainer(CType(CurrentFoodItem.Item("ItemID"), Guid), CLng(CurrentFoodItem.Item("ContainerDuplicationNr")), CStr(CurrentFoodItem.Item("Month")))

                    If Not firstCI Is Nothing Then
                        firstCI.MedDoc_ID = CType(CurrentFoodItem.Item("MedDocID"), Guid)
                    Else
                        If CType(CurrentFoodItem.Item("MedDocId"), System.Guid) <> System.Guid.Empty Then
                            Dim newPRCI As cParticipantRXProdContainer = New cParticipantRXProdContainer(CurrentParticipantRX.ID, CType(CurrentFoodItem.Item("ItemID"), Guid))
                            newPRCI.ContainerDuplicationNr = CLng(CurrentFoodItem.Item("ContainerDuplicationNr"))
                            newPRCI.DirectShipIn = CBool(CurrentFoodItem.Item("Direct"))
                            newPRCI.OddEvenCd = CStr(CurrentFoodItem.Item("Month"))
                            newPRCI.MedDoc_ID = CType(CurrentFoodItem.Item("MedDocID"), Guid)
                            CurrentParticipantRX.cParticipantRxProdContainerList.Add(newPRCI)
                        End If
                    End If

                End If
                bKeyChanged = True
            End If
            '****************************************************************************************************************************************

            '****************************************************************************************************************************************
            If _lastColumnChanged = colDirect.Index Then
                ' Unlike the other branches, this one does not compare against a previous value. A
                ' missing record is created only when Direct is true.
                Dim firstCI As cParticipantRXProdContainer = Me.CurrentParticipantRXProdContainer(CType(CurrentFoodItem.Item("ItemID"), Guid), CLng(CurrentFoodItem.Item("ContainerDuplicationNr")), CStr(CurrentFoodItem.Item("Month")))

                If Not firstCI Is Nothing Then
                    firstCI.DirectShipIn = CBool(CurrentFoodItem.Item("Direct"))
                Else
                    If CType(CurrentFoodItem.Item("Direct"), Boolean) = True Then
                        Dim newPRCI As cParticipantRXProdContainer = New cParticipantRXProdContainer(CurrentParticipantRX.ID, CType(CurrentFoodItem.Item("ItemID"), Guid))
                        newPRCI.ContainerDuplicationNr = CLng(CurrentFoodItem.Item("ContainerDuplicationNr"))
                        newPRCI.DirectShipIn = CBool(CurrentFoodItem.Item("Direct"))
                        newPRCI.OddEvenCd = CStr(CurrentFoodItem.Item("Month"))
                        newPRCI.MedDoc_ID = CType(CurrentFoodItem.Item("MedDocID"), Guid)
                        CurrentParticipantRX.cParticipantRxProdContainerList.Add(newPRCI)
                    End If
                End If

                bKeyChanged = True
            End If

            ' In EBT mode with _pkgSize 3, an edit to a column strictly between colItemDescription
            ' and colMonth on a CVV row recomputes quantities in both reduced packages. The row's
            ' index in the full package is used as the position.
            If _presenter.EBTMode Then
                If _lastColumnChanged > colItemDescription.Index AndAlso _
                        _lastColumnChanged < colMonth.Index AndAlso _
                    _pkgSize = 3 AndAlso _
                    CType(CurrentFoodItem.Item("CVV"), Boolean) = True Then

                    Dim iRow As Integer = CurrentParticipantRX.RxFoodPackage.Tables(0).Rows.IndexOf(CurrentFoodItem.Row)

                    _presenter.AdjustDatasetQuantity(CurrentParticipantRX.RxFoodPackage,
                                                     CurrentParticipantRX.TwoThirdRxFoodPackage, iRow)
                    _presenter.AdjustDatasetQuantity(CurrentParticipantRX.RxFoodPackage,
                                                     CurrentParticipantRX.OneThirdRxFoodPackage, iRow)
                End If
            End If

            ' For any key change, the same row is copied into both reduced packages by index, so
            ' rows in the three datasets must stay aligned by position.
            If _pkgSize = 3 And bKeyChanged Then
                Dim iRow As Integer = CurrentParticipantRX.RxFoodPackage.Tables(0).Rows.IndexOf(CurrentFoodItem.Row)

                _presenter.AdjustDatasetSingleRow(CurrentParticipantRX.RxFoodPackage,
                                                  CurrentParticipantRX.TwoThirdRxFoodPackage, iRow)
                'the 1/3 version
                _presenter.AdjustDatasetSingleRow(CurrentParticipantRX.RxFoodPackage,
                                                  CurrentParticipantRX.OneThirdRxFoodPackage, iRow)
            End If

            ' Validates the current prescription and row. ChildValid marks the grid row, and
            ' ScreenValid gates both navigators so the user cannot move away from an invalid
            ' screen.
            _presenter.Validate(CurrentParticipantRX, CurrentFoodItem, True)

            Me.grdFoodPackage.RowValid = _presenter.ChildValid
            Me.NavigatorControl.EnableNavigation = _presenter.ScreenValid
            Me.bngPrimary.EnableNavigation = _presenter.ScreenValid

            ' The name and buttons are refreshed before _bLoadingGrid is cleared, so any row
            ' writes these calls cause are still ignored.
            AdjustName(CurrentParticipantRX)
            SetButtons()
            _bLoadingGrid = False
        End If
    End Sub

    ''' <summary>
    ''' The record is looked up by the snapshot fields rather than the row, so it is found under the
    ''' key it had before the edit. A non-empty ItemID repoints or creates the record; an empty one
    ''' removes it, queuing saved records for deletion.
    ''' </summary>
    Private Sub UpdatePconID()
        ' Update the PCON_ID
        Dim pcon As cParticipantRXProdContainer = Me.CurrentParticipantRXProdContainer(_curItem, _curDuplicationNr, _curMonth)

        If CType(CurrentFoodItem.Item("ItemID"), Guid) <> Guid.Empty Then

            If Not pcon Is Nothing Then
                pcon.PCon_ID = CType(CurrentFoodItem.Item("ItemID"), Guid)
                pcon.ContainerDuplicationNr = CLng(CurrentFoodItem.Item("ContainerDuplicationNr"))
            Else
                Dim newpcon As cParticipantRXProdContainer = New cParticipantRXProdContainer(CurrentParticipantRX.ID, CType(CurrentFoodItem.Item("ItemID"), Guid))
                newpcon.ContainerDuplicationNr = CLng(CurrentFoodItem.Item("ContainerDuplicationNr"))
                newpcon.DirectShipIn = CBool(CurrentFoodItem.Item("Direct"))
                newpcon.OddEvenCd = CStr(CurrentFoodItem.Item("Month"))
                newpcon.MedDoc_ID = CType(CurrentFoodItem.Item("MedDocID"), Guid)
                CurrentParticipantRX.cParticipantRxProdContainerList.Add(newpcon)
            End If
        Else
            If Not pcon Is Nothing Then
                If Not pcon.isNew Then CurrentParticipantRX.cParticipantRxProdContainerDeletedList.Add(pcon)
                CurrentParticipantRX.cParticipantRxProdContainerList.Remove(pcon)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The Total column is never editable. When _pkgSize is 3, Direct is editable only if CanDirect
    ''' is set. Otherwise only the columns strictly between colItemDescription and colMonth are
    ''' editable, and not at all on a CVV row.
    ''' </summary>
    Private Sub grdFoodPackage_CellBeginEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles grdFoodPackage.CellBeginEdit
        If e.ColumnIndex = colTotal.Index Then e.Cancel = True
        If e.ColumnIndex = colDirect.Index AndAlso _pkgSize = 3 Then
            e.Cancel = Not CType(CurrentFoodItem.Item("CanDirect"), Boolean)
        End If

        If _pkgSize <> 3 Then
            If e.ColumnIndex <= colItemDescription.Index OrElse e.ColumnIndex >= colMonth.Index Then
                e.Cancel = True
            ElseIf CType(CurrentFoodItem.Item("CVV"), Boolean) = True Then
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' ResetCurrentItem raises ItemChanged on bsContent, which runs the sync handler for the
    ''' committed row. _bStopEventLoop is set around the first call; when the flag is already set,
    ''' the reset runs without touching it.
    ''' </summary>
    Private Sub grdFoodPackage_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdFoodPackage.CellEndEdit
        SetVerifiedIndicators(False)

        If Not _bStopEventLoop Then
            _bStopEventLoop = True
            bsContent.ResetCurrentItem()
            _bStopEventLoop = False
        Else
            bsContent.ResetCurrentItem()
        End If

        ' Outside EBT mode, an edit in the columns between colItemDescription and colMonth moves
        ' focus with SetFocus and then restores the current cell. _bStopEventLoop stops the nested
        ' call from doing this again.
        If _bBindData AndAlso Not _presenter.EBTMode AndAlso Not _bStopEventLoop Then
            If e.ColumnIndex > colItemDescription.Index AndAlso e.ColumnIndex < colMonth.Index Then
                Dim oCell As DataGridViewCell

                oCell = Me.grdFoodPackage.CurrentCell()
                _bStopEventLoop = True
                SetFocus()
                Me.grdFoodPackage.CurrentCell = oCell
                _bStopEventLoop = False
            End If
        ElseIf _bBindData AndAlso _presenter.EBTMode AndAlso e.ColumnIndex > colItemDescription.Index AndAlso e.ColumnIndex < colMonth.Index _
           AndAlso Not CurrentFoodItem Is Nothing _
       AndAlso Not DBNull.Value.Equals(CurrentFoodItem.Item("F1")) Then

            ' In EBT mode, F1 is formatted by the item's cached decimal code: HALF or TENS gives
            ' one decimal, HUND or QRTR gives two, and any other code gives none. For example,
            ' 2.456 under HUND becomes 2.46, and 2.4 under another code becomes 2. Items without a
            ' cached code are left alone.
            If _decimalTypeTracker.ContainsKey(CType(CurrentFoodItem.Item("ItemID"), Guid)) Then
                Dim sDecimalType As String = _decimalTypeTracker(CType(CurrentFoodItem.Item("ItemID"), Guid))

                ' Makes the F1 write below skip the container sync and validation in
                ' bsContent_ListChanged.
                _bLoadingGrid = True
                Select Case sDecimalType
                    Case "HALF", "TENS"
                        Dim dReadValue As Decimal
                        ' If the text does not parse as a decimal, it is left as entered.
                        If Decimal.TryParse(CStr(CurrentFoodItem.Item("F1")), dReadValue) Then
                            CurrentFoodItem.Item("F1") = dReadValue.ToString("##0.0")
                        End If

                    Case "HUND", "QRTR"
                        Dim dReadValue As Decimal
                        If Decimal.TryParse(CStr(CurrentFoodItem.Item("F1")), dReadValue) Then
                            CurrentFoodItem.Item("F1") = dReadValue.ToString("##0.00")
                        End If

                    Case Else
                        Dim dReadValue As Decimal
                        If Decimal.TryParse(CStr(CurrentFoodItem.Item("F1")), dReadValue) Then
                            CurrentFoodItem.Item("F1") = dReadValue.ToString("##0")
                        End If

                End Select
                _bLoadingGrid = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts the columns whose names begin with F. A click on one of them sets _onFIColumn only
    ''' when there is more than one such column; clicks on row headers (index -1) count nothing and
    ''' clear it.
    ''' </summary>
    Private Sub grdFoodPackage_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdFoodPackage.CellMouseClick
        Dim oColumn As DataGridViewColumn
        Dim iColCount As Integer = 0

        For Each oColumn In Me.grdFoodPackage.Columns
            If e.ColumnIndex > -1 Then
                If oColumn.Name.StartsWith("F", StringComparison.Ordinal) Then iColCount += 1
            End If
        Next

        If e.ColumnIndex > -1 AndAlso Me.grdFoodPackage.Columns(e.ColumnIndex).Name.Substring(0, 1) = "F" AndAlso iColCount <> 1 Then
            _onFIColumn = grdFoodPackage.Columns(e.ColumnIndex)
        Else
            _onFIColumn = Nothing
        End If

        ' A click on Direct records the current cell's column, so the ItemChanged that follows
        ' runs the Direct branch of bsContent_ListChanged.
        If e.ColumnIndex = colDirect.Index Then _lastColumnChanged = grdFoodPackage.CurrentCell.ColumnIndex
        SetButtons()
    End Sub

    Private Sub grdFoodPackage_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdFoodPackage.ColumnHeaderMouseClick
        ' Clicking the header of an F column selects that column's cell in the first row; this
        ' needs at least one row.
        If Me.grdFoodPackage.Columns(e.ColumnIndex).Name.Substring(0, 1) = "F" AndAlso Me.grdFoodPackage.Rows.Count > 0 Then
            grdFoodPackage.Rows(0).Cells(e.ColumnIndex).Selected = True
        End If
    End Sub

    Private Sub grdFoodPackage_DataBindingComplete(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs) Handles grdFoodPackage.DataBindingComplete
        ' Clears the selection left after binding, so no cell starts out selected.
        grdFoodPackage.ClearSelection()
    End Sub

    Private Sub grdFoodPackage_DataSourceChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdFoodPackage.DataSourceChanged
        ' Both buttons need the current prescription to be editable and not a duplicate, the form
        ' not read-only, the matching permission and _pkgSize of 3. Remove also needs at least one
        ' food row, and with no current prescription both buttons are disabled.
        If Not CurrentParticipantRX Is Nothing Then
            Me.btnRemoveFood.Enabled = FoodRowCount() > 0 AndAlso Not _readOnly AndAlso _canEdit AndAlso _canDelete AndAlso _
                                        CurrentParticipantRX.EditableIn AndAlso Not CurrentParticipantRX.DuplicateIn AndAlso _pkgSize = 3

            Me.btnAddFood.Enabled = Not _readOnly AndAlso _canAdd AndAlso CurrentParticipantRX.EditableIn AndAlso _
                                    Not CurrentParticipantRX.DuplicateIn AndAlso _pkgSize = 3
        Else
            Me.btnRemoveFood.Enabled = False
            Me.btnAddFood.Enabled = False
        End If
    End Sub

End Class
