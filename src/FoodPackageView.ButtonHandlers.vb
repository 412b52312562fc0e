' Handles the button, checkbox, radio and navigator events for the food package screen of a
' participant prescription, working on the food-item grid bound through bsContent. The radio
' buttons set the package size in _pkgSize (3 full, 2 two-thirds, 1 one-third). That size decides
' which of the prescription's three food package datasets the grid shows, and which one a removed
' food-item column is written back to. Most edits end in presenter validation: ForceValidation
' checks the current row, while AllRowsPkgValidation walks every row and stops at the first
' invalid one. Both push the result into the navigation controls, with _enableValidate held False
' while that enabling is set.
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.ClinicServicesDataModule
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.Infrastructure.Interface

Imports TALMEBEX.Infrastructure.Control
Imports System.ComponentModel
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Validation
Imports TALMEBEX.Infrastructure.Layout

Partial Public Class FoodPackageView
    Inherits BaseClass_ParticipantHeader_Navigator_Form
    Implements IFoodPackageView

#Region "Member Variables"

    '"Lock package" feature
#End Region

#Region "Controls"

#End Region

#Region "Clinical Services Form Methods"

    ''' <summary>
    ''' Removes the food-item column the user is on and renumbers the later F columns so names stay
    ''' contiguous from F1, in both the bound DataTable and the grid. It works on a copy of the
    ''' bound dataset with the binding detached, then rebinds the copy and stores it back on the
    ''' prescription.
    ''' </summary>
    Private Sub btnRemoveFI_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemoveFI.Click
        Dim patchDS As DataSet = CType(bsContent.DataSource, DataSet).Copy()
        bsContent.DataSource = Nothing
        Dim patchDT As DataTable = patchDS.Tables("FoodItems")

        ' Column names are "F" plus a number, so dropping the first character gives the one-based
        ' position, e.g. "F3" gives 3.
        Dim oneBasedIdx As Integer = Convert.ToInt16(grdFoodPackage.Columns(_onFIColumn.Index).Name.Substring(1, grdFoodPackage.Columns(_onFIColumn.Index).Name.Length - 1))
        Dim totalExpr As String = "0"
        Dim idx As Integer = 1
        ' The Total column's expression refers to the F columns; resetting it to a constant first
        ' frees them so they can be removed or renamed.
        patchDT.Columns("Total").Expression = "0"
        ' Rebuilds the sum while walking F1..Fn. Example: with F1 to F4 and F2 removed, F3 becomes
        ' F2 and F4 becomes F3, so totalExpr ends as "ISNULL(F1, 0) + ISNULL(F2, 0) + ISNULL(F3,
        ' 0)". If the only column is removed, it stays "0".
        While idx < _FIColumnMap.Count + 1
            Select Case idx
                Case Is < oneBasedIdx
                    If totalExpr.Equals("0") Then
                        totalExpr = "ISNULL(F" & idx.ToString & ", 0)"
                    Else
                        totalExpr &= " + ISNULL(F" & idx.ToString & ", 0)"
                    End If
                Case oneBasedIdx
                    patchDT.Columns.Remove("F" & idx.ToString)
                Case Is > oneBasedIdx
                    patchDT.Columns("F" & idx.ToString).ColumnName = "F" & (idx - 1).ToString
                    If totalExpr.Equals("0") Then
                        totalExpr = "ISNULL(F" & (idx - 1).ToString & ", 0)"
                    Else
                        totalExpr &= " + ISNULL(F" & (idx - 1).ToString & ", 0)"
                    End If
            End Select
            idx += 1
        End While
        patchDT.Columns("Total").Expression = totalExpr

        Dim removedCol As DataGridViewTextBoxColumn = CType(_FIColumnMap("F" & oneBasedIdx.ToString), DataGridViewTextBoxColumn)
        grdFoodPackage.Columns.Remove(removedCol)
        _onFIColumn = Nothing

        ' The count is taken before the loop because the map shrinks by one when the removed key
        ' is dropped, while each later remove-then-add keeps it level.
        Dim totalFIs As Integer = _FIColumnMap.Count + 1
        idx = 1
        ' Re-keying runs in ascending order, so the key F(idx-1) has already been taken out before
        ' it is added again. It is freed either as the removed column or by the previous
        ' iteration.
        Do While idx < totalFIs
            If idx = oneBasedIdx Then
                _FIColumnMap.Remove("F" & idx.ToString)
            End If
            If idx > oneBasedIdx Then
                Dim col As DataGridViewTextBoxColumn = CType(_FIColumnMap("F" & idx.ToString), DataGridViewTextBoxColumn)
                _FIColumnMap.Remove("F" & idx.ToString)
                col.DataPropertyName = "F" & (idx - 1).ToString
                col.HeaderText = "FI" & (idx - 1).ToString
                col.Name = "F" & (idx - 1).ToString
                _FIColumnMap.Add("F" & (idx - 1).ToString, col)
            End If
            idx += 1
        Loop

        bsContent.DataSource = patchDS
        bsContent.DataMember = "FoodItems"

        ' Restores the row being edited only when that index still exists in the grid.
        If grdFoodPackage.RowEditing <> -1 AndAlso grdFoodPackage.RowEditing < grdFoodPackage.Rows.Count Then
            bsContent.Position = grdFoodPackage.RowEditing
        End If
        SetButtons()

        ' Writes the patched dataset back to the package matching the displayed size. For the full
        ' package without proration, all three packages are set to the same dataset instance.
        Select Case _pkgSize
            Case 3
                CurrentParticipantRX.RxFoodPackage = patchDS
                If _presenter.AllowProration.TrimEnd = "NO" Then
                    CurrentParticipantRX.TwoThirdRxFoodPackage = patchDS
                    CurrentParticipantRX.OneThirdRxFoodPackage = patchDS
                End If
            Case 2
                CurrentParticipantRX.TwoThirdRxFoodPackage = patchDS
            Case 1
                CurrentParticipantRX.OneThirdRxFoodPackage = patchDS
        End Select

        ' Marks schema and data as changed and clears the all-rows flag so the package must be
        ' validated again.
        CurrentParticipantRX.isRxSchemaChanged = True
        CurrentParticipantRX.DataSetChanged = True
        _presenter.AllRowsPkgValid = False
        ForceValidation()
    End Sub

