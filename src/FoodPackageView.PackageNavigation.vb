' Implements the food package screen's navigation and package-tracking logic, keeping the selected
' participant, the selected prescription and the food grid in step. When the participant position
' changes, that participant's prescription list is stored on the presenter as the originals, and
' each prescription position change picks the matching original full, two-thirds and one-third
' datasets. AdjustName compares those originals with the prescription's live dataset for the
' loaded size (_pkgSize 3, 2 or 1) to decide the "Tailored " prefix. SetSecurity turns unit access
' rights and item flags into the shared _canAdd, _canEdit and _canDelete fields, which the button
' and navigator states then read. VerifyFoodPackage runs presenter validation and then package
' verification, and the navigator overrides reset alerts, dates and the model selector around add,
' edit, date entry and delete.
Partial Public Class FoodPackageView
    Inherits ClinicServicesDataModule.BaseClass_ParticipantHeader_Navigator_Form
    Implements FoodPackage.IFoodPackageView


    ''' <summary>
    ''' Starts from the prescription's current name and rewrites it with a single "Tailored " prefix
    ''' in two cases: when an original exists for the loaded size and the live dataset differs from
    ''' it, or when there is no original at all. Any earlier "Tailored " or "Changed " text is
    ''' stripped first. For example, "Changed Tailored Infant" loses "Tailored " to become "Changed
    ''' Infant", then loses "Changed " to become "Infant", and ends as "Tailored Infant".
    ''' </summary>
    Private Sub AdjustName(ByVal ParticipantRX As ClinicServicesDataModule.Interface.BusinessEntities.cParticipantRX)
        Dim CTailored = "Tailored "
        Dim CChanged = "Changed "
        Dim sNew As String = String.Empty

        If ParticipantRX IsNot Nothing Then
            If ParticipantRX.Name IsNot Nothing Then
                sNew = ParticipantRX.Name
            End If

            Dim dsOriginal As DataSet = Nothing
            Dim dsCurrent As DataSet = Nothing

            ' A _pkgSize other than 1, 2 or 3 leaves both datasets Nothing, so the code takes the
            ' no-original branch below.
            Select Case _pkgSize
                Case 3
                    dsOriginal = _presenter.OriginalFullContents
                    dsCurrent = CurrentParticipantRX.RxFoodPackage
                Case 2
                    dsOriginal = _presenter.OriginalTwoThirdsContents
                    dsCurrent = CurrentParticipantRX.TwoThirdRxFoodPackage
                Case 1
                    dsOriginal = _presenter.OriginalOneThirdContents
                    dsCurrent = CurrentParticipantRX.OneThirdRxFoodPackage
            End Select

            ' only package size that is loaded can be tailored
            If dsOriginal IsNot Nothing Then
                ' When the live dataset matches the original, the name is kept as it is; only the
                ' prefix handling inside this block changes it.
                If dsCurrent IsNot Nothing AndAlso Not CompareDataSet(dsOriginal, dsCurrent) Then
                    sNew = CTailored + (Replace(Replace(sNew, CTailored, ""), CChanged, "")) ' strip existing tailored & changed text then Tailored or Changed is set

                    ' if never tailored -- set tailored date and user
                    If Not ParticipantRX.TailoredDt.HasValue Then
                        ParticipantRX.TailoredDt = DateTime.UtcNow
                        ParticipantRX.TailoredStfpID = _presenter.CurrentUserID
                    End If
                End If
            Else
                ' never tailored
                sNew = CTailored + (Replace(Replace(sNew, CTailored, ""), CChanged, ""))
                ' ?dont set tailored on this rx save
            End If

            ' A Nothing name is written back as String.Empty, because sNew starts empty.
            ParticipantRX.Name = sNew
            lblFoodPackagenameData.Text = sNew

            ' put contract indicator in if this is a contract package 
            ContractField(ParticipantRX)

        End If

    End Sub
    ''' <summary>
    ''' Compares only the first table of each dataset. It returns True only when the total row
    ''' count, column count and deleted-row count all match, and each non-deleted row of a has a
    ''' matching row in b according to RowInTable.
    ''' </summary>
    Private Function CompareDataSet(ByVal a As DataSet, ByVal b As DataSet) As Boolean
        Dim _result As Boolean = False
        ' Quick structure check 
        If a.Tables(0).Rows.Count = b.Tables(0).Rows.Count AndAlso _
           a.Tables(0).Columns.Count = b.Tables(0).Columns.Count Then

            ' Count deleted rows just to make sure the following for each won't fail
            Dim A_DeletedRows As Integer = 0
            ' Rows.Count includes deleted rows, so matching totals together with matching deleted
            ' counts give equal live counts. For example, 5 rows with 1 deleted on each side
            ' leaves 4 live rows each.
            For Each ar As DataRow In a.Tables(0).Rows
                If ar.RowState = DataRowState.Deleted Then
                    A_DeletedRows += 1
                End If
            Next
            Dim B_DeletedRows As Integer = 0
            For Each br As DataRow In b.Tables(0).Rows
                If br.RowState = DataRowState.Deleted Then
                    B_DeletedRows += 1
                End If
            Next

            ' Unequal deleted counts leave _result False without comparing any row values.
            If A_DeletedRows = B_DeletedRows Then

                ' set return to true - all checks will set it to false if anything differs
                _result = True

                ' walk every row - check it is present in other dataset
                For Each ar As DataRow In a.Tables(0).Rows
                    ' A deleted row's current values cannot be read in ADO.NET, because the
                    ' indexer throws DeletedRowInaccessibleException, so such rows are skipped.
                    If ar.RowState <> DataRowState.Deleted Then
                        If Not RowInTable(ar, b.Tables(0)) Then
                            _result = False
                            Exit For
                        End If
                    End If
                Next
            End If

        End If

        CompareDataSet = _result
    End Function

    ''' <summary>
    ''' Scans dt in a linear pass and compares each non-deleted row with dr column by column, using
    ''' dt's column names. dr must have every one of those columns, or the indexer throws. Values
    ''' are compared with Object.Equals on the boxed values, so the types must match as well: an
    ''' Integer 1 does not equal a Long 1. An empty or fully deleted dt returns False, because
    ''' bFound keeps its default.
    ''' </summary>
    Private Function RowInTable(ByVal dr As DataRow, ByVal dt As DataTable) As Boolean
        Dim bFound As Boolean
        For Each drrow As DataRow In dt.Rows
            If drrow.RowState <> DataRowState.Deleted Then
                bFound = True
                For Each dcCompare As DataColumn In dt.Columns
                    ' These three columns never count as a difference, so rows that differ only in
                    ' them are treated as the same row.
                    If dcCompare.ColumnName = "Direct" OrElse dcCompare.ColumnName = "MedDocID" OrElse dcCompare.ColumnName = "MedDocNbr" Then
                        ' Skipping the Direct column - as long as the correct combination is in the table, it is ok;
                        ' and, not checking Reference field - this is not validated against
                    ElseIf Not drrow(dcCompare.ColumnName).Equals(dr(dcCompare.ColumnName)) Then
                        bFound = False
                        Exit For
                    End If
                Next
                ' The first fully matching row ends the search with bFound True. A mismatch on the
                ' last row checked leaves bFound False.
                If bFound Then Exit For
            End If
        Next
        RowInTable = bFound
    End Function

    ''' <summary>
    ''' Reads access rights for the "FD Food Package" unit, dated by the current item's insert time
    ''' in local time when there is an item, and undated otherwise. Each right is then narrowed by
    ''' the item's own flags and by the over-age/deceased view.
    ''' </summary>
    Protected Overrides Sub SetSecurity()
        Dim rxSecurity As Infrastructure.Interface.IUnitAccess

        Dim editableIn As Boolean = True
        Dim duplicateIn As Boolean = False

        If _currentItem IsNot Nothing Then
            rxSecurity = _presenter.GetAccess("FD Food Package", _currentItem.InsertDt.ToLocalTime)
            editableIn = _currentItem.EditableIn
            duplicateIn = _currentItem.DuplicateIn
        Else
            rxSecurity = _presenter.GetAccess("FD Food Package")
        End If

        ' With no participant, _isAllowedRXIn keeps its previous value.
        If CurrentParticipant IsNot Nothing Then
            ' if rx is not locked
            _isAllowedRXIn = CurrentParticipant.isAllowedRxIn
        End If

        If rxSecurity IsNot Nothing Then
            _canAdd = rxSecurity.CanAdd AndAlso Not _presenter.Datamodule.ShowingOverAgeAndDeceased
            ' A duplicate item can still be deleted but not edited: CanEdit True, EditableIn True
            ' and DuplicateIn True give _canEdit False, while _canDelete can still be True.
            _canEdit = rxSecurity.CanEdit AndAlso editableIn AndAlso Not duplicateIn AndAlso Not _presenter.Datamodule.ShowingOverAgeAndDeceased
            _canDelete = rxSecurity.CanDelete AndAlso editableIn AndAlso Not _presenter.Datamodule.ShowingOverAgeAndDeceased
        Else
            ' Missing access information denies all three rights.
            _canAdd = False
            _canEdit = False
            _canDelete = False
        End If

        grdFoodPackage.SetSecurity(_canAdd, _canEdit, _canDelete)
        ' Removing food needs both the edit and delete rights, at least one live food row and the
        ' full package size.
        btnRemoveFood.Enabled = FoodRowCount() > 0 AndAlso Not _readOnly AndAlso _canEdit AndAlso _canDelete AndAlso _pkgSize = 3
        ' Adding food needs a current prescription, the add right and the full package size.
        btnAddFood.Enabled = CurrentParticipantRX IsNot Nothing AndAlso Not _readOnly AndAlso _canAdd AndAlso _pkgSize = 3

        If _currentItem IsNot Nothing Then
            ' The documentation button depends only on there being a current item, not on any
            ' access right.
            btnDocumentation.Enabled = True
        Else
            btnDocumentation.Enabled = False
        End If

        MyBase.SetSecurity()
    End Sub

    ''' <summary>
    ''' Does nothing until _bBindData is set. When the prescription and screen are valid, it syncs
    ''' the food datasets, revalidates if the sync reports a change, and reads validity again. It
    ''' then fills missing rule inputs, verifies the package, collects alerts, updates the verified
    ''' indicators and refreshes the bindings.
    ''' </summary>
    Private Sub VerifyFoodPackage()
        If _bBindData Then ' only reverify from screen when ready
            If CurrentParticipantRX IsNot Nothing AndAlso _presenter.PackageValid AndAlso _presenter.ScreenValid Then
                ' Validate runs only when SyncFoodDatasets returns True. PackageValid and
                ' ScreenValid are read again on the next check, after any validation.
                If _presenter.SyncFoodDatasets(CurrentParticipantRX) Then
                    _presenter.Validate(CurrentParticipantRX, Nothing, True)
                End If

                If _presenter.PackageValid AndAlso _presenter.ScreenValid Then
                    ' pull all business into generic client list for abstraction of location rule data will share with all other modules being created
                    Dim Alerts As New Infrastructure.Interface.BusinessEntities.ClientList(Of ClinicServicesDataModule.Interface.BusinessEntities.Custom.Alert)

                    ' A missing or empty FI food item list is filled from the presenter before
                    ' verification.
                    If CurrentParticipantRX.FIFoodItem Is Nothing OrElse CurrentParticipantRX.FIFoodItem.Count = 0 Then
                        CurrentParticipantRX.FIFoodItem = _presenter.FIFoodItems
                    End If

                    ' set Ppro-id
                    CurrentParticipantRX.PPro_ID = _presenter.GetParticipantProfileID(CurrentParticipantRX)

                    If CurrentParticipantRX.FoodRuleService Is Nothing Then
                        CurrentParticipantRX.FoodRuleService = _presenter.GetFoodRuleService
                    End If

                    ' The pair stays (-1, -1) when the profile has no maximum age in months.
                    ' PPro_ID.Value on the next line needs GetParticipantProfileID to have
                    ' returned a value, because reading Value of an empty Nullable throws
                    ' InvalidOperationException.
                    Dim participantProfileAge As New ValueTuple(Of Integer, Integer)(-1, -1)
                    With _presenter.GetParticipantProfile(CurrentParticipantRX.PPro_ID.Value)
                        If .MaxAgeMoNr.HasValue Then
                            participantProfileAge = _presenter.GetAgeForProfileFallback(.MaxAgeMoNr.Value)
                        End If
                    End With
                    CurrentParticipantRX.AgeForProfileFallback = participantProfileAge

                    ' 11.10 pass profile fallback flag and start and end date 

                    ' _presenter.AllowProrateAll set in code that rests on verify flag
                    Dim bVerify As Boolean = CurrentParticipantRX.VerifyExistingFoodPackage(CurrentParticipant, Alerts, _presenter.ProfileFallbackNeeded, Nothing, Nothing)
                    ' In EBT mode, when an issuance is present, the result of reading the card
                    ' replaces the verify result. Alerts from both calls collect in the same list.
                    If _presenter.EBTMode Then
                        If CurrentParticipantRX.PartEBTIssuance IsNot Nothing Then
                            bVerify = _presenter.ReadBenefitsFromCard(CurrentParticipant, CurrentParticipantRX.PartEBTIssuance, Alerts)
                        End If
                    End If
                    ' CByte throws OverflowException if there are more than 255 alerts.
                    _alertCount = CByte(Alerts.Count)
                    If Alerts.Count = 0 Then
                        _presenter.ClearFoodBenefitsAlerts()
                    End If

                    SetVerifiedIndicators(bVerify)
                    AssignBFLevelDescription(CurrentParticipant, CurrentParticipantRX)

                    ' ResetBindings(False) refreshes the bound values without rereading the
                    ' schema.
                    bsParticipantRX.ResetBindings(False)

                    If Alerts.Count > 0 Then
                        _presenter.ShowFoodBenefitsAlerts(Alerts)
                    End If

                Else
                    ' Failed validation after the sync marks the package unverified without
                    ' running verification.
                    SetVerifiedIndicators(False)
                End If
            Else
                SetVerifiedIndicators(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts only current rows of the grid dataset's first table, so deleted rows are excluded.
    ''' The result is 0 when there is no binding source or dataset. The DataSource must be a DataSet
    ''' for the CType to succeed.
    ''' </summary>
    Private Function FoodRowCount() As Short
        Dim _foodRows As Short = 0
        If bsContent IsNot Nothing Then
            Dim ds As DataSet = CType(bsContent.DataSource, DataSet)
            If ds IsNot Nothing AndAlso ds.Tables(0) IsNot Nothing Then
                _foodRows = CShort(ds.Tables(0).Select(Nothing, Nothing, DataViewRowState.CurrentRows).Length)
            End If
        End If
        Return _foodRows
    End Function

    ''' <summary>
    ''' Sets the contract label to one of three states: contract formula, non-contract formula, or
    ''' empty when the package has no formula. The food rule service is assigned first so that it is
    ''' in place before the formula checks run.
    ''' </summary>
    Private Sub ContractField(ByVal ParticipantRX As ClinicServicesDataModule.Interface.BusinessEntities.cParticipantRX)

        Const ContractText = " (Contract)"
        Const NonContract = " (Non-Contract)"

        If ParticipantRX.FoodRuleService Is Nothing Then
            ParticipantRX.FoodRuleService = _presenter.GetFoodRuleService
        End If

        If ParticipantRX.HasFormula Then
            If ParticipantRX.HasContractFormula Then
                lblContract.Text = ContractText
            Else
                lblContract.Text = NonContract
            End If
        Else
            lblContract.Text = String.Empty
        End If

    End Sub

    ''' <summary>
    ''' Shows "Duplicate" only for a duplicate prescription and clears the label otherwise,
    ''' including when no prescription is given.
    ''' </summary>
    Private Sub DuplicateField(ByVal ParticipantRX As ClinicServicesDataModule.Interface.BusinessEntities.cParticipantRX)

        Const C_Duplicate = "Duplicate"

        If ParticipantRX Is Nothing Then
            lblDuplicate.Text = String.Empty
            Exit Sub
        End If

        If ParticipantRX.DuplicateIn Then
            lblDuplicate.Text = C_Duplicate
        Else
            lblDuplicate.Text = String.Empty ' hide the label if the food is not a duplicate.
        End If
    End Sub

    ''' <summary>
    ''' Finds the prescription's product containers that match the container ID, the prescription ID
    ''' and the odd/even code. One match is returned as is, and no match or an empty list gives
    ''' Nothing. With several matches only the first two are considered: the second is chosen when
    ''' its duplication number equals dupNr, or when it has none and dupNr is 0; otherwise the first
    ''' is chosen. For example, with A (no number) and B (number 1), dupNr 1 picks B and dupNr 0
    ''' picks A.
    ''' </summary>
    Private Function FindParticipantRXProdContainer(ByVal pconid As Guid, ByVal participantRX As ClinicServicesDataModule.Interface.BusinessEntities.cParticipantRX, ByVal dupNr As Long, ByVal oddeven As String) As ClinicServicesDataModule.Interface.BusinessEntities.cParticipantRXProdContainer
        Dim dicParms As New Hashtable
        Dim foundpros As New Infrastructure.Interface.BusinessEntities.ClientList(Of ClinicServicesDataModule.Interface.BusinessEntities.cParticipantRXProdContainer)
        Dim pcon As ClinicServicesDataModule.Interface.BusinessEntities.cParticipantRXProdContainer

        ' find all ParticpantRXProdContainer with same food id
        dicParms.Add("PCon_ID", pconid)
        dicParms.Add("PRx_ID", participantRX.ID)
        dicParms.Add("OddEvenCd", oddeven)
        If participantRX.cParticipantRxProdContainerList.Count > 0 Then
            participantRX.cParticipantRxProdContainerList.FindIntheList(dicParms, foundpros)

            If foundpros IsNot Nothing AndAlso foundpros.Count > 0 Then

                ' set current item
                If foundpros.Count = 1 Then
                    pcon = foundpros(0)
                Else
                    ' if there are duplicate carts, pick the cart that has food or the primary cart (if there are 2)
                    If foundpros(1).ContainerDuplicationNr.HasValue AndAlso foundpros(1).ContainerDuplicationNr.Value = dupNr OrElse
                        (Not foundpros(1).ContainerDuplicationNr.HasValue AndAlso dupNr = 0) Then
                        pcon = foundpros(1)
                    Else
                        pcon = foundpros(0)
                    End If
                End If
            Else
                pcon = Nothing
            End If
        Else
            pcon = Nothing
        End If

        FindParticipantRXProdContainer = pcon
    End Function

    ''' <summary>
    ''' Passes straight through to the presenter, which fills the breastfeeding level description on
    ''' the prescription.
    ''' </summary>
    Private Sub AssignBFLevelDescription(ByVal participant As ClinicServicesDataModule.Interface.BusinessEntities.cParticipant, ByVal participantRx As ClinicServicesDataModule.Interface.BusinessEntities.cParticipantRX)
        _presenter.AssignBFLevelDescription(participant, participantRX)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        ' _currentItem must be set before SetSecurity, because the rights and the documentation
        ' button are based on it.
        _currentItem = CurrentParticipantRX

        SetSecurity()  ' set button state when entering screen

        MyBase.OnShown(e)

        ' Assigned after MyBase.OnShown, so this value is the one left in place once the screen is
        ' shown.
        NavigatorControl.NavigatorAddIsEnabled = _presenter.AddEnabledForParticipantHeader()
    End Sub

    ''' <summary>
    ''' Remembers the prescription that was current when Add was clicked.
    ''' bsParticipantRX_CurrentItemChanged compares against it by reference and skips validation
    ''' until a different item is current.
    ''' </summary>
    Protected Overrides Sub OnAddNewItemClick()
        If CurrentParticipantRX IsNot Nothing Then
            _previousRx = CurrentParticipantRX
        Else
            _previousRx = Nothing
        End If

        MyBase.OnAddNewItemClick()
        _presenter.ClearFoodBenefitsAlerts()
    End Sub

    ''' <summary>
    ''' Enters edit mode and clears the alerts. For a saved package it marks the schema as changed
    ''' when the profile ID is missing, empty or the package was inserted by the system staff ID,
    ''' and then recomputes the profile ID and breastfeeding level. It then syncs the model selector
    ''' and either forces the full size or runs validation.
    ''' </summary>
    Protected Overrides Sub OnEditItemClick()
        MyBase.OnEditItemClick()

        _presenter.ClearFoodBenefitsAlerts()

        _onFIColumn = Nothing

        If Not CurrentParticipantRX.isNew Then
            ' this will happen if a food package was corrupted and the food item assignments were lost
            If Not CurrentParticipantRX.PPro_ID.HasValue OrElse CurrentParticipantRX.PPro_ID.Value = Guid.Empty OrElse CurrentParticipantRX.InsertStfpID.ToString = _systemStaffID Then
                CurrentParticipantRX.isRxSchemaChanged = True
            End If

            CurrentParticipantRX.PPro_ID = _presenter.GetParticipantProfileID(CurrentParticipantRX)
            AssignBFLevelDescription(CurrentParticipant, CurrentParticipantRX)
        End If

        ' set selector to match current package if current package matches selector list - otherwise put blank in selector
        LoadModelFoodPackageSelector(CurrentParticipantRX)
        ' The loop does not exit early, so when several models share the package name, the last
        ' one is selected. _bLoadingSelector is set around the assignment to mark it as a
        ' programmatic change.
        For Each model As FoodRuleController.Interface.BusinessEntities.cModelForProfile In cboModelFoodPackageSelector.Items
            If model.Name = CurrentParticipantRX.Name Then
                _bLoadingSelector = True
                cboModelFoodPackageSelector.SelectedItem = model
                _bLoadingSelector = False
            End If
        Next

        ' A non-full size is switched to full through the radio button, so ValidationUpdate runs
        ' only when the full size is already loaded.
        If _pkgSize <> 3 Then
            'Need to clear all alerts based parameters/pkgSize/...
            rdoFull.Checked = True
        Else
            ValidationUpdate()
        End If

        ' Edit is disabled while editing is in progress, and focus moves to the first input.
        NavigatorControl.NavigatorEditIsEnabled = False
        chkLockPackageUse.Focus()

    End Sub

    ''' <summary>
    ''' Handles a new effective date. The date is copied to EffectiveBegDtAsSaved before the
    ''' presenter adjusts dates, the package is marked unverified, and the presenter is told the new
    ''' start date. If the profile for the new date differs from the stored one, the package
    ''' contents are reset.
    ''' </summary>
    Protected Overrides Sub OnDateEntered(ByVal value As Date)

        MyBase.OnDateEntered(value)

        If CurrentParticipantRX IsNot Nothing Then
            CurrentParticipantRX.EffectiveBegDtAsSaved = CurrentParticipantRX.EffectiveBegDt
        End If
        _presenter.AdjustDates()
        If CurrentParticipantRX Is Nothing Then Exit Sub

        ' The profile ID is worked out for the new date before the presenter is notified, then
        ' compared with the stored PPro_ID.
        Dim pproID As System.Nullable(Of Guid) = _presenter.GetParticipantProfileID(CurrentParticipantRX)

        If CurrentParticipantRX IsNot Nothing Then
            If CurrentParticipantRX.FoodRuleService Is Nothing Then
                CurrentParticipantRX.FoodRuleService = _presenter.GetFoodRuleService
            End If
            SetVerifiedIndicators(False)
            _presenter.DateChanged(CurrentParticipantRX.EffectiveBegDt.Date)
        End If

        ' Any missing ID also forces the reset, so a prescription whose profile is Nothing both
        ' before and after is still cleared. The reset blanks the name, unlocks the package,
        ' rebuilds the food datasets and rebinds the grid.
        If Not pproID.HasValue OrElse Not CurrentParticipantRX.PPro_ID.HasValue OrElse Not pproID.Equals(CurrentParticipantRX.PPro_ID) Then
            CurrentParticipantRX.PPro_ID = pproID
            CurrentParticipantRX.Name = String.Empty
            lblFoodPackagenameData.Text = String.Empty

            CurrentParticipantRX.LockUseofPkgIn = False
            CurrentParticipantRX.CreateRXFoodPackageDataSets(Nothing)

            AssignBFLevelDescription(CType(bsParticipant.Current, ClinicServicesDataModule.Interface.BusinessEntities.cParticipant), CurrentParticipantRX)
            ChangeGridBindingSource()
        End If

        ' remove model food package name

        LoadModelFoodPackageSelector(CurrentParticipantRX)

        bsParticipantRX.ResetBindings(False)

    End Sub

    ''' <summary>
    ''' Asks for confirmation, then removes the current prescription. A saved prescription is also
    ''' added to the participant's deleted list, while a new one is only removed from the binding
    ''' source. The navigator states, alerts and family alerts are then refreshed. Focus moves to
    ''' txtFocus even when the deletion is declined.
    ''' </summary>
    Protected Overrides Function DeleteItem() As Boolean
        Dim bDeleted As Boolean = False
        If bsParticipantRX.Count > 0 AndAlso bsParticipantRX.Current IsNot Nothing Then
            bDeleted = _presenter.ConfirmDeletion("Food Package")
            If bDeleted Then
                ' _currentlyDeleting stays True only while RemoveCurrent runs, and RemoveCurrent
                ' raises the binding source's position and current-item events.
                _currentlyDeleting = True
                Dim participant As ClinicServicesDataModule.Interface.BusinessEntities.cParticipant
                participant = CType(bsParticipant.Current, ClinicServicesDataModule.Interface.BusinessEntities.cParticipant)

                ' put deleted row in deleted list
                If Not CurrentParticipantRX.isNew Then
                    participant.cParticipantRXDeletedList.Add(CurrentParticipantRX)
                End If

                bsParticipantRX.RemoveCurrent()
                _currentItem = CurrentParticipantRX
                _currentlyDeleting = False

                If bsParticipantRX.Count = 0 Then
                    ChangeGridBindingSource()
                End If

                ' AndAlso means CurrentParticipantRX is read only when at least one prescription
                ' is left.
                NavigatorControl.NavigatorDeleteIsEnabled = bsParticipantRX.Count > 0 AndAlso _canDelete AndAlso CurrentParticipantRX.EditableIn
                NavigatorControl.NavigatorEditIsEnabled = bsParticipantRX.Count > 0 And _canEdit AndAlso CurrentParticipantRX.EditableIn AndAlso Not CurrentParticipantRX.DuplicateIn

                ' remove generic/TBD food benefits alerts created by the verify call of the CurrentParticipantRx that was deleted
                _presenter.ClearErrorDisplay()
                _presenter.ClearFoodBenefitsAlerts()

                _presenter.UpdateFamilyAlerts(CSViewModule.Enumerations.FamilyAlertUpdateData.Basic Or
                                CSViewModule.Enumerations.FamilyAlertUpdateData.Food Or
                                CSViewModule.Enumerations.FamilyAlertUpdateData.Warnings)

                SetButtons()
            End If
        End If

        txtFocus.Focus()

        Return bDeleted
    End Function

    ''' <summary>
    ''' First syncs the outgoing full-size item's datasets. It then rebinds for the new participant,
    ''' makes the screen read-only, stores the participant's prescription list as the originals with
    ''' the first entry's three datasets, and makes that first entry _currentItem before
    ''' SetSecurity. The original contents must be in place here because
    ''' bsParticipantRX_PositionChanged indexes into OriginalFoodPackages.
    ''' </summary>
    Private Sub bsParticipant_PositionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bsParticipant.PositionChanged
        If _currentItem IsNot Nothing AndAlso _pkgSize = 3 Then
            _presenter.SyncFoodDatasets(_currentItem)
        End If

        If bsParticipant.Current IsNot Nothing AndAlso _bBindData Then
            If _pkgSize = 3 Then
                ChangeGridBindingSource()
            Else
                ' A non-full size is first reset to full. The grid is rebound directly only when
                ' there is no prescription.
                rdoFull.Checked = True
                If CurrentParticipantRX Is Nothing Then ChangeGridBindingSource()
            End If

            MakeReadOnly(True)

            _isAllowedRXIn = CurrentParticipant.isAllowedRxIn

            _presenter.AllowProrateAll = False
            If CurrentParticipant IsNot Nothing AndAlso CurrentParticipant.cParticipantRXList.Count > 0 Then
                _presenter.OriginalFoodPackages = CurrentParticipant.cParticipantRXList

                _presenter.OriginalFullContents = _presenter.OriginalFoodPackages(0).RxFoodPackage
                _presenter.OriginalTwoThirdsContents = _presenter.OriginalFoodPackages(0).TwoThirdRxFoodPackage
                _presenter.OriginalOneThirdContents = _presenter.OriginalFoodPackages(0).OneThirdRxFoodPackage

                ContractField(CurrentParticipantRX)
                DuplicateField(CurrentParticipantRX)

                _currentItem = CurrentParticipant.cParticipantRXList(0)

                SetSecurity()
            Else
                _presenter.OriginalFoodPackages = Nothing

                _presenter.OriginalFullContents = Nothing
                _presenter.OriginalTwoThirdsContents = Nothing
                _presenter.OriginalOneThirdContents = Nothing

                _currentItem = Nothing

                SetSecurity()
            End If

            NavigatorControl.NavigatorDeleteIsEnabled = bsParticipantRX.Count > 0 AndAlso _canDelete AndAlso CurrentParticipantRX.EditableIn
            NavigatorControl.NavigatorEditIsEnabled = bsParticipantRX.Count > 0 AndAlso _canEdit AndAlso CurrentParticipantRX.EditableIn AndAlso Not CurrentParticipantRX.DuplicateIn

            ' The selector is blanked with Guid.Empty while _bLoadingSelector is set, marking it
            ' as a programmatic change.
            _bLoadingSelector = True
            cboModelFoodPackageSelector.SelectedValue = System.Guid.Empty
            _bLoadingSelector = False
        End If
    End Sub

    Private Sub bsParticipantRX_PositionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bsParticipantRX.PositionChanged
        ' Mono raises PositionChanged while InitializeComponent sets AllowNew, before the presenter is injected.
        If _presenter Is Nothing Then Return
        ' The outgoing item's full-size datasets are synced before _currentItem moves on.
        If _currentItem IsNot Nothing AndAlso _pkgSize = 3 Then
            _presenter.SyncFoodDatasets(_currentItem)
        End If

        ' AllowProrateAll is kept during an add and reset on any other move.
        If Not NavigatorControl.CurrentlyAdding Then
            _presenter.AllowProrateAll = False
        End If

        ' The position indexes the original list. A position past its end, such as position 3 with
        ' 3 originals after an add, or -1 when empty, clears the originals, which AdjustName then
        ' treats as tailored.
        If _presenter.OriginalFoodPackages Is Nothing OrElse bsParticipantRX.Position > _presenter.OriginalFoodPackages.Count - 1 OrElse bsParticipantRX.Position < 0 Then
            _presenter.OriginalFullContents = Nothing
            _presenter.OriginalTwoThirdsContents = Nothing
            _presenter.OriginalOneThirdContents = Nothing
        Else
            _presenter.OriginalFullContents = _presenter.OriginalFoodPackages(bsParticipantRX.Position).RxFoodPackage
            _presenter.OriginalTwoThirdsContents = _presenter.OriginalFoodPackages(bsParticipantRX.Position).TwoThirdRxFoodPackage
            _presenter.OriginalOneThirdContents = _presenter.OriginalFoodPackages(bsParticipantRX.Position).OneThirdRxFoodPackage
        End If

        _currentItem = CurrentParticipantRX

        If CurrentParticipantRX Is Nothing Then
            lblContract.Text = String.Empty
        Else
            ContractField(CurrentParticipantRX)
        End If
        DuplicateField(CurrentParticipantRX)

        SetSecurity()

    End Sub

    ''' <summary>
    ''' Rebinds the grid when the current prescription's dataset for the loaded size is not the one
    ''' bound. It then updates the issuance day and verified labels, and clears the alerts when
    ''' there is no dataset or prescription. Validation runs while editing or once a newly added
    ''' item is current. The family alerts refresh only when the lock checkbox caused the change.
    ''' </summary>
    Private Sub bsParticipantRX_CurrentItemChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bsParticipantRX.CurrentItemChanged
        If _bBindData Then
            If CurrentParticipantRX IsNot Nothing Then
                Dim ds As DataSet = Nothing

                Select Case _pkgSize
                    Case 3
                        ds = CurrentParticipantRX.RxFoodPackage
                    Case 2
                        ds = CurrentParticipantRX.TwoThirdRxFoodPackage
                    Case 1
                        ds = CurrentParticipantRX.OneThirdRxFoodPackage
                End Select

                If ds IsNot Nothing Then
                    ' rebind grid on package size change
                    If Not ds.Equals(CType(bsContent.DataSource, DataSet)) Then
                        ChangeGridBindingSource()
                        ' clear old alerts - the new ones will be displayed for this package when the 
                        ' FoodIssuancesDay field assigns the _currentItem and it triggers the verify 
                        _presenter.ClearFoodBenefitsAlerts()
                    End If

                    lblFoodIssuanceDayData.Text = _presenter.FoodIssuanceDay

                    ' show verified rx label
                    lblFoodPackageStatusUnVerified.Visible = Not CurrentParticipantRX.VerifiedIn
                    lblFoodPackageStatusVerified.Visible = CurrentParticipantRX.VerifiedIn

                    ' this is done for add where the number of households in both reds will throw show alerts as the counts change during the add 
                    ' but the add does not keep showing alerts
                    ' put here also so the verify does not 'readd' the alerts after they have been removed.
                    If CurrentParticipantRX.VerifiedIn And _alertCount = 0 Then
                        _presenter.ClearFoodBenefitsAlerts()
                    End If

                Else
                    _presenter.ClearFoodBenefitsAlerts()
                End If

                If _enableValidate AndAlso Not _readOnly Then ' check validation flag and if screen is readonly
                    ' During an add, validation waits until the current item is no longer the one
                    ' remembered at the Add click. Clearing _previousRx then lets later changes in
                    ' the same add validate as well.
                    If (NavigatorControl.CurrentlyAdding AndAlso (_previousRx Is Nothing OrElse Not Object.ReferenceEquals(_previousRx, CurrentParticipantRX))) OrElse NavigatorControl.CurrentlyEditing Then
                        _previousRx = Nothing
                        ValidationUpdate()
                    End If
                End If

                SetButtons()

                ' _lastControlChanged is cleared at the end of every call, so this family-alert
                ' refresh happens once per change of the lock checkbox.
                If _lastControlChanged = chkLockPackageUse.Name Then
                    _presenter.UpdateFamilyAlerts(CSViewModule.Enumerations.FamilyAlertUpdateData.Basic Or
                                    CSViewModule.Enumerations.FamilyAlertUpdateData.Food Or
                                    CSViewModule.Enumerations.FamilyAlertUpdateData.Warnings)
                End If
            Else
                _presenter.ClearFoodBenefitsAlerts()
            End If
        End If

        _lastControlChanged = Nothing

    End Sub

    ''' <summary>
    ''' Builds the new prescription for the current participant. Its start date is the exclusive
    ''' breastfeeding first food date when that is after today, with a warning; otherwise it is the
    ''' last prescription end date in online delivery mode, or the current time. It also gets a
    ''' profile, a breastfeeding level, an unverified flag and three fresh IDs.
    ''' </summary>
    Private Sub bsParticipantRX_AddingNew(ByVal sender As Object, ByVal e As System.ComponentModel.AddingNewEventArgs) Handles bsParticipantRX.AddingNew
        rdoFull.Checked = True
        Dim participant As ClinicServicesDataModule.Interface.BusinessEntities.cParticipant
        participant = CType(bsParticipant.Current, ClinicServicesDataModule.Interface.BusinessEntities.cParticipant)

        Dim participantRX As ClinicServicesDataModule.Interface.BusinessEntities.cParticipantRX

        participantRX = _presenter.CreateParticipantRX(participant.ID)

        ' set starting date
        Dim firstFoodDate = _presenter.ExclBFFirstAvailableFoodDate(participant, True)

        ' A date of today or earlier, or no date at all, falls through to the delivery-mode rule.
        ' For example, tomorrow's date is used directly.
        If firstFoodDate.HasValue AndAlso firstFoodDate.Value.Date > Today.Date Then
            participantRX.EffectiveBegDt = firstFoodDate.Value
            _presenter.WarnExclBF()
        Else
            ' coming back from tenatively issued subform -- need to set the date to where it left out and not based on last issued rx
            If _presenter.EBTDeliveryMode = "Online" Then
                ' issued rx are not parts of the rx for a new offline rx for after coming back to the offline package
                participantRX.EffectiveBegDt = _presenter.LastRxEndDate()
            Else
                participantRX.EffectiveBegDt = System.DateTimeOffset.Now ' Right now 
            End If
        End If

        ' Copies the start date to EffectiveBegDtAsSaved, as OnDateEntered does for an entered
        ' date.
        participantRX.EffectiveBegDtAsSaved = participantRX.EffectiveBegDt


        participantRX.PPro_ID = _presenter.GetParticipantProfileID(participantRX)
        AssignBFLevelDescription(participant, participantRX)
        participantRX.VerifiedIn = False

        participantRX.SRx_ID = Guid.NewGuid
        participantRX.SRX2_ID = Guid.NewGuid
        participantRX.SRx1_ID = Guid.NewGuid

        ' assign new object and start add
        e.NewObject = participantRX
        ' The object is added and moved to explicitly, so CurrentParticipantRX already refers to
        ' it for the selector load and the defaults that follow.
        bsParticipantRX.Add(e.NewObject)
        bsParticipantRX.MoveLast()

        LoadModelFoodPackageSelector(CurrentParticipantRX)

        SetDefaultForNewRecord(CurrentParticipantRX)
        _presenter.UpdateFamilyAlerts(CSViewModule.Enumerations.FamilyAlertUpdateData.Basic Or
                        CSViewModule.Enumerations.FamilyAlertUpdateData.Food Or
                        CSViewModule.Enumerations.FamilyAlertUpdateData.Warnings)

        chkLockPackageUse.Focus()  ' make sure focus is set on add to screen

    End Sub

End Class
