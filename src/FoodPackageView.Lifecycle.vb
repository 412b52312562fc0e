' This part of the food package view wires in its presenter, loads the form and binds the grid to
' a participant's prescription food package. OnLoad asks the presenter whether data exists, then
' either readies the screen or locks it read-only. BindData chains the prescription source to the
' participant source and points the content source at the full, two-thirds or one-third dataset
' chosen by the package size. IsRxDatasetChanged runs after binding: it drops broken prorated
' packages, accepts pending edits and passes each flagged editable prescription to the presenter.
' The _bBindData flag is False while BindData runs and gates the prorated check.
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.Infrastructure.Layout
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports Microsoft.Practices.CompositeUI.SmartParts
Imports System.ComponentModel
Imports Microsoft.Practices.ObjectBuilder
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class FoodPackageView
    Inherits TALMEBEX.ClinicServicesDataModule.BaseClass_ParticipantHeader_Navigator_Form
    Implements IFoodPackageView

#Region " Controls "

#End Region

#Region " Constants "

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' Cleared at the start of BindData and set at its end, so IsRxDatasetChanged checks prorated
    ''' packages only after a complete bind.
    ''' </summary>
    Private _bBindData As Boolean = False
    Private _readOnly As Boolean = True
    Private _FIColumnMap As New Hashtable
    Private _bLoadingSelector As Boolean = False
    Private _bLoadingGrid As Boolean = False
    Private _bStopEventLoop As Boolean = False
    Private _currentlyDeleting As Boolean = False
    Private _alertCount As Byte = 0
    ''' <summary>
    ''' BindData reads 3 as the full package, 2 as two-thirds and 1 as one-third; any other value
    ''' leaves the content data source unchanged.
    ''' </summary>
    Private _pkgSize As Byte = 3
    Private _rowCountChanged As Boolean = False

    ''' <summary>
    ''' Exposed through NewRowTracker, whose setter replaces the whole table rather than copying
    ''' entries.
    ''' </summary>
    Dim _newRowTracker As New Hashtable
    Private _decimalTypeTracker As New SortedList(Of Guid, String)

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' ObjectBuilder creates a new presenter for this attribute and injects it through this setter.
    ''' </summary>
    <Microsoft.Practices.ObjectBuilder.CreateNew()> _
    Public WriteOnly Property Presenter() As FoodPackageViewPresenter
        Set(ByVal value As FoodPackageViewPresenter)
            _presenter = value
            ' Gives the presenter the back-reference it uses to call into this view.
            _presenter.View = Me
        End Set
    End Property

    Private ReadOnly Property CurrentParticipantRX() As cParticipantRX Implements IFoodPackageView.CurrentParticipantRX
        Get
            Dim rtnVal As cParticipantRX = Nothing
            ' With an empty list, Position is -1, so this returns Nothing; TryCast also yields
            ' Nothing when the item is not a cParticipantRX.
            If Not bsParticipantRX Is Nothing Then
                ' Read by index: Mono's Current throws while Position is -1 with items listed.
                If bsParticipantRX.Position >= 0 AndAlso bsParticipantRX.Position < bsParticipantRX.Count Then
                    rtnVal = TryCast(bsParticipantRX(bsParticipantRX.Position), cParticipantRX)
                End If
            End If
            Return rtnVal
        End Get
    End Property

    Private Property PackageSize() As Byte Implements IFoodPackageView.PackageSize
        Get
            Return _pkgSize
        End Get
        Set(ByVal value As Byte)
            _pkgSize = value
        End Set
    End Property

    Private Property RowCountChanged() As Boolean Implements IFoodPackageView.RowCountChanged
        Set(ByVal value As Boolean)
            _rowCountChanged = value
        End Set
        Get
            Return _rowCountChanged
        End Get
    End Property

    Private ReadOnly Property CurrentFoodItem() As DataRowView Implements IFoodPackageView.CurrentFoodItem
        Get
            Dim rtn As DataRowView = Nothing
            ' Only a negative position is guarded; otherwise the current item is returned as a
            ' DataRowView.
            If bsContent.Position >= 0 Then
                rtn = bsContent.Current
            End If
            Return rtn
        End Get
    End Property

    Private Overloads ReadOnly Property CurrentParticipantRXProdContainer(ByVal pconid As Guid, ByVal dupNr As Int64, ByVal oddEven As String) As cParticipantRXProdContainer
        Get
            ' Searches within the current prescription, which is Nothing when no prescription is
            ' selected.
            Return Me.FindParticipantRXProdContainer(pconid, Me.CurrentParticipantRX(), dupNr, oddEven)
        End Get
    End Property

    Private Property NewRowTracker() As Hashtable Implements IFoodPackageView.NewRowTracker
        Get
            Return _newRowTracker
        End Get
        Set(ByVal value As Hashtable)
            _newRowTracker = value
        End Set
    End Property

#End Region

#Region " Public Methods "

    Public Sub New()
        ' Clearing TopLevel lets the form be hosted inside another container rather than opened as
        ' its own window.
        Me.TopLevel = False
        InitializeComponent()
        grdFoodPackage.SetGridStyle()
        ' The grid gets no add or remove row buttons of its own.
        grdFoodPackage.AddRowButton = Nothing
        grdFoodPackage.RemoveRowButton = Nothing
        ' Links the primary navigator to the base navigator control so they move together.
        Me.bngPrimary.MychildNavigator = Me.baseNavigatorUserControl
    End Sub

#End Region

#Region " Property Overrides "

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' CallBaseOnLoad, the EBT settings and the header text apply only when the presenter
        ' reports data.
        If _presenter.IsDataAvailable() Then
            _presenter.OnViewReady()
            MyBase.CallBaseOnLoad(e)
            ' In EBT mode, the add and remove buttons are hidden and the EBT help topic is chosen.
            ' Otherwise, the FI help topic is used.
            btnAddFI.Visible = Not _presenter.EBTMode
            btnRemoveFI.Visible = Not _presenter.EBTMode
            If _presenter.EBTMode Then
                hpHelp.SetHelpKeyword(Me, "/Clinic_Services_Panels/Clinic_Services_Foods_Panels/Food_Package_Panel_(EBT).htm")
            Else
                hpHelp.SetHelpKeyword(Me, "/Clinic_Services_Panels/Clinic_Services_Foods_Panels/Food_Package_Panel_(FI).htm")
            End If
            MyBase.HeaderText = "Food Package"
        Else
            ' With no data, navigation is disabled, the form is forced read-only and the buttons
            ' are refreshed to match.
            NavigatorControl.Enabled = False
            MakeReadOnly(True)
            SetButtons()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Scans each column whose name starts with "F" and sums the positive amounts over rows that
    ''' are not deleted. If any such column has no positive amount, the prorated dataset counts as
    ''' broken. It is then discarded and the prescription is flagged for reparsing.
    ''' </summary>
    Private Sub CheckProratedPackages(ByVal theDataset As DataSet, ByVal fullPackageDataset As DataSet, ByVal oneThirdOrTwoThird As Integer)

        Dim regenerateProrated As Boolean = False
        If Not theDataset Is Nothing Then
            For Each col As DataColumn In theDataset.Tables(0).Columns
                ' Columns not starting with "F" are skipped entirely and never mark the dataset
                ' broken.
                If col.ColumnName.Substring(0, 1) = "F" Then
                    Dim rowIndex As Integer = 0
                    Dim rowCount As Integer = 0
                    Dim packageTotal As Decimal = Decimal.Zero
                    While rowIndex < theDataset.Tables(0).Rows.Count
                        If theDataset.Tables(0).Rows(rowIndex).RowState <> DataRowState.Deleted Then
                            If Not DBNull.Value.Equals(theDataset.Tables(0).Rows(rowIndex).Item(col.ColumnName)) Then

                                Dim amount As Decimal = theDataset.Tables(0).Rows(rowIndex).Item(col.ColumnName)

                                ' Zero and negative amounts are ignored. For example, values 0,
                                ' DBNull and -2 leave packageTotal at 0 and rowCount at 0, which
                                ' triggers regeneration.
                                If amount > Decimal.Zero Then
                                    packageTotal = packageTotal + amount
                                    rowCount = rowCount + 1
                                End If
                            End If
                        End If
                        rowIndex = rowIndex + 1
                    End While
                    If packageTotal = Decimal.Zero OrElse rowCount = 0 Then
                        regenerateProrated = True
                        Exit For 'we have determined the dataset is broken
                    End If
                End If

            Next
        End If

        ' A missing prorated dataset is treated the same as a broken one. Only values 1 and 2
        ' clear a package, but both flags are set for any value that reaches this point.
        If regenerateProrated OrElse theDataset Is Nothing Then
            Select Case oneThirdOrTwoThird
                Case 1 'one third
                    CurrentParticipantRX.OneThirdRxFoodPackage = Nothing

                Case 2 ' two thirds
                    CurrentParticipantRX.TwoThirdRxFoodPackage = Nothing
            End Select
            ' These flags make the prescription count as changed, so IsRxDatasetChanged hands it
            ' to ParseRxDataset.
            CurrentParticipantRX.isRxSchemaChanged = True
            CurrentParticipantRX.DataSetChanged = True
        End If

    End Sub

    ''' <summary>
    ''' The prorated check runs only once BindData has finished and only when proration is "NO"
    ''' (trailing blanks ignored). Every prescription is parsed when flagged, not just the current
    ''' one. Returns True when a flagged prescription was parsed.
    ''' </summary>
    Public Function IsRxDatasetChanged() As Boolean Implements IFoodPackageView.IsRxDatasetChanged

        ' When BenefitFamily is Nothing, nothing runs and the function returns its default of
        ' False.
        If Not _presenter.BenefitFamily Is Nothing Then
            If Not CurrentParticipantRX Is Nothing Then
                If CurrentParticipantRX.EditableIn = True Then
                    If _bBindData AndAlso _enableValidate Then
                        If _presenter.AllowProration.TrimEnd() = "NO" Then
                            ' The two-thirds package is checked before the one-third package, and
                            ' both checks apply only to the current prescription.
                            CheckProratedPackages(CurrentParticipantRX.TwoThirdRxFoodPackage, CurrentParticipantRX.RxFoodPackage, 2)
                            CheckProratedPackages(CurrentParticipantRX.OneThirdRxFoodPackage, CurrentParticipantRX.RxFoodPackage, 1)
                        End If
                    End If
                End If
            End If

            For Each participant As cParticipant In _presenter.BenefitFamily.CurrentParticipants
                For Each pRx As cParticipantRX In participant.cParticipantRXList
                    ' AcceptChanges commits pending row edits for every prescription, editable or
                    ' not, before any parsing.
                    If pRx.RxFoodPackage.HasChanges Then pRx.RxFoodPackage.AcceptChanges()
                    If Not pRx.TwoThirdRxFoodPackage Is Nothing AndAlso pRx.TwoThirdRxFoodPackage.HasChanges Then pRx.TwoThirdRxFoodPackage.AcceptChanges()
                    If Not pRx.OneThirdRxFoodPackage Is Nothing AndAlso pRx.OneThirdRxFoodPackage.HasChanges Then pRx.OneThirdRxFoodPackage.AcceptChanges()
                    If pRx.EditableIn Then
                        If pRx.DataSetChanged OrElse pRx.isRxSchemaChanged Then
                            Dim originalRxName As String = String.Empty
                            ' The check is case-insensitive. A name such as "Tailored Infant"
                            ' leaves originalRxName empty, while any other name is passed through
                            ' unchanged.
                            If Not pRx.Name.ToLower.Contains("tailored") AndAlso Not pRx.Name.ToLower.Contains("changed") Then
                                originalRxName = pRx.Name
                            End If
                            _presenter.ParseRxDataset(pRx, pRx.RxFoodPackage, originalRxName, False)
                            IsRxDatasetChanged = True
                            ' Only the schema flag is reset here; DataSetChanged is left as it
                            ' was.
                            If pRx.isRxSchemaChanged Then
                                pRx.isRxSchemaChanged = False
                            End If
                        End If
                    End If
                Next
            Next
        End If
    End Function

    Public Sub BindData() Implements IFoodPackageView.BindData
        ' Because this is cleared first, an IsRxDatasetChanged call fired while binding is in
        ' progress skips the prorated check.
        _bBindData = False
        NavigatorControl.ResetCurrent()
        BindComboBoxes()

        If bsParticipant.Count > 0 Then
            _isAllowedRXIn = CurrentParticipant.isAllowedRxIn
            ' DataSource first: Mono refuses the DataMember while the designer's Type source is set.
            bsParticipantRX.DataSource = bsParticipant
            ' The prescription source now follows the participant source and lists the current
            ' participant's cParticipantRXList.
            bsParticipantRX.DataMember = "cParticipantRXList"
            ' The Count > 0 test short-circuits, so CurrentParticipantRX is read only when the
            ' list has items. Delete needs an editable prescription, and edit also needs one that
            ' is not a duplicate.
            NavigatorControl.NavigatorDeleteIsEnabled = (bsParticipantRX.Count > 0 AndAlso _canDelete AndAlso CurrentParticipantRX.EditableIn)
            NavigatorControl.NavigatorEditIsEnabled = (bsParticipantRX.Count > 0 AndAlso _canEdit AndAlso CurrentParticipantRX.EditableIn AndAlso Not CurrentParticipantRX.DuplicateIn)
            ' The original snapshots are cleared first and refilled below only when the current
            ' participant has prescriptions.
            _presenter.OriginalFoodPackages = Nothing
            _presenter.OriginalFullContents = Nothing
            _presenter.OriginalTwoThirdsContents = Nothing
            _presenter.OriginalOneThirdContents = Nothing

            If Not CurrentParticipantRX Is Nothing Then
                bsContent.AllowNew = True
                bsContent.DataMember = "FoodItems"
                ' Picks the dataset by package size. For example, _pkgSize 2 binds the grid to the
                ' two-thirds package of the current prescription.
                Select Case _pkgSize
                    Case 3 ' full package
                        bsContent.DataSource = CurrentParticipantRX.RxFoodPackage
                    Case 2 ' two thirds
                        bsContent.DataSource = CurrentParticipantRX.TwoThirdRxFoodPackage
                    Case 1 ' one third
                        bsContent.DataSource = CurrentParticipantRX.OneThirdRxFoodPackage
                End Select

                lblFoodIssuanceDayData.Text = _presenter.FoodIssuanceDay

                Dim dstbl As DataTable
                ' The FoodItems table of the bound dataset drives SetUpGrid's column layout.
                dstbl = CType(bsContent.DataSource, DataSet).Tables("FoodItems")
                SetUpGrid(dstbl)

                If CurrentParticipant.cParticipantRXList.Count > 0 Then
                    _presenter.OriginalFoodPackages = CurrentParticipant.cParticipantRXList
                    ' The originals come from the first prescription in the list, which is not
                    ' necessarily the one currently selected.
                    _presenter.OriginalFullContents = _presenter.OriginalFoodPackages(0).RxFoodPackage
                    _presenter.OriginalTwoThirdsContents = _presenter.OriginalFoodPackages(0).TwoThirdRxFoodPackage
                    _presenter.OriginalOneThirdContents = _presenter.OriginalFoodPackages(0).OneThirdRxFoodPackage

                    'check if relevant corresponding food package documents expired
                    'NOTE: this method requires the _presenter.OriginalFoodPackages list to be populated
                    UpdateDocumentIDList()
                End If

                ContractField(CurrentParticipantRX)
                DuplicateField(CurrentParticipantRX)
            Else 'The current participant rx is null, so we need to change the binding source 
                'of the grid to remove items from the grid; don't want a red x in every row.
                ChangeGridBindingSource()
            End If

            ' The navigator shows ShortDate but uses EffectiveBegDt as each entry's value.
            NavigatorControl.DisplayMember = "ShortDate"
            NavigatorControl.ValueMember = "EffectiveBegDt"
            Me.bngPrimary.EnableNavigation = True
            NavigatorControl.EnableNavigation = True
            NavigatorControl.UseDateTimeOffset = True
        Else
            ' With no participants, navigation and delete are turned off.
            Me.bngPrimary.EnableNavigation = False
            NavigatorControl.EnableNavigation = False
            NavigatorControl.NavigatorDeleteIsEnabled = False
        End If

        ' Every bind ends read-only, whichever branch ran.
        MakeReadOnly(True)

        'bind the WIC Formula Level label with the applicable level on the list...this should not alter the binding current position
        Me.lblWICFormulaLevel.DataBindings("Text").ReadValue()
        ' the package's creator and last updater, which a save records
        Me.lblCreatedUserName.DataBindings("Text").ReadValue()
        ' ReadValue refreshes each label from its binding without moving the binding position.
        Me.lblUpdatedUserName.DataBindings("Text").ReadValue()

        'reset the current row back to the first row
        If bsParticipant.Count > 0 Then
            ' ResetCurrentItem raises a change for the current participant so that bound controls
            ' repaint.
            bsParticipant.ResetCurrentItem()
        End If

        ' Set only after every step above has finished.
        _bBindData = True

    End Sub

    Private Sub PrepareToClose() Implements IFoodPackageView.PrepareToClose

        If Not bsParticipantRX Is Nothing Then
            ' Change notifications are silenced before the field is released, so handlers stop
            ' reacting to this source during close.
            bsParticipantRX.RaiseListChangedEvents = False
            bsParticipantRX = Nothing
        End If

    End Sub

End Class