#End Region

#Region "UI - Non-specific  Methods"
    ''' <summary>
    ''' Validates the current food item and mirrors the presenter's results into the grid row state
    ''' and both navigators' enabling, then refreshes the name and buttons.
    ''' </summary>
    Private Sub ForceValidation()
        _presenter.Validate(CurrentParticipantRX, CurrentFoodItem, True)
        grdFoodPackage.RowValid = _presenter.ChildValid
        ' Handlers that test _enableValidate, such as the self-reported checkbox handler, do
        ' nothing while it is False.
        Me._enableValidate = False
        NavigatorControl.EnableNavigation = _presenter.ScreenValid
        bngPrimary.EnableNavigation = _presenter.ScreenValid
        Me._enableValidate = True

        AdjustName(CurrentParticipantRX)
        SetButtons()
    End Sub
    ''' <summary>
    ''' Validates every row in bsContent in order and stops at the first whose child validation
    ''' fails. It moves the grid to that row and sets navigation from the screen result. With no
    ''' rows the loop does not run and AllRowsPkgValid stays True.
    ''' </summary>
    Private Sub AllRowsPkgValidation()
        If _bStopEventLoop Then Exit Sub
        ''Lock package' completion!
        'This loop adds items to the food package dataset---pulled out of the Validate() called in ValidationUpdate()
        Dim bFirstCall As Boolean = True
        _presenter.AllRowsPkgValid = True
        For idx As Integer = 0 To bsContent.Count - 1
            If idx <= 0 Then
                ' Row 0 is validated as a first call; bFirstCall turns False for the later rows
                ' only when the screen is valid after row 0.
                _presenter.Validate(CurrentParticipantRX, CType(bsContent.Item(idx), DataRowView), bFirstCall)
                If _presenter.ScreenValid Then bFirstCall = False
            Else
                _presenter.Validate(CurrentParticipantRX, CType(bsContent.Item(idx), DataRowView), bFirstCall)
            End If

            If Not _presenter.ChildValid Then
                grdFoodPackage.FirstDisplayedScrollingRowIndex = idx
                grdFoodPackage.Refresh()
                grdFoodPackage.CurrentCell = grdFoodPackage.Rows(idx).Cells(0)
                grdFoodPackage.Rows(idx).Selected = True
                grdFoodPackage.RowValid = False
                _presenter.AllRowsPkgValid = False
                Me._enableValidate = False
                NavigatorControl.EnableNavigation = _presenter.ScreenValid
                bngPrimary.EnableNavigation = _presenter.ScreenValid
                Me._enableValidate = True
                ' Verified indicators are cleared only when the package as a whole is invalid, not
                ' for a failure limited to the row.
                If Not _presenter.PackageValid Then
                    SetVerifiedIndicators(False)
                End If

                SetButtons()
                Exit For
            End If
        Next
    End Sub
#End Region

#Region "Button Handlers"

    Private Sub btnVerify_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnVerify.Click
        VerifyFoodPackage()
    End Sub

    ''' <summary>
    ''' Documentation is editable only while validation is enabled. Only then is the document list
    ''' refreshed and the screen revalidated after the popup.
    ''' </summary>
    Private Sub btnDocumentation_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDocumentation.Click
        Dim bEditable As Boolean = False
        If Not _enableValidate Then
            bEditable = False
        Else
            bEditable = True
        End If
        If CurrentParticipantRX IsNot Nothing Then
            _presenter.CurrentParticipantRX(CurrentParticipantRX)
            _presenter.DocumentPopup(bEditable)

            If bEditable Then
                UpdateDocumentIDList()
                ' Passing Nothing as the food item validates the prescription without a current
                ' row.
                _presenter.Validate(CurrentParticipantRX, Nothing, True)
                NavigatorControl.EnableNavigation = _presenter.ScreenValid
                bngPrimary.EnableNavigation = _presenter.ScreenValid

                grpView.Enabled = _presenter.PackageValid
            End If
        End If

    End Sub

#End Region

#Region "Copy"

    ''' <summary>
    ''' Creates a new prescription from the current one: a clone with a new ID, a start date of now,
    ''' no end date and not verified, holding its own copies of the three food package datasets. It
    ''' is appended to bsParticipantRX, moved to, shown as the full package, and then validated.
    ''' </summary>
    Private Sub btnCopy_Click(sender As Object, e As EventArgs) Handles btnCopy.Click
        Dim copyRX As New cParticipantRX

        _previousRx = CurrentParticipantRX
        copyRX = CurrentParticipantRX.CloneMe
        If copyRX IsNot Nothing Then
            copyRX.ID = Guid.NewGuid
            copyRX.EffectiveBegDt = DateTimeOffset.Now
            With copyRX
                .ShortDate = copyRX.EffectiveBegDt.Date
                .InsertDt = Date.UtcNow
                ' set the default value for editableIN property since the client is entering a new rx.
                .EditableIn = True
                .EffectiveEndDt = Nothing ' new rx, set the end date to nothing.

                ' Copy() gives the new prescription datasets separate from the original's, so grid
                ' edits on the copy do not change the source prescription.
                .RxFoodPackage = CurrentParticipantRX.RxFoodPackage.Copy()
                .TwoThirdRxFoodPackage = CurrentParticipantRX.TwoThirdRxFoodPackage.Copy()
                .OneThirdRxFoodPackage = CurrentParticipantRX.OneThirdRxFoodPackage.Copy()

                ' clear child objects except RXProdContainer Medical Document.  
                .cMedicalDocumentationList.Clear()
                .cMedicalDocumentationDeletedList.Clear()

                .cParticipantRxProdContainerList.Clear()
                .cParticipantRxProdContainerDeletedList.Clear()


                ' After the lists are emptied, the presenter brings the container medical
                ' documents over from the original.
                _presenter.CopyRXProdContainerMedDoc(copyRX, CurrentParticipantRX)

                ' Binding is suspended and the grid source detached while the new prescription is
                ' added and moved to. Binding resumes once bsContent points at the current full
                ' package.
                bsContent.SuspendBinding()
                bsContent.DataSource = Nothing
                bsContent.DataMember = "FoodItems"
                copyRX.PPro_ID = _presenter.GetParticipantProfileID(copyRX)

                'Assign the default description.
                AssignBFLevelDescription(MyBase.CurrentParticipant, copyRX)

                copyRX.VerifiedIn = False
                bsParticipantRX.Add(copyRX)
                'Set the current rx to be the one is copied/added
                bsParticipantRX.MoveLast()
                ' Setting the full option can raise rdoFull_CheckedChanged, which sets _pkgSize to
                ' 3 when _bBindData is True.
                rdoFull.Checked = True
                bsContent.DataSource = CurrentParticipantRX.RxFoodPackage
                UpdateDocumentIDList()
                bsContent.ResumeBinding()
                grdFoodPackage.RowValid = True
                CurrentParticipantRX.DataSetChanged = True
                'Set up the grid for the new screen.
                Dim FoodItems As DataTable = CType(bsContent.DataSource, DataSet).Tables("FoodItems")
                SetUpGrid(FoodItems)

                NavigatorControl.CurrentlyEditing = True

                'Load the model selector.
                LoadModelFoodPackageSelector(copyRX)
                For Each model As cModelForProfile In cboModelFoodPackageSelector.Items
                    If model.Name = copyRX.Name Then
                        ' _bLoadingSelector is raised around the assignment so the selection is
                        ' flagged as set by code while the model with the matching name is chosen.
                        _bLoadingSelector = True
                        cboModelFoodPackageSelector.SelectedItem = model
                        _bLoadingSelector = False
                    End If
                Next
                'Now get the validation into a good state
                AllRowsPkgValidation()
                ' Read-only is lifted and validation enabled in both cases; the package is updated
                ' and verified only when every row passed.
                If _presenter.AllRowsPkgValid Then
                    _enableValidate = True
                    MakeReadOnly(False)
                    ValidationUpdate()
                    VerifyFoodPackage()
                End If
                _enableValidate = True
                MakeReadOnly(False)
            End With
        End If
    End Sub

