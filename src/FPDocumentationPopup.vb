' Implements a popup that lets a user browse, add, edit and delete food package documentation
' records for a participant's prescription, and import a record from the HIE service. OnLoad sets
' up the navigator and the Import button, then calls the presenter's OnViewReady. BindData wires
' the binding sources and controls to the presenter's Participant and ParticipantRX. Navigator
' events switch the form between locked browsing and editing. The shared flags _bBindData,
' _bReadOnly, _bEditing and _enableValidate decide when presenter.Validate runs and which
' navigator buttons SetNavigatorEnabling turns on. Import is enabled only after Add is clicked; it
' parses the presenter's JSON response into a DataTable and hands it back to the presenter.
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Layout
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports Microsoft.Practices.ObjectBuilder
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

<Microsoft.Practices.CompositeUI.SmartParts.SmartPart()> _
Partial Public Class FPDocumentationPopup
    Inherits TALMEBEX.Infrastructure.Layout.BaseClass_Simple_Popup
    Implements IFPDocumentationPopup

    ''' <summary>
    ''' Injected through the Presenter property and used by almost every handler. OnLoad reads
    ''' _presenter.Participant at once, so it must be set before the form loads.
    ''' </summary>
    Private _presenter As FPDocumentationPopupPresenter = Nothing
    ''' <summary>
    ''' Stays False while BindData attaches bindings, so the change events raised during setup do
    ''' not validate. It is set True only at the end of BindData.
    ''' </summary>
    Private _bBindData As Boolean = False
    ''' <summary>
    ''' Mirrors the last value passed to MakeReadOnly; SetRequired and the CurrentItemChanged
    ''' handler read it.
    ''' </summary>
    Private _bReadOnly As Boolean = False
    ''' <summary>
    ''' True while a record is being added or edited; SetNavigatorEnabling uses it to choose between
    ''' edit-mode and browse-mode button states.
    ''' </summary>
    Private _bEditing As Boolean = False
    ''' <summary>
    ''' Set only by the Edit click and cleared by every navigation handler. It keeps mere browsing
    ''' from triggering validation in CurrentItemChanged and OnTextBoxValueChanged.
    ''' </summary>
    Private _enableValidate As Boolean

    ''' <summary>
    ''' ObjectBuilder's CreateNew attribute makes the builder inject a new presenter here. The
    ''' setter links the presenter back to this view so it can call the IFPDocumentationPopup
    ''' members.
    ''' </summary>
    <CreateNew()> _
    Public WriteOnly Property Presenter() As FPDocumentationPopupPresenter
        Set(ByVal value As FPDocumentationPopupPresenter)
            _presenter = value
            _presenter.View = Me
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing when the prescription binding source has no current item; otherwise it casts
    ''' that item.
    ''' </summary>
    Public ReadOnly Property CurrentPartRX() As cParticipantRX
        Get
            Dim cParticipantRX As cParticipantRX = Nothing
            If bsParticipantRX.Current IsNot Nothing Then
                cParticipantRX = CType(bsParticipantRX.Current, cParticipantRX)
            End If
            Return cParticipantRX
        End Get
    End Property

    ''' <summary>
    ''' Also checks the binding source itself, because PrepareToClose sets bsDocumentation to
    ''' Nothing.
    ''' </summary>
    Private ReadOnly Property CurrentDocumentation() As cMedicalDocumentation
        Get
            Dim cMedicalDocumentation As cMedicalDocumentation = Nothing
            If bsDocumentation IsNot Nothing AndAlso bsDocumentation.Current IsNot Nothing Then
                cMedicalDocumentation = CType(bsDocumentation.Current, cMedicalDocumentation)
            End If

            Return cMedicalDocumentation
        End Get
    End Property
    Public Sub New()
        InitializeComponent()
        ' A non-top-level form can be hosted inside another form; OnLoad relies on ParentForm
        ' being set.
        Me.TopLevel = False
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Dim size As New Size(85, 25)
        Dim lblSize As New Size(100, 22)
        Me.FoodPackageDocNavigator.lblNavigatorLeft.Size = lblSize
        Me.FoodPackageDocNavigator.cboNavigator.Size = size
        Me.FoodPackageDocNavigator.PenEnabled = True
        Me.FoodPackageDocNavigator.PenVisible = True
        Me.FoodPackageDocNavigator.UseDateTimeOffset = True

        Me._bEditing = False
        MyBase.OnLoad(e)
        ' Typed Object so the permission value is taken as-is and converted when it is assigned to
        ' Visible and tested in the If. It stays False when the presenter has no participant.
        Dim hasPermissionToImportFromHIE As Object = False
        If _presenter.Participant IsNot Nothing Then
            hasPermissionToImportFromHIE = _presenter.Participant.HasPermissionToImportFromHIE
        End If
        btnImport.Visible = hasPermissionToImportFromHIE
        ' Import starts disabled even when visible; only the Add click enables it.
        btnImport.Enabled = False
        If hasPermissionToImportFromHIE Then
            btnImport.BringToFront()
        Else
            btnImport.SendToBack()
        End If
        ' Removes the host form's control box, leaving btnClose as the visible way out.
        Me.ParentForm.ControlBox = False
        ' Called last, after the navigator and Import button are configured.
        _presenter.OnViewReady()
    End Sub

    Private Sub BindComboBoxes()
        With cboMedicalDiagnosis
            .DisplayMember = "LongDc"
            .ValueMember = "AssignedCd"
            .MyActiveList = _presenter.MedicalDiagnosisActiveList
            .MyList = _presenter.MedicalDiagnosisList
        End With
    End Sub


    Public Sub BindData() Implements IFPDocumentationPopup.BindData
        ' Cleared first so handlers fired while bindings are attached skip validation.
        _bBindData = False
        Me.BindComboBoxes()
        ' Prescriptions come from the presenter's Participant, but documentation records come from
        ' the presenter's ParticipantRX.
        bsParticipantRx.DataMember = "cParticipantRXList"
        bsParticipantRx.DataSource = _presenter.Participant

        bsDocumentation.DataMember = "cMedicalDocumentationList"
        bsDocumentation.DataSource = _presenter.ParticipantRX

        FoodPackageDocNavigator.NavigatorDeleteIsUsed = True
        FoodPackageDocNavigator.NavigatorEditIsUsed = True
        FoodPackageDocNavigator.NavigatorAddIsUsed = True
        FoodPackageDocNavigator.BindingSource = bsDocumentation
        FoodPackageDocNavigator.DisplayMember = "DisplayEffectiveDt"
        FoodPackageDocNavigator.ValueMember = "EffectiveDt"

        dtmRenewalDate.DataBindings.Add(New WicBinding("NullableDateOnly", bsDocumentation, "SpclForRenewDtDate", True))
        txtAuthority.DataBindings.Add(New WicBinding("Text", bsDocumentation, "PrescribingAuthNm", True))
        txtApprovedBy.DataBindings.Add(New WicBinding("Text", bsDocumentation, "ApprovedByNm", True))
        txtAdditionalDetails.DataBindings.Add(New WicBinding("Text", bsDocumentation, "MedicalDetail", True))
        cboMedicalDiagnosis.DataBindings.Add(New WicBinding("SelectedValue", bsDocumentation, "MedicalDiagCd", True))
        ' The radio buttons push Checked into the record on each property change, so the record
        ' already reflects the new type when the Click handlers run DocumentTypeChanged.
        rdoMedicalDoc.DataBindings.Add(New WicBinding("Checked", bsDocumentation, "MedicalDocumentationIn", True, DataSourceUpdateMode.OnPropertyChanged))
        rdoReligiousReason.DataBindings.Add(New WicBinding("Checked", bsDocumentation, "ReligiousNeedIn", True, DataSourceUpdateMode.OnPropertyChanged))

        ' txtDocID is also watched by OnTextBoxValueChanged, which reacts when this field is
        ' cleared.
        txtDocID.DataBindings.Add(New WicBinding("Text", bsDocumentation, "DisplayMedDocNr", True))
        lblModifiedDate.DataBindings.Add(New WicBinding("Text", bsDocumentation, "LocalModifiedDate", True))
        lblModifiedUser.DataBindings.Add(New WicBinding("Text", bsDocumentation, "ModifiedUserName", True))

        If bsDocumentation.Count > 0 Then
            bsDocumentation.MoveFirst()
            While bsDocumentation.Current IsNot CurrentDocumentation
                bsDocumentation.MoveNext()
            End While
        End If
        ' Every load ends in locked browse mode; _bBindData is raised only after this, so handlers
        ' now act normally.
        MakeReadOnly(True)
        _bBindData = True

    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        ' Navigator permissions are applied before the base OnShown, and the buttons are then put
        ' into the browse-mode state.
        Me.SetAccess()
        MyBase.OnShown(e)
        SetNavigatorEnabling(False)
    End Sub

    ''' <summary>
    ''' Empty; the handlers that call it get no effect from it.
    ''' </summary>
    Public Sub SetFocus() Implements IFPDocumentationPopup.SetFocus
    End Sub

    ''' <summary>
    ''' Each editable control gets ReadOnly or Enabled from the value, with TabStop set to its
    ''' opposite so Tab skips locked fields. The required markers are then recomputed; in edit mode
    ''' SetRequired may lock the renewal date and diagnosis again.
    ''' </summary>
    Private Sub MakeReadOnly(ByVal value As Boolean) Implements IFPDocumentationPopup.MakeReadOnly
        Me.dtmRenewalDate.ReadOnly = value
        dtmRenewalDate.TabStop = Not value
        rdoMedicalDoc.Enabled = Not value
        rdoMedicalDoc.TabStop = Not value
        rdoReligiousReason.Enabled = Not value
        rdoReligiousReason.TabStop = Not value
        cboMedicalDiagnosis.ReadOnly = value
        cboMedicalDiagnosis.TabStop = Not value
        txtAuthority.ReadOnly = value
        txtAuthority.TabStop = Not value
        txtApprovedBy.ReadOnly = value
        txtApprovedBy.TabStop = Not value
        txtAdditionalDetails.ReadOnly = value
        txtAdditionalDetails.TabStop = Not value
        txtDocID.ReadOnly = value
        txtDocID.TabStop = Not value
        _bReadOnly = value
        Me.SetRequired()
    End Sub
    ''' <summary>
    ''' Stops list-change notifications and drops the reference. After this, CurrentDocumentation
    ''' returns Nothing and SetNavigatorEnabling treats the form as having no records.
    ''' </summary>
    Private Sub PrepareToClose() Implements IFPDocumentationPopup.PrepareToClose
        If bsDocumentation IsNot Nothing Then
            bsDocumentation.RaiseListChangedEvents = False
            bsDocumentation = Nothing
        End If
    End Sub
    ''' <summary>
    ''' When read-only, no label is marked required. When editable, a religious reason requires only
    ''' the additional details, while medical documentation requires authority, renewal date and
    ''' diagnosis. The document ID is required either way. With neither radio checked, the earlier
    ''' markers stay as they are.
    ''' </summary>
    Private Sub SetRequired()
        If Me._bReadOnly Then
            extPopupBase.SetRequired(lblRenewalDate, False)
            extPopupBase.SetRequired(lblMedicalDiagnosis, False)
            extPopupBase.SetRequired(lblAuthority, False)
            extPopupBase.SetRequired(lblApprovedBy, False)
            extPopupBase.SetRequired(lblAdditionalDetails, False)
            extPopupBase.SetRequired(lblDocID, False)
        Else
            If Me.rdoReligiousReason.Checked Then
                extPopupBase.SetRequired(Me.lblAuthority, False)
                extPopupBase.SetRequired(Me.lblAdditionalDetails, True)
                extPopupBase.SetRequired(Me.lblRenewalDate, False)
                extPopupBase.SetRequired(Me.lblMedicalDiagnosis, False)
                extPopupBase.SetRequired(Me.lblApprovedBy, False)
            End If
            If Me.rdoMedicalDoc.Checked Then
                extPopupBase.SetRequired(Me.lblAuthority, True)
                extPopupBase.SetRequired(Me.lblAdditionalDetails, False)
                extPopupBase.SetRequired(Me.lblRenewalDate, True)
                extPopupBase.SetRequired(Me.lblMedicalDiagnosis, True)
                extPopupBase.SetRequired(Me.lblApprovedBy, False)
            End If
            ' The renewal date and diagnosis are editable only for medical documentation, whatever
            ' MakeReadOnly just set.
            Me.dtmRenewalDate.ReadOnly = Not Me.rdoMedicalDoc.Checked
            dtmRenewalDate.TabStop = Me.rdoMedicalDoc.Checked
            Me.cboMedicalDiagnosis.ReadOnly = Not Me.rdoMedicalDoc.Checked
            cboMedicalDiagnosis.TabStop = Me.rdoMedicalDoc.Checked
            extPopupBase.SetRequired(lblDocID, True)
        End If
    End Sub

    ''' <summary>
    ''' The presenter supplies the new record and validates it at once, so the navigator state
    ''' reflects whether the blank record already passes.
    ''' </summary>
    Private Sub bsDocumentation_AddingNew(ByVal sender As Object, ByVal e As System.ComponentModel.AddingNewEventArgs) Handles bsDocumentation.AddingNew
        Dim isValid As Boolean
        e.NewObject = _presenter.CreateMedicalDocumentation()
        Dim fpDoc As cMedicalDocumentation = CType(e.NewObject, cMedicalDocumentation)
        _bEditing = True
        isValid = _presenter.Validate(fpDoc)

        bsDocumentation.Add(e.NewObject)
        bsDocumentation.MoveLast()
        ' While the new record is invalid, navigation stays off, so the user cannot move away from
        ' it until it validates.
        Me.FoodPackageDocNavigator.EnableNavigation = isValid

        Me.MakeReadOnly(False)
        Me.SetNavigatorEnabling(isValid)
        dtmRenewalDate.Focus()
    End Sub

    ''' <summary>
    ''' The first block runs only after an Edit click. The second runs whenever the form is editable
    ''' after binding: it refreshes the required markers and revalidates on every current-item
    ''' change.
    ''' </summary>
    Private Sub bsDocumentation_CurrentItemChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bsDocumentation.CurrentItemChanged
        SetFocus()
        Dim isValid As Boolean
        If _bBindData AndAlso _enableValidate And Not _bReadOnly Then
            If CurrentDocumentation IsNot Nothing Then
                isValid = _presenter.Validate(CurrentDocumentation)

                Me.FoodPackageDocNavigator.EnableNavigation = isValid
                Me.SetNavigatorEnabling(isValid)
            End If
        End If
        SetFocus()

        If _bBindData And Not _bReadOnly Then
            SetRequired()
            isValid = _presenter.Validate(CurrentDocumentation)

            Me.FoodPackageDocNavigator.EnableNavigation = isValid
            Me.SetNavigatorEnabling(isValid)
        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Closing is left to the presenter; the form's own FormClosing is always cancelled.
        _presenter.OnCloseView()
    End Sub

    Private Sub FoodPackageDocNavigator_cboNavigatorSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FoodPackageDocNavigator.cboNavigatorSelectedIndexChanged
        ' Lets the navigator handle the selection first, then returns the form to locked browse
        ' mode with validation off.
        FoodPackageDocNavigator.OnCboNavigatorSelectedIndexChanged()
        _enableValidate = False
        SetFocus()
        _bEditing = False
        MakeReadOnly(True)
        Me.SetNavigatorEnabling(False)
    End Sub

    Private Sub FoodPackageDocNavigator_DeleteItemClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles FoodPackageDocNavigator.DeleteItemClick

        If bsDocumentation.Count > 0 Then
            ' On confirmation the record leaves the binding source and is moved from the
            ' presenter's ParticipantRX list into its deleted list rather than discarded.
            If _presenter.ConfirmDeletion("Food Package Documentation record", CurrentDocumentation) Then
                Dim cMedDoc As cMedicalDocumentation = CurrentDocumentation
                bsDocumentation.RemoveCurrent()
                _presenter.ParticipantRX.cMedicalDocumentationDeletedList.Add(cMedDoc)
                _presenter.ParticipantRX.cMedicalDocumentationList.Remove(cMedDoc)

                MyBase.Validate()

                _bEditing = False
                Me.MakeReadOnly(True)
                Me.SetNavigatorEnabling(False)
                ' Clearing the status bar also re-enables the Close button.
                SetStatusBarError(Nothing)
            End If
        End If
        ' Delete, Edit and the move handlers all leave Import disabled; only the Add click enables
        ' it.
        If btnImport.Visible Then
            btnImport.Enabled = False
            btnImport.BringToFront()
        End If
    End Sub

    Private Sub FoodPackageDocNavigator_EditItemClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles FoodPackageDocNavigator.EditItemClick
        If bsDocumentation.Count > 0 Then
            Dim isValid As Boolean
            ' Unlocks the fields, enters edit mode and validates the current record.
            ' _enableValidate is then raised so later changes are validated too.
            Me.MakeReadOnly(False)
            _bEditing = True
            isValid = _presenter.Validate(Me.CurrentDocumentation)
            Me.FoodPackageDocNavigator.EnableNavigation = isValid
            Me.SetNavigatorEnabling(isValid)
            Me._enableValidate = True
        End If
        If btnImport.Visible Then
            btnImport.Enabled = False
            btnImport.BringToFront()
        End If
    End Sub
    Private Sub FoodPackageDocNavigator_MoveNextItemClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles FoodPackageDocNavigator.MoveNextItemClick
        ' Same return to browse mode as a combo selection change, after the navigator moves
        ' forward.
        FoodPackageDocNavigator.OnMoveNextItemClick()
        _enableValidate = False
        _bEditing = False
        SetFocus()
        MakeReadOnly(True)
        Me.SetNavigatorEnabling(False)
        If btnImport.Visible Then
            btnImport.Enabled = False
            btnImport.BringToFront()
        End If
    End Sub
    Private Sub FoodPackageDocNavigator_MovePreviousItemClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles FoodPackageDocNavigator.MovePreviousItemClick
        ' Same return to browse mode as a combo selection change, after the navigator moves back.
        FoodPackageDocNavigator.OnMovePreviousItemClick()
        _enableValidate = False
        _bEditing = False
        SetFocus()
        MakeReadOnly(True)
        Me.SetNavigatorEnabling(False)
        If btnImport.Visible Then
            btnImport.Enabled = False
            btnImport.BringToFront()
        End If
    End Sub

    Private Sub OnTextBoxValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDocID.TextChanged
        ' Acts only while editing and only when the ID text is emptied. It then zeroes
        ' DocumentationIDNr and revalidates; non-empty edits are not validated here.
        If _bBindData AndAlso _enableValidate Then
            If CurrentDocumentation IsNot Nothing Then
                Dim isValid As Boolean
                Dim docIdCleared As Boolean = False

                If txtDocID.Text.Equals(String.Empty) Then
                    CurrentDocumentation.DocumentationIDNr = CByte(0)
                    docIdCleared = True
                End If
                If docIdCleared Then

                    isValid = _presenter.Validate(CurrentDocumentation)
                    Me.FoodPackageDocNavigator.EnableNavigation = isValid
                    Me.SetNavigatorEnabling(isValid)
                End If
            End If
        End If
    End Sub

    Private Sub SetAccess()
        ' The Add, Edit and Delete buttons all follow the single presenter.Permission flag.
        Me.FoodPackageDocNavigator.NavigatorAddIsEnabled = _presenter.Permission
        Me.FoodPackageDocNavigator.NavigatorEditIsEnabled = _presenter.Permission
        Me.FoodPackageDocNavigator.NavigatorDeleteIsEnabled = _presenter.Permission
        Me.FoodPackageDocNavigator.SetSecurity(_presenter.Permission, _presenter.Permission, _presenter.Permission)
    End Sub

    Private Sub SetStatusBarError(ByVal errorMessage As cErrorMessage) Implements IFPDocumentationPopup.SetStatusBarError
        ' Nothing clears the status text and enables Close. Otherwise the code and description are
        ' shown, and Close stays enabled only when MessageBoxType is above 16. For example, 16
        ' disables Close and 48 enables it.
        If (errorMessage Is Nothing) Then
            Me.lblBaseStatus.Text = String.Empty
            Me.btnClose.Enabled = True
        Else
            Me.lblBaseStatus.Text = errorMessage.PublicErrorCd.ToString + " " + errorMessage.PublicErrorDc
            If errorMessage.MessageBoxType > 16 Then
                Me.btnClose.Enabled = True
            Else
                Me.btnClose.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The two radios are kept mutually exclusive by hand. Switching either one wipes the record's
    ''' type-specific fields.
    ''' </summary>
    Private Sub rdoMedicalDoc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoMedicalDoc.Click
        rdoReligiousReason.Checked = Not rdoMedicalDoc.Checked
        DocumentTypeChanged()
    End Sub
    Private Sub rdoReligiousReason_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoReligiousReason.Click
        rdoMedicalDoc.Checked = Not rdoReligiousReason.Checked
        DocumentTypeChanged()
    End Sub
    Private Sub DocumentTypeChanged()
        If Me.CurrentDocumentation IsNot Nothing Then
            With Me.CurrentDocumentation
                ' Every documentation field is cleared, so values entered under the other type are
                ' lost. ResetBindings(False) then refreshes all bound controls.
                .DisplayMedDocNr = String.Empty
                .SpclForRenewDt = Nothing
                .SpclForRenewDtDate = Nothing
                .MedicalDetail = String.Empty
                .ApprovedByNm = String.Empty
                .PrescribingAuthNm = String.Empty
                .MedicalDiagCd = String.Empty
                bsDocumentation.ResetBindings(False)
            End With
        End If
    End Sub

    Private Sub FPDocumentationPopup_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Every close request on the form itself is cancelled.
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Editing and valid: Add and Delete follow Permission and Edit is off. Editing and invalid:
    ''' only Delete follows Permission. Browsing with records: all three follow Permission. Browsing
    ''' with no records: only Add follows Permission. For example, with Permission True, an invalid
    ''' edit leaves only Delete enabled.
    ''' </summary>
    Private Sub SetNavigatorEnabling(ByVal isValid As Boolean)
        Dim hasAnyRecord As Boolean = ((bsDocumentation IsNot Nothing) AndAlso (bsDocumentation.Count > 0))
        If _bEditing Then
            If isValid Then
                FoodPackageDocNavigator.NavigatorAddIsEnabled = _presenter.Permission
                FoodPackageDocNavigator.NavigatorEditIsEnabled = False
                FoodPackageDocNavigator.NavigatorDeleteIsEnabled = _presenter.Permission
            Else
                FoodPackageDocNavigator.NavigatorAddIsEnabled = False
                FoodPackageDocNavigator.NavigatorEditIsEnabled = False
                FoodPackageDocNavigator.NavigatorDeleteIsEnabled = _presenter.Permission
            End If
        Else
            If hasAnyRecord Then
                FoodPackageDocNavigator.NavigatorAddIsEnabled = _presenter.Permission
                FoodPackageDocNavigator.NavigatorEditIsEnabled = _presenter.Permission
                FoodPackageDocNavigator.NavigatorDeleteIsEnabled = _presenter.Permission
            Else
                FoodPackageDocNavigator.NavigatorAddIsEnabled = _presenter.Permission
                FoodPackageDocNavigator.NavigatorEditIsEnabled = False
                FoodPackageDocNavigator.NavigatorDeleteIsEnabled = False
            End If
        End If
    End Sub
    Private Sub FoodPackageDocNavigator_AddNewItemClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles FoodPackageDocNavigator.AddNewItemClick
        ' This is the only place Import becomes enabled.
        If btnImport.Visible Then
            btnImport.Enabled = True
            btnImport.BringToFront()
        End If
    End Sub

    Private Function InvokeHIEService() As Tuple(Of Byte, String)
        Dim hieResponse As String = _presenter.GetParticipantHIEData()
        ' Pairs the presenter's raw HIE response with the byte 16, which btnImport_Click checks
        ' before importing.
        Return New Tuple(Of Byte, String)(CByte(16), hieResponse)
    End Function

    Private Sub InvokeHIEDisplayPopup(data As DataTable)
        ' The presenter fills the current record from the table. If a diagnosis text came back, it
        ' is mapped to a code, and ResetCurrentItem refreshes the bound controls.
        _presenter.DisplayHIEData(CByte(16), data, Me.CurrentDocumentation)
        If Not String.IsNullOrWhiteSpace(Me.CurrentDocumentation.MedicalDiagnosis) Then
            Me.CurrentDocumentation.MedicalDiagCd = _presenter.GetMedicalDiagnosisCode(Me.CurrentDocumentation.MedicalDiagnosis)
        End If
        bsDocumentation.ResetCurrentItem()
    End Sub

    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        Dim importRecordFlag As Boolean = True
        Dim serviceResponse As Tuple(Of Byte, String)
        Dim hieResponse As String
        serviceResponse = InvokeHIEService()
        hieResponse = serviceResponse.Item2
        ' A blank response shows the error box; otherwise the text is parsed as a JSON object, and
        ' a parse failure is not caught here.
        If Not String.IsNullOrWhiteSpace(hieResponse) Then
            Dim jsonObj As JObject = JObject.Parse(hieResponse)
            ' The null-conditional calls yield Nothing for a missing key, so a response without
            ' ErrorCode skips the check.
            Dim errorCode As Integer? = jsonObj.GetValue("ErrorCode")?.Value(Of Integer)()
            Dim msg As String = jsonObj.GetValue("Message")?.Value(Of String)()
            If errorCode.HasValue Then
                ' Converting to Boolean makes any nonzero code an error. For example, ErrorCode 5
                ' shows Message and stops, while 0 continues.
                Dim hasError As Boolean? = errorCode
                If hasError Then
                    MessageBox.Show(msg, "HIE Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
            End If
            ' Compares True with whether the tuple's byte is 16. InvokeHIEService always supplies
            ' 16, so this holds whenever that method is used.
            If importRecordFlag = serviceResponse.Item1.Equals(CByte(16)) Then
                Dim data As DataTable = Nothing
                ' A missing or empty MedicalDocRecords array shows the no-record message instead
                ' of opening the display popup.
                If jsonObj("MedicalDocRecords")?.HasValues Then
                    ' Json.NET converts the array into a DataTable, turning each JSON object into
                    ' a row whose columns come from its property names.
                    Dim jsonArray As JArray = jsonObj("MedicalDocRecords")
                    If jsonArray IsNot Nothing Then
                        data = JsonConvert.DeserializeObject(Of DataTable)(jsonArray.ToString())
                    End If
                    InvokeHIEDisplayPopup(data)
                Else
                    MessageBox.Show("There is no Medical Documentation record availble from HIE provider", "HIE Data")
                End If
            End If

        Else
            MessageBox.Show("Unable to get the HIE Data", "HIE Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Sub
End Class
