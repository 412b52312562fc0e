Imports TALMEBEX.Infrastructure.Control

Partial Class FoodPackageView
    Inherits TALMEBEX.ClinicServicesDataModule.BaseClass_ParticipantHeader_Navigator_Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.extBase = New TALMEBEX.Infrastructure.Control.WICExtender(Me.components)
        Me.lblCreatedUserName = New System.Windows.Forms.Label()
        Me.bsParticipantRX = New System.Windows.Forms.BindingSource(Me.components)
        Me.lblUpdatedUserName = New System.Windows.Forms.Label()
        Me.lblFoodPackageStatusVerified = New System.Windows.Forms.Label()
        Me.lblPackageEndDate = New System.Windows.Forms.Label()
        Me.lblPackageEndDateData = New System.Windows.Forms.Label()
        Me.lblModelPackageSelector = New System.Windows.Forms.Label()
        Me.lblFoodPackageName = New System.Windows.Forms.Label()
        Me.lblFoodIssuanceDayData = New System.Windows.Forms.Label()
        Me.lblFoodIssuance = New System.Windows.Forms.Label()
        Me.lblGridHeader = New System.Windows.Forms.Label()
        Me.lblComment = New System.Windows.Forms.Label()
        Me.txtComment = New System.Windows.Forms.TextBox()
        Me.lblFoodPackagenameData = New System.Windows.Forms.Label()
        Me.lblSpecialDiet = New System.Windows.Forms.Label()
        Me.lblLockUseOfPackage = New System.Windows.Forms.Label()
        Me.lblFoodPackageStatusUnVerified = New System.Windows.Forms.Label()
        Me.btnDocumentation = New System.Windows.Forms.LinkLabel()
        Me.lblContract = New System.Windows.Forms.Label()
        Me.lblSelfReported = New System.Windows.Forms.Label()
        Me.txtDetails = New System.Windows.Forms.TextBox()
        Me.lblWICFormulaLevel = New System.Windows.Forms.Label()
        Me.lblSpecialDietReason = New System.Windows.Forms.Label()
        Me.lblDetails = New System.Windows.Forms.Label()
        Me.lblDuplicate = New System.Windows.Forms.Label()
        Me.rdoFull = New System.Windows.Forms.RadioButton()
        Me.rdoTwoThirds = New System.Windows.Forms.RadioButton()
        Me.rdoOneThird = New System.Windows.Forms.RadioButton()
        Me.lbl1stDay = New System.Windows.Forms.Label()
        Me.bsContent = New System.Windows.Forms.BindingSource(Me.components)
        Me.btnVerify = New System.Windows.Forms.Button()
        Me.btnCopy = New System.Windows.Forms.Button()
        Me.chkSpecialDiet = New System.Windows.Forms.CheckBox()
        Me.chkLockPackageUse = New System.Windows.Forms.CheckBox()
        Me.cboModelFoodPackageSelector = New TALMEBEX.Infrastructure.Control.WICComboBox()
        Me.btnAddFood = New System.Windows.Forms.Button()
        Me.btnRemoveFood = New System.Windows.Forms.Button()
        Me.btnRemoveFI = New System.Windows.Forms.Button()
        Me.btnAddFI = New System.Windows.Forms.Button()
        Me.grdFoodPackage = New TALMEBEX.Infrastructure.Control.WICDataGridView()
        Me.colCategory = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.colCategoryDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colItem = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.colItemDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colMonth = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.colTotal = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDirect = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colUOM = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.colMedDocID = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.colMedDocNr = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BindingSource1 = New System.Windows.Forms.BindingSource(Me.components)
        Me.chkSelfReported = New System.Windows.Forms.CheckBox()
        Me.hpHelp = New System.Windows.Forms.HelpProvider()
        Me.grpView = New System.Windows.Forms.GroupBox()
        Me.cboFBIssuance = New TALMEBEX.Infrastructure.Control.WICComboBox()
        CType(Me.bsParticipant, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlHeader.SuspendLayout()
        CType(Me.bsParticipantRX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bsContent, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdFoodPackage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpView.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblCategory
        '
        Me.extBase.SetNeverResize(Me.lblCategory, False)
        Me.extBase.SetRequired(Me.lblCategory, False)
        '
        'lblCategoryData
        '
        Me.extBase.SetNeverResize(Me.lblCategoryData, False)
        Me.extBase.SetRequired(Me.lblCategoryData, False)
        '
        'lblBFDescriptionData
        '
        Me.extBase.SetNeverResize(Me.lblBFDescriptionData, False)
        Me.extBase.SetRequired(Me.lblBFDescriptionData, False)
        '
        'lblFMInd
        '
        Me.extBase.SetNeverResize(Me.lblFMInd, False)
        Me.extBase.SetRequired(Me.lblFMInd, False)
        Me.ttpLabels.SetToolTip(Me.lblFMInd, "Farmers' Market Eligible")
        '
        'lblFosterInd
        '
        Me.extBase.SetNeverResize(Me.lblFosterInd, False)
        Me.extBase.SetRequired(Me.lblFosterInd, False)
        Me.ttpLabels.SetToolTip(Me.lblFosterInd, "Foster Child")
        '
        'lblHighRiskInd
        '
        Me.extBase.SetNeverResize(Me.lblHighRiskInd, False)
        Me.extBase.SetRequired(Me.lblHighRiskInd, False)
        Me.ttpLabels.SetToolTip(Me.lblHighRiskInd, "High Risk")
        '
        'lblSpecialNeedsInd
        '
        Me.extBase.SetNeverResize(Me.lblSpecialNeedsInd, False)
        Me.extBase.SetRequired(Me.lblSpecialNeedsInd, False)
        Me.ttpLabels.SetToolTip(Me.lblSpecialNeedsInd, "Special Needs")
        '
        'lblInterpreterInd
        '
        Me.extBase.SetNeverResize(Me.lblInterpreterInd, False)
        Me.extBase.SetRequired(Me.lblInterpreterInd, False)
        Me.ttpLabels.SetToolTip(Me.lblInterpreterInd, "Interpreter Needed")
        '
        'lblBreastPumpInd
        '
        Me.extBase.SetNeverResize(Me.lblBreastPumpInd, False)
        Me.extBase.SetRequired(Me.lblBreastPumpInd, False)
        '
        'lblBloodWorkInd
        '
        Me.extBase.SetNeverResize(Me.lblBloodWorkInd, False)
        Me.extBase.SetRequired(Me.lblBloodWorkInd, False)
        '
        'lblMiscarriageInd
        '
        Me.extBase.SetNeverResize(Me.lblMiscarriageInd, False)
        Me.extBase.SetRequired(Me.lblMiscarriageInd, False)
        Me.ttpLabels.SetToolTip(Me.lblMiscarriageInd, "Miscarriage")
        '
        'lblDOB
        '
        Me.extBase.SetNeverResize(Me.lblDOB, False)
        Me.extBase.SetRequired(Me.lblDOB, False)
        '
        'lblDOBData
        '
        Me.extBase.SetNeverResize(Me.lblDOBData, False)
        Me.extBase.SetRequired(Me.lblDOBData, False)
        '
        'lblGAA
        '
        Me.extBase.SetNeverResize(Me.lblGAA, False)
        Me.extBase.SetRequired(Me.lblGAA, False)
        '
        'lblGAAData
        '
        Me.extBase.SetNeverResize(Me.lblGAAData, False)
        Me.extBase.SetRequired(Me.lblGAAData, False)
        '
        'lblWeeksGest
        '
        Me.extBase.SetNeverResize(Me.lblWeeksGest, False)
        Me.extBase.SetRequired(Me.lblWeeksGest, False)
        '
        'lblWeeksGestData
        '
        Me.extBase.SetNeverResize(Me.lblWeeksGestData, False)
        Me.extBase.SetRequired(Me.lblWeeksGestData, False)
        '
        'lblWICStatus
        '
        Me.extBase.SetNeverResize(Me.lblWICStatus, False)
        Me.extBase.SetRequired(Me.lblWICStatus, False)
        '
        'lblWICStatusData
        '
        Me.extBase.SetNeverResize(Me.lblWICStatusData, False)
        Me.extBase.SetRequired(Me.lblWICStatusData, False)
        '
        'lblCertEnd
        '
        Me.extBase.SetNeverResize(Me.lblCertEnd, False)
        Me.extBase.SetRequired(Me.lblCertEnd, False)
        '
        'lblCertEndData
        '
        Me.extBase.SetNeverResize(Me.lblCertEndData, False)
        Me.extBase.SetRequired(Me.lblCertEndData, False)
        '
        'lblLastFB
        '
        Me.extBase.SetNeverResize(Me.lblLastFB, False)
        Me.extBase.SetRequired(Me.lblLastFB, False)
        '
        'lblLastFBData
        '
        Me.extBase.SetNeverResize(Me.lblLastFBData, False)
        Me.extBase.SetRequired(Me.lblLastFBData, False)
        '
        'lblEDD
        '
        Me.extBase.SetNeverResize(Me.lblEDD, False)
        Me.extBase.SetRequired(Me.lblEDD, False)
        '
        'lblAgeData
        '
        Me.extBase.SetNeverResize(Me.lblAgeData, False)
        Me.extBase.SetRequired(Me.lblAgeData, False)
        '
        'lblEDDData
        '
        Me.extBase.SetNeverResize(Me.lblEDDData, False)
        Me.extBase.SetRequired(Me.lblEDDData, False)
        '
        'baseNavigatorUserControl
        '
        Me.baseNavigatorUserControl.BindingSource = Me.bsParticipantRX
        Me.baseNavigatorUserControl.NavigatorAddIsEnabled = False
        Me.baseNavigatorUserControl.NavigatorAddIsUsed = True
        Me.baseNavigatorUserControl.NavigatorDeleteIsEnabled = False
        Me.baseNavigatorUserControl.NavigatorDeleteIsUsed = True
        Me.baseNavigatorUserControl.NavigatorEditIsEnabled = False
        Me.baseNavigatorUserControl.NavigatorEditIsUsed = True
        Me.baseNavigatorUserControl.NavigatorLabelText = "Effective Date"
        Me.baseNavigatorUserControl.PenVisible = True
        Me.baseNavigatorUserControl.Size = New System.Drawing.Size(800, 25)
        '
        'bngPrimary
        '
        Me.bngPrimary.Size = New System.Drawing.Size(800, 27)
        '
        'pnlHeader
        '
        Me.pnlHeader.Size = New System.Drawing.Size(800, 99)
        '
        'txtFocus
        '
        Me.extBase.SetCanBeNegative(Me.txtFocus, False)
        Me.extBase.SetIntegerLength(Me.txtFocus, CType(0, Byte))
        Me.extBase.SetValueType(Me.txtFocus, TALMEBEX.Infrastructure.Control.AcceptedType.String)
        '
        'lblCreatedUserName
        '
        Me.lblCreatedUserName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblCreatedUserName.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.bsParticipantRX, "CreatedUserName", True))
        Me.lblCreatedUserName.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCreatedUserName.Location = New System.Drawing.Point(0, 472)
        Me.lblCreatedUserName.Name = "lblCreatedUserName"
        Me.extBase.SetNeverResize(Me.lblCreatedUserName, False)
        Me.extBase.SetRequired(Me.lblCreatedUserName, False)
        Me.lblCreatedUserName.Size = New System.Drawing.Size(370, 14)
        Me.lblCreatedUserName.TabIndex = 622
        Me.lblCreatedUserName.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.lblCreatedUserName.UseMnemonic = False
        '
        'bsParticipantRX
        '
        Me.bsParticipantRX.AllowNew = False
        Me.bsParticipantRX.DataMember = "cParticipantRXList"
        Me.bsParticipantRX.DataSource = GetType(TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.cParticipant)
        '
        'lblUpdatedUserName
        '
        Me.lblUpdatedUserName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblUpdatedUserName.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.bsParticipantRX, "UpdatedUserName", True))
        Me.lblUpdatedUserName.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUpdatedUserName.Location = New System.Drawing.Point(403, 472)
        Me.lblUpdatedUserName.Name = "lblUpdatedUserName"
        Me.extBase.SetNeverResize(Me.lblUpdatedUserName, False)
        Me.extBase.SetRequired(Me.lblUpdatedUserName, False)
        Me.lblUpdatedUserName.Size = New System.Drawing.Size(370, 14)
        Me.lblUpdatedUserName.TabIndex = 624
        Me.lblUpdatedUserName.TextAlign = System.Drawing.ContentAlignment.BottomRight
        Me.lblUpdatedUserName.UseMnemonic = False
        '
        'lblFoodPackageStatusVerified
        '
        Me.lblFoodPackageStatusVerified.DataBindings.Add(New WicBinding("Visible", Me.bsParticipantRX, "VerifiedIn", True, System.Windows.Forms.DataSourceUpdateMode.Never))
        Me.lblFoodPackageStatusVerified.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFoodPackageStatusVerified.ForeColor = System.Drawing.Color.Green
        Me.lblFoodPackageStatusVerified.Location = New System.Drawing.Point(18, 152)
        Me.lblFoodPackageStatusVerified.Name = "lblFoodPackageStatusVerified"
        Me.extBase.SetNeverResize(Me.lblFoodPackageStatusVerified, False)
        Me.extBase.SetRequired(Me.lblFoodPackageStatusVerified, False)
        Me.lblFoodPackageStatusVerified.Size = New System.Drawing.Size(77, 12)
        Me.lblFoodPackageStatusVerified.TabIndex = 5
        Me.lblFoodPackageStatusVerified.Text = "Verified"
        Me.lblFoodPackageStatusVerified.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblFoodPackageStatusVerified.UseMnemonic = False
        '
        'lblPackageEndDate
        '
        Me.lblPackageEndDate.Location = New System.Drawing.Point(67, 129)
        Me.lblPackageEndDate.Name = "lblPackageEndDate"
        Me.extBase.SetNeverResize(Me.lblPackageEndDate, False)
        Me.extBase.SetRequired(Me.lblPackageEndDate, False)
        Me.lblPackageEndDate.Size = New System.Drawing.Size(70, 14)
        Me.lblPackageEndDate.TabIndex = 6
        Me.lblPackageEndDate.Text = "End Date:"
        Me.lblPackageEndDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPackageEndDate.UseMnemonic = False
        '
        'lblPackageEndDateData
        '
        Me.lblPackageEndDateData.DataBindings.Add(New WicBinding("Text", Me.bsParticipantRX, "EndDate", True))
        Me.lblPackageEndDateData.Location = New System.Drawing.Point(160, 131)
        Me.lblPackageEndDateData.Name = "lblPackageEndDateData"
        Me.extBase.SetNeverResize(Me.lblPackageEndDateData, False)
        Me.extBase.SetRequired(Me.lblPackageEndDateData, False)
        Me.lblPackageEndDateData.Size = New System.Drawing.Size(100, 13)
        Me.lblPackageEndDateData.TabIndex = 7
        Me.lblPackageEndDateData.Text = "100"
        Me.lblPackageEndDateData.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPackageEndDateData.UseMnemonic = False
        '
        'lblModelPackageSelector
        '
        Me.lblModelPackageSelector.Location = New System.Drawing.Point(150, 202)
        Me.lblModelPackageSelector.Name = "lblModelPackageSelector"
        Me.extBase.SetNeverResize(Me.lblModelPackageSelector, False)
        Me.extBase.SetRequired(Me.lblModelPackageSelector, False)
        Me.lblModelPackageSelector.Size = New System.Drawing.Size(118, 13)
        Me.lblModelPackageSelector.TabIndex = 16
        Me.lblModelPackageSelector.Text = "Model Food Package"
        Me.lblModelPackageSelector.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblModelPackageSelector.UseMnemonic = False
        '
        'lblFoodPackageName
        '
        Me.lblFoodPackageName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFoodPackageName.Location = New System.Drawing.Point(83, 250)
        Me.lblFoodPackageName.Name = "lblFoodPackageName"
        Me.extBase.SetNeverResize(Me.lblFoodPackageName, False)
        Me.extBase.SetRequired(Me.lblFoodPackageName, False)
        Me.lblFoodPackageName.Size = New System.Drawing.Size(117, 13)
        Me.lblFoodPackageName.TabIndex = 18
        Me.lblFoodPackageName.Text = "Food Package Name:"
        Me.lblFoodPackageName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblFoodPackageName.UseMnemonic = False
        '
        'lblFoodIssuanceDayData
        '
        Me.lblFoodIssuanceDayData.Location = New System.Drawing.Point(737, 231)
        Me.lblFoodIssuanceDayData.Name = "lblFoodIssuanceDayData"
        Me.extBase.SetNeverResize(Me.lblFoodIssuanceDayData, False)
        Me.extBase.SetRequired(Me.lblFoodIssuanceDayData, False)
        Me.lblFoodIssuanceDayData.Size = New System.Drawing.Size(33, 13)
        Me.lblFoodIssuanceDayData.TabIndex = 21
        Me.lblFoodIssuanceDayData.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblFoodIssuanceDayData.UseMnemonic = False
        '
        'lblFoodIssuance
        '
        Me.lblFoodIssuance.Location = New System.Drawing.Point(424, 230)
        Me.lblFoodIssuance.Name = "lblFoodIssuance"
        Me.extBase.SetNeverResize(Me.lblFoodIssuance, False)
        Me.extBase.SetRequired(Me.lblFoodIssuance, False)
        Me.lblFoodIssuance.Size = New System.Drawing.Size(80, 13)
        Me.lblFoodIssuance.TabIndex = 20
        Me.lblFoodIssuance.Text = "FB Issuance"
        Me.lblFoodIssuance.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblFoodIssuance.UseMnemonic = False
        '
        'lblGridHeader
        '
        Me.lblGridHeader.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.lblGridHeader.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGridHeader.Location = New System.Drawing.Point(100, 267)
        Me.lblGridHeader.Name = "lblGridHeader"
        Me.extBase.SetNeverResize(Me.lblGridHeader, False)
        Me.extBase.SetRequired(Me.lblGridHeader, False)
        Me.lblGridHeader.Size = New System.Drawing.Size(680, 19)
        Me.lblGridHeader.TabIndex = 8
        Me.lblGridHeader.Text = "Food Package"
        Me.lblGridHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblGridHeader.UseMnemonic = False
        '
        'lblComment
        '
        Me.lblComment.Location = New System.Drawing.Point(100, 448)
        Me.lblComment.Name = "lblComment"
        Me.extBase.SetNeverResize(Me.lblComment, False)
        Me.extBase.SetRequired(Me.lblComment, False)
        Me.lblComment.Size = New System.Drawing.Size(62, 12)
        Me.lblComment.TabIndex = 28
        Me.lblComment.Text = "Comments"
        Me.lblComment.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblComment.UseMnemonic = False
        '
        'txtComment
        '
        Me.extBase.SetCanBeNegative(Me.txtComment, False)
        Me.txtComment.DataBindings.Add(New WicBinding("Text", Me.bsParticipantRX, "Comment", True))
        Me.extBase.SetIntegerLength(Me.txtComment, CType(0, Byte))
        Me.txtComment.Location = New System.Drawing.Point(168, 446)
        Me.txtComment.MaxLength = 100
        Me.txtComment.Name = "txtComment"
        Me.txtComment.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtComment.Size = New System.Drawing.Size(613, 20)
        Me.txtComment.TabIndex = 9
        Me.extBase.SetValueType(Me.txtComment, TALMEBEX.Infrastructure.Control.AcceptedType.String)
        '
        'lblFoodPackagenameData
        '
        Me.lblFoodPackagenameData.DataBindings.Add(New WicBinding("Text", Me.bsParticipantRX, "Name", True))
        Me.lblFoodPackagenameData.Location = New System.Drawing.Point(206, 250)
        Me.lblFoodPackagenameData.Name = "lblFoodPackagenameData"
        Me.extBase.SetNeverResize(Me.lblFoodPackagenameData, False)
        Me.extBase.SetRequired(Me.lblFoodPackagenameData, False)
        Me.lblFoodPackagenameData.Size = New System.Drawing.Size(460, 13)
        Me.lblFoodPackagenameData.TabIndex = 30
        Me.lblFoodPackagenameData.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblFoodPackagenameData.UseMnemonic = False
        '
        'lblSpecialDiet
        '
        Me.lblSpecialDiet.AutoSize = True
        Me.lblSpecialDiet.Location = New System.Drawing.Point(128, 152)
        Me.lblSpecialDiet.Name = "lblSpecialDiet"
        Me.extBase.SetNeverResize(Me.lblSpecialDiet, False)
        Me.extBase.SetRequired(Me.lblSpecialDiet, False)
        Me.lblSpecialDiet.Size = New System.Drawing.Size(62, 13)
        Me.lblSpecialDiet.TabIndex = 402
        Me.lblSpecialDiet.Text = "Special Diet"
        Me.lblSpecialDiet.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblSpecialDiet.UseMnemonic = False
        '
        'lblLockUseOfPackage
        '
        Me.lblLockUseOfPackage.AutoSize = True
        Me.lblLockUseOfPackage.Location = New System.Drawing.Point(301, 131)
        Me.lblLockUseOfPackage.Name = "lblLockUseOfPackage"
        Me.extBase.SetNeverResize(Me.lblLockUseOfPackage, False)
        Me.extBase.SetRequired(Me.lblLockUseOfPackage, False)
        Me.lblLockUseOfPackage.Size = New System.Drawing.Size(105, 13)
        Me.lblLockUseOfPackage.TabIndex = 403
        Me.lblLockUseOfPackage.Text = "Do Not Auto-Update"
        Me.lblLockUseOfPackage.UseMnemonic = False
        '
        'lblFoodPackageStatusUnVerified
        '
        Me.lblFoodPackageStatusUnVerified.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFoodPackageStatusUnVerified.ForeColor = System.Drawing.Color.Red
        Me.lblFoodPackageStatusUnVerified.Location = New System.Drawing.Point(18, 152)
        Me.lblFoodPackageStatusUnVerified.Name = "lblFoodPackageStatusUnVerified"
        Me.extBase.SetNeverResize(Me.lblFoodPackageStatusUnVerified, False)
        Me.extBase.SetRequired(Me.lblFoodPackageStatusUnVerified, False)
        Me.lblFoodPackageStatusUnVerified.Size = New System.Drawing.Size(77, 12)
        Me.lblFoodPackageStatusUnVerified.TabIndex = 404
        Me.lblFoodPackageStatusUnVerified.Text = "Unverified"
        Me.lblFoodPackageStatusUnVerified.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblFoodPackageStatusUnVerified.UseMnemonic = False
        '
        'btnDocumentation
        '
        Me.btnDocumentation.Location = New System.Drawing.Point(578, 152)
        Me.btnDocumentation.Name = "btnDocumentation"
        Me.extBase.SetNeverResize(Me.btnDocumentation, False)
        Me.extBase.SetRequired(Me.btnDocumentation, False)
        Me.btnDocumentation.Size = New System.Drawing.Size(84, 17)
        Me.btnDocumentation.TabIndex = 2
        Me.btnDocumentation.TabStop = True
        Me.btnDocumentation.Text = "Documentation"
        Me.btnDocumentation.UseMnemonic = False
        '
        'lblContract
        '
        Me.lblContract.Location = New System.Drawing.Point(671, 250)
        Me.lblContract.Name = "lblContract"
        Me.extBase.SetNeverResize(Me.lblContract, False)
        Me.extBase.SetRequired(Me.lblContract, False)
        Me.lblContract.Size = New System.Drawing.Size(100, 16)
        Me.lblContract.TabIndex = 610
        Me.lblContract.UseMnemonic = False
        '
        'lblSelfReported
        '
        Me.lblSelfReported.AutoSize = True
        Me.lblSelfReported.Location = New System.Drawing.Point(116, 174)
        Me.lblSelfReported.Name = "lblSelfReported"
        Me.extBase.SetNeverResize(Me.lblSelfReported, False)
        Me.extBase.SetRequired(Me.lblSelfReported, False)
        Me.lblSelfReported.Size = New System.Drawing.Size(74, 13)
        Me.lblSelfReported.TabIndex = 612
        Me.lblSelfReported.Text = "Self-Reported"
        Me.lblSelfReported.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblSelfReported.UseMnemonic = False
        '
        'txtDetails
        '
        Me.extBase.SetCanBeNegative(Me.txtDetails, False)
        Me.txtDetails.DataBindings.Add(New WicBinding("Text", Me.bsParticipantRX, "SelfReportingDetail", True))
        Me.extBase.SetIntegerLength(Me.txtDetails, CType(0, Byte))
        Me.txtDetails.Location = New System.Drawing.Point(272, 174)
        Me.txtDetails.MaxLength = 70
        Me.txtDetails.Name = "txtDetails"
        Me.txtDetails.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtDetails.Size = New System.Drawing.Size(440, 20)
        Me.txtDetails.TabIndex = 4
        Me.extBase.SetValueType(Me.txtDetails, TALMEBEX.Infrastructure.Control.AcceptedType.String)
        '
        'lblWICFormulaLevel
        '
        Me.lblWICFormulaLevel.DataBindings.Add(New WicBinding("Text", Me.bsParticipantRX, "BFLevelDescription", True))
        Me.lblWICFormulaLevel.Location = New System.Drawing.Point(473, 131)
        Me.lblWICFormulaLevel.Name = "lblWICFormulaLevel"
        Me.extBase.SetNeverResize(Me.lblWICFormulaLevel, False)
        Me.extBase.SetRequired(Me.lblWICFormulaLevel, False)
        Me.lblWICFormulaLevel.Size = New System.Drawing.Size(180, 16)
        Me.lblWICFormulaLevel.TabIndex = 614
        Me.lblWICFormulaLevel.UseMnemonic = False
        '
        'lblSpecialDietReason
        '
        Me.lblSpecialDietReason.Location = New System.Drawing.Point(227, 152)
        Me.lblSpecialDietReason.Name = "lblSpecialDietReason"
        Me.extBase.SetNeverResize(Me.lblSpecialDietReason, False)
        Me.extBase.SetRequired(Me.lblSpecialDietReason, False)
        Me.lblSpecialDietReason.Size = New System.Drawing.Size(244, 16)
        Me.lblSpecialDietReason.TabIndex = 615
        Me.lblSpecialDietReason.Text = "(Prescribed Formula/Food, Religious Reason)"
        Me.lblSpecialDietReason.UseMnemonic = False
        '
        'lblDetails
        '
        Me.lblDetails.Location = New System.Drawing.Point(224, 174)
        Me.lblDetails.Name = "lblDetails"
        Me.extBase.SetNeverResize(Me.lblDetails, False)
        Me.extBase.SetRequired(Me.lblDetails, False)
        Me.lblDetails.Size = New System.Drawing.Size(45, 13)
        Me.lblDetails.TabIndex = 616
        Me.lblDetails.Text = "Details"
        Me.lblDetails.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblDetails.UseMnemonic = False
        '
        'lblDuplicate
        '
        Me.lblDuplicate.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDuplicate.ForeColor = System.Drawing.Color.Red
        Me.lblDuplicate.Location = New System.Drawing.Point(659, 131)
        Me.lblDuplicate.Name = "lblDuplicate"
        Me.extBase.SetNeverResize(Me.lblDuplicate, False)
        Me.extBase.SetRequired(Me.lblDuplicate, False)
        Me.lblDuplicate.Size = New System.Drawing.Size(90, 13)
        Me.lblDuplicate.TabIndex = 617
        Me.lblDuplicate.UseMnemonic = False
        '
        'rdoFull
        '
        Me.rdoFull.AutoSize = True
        Me.rdoFull.Checked = True
        Me.rdoFull.Location = New System.Drawing.Point(35, 8)
        Me.rdoFull.Name = "rdoFull"
        Me.rdoFull.Size = New System.Drawing.Size(41, 17)
        Me.rdoFull.TabIndex = 0
        Me.rdoFull.TabStop = True
        Me.rdoFull.Text = "Full"
        Me.extBase.SetToggle(Me.rdoFull, False)
        Me.rdoFull.UseVisualStyleBackColor = True
        '
        'rdoTwoThirds
        '
        Me.rdoTwoThirds.AutoSize = True
        Me.rdoTwoThirds.Location = New System.Drawing.Point(83, 8)
        Me.rdoTwoThirds.Name = "rdoTwoThirds"
        Me.rdoTwoThirds.Size = New System.Drawing.Size(41, 17)
        Me.rdoTwoThirds.TabIndex = 1
        Me.rdoTwoThirds.Text = "2/3"
        Me.extBase.SetToggle(Me.rdoTwoThirds, False)
        Me.rdoTwoThirds.UseVisualStyleBackColor = True
        '
        'rdoOneThird
        '
        Me.rdoOneThird.AutoSize = True
        Me.rdoOneThird.Location = New System.Drawing.Point(130, 8)
        Me.rdoOneThird.Name = "rdoOneThird"
        Me.rdoOneThird.Size = New System.Drawing.Size(41, 17)
        Me.rdoOneThird.TabIndex = 2
        Me.rdoOneThird.Text = "1/3"
        Me.extBase.SetToggle(Me.rdoOneThird, False)
        Me.rdoOneThird.UseVisualStyleBackColor = True
        '
        'lbl1stDay
        '
        Me.lbl1stDay.Location = New System.Drawing.Point(687, 231)
        Me.lbl1stDay.Name = "lbl1stDay"
        Me.extBase.SetNeverResize(Me.lbl1stDay, False)
        Me.extBase.SetRequired(Me.lbl1stDay, False)
        Me.lbl1stDay.Size = New System.Drawing.Size(48, 13)
        Me.lbl1stDay.TabIndex = 618
        Me.lbl1stDay.Text = "1st Day:"
        Me.lbl1stDay.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lbl1stDay.UseMnemonic = False
        '
        'btnVerify
        '
        Me.btnVerify.Location = New System.Drawing.Point(6, 174)
        Me.btnVerify.Name = "btnVerify"
        Me.btnVerify.Size = New System.Drawing.Size(85, 23)
        Me.btnVerify.TabIndex = 10
        Me.btnVerify.Text = "Ver&ify"
        Me.btnVerify.UseVisualStyleBackColor = True
        '
        'btnCopy
        '
        Me.btnCopy.Location = New System.Drawing.Point(6, 202)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New System.Drawing.Size(85, 23)
        Me.btnCopy.TabIndex = 11
        Me.btnCopy.Text = "Cop&y"
        Me.btnCopy.UseVisualStyleBackColor = True
        '
        'chkSpecialDiet
        '
        Me.chkSpecialDiet.AutoSize = True
        Me.chkSpecialDiet.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkSpecialDiet.DataBindings.Add(New WicBinding("Checked", Me.bsParticipantRX, "SpecialDietIn", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.chkSpecialDiet.Location = New System.Drawing.Point(196, 152)
        Me.chkSpecialDiet.Name = "chkSpecialDiet"
        Me.chkSpecialDiet.Size = New System.Drawing.Size(15, 14)
        Me.chkSpecialDiet.TabIndex = 1
        Me.chkSpecialDiet.UseVisualStyleBackColor = True
        '
        'chkLockPackageUse
        '
        Me.chkLockPackageUse.AutoSize = True
        Me.chkLockPackageUse.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkLockPackageUse.DataBindings.Add(New WicBinding("Checked", Me.bsParticipantRX, "LockUseofPkgIn", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.chkLockPackageUse.Location = New System.Drawing.Point(410, 131)
        Me.chkLockPackageUse.Name = "chkLockPackageUse"
        Me.chkLockPackageUse.Size = New System.Drawing.Size(15, 14)
        Me.chkLockPackageUse.TabIndex = 0
        Me.chkLockPackageUse.UseVisualStyleBackColor = True
        '
        'cboModelFoodPackageSelector
        '
        Me.cboModelFoodPackageSelector.AllowNull = False
        Me.cboModelFoodPackageSelector.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboModelFoodPackageSelector.FormattingEnabled = True
        Me.cboModelFoodPackageSelector.Location = New System.Drawing.Point(272, 200)
        Me.cboModelFoodPackageSelector.MyActiveList = Nothing
        Me.cboModelFoodPackageSelector.MyList = Nothing
        Me.cboModelFoodPackageSelector.Name = "cboModelFoodPackageSelector"
        Me.cboModelFoodPackageSelector.ReadOnly = False
        Me.cboModelFoodPackageSelector.Size = New System.Drawing.Size(440, 21)
        Me.cboModelFoodPackageSelector.TabIndex = 5
        Me.cboModelFoodPackageSelector.Type = TALMEBEX.Infrastructure.Control.AcceptedType.[String]
        '
        'btnAddFood
        '
        Me.btnAddFood.Location = New System.Drawing.Point(6, 292)
        Me.btnAddFood.Name = "btnAddFood"
        Me.btnAddFood.Size = New System.Drawing.Size(85, 23)
        Me.btnAddFood.TabIndex = 12
        Me.btnAddFood.Text = "Add Food"
        Me.btnAddFood.UseVisualStyleBackColor = True
        '
        'btnRemoveFood
        '
        Me.btnRemoveFood.Location = New System.Drawing.Point(6, 318)
        Me.btnRemoveFood.Name = "btnRemoveFood"
        Me.btnRemoveFood.Size = New System.Drawing.Size(85, 23)
        Me.btnRemoveFood.TabIndex = 13
        Me.btnRemoveFood.Text = "Remove Food"
        Me.btnRemoveFood.UseVisualStyleBackColor = True
        '
        'btnRemoveFI
        '
        Me.btnRemoveFI.Location = New System.Drawing.Point(6, 374)
        Me.btnRemoveFI.Name = "btnRemoveFI"
        Me.btnRemoveFI.Size = New System.Drawing.Size(85, 23)
        Me.btnRemoveFI.TabIndex = 15
        Me.btnRemoveFI.Text = "Remove FI"
        Me.btnRemoveFI.UseVisualStyleBackColor = True
        '
        'btnAddFI
        '
        Me.btnAddFI.Location = New System.Drawing.Point(6, 348)
        Me.btnAddFI.Name = "btnAddFI"
        Me.btnAddFI.Size = New System.Drawing.Size(85, 23)
        Me.btnAddFI.TabIndex = 14
        Me.btnAddFI.Text = "Add FI"
        Me.btnAddFI.UseVisualStyleBackColor = True
        '
        'grdFoodPackage
        '
        Me.grdFoodPackage.AddRowButton = Nothing
        Me.grdFoodPackage.AllowUserToAddRows = False
        Me.grdFoodPackage.AllowUserToDeleteRows = False
        Me.grdFoodPackage.AllowUserToResizeRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.ControlLight
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        Me.grdFoodPackage.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.grdFoodPackage.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdFoodPackage.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.ActiveCaption
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdFoodPackage.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.grdFoodPackage.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.Color.MidnightBlue
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.Color.CadetBlue
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdFoodPackage.DefaultCellStyle = DataGridViewCellStyle7
        Me.grdFoodPackage.EnableHeadersVisualStyles = False
        Me.grdFoodPackage.GridColor = System.Drawing.SystemColors.Control
        Me.grdFoodPackage.Location = New System.Drawing.Point(100, 286)
        Me.grdFoodPackage.MultiSelect = False
        Me.grdFoodPackage.Name = "grdFoodPackage"
        Me.grdFoodPackage.RemoveRowButton = Nothing
        Me.grdFoodPackage.RowEditing = -1
        Me.grdFoodPackage.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdFoodPackage.RowHeadersDefaultCellStyle = DataGridViewCellStyle8
        Me.grdFoodPackage.RowHeadersWidth = 21
        Me.grdFoodPackage.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdFoodPackage.RowsDefaultCellStyle = DataGridViewCellStyle9
        Me.grdFoodPackage.RowValid = True
        Me.grdFoodPackage.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.grdFoodPackage.Size = New System.Drawing.Size(680, 156)
        Me.grdFoodPackage.TabIndex = 27
        '
        'colCategory
        '
        Me.colCategory.Name = "colCategory"
        '
        'colCategoryDescription
        '
        Me.colCategoryDescription.Name = "colCategoryDescription"
        '
        'colItem
        '
        Me.colItem.Name = "colItem"
        '
        'colItemDescription
        '
        Me.colItemDescription.Name = "colItemDescription"
        '
        'colMonth
        '
        Me.colMonth.Name = "colMonth"
        '
        'colTotal
        '
        Me.colTotal.Name = "colTotal"
        '
        'colDirect
        '
        Me.colDirect.Name = "colDirect"
        '
        'colStatus
        '
        Me.colStatus.Name = "colStatus"
        '
        'colUOM
        '
        Me.colUOM.Name = "colUOM"
        '
        'colMedDocID
        '
        Me.colMedDocID.Name = "colMedDocID"
        '
        'colMedDocNr
        '
        Me.colMedDocNr.Name = "colMedDocNr"
        '
        'chkSelfReported
        '
        Me.chkSelfReported.AutoSize = True
        Me.chkSelfReported.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkSelfReported.DataBindings.Add(New WicBinding("Checked", Me.bsParticipantRX, "SelfReportingIn", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.chkSelfReported.Location = New System.Drawing.Point(196, 174)
        Me.chkSelfReported.Name = "chkSelfReported"
        Me.chkSelfReported.Size = New System.Drawing.Size(15, 14)
        Me.chkSelfReported.TabIndex = 3
        Me.chkSelfReported.UseVisualStyleBackColor = True
        '
        'hpHelp
        '
        Me.hpHelp.HelpNamespace = "TALMEBEX_Help.chm"
        '
        'grpView
        '
        Me.grpView.Controls.Add(Me.rdoOneThird)
        Me.grpView.Controls.Add(Me.rdoTwoThirds)
        Me.grpView.Controls.Add(Me.rdoFull)
        Me.grpView.Location = New System.Drawing.Point(236, 221)
        Me.grpView.Name = "grpView"
        Me.grpView.Size = New System.Drawing.Size(182, 26)
        Me.grpView.TabIndex = 6
        Me.grpView.TabStop = False
        Me.grpView.Text = "View"
        '
        'cboFBIssuance
        '
        Me.cboFBIssuance.AllowNull = False
        Me.cboFBIssuance.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFBIssuance.FormattingEnabled = True
        Me.cboFBIssuance.Location = New System.Drawing.Point(509, 227)
        Me.cboFBIssuance.MyActiveList = Nothing
        Me.cboFBIssuance.MyList = Nothing
        Me.cboFBIssuance.Name = "cboFBIssuance"
        Me.cboFBIssuance.ReadOnly = False
        Me.cboFBIssuance.Size = New System.Drawing.Size(140, 21)
        Me.cboFBIssuance.TabIndex = 7
        Me.cboFBIssuance.Type = TALMEBEX.Infrastructure.Control.AcceptedType.[String]
        '
        'FoodPackageView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 500)
        Me.Controls.Add(Me.cboFBIssuance)
        Me.Controls.Add(Me.lbl1stDay)
        Me.Controls.Add(Me.grpView)
        Me.Controls.Add(Me.lblDuplicate)
        Me.Controls.Add(Me.lblDetails)
        Me.Controls.Add(Me.lblSpecialDietReason)
        Me.Controls.Add(Me.lblWICFormulaLevel)
        Me.Controls.Add(Me.txtDetails)
        Me.Controls.Add(Me.lblSelfReported)
        Me.Controls.Add(Me.chkSelfReported)
        Me.Controls.Add(Me.lblContract)
        Me.Controls.Add(Me.btnDocumentation)
        Me.Controls.Add(Me.lblLockUseOfPackage)
        Me.Controls.Add(Me.lblSpecialDiet)
        Me.Controls.Add(Me.lblFoodPackagenameData)
        Me.Controls.Add(Me.txtComment)
        Me.Controls.Add(Me.lblComment)
        Me.Controls.Add(Me.grdFoodPackage)
        Me.Controls.Add(Me.lblGridHeader)
        Me.Controls.Add(Me.btnRemoveFI)
        Me.Controls.Add(Me.btnAddFI)
        Me.Controls.Add(Me.btnRemoveFood)
        Me.Controls.Add(Me.btnAddFood)
        Me.Controls.Add(Me.lblFoodIssuanceDayData)
        Me.Controls.Add(Me.chkSpecialDiet)
        Me.Controls.Add(Me.lblFoodIssuance)
        Me.Controls.Add(Me.lblFoodPackageName)
        Me.Controls.Add(Me.cboModelFoodPackageSelector)
        Me.Controls.Add(Me.lblModelPackageSelector)
        Me.Controls.Add(Me.chkLockPackageUse)
        Me.Controls.Add(Me.lblPackageEndDateData)
        Me.Controls.Add(Me.lblPackageEndDate)
        Me.Controls.Add(Me.btnCopy)
        Me.Controls.Add(Me.btnVerify)
        Me.Controls.Add(Me.lblFoodPackageStatusVerified)
        Me.Controls.Add(Me.lblFoodPackageStatusUnVerified)
        Me.Controls.Add(Me.lblUpdatedUserName)
        Me.Controls.Add(Me.lblCreatedUserName)
        Me.hpHelp.SetHelpKeyword(Me, "/Clinic_Services_Panels/Clinic_Services_Foods_Panels/Food_Package_Panel_(FI).htm")
        Me.hpHelp.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.Name = "FoodPackageView"
        Me.PenVisible = True
        Me.hpHelp.SetShowHelp(Me, True)
        Me.Controls.SetChildIndex(Me.lblmodifiedDate, 0)
        Me.Controls.SetChildIndex(Me.lblModifiedUser, 0)
        Me.Controls.SetChildIndex(Me.lblCreatedUserName, 0)
        Me.Controls.SetChildIndex(Me.lblUpdatedUserName, 0)
        Me.Controls.SetChildIndex(Me.lblFoodPackageStatusUnVerified, 0)
        Me.Controls.SetChildIndex(Me.lblFoodPackageStatusVerified, 0)
        Me.Controls.SetChildIndex(Me.pnlHeader, 0)
        Me.Controls.SetChildIndex(Me.txtFocus, 0)
        Me.Controls.SetChildIndex(Me.btnVerify, 0)
        Me.Controls.SetChildIndex(Me.baseNavigatorUserControl, 0)
        Me.Controls.SetChildIndex(Me.btnCopy, 0)
        Me.Controls.SetChildIndex(Me.lblPackageEndDate, 0)
        Me.Controls.SetChildIndex(Me.lblPackageEndDateData, 0)
        Me.Controls.SetChildIndex(Me.chkLockPackageUse, 0)
        Me.Controls.SetChildIndex(Me.lblModelPackageSelector, 0)
        Me.Controls.SetChildIndex(Me.cboModelFoodPackageSelector, 0)
        Me.Controls.SetChildIndex(Me.lblFoodPackageName, 0)
        Me.Controls.SetChildIndex(Me.lblFoodIssuance, 0)
        Me.Controls.SetChildIndex(Me.chkSpecialDiet, 0)
        Me.Controls.SetChildIndex(Me.lblFoodIssuanceDayData, 0)
        Me.Controls.SetChildIndex(Me.btnAddFood, 0)
        Me.Controls.SetChildIndex(Me.btnRemoveFood, 0)
        Me.Controls.SetChildIndex(Me.btnAddFI, 0)
        Me.Controls.SetChildIndex(Me.btnRemoveFI, 0)
        Me.Controls.SetChildIndex(Me.lblGridHeader, 0)
        Me.Controls.SetChildIndex(Me.grdFoodPackage, 0)
        Me.Controls.SetChildIndex(Me.lblComment, 0)
        Me.Controls.SetChildIndex(Me.txtComment, 0)
        Me.Controls.SetChildIndex(Me.lblFoodPackagenameData, 0)
        Me.Controls.SetChildIndex(Me.lblSpecialDiet, 0)
        Me.Controls.SetChildIndex(Me.lblLockUseOfPackage, 0)
        Me.Controls.SetChildIndex(Me.btnDocumentation, 0)
        Me.Controls.SetChildIndex(Me.lblContract, 0)
        Me.Controls.SetChildIndex(Me.chkSelfReported, 0)
        Me.Controls.SetChildIndex(Me.lblSelfReported, 0)
        Me.Controls.SetChildIndex(Me.txtDetails, 0)
        Me.Controls.SetChildIndex(Me.lblWICFormulaLevel, 0)
        Me.Controls.SetChildIndex(Me.lblSpecialDietReason, 0)
        Me.Controls.SetChildIndex(Me.lblDetails, 0)
        Me.Controls.SetChildIndex(Me.lblDuplicate, 0)
        Me.Controls.SetChildIndex(Me.grpView, 0)
        Me.Controls.SetChildIndex(Me.lbl1stDay, 0)
        Me.Controls.SetChildIndex(Me.cboFBIssuance, 0)
        CType(Me.bsParticipant, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlHeader.ResumeLayout(False)
        CType(Me.bsParticipantRX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.bsContent, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdFoodPackage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpView.ResumeLayout(False)
        Me.grpView.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