#End Region

#Region "Lock Package"
    Private Sub chkLockPackageUse_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkLockPackageUse.CheckedChanged
        'Save this so the ValidationUpdate routine will route control to the right place.
        _lastControlChanged = chkLockPackageUse.Name
    End Sub
#End Region

#Region "Family Alerts"
    ''' <summary>
    ''' Family alerts for the eligibility start date are refreshed only while _bBindData is True.
    ''' </summary>
    Private Sub baseNavigatorUserControl_DateEntered(ByVal sender As Object, ByVal e As EventArgs(Of Date)) Handles baseNavigatorUserControl.DateEntered
        If _bBindData Then
            _presenter.UpdateFamilyAlerts(CSViewModule.Enumerations.FamilyAlertUpdateData.EligibilityStartDate)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Reacts only with a prescription loaded, validation enabled and the screen editable. Checking
    ''' the box makes lblDetails required, and unchecking it clears that.
    ''' </summary>
    Private Sub chkSelfReported_CheckStateChanged(sender As Object, e As EventArgs) Handles chkSelfReported.CheckStateChanged
        If Me.CurrentParticipantRX IsNot Nothing AndAlso Me._enableValidate AndAlso Not _readOnly Then
            extBase.SetRequired(Me.lblDetails, Me.chkSelfReported.Checked)
            ValidationUpdate()
        End If
    End Sub

    ''' <summary>
    ''' CheckedChanged also fires when an option is unchecked, so each option handler acts only when
    ''' its option becomes checked. The full package is rebound without syncing the datasets.
    ''' </summary>
    Private Sub rdoFull_CheckedChanged(sender As Object, e As EventArgs) Handles rdoFull.CheckedChanged
        If _bBindData AndAlso rdoFull.Checked Then
            'Make the change in display pkgsize
            _pkgSize = 3
            If CurrentParticipantRX IsNot Nothing Then
                _onFIColumn = Nothing
                'Rebind to the new pkgsize data
                ChangeGridBindingSource()
                SetPkgFieldsEnabling()
                ValidationUpdate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks the presenter to sync the food datasets before rebinding. _onFIColumn is cleared
    ''' because it points at a column of the previous binding, which the remove handler relies on.
    ''' </summary>
    Private Sub rdoTwoThirds_CheckedChanged(sender As Object, e As EventArgs) Handles rdoTwoThirds.CheckedChanged
        If _bBindData AndAlso rdoTwoThirds.Checked Then
            'Make the change in display pkgsize
            _pkgSize = 2
            If CurrentParticipantRX IsNot Nothing Then
                _presenter.SyncFoodDatasets(CurrentParticipantRX)
                _onFIColumn = Nothing
                'Rebind to the new pkgsize data
                ChangeGridBindingSource()
                SetPkgFieldsEnabling()
                ValidationUpdate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same steps as the two-thirds option, using _pkgSize 1 for the one-third package.
    ''' </summary>
    Private Sub rdoOneThird_CheckedChanged(sender As Object, e As EventArgs) Handles rdoOneThird.CheckedChanged
        If _bBindData AndAlso rdoOneThird.Checked Then
            'Make the change in display pkgsize
            _pkgSize = 1
            If CurrentParticipantRX IsNot Nothing Then
                _presenter.SyncFoodDatasets(CurrentParticipantRX)
                _onFIColumn = Nothing
                'Rebind to the new pkgsize data
                ChangeGridBindingSource()
                SetPkgFieldsEnabling()
                ValidationUpdate()
            End If
        End If
    End Sub

End Class
