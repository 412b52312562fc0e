Imports TALMEBEX.Infrastructure.Control

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FPDocumentationPopup
    Inherits TALMEBEX.Infrastructure.Layout.BaseClass_Simple_Popup

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.bsDocumentation = New System.Windows.Forms.BindingSource(Me.components)
        Me.bsParticipantRx = New System.Windows.Forms.BindingSource(Me.components)
        Me.extPopupBase = New TALMEBEX.Infrastructure.Control.WICExtender(Me.components)
        Me.txtFocus = New System.Windows.Forms.TextBox()
        Me.txtAuthority = New System.Windows.Forms.TextBox()
        Me.lblAuthority = New System.Windows.Forms.Label()
        Me.lblApprovedBy = New System.Windows.Forms.Label()
        Me.txtAdditionalDetails = New System.Windows.Forms.TextBox()
        Me.lblAdditionalDetails = New System.Windows.Forms.Label()
        Me.lblMedicalDiagnosis = New System.Windows.Forms.Label()
        Me.lblRenewalDate = New System.Windows.Forms.Label()
        Me.txtApprovedBy = New System.Windows.Forms.TextBox()
        Me.lblDocID = New System.Windows.Forms.Label()
        Me.txtDocID = New System.Windows.Forms.TextBox()
        Me.rdoMedicalDoc = New TALMEBEX.Infrastructure.Control.ToggleRadioButton()
        Me.rdoReligiousReason = New TALMEBEX.Infrastructure.Control.ToggleRadioButton()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.FoodPackageDocNavigator = New TALMEBEX.Infrastructure.Control.NavigatorUserControl()
        Me.cboMedicalDiagnosis = New TALMEBEX.Infrastructure.Control.WICComboBox()
        Me.dtmRenewalDate = New TALMEBEX.Infrastructure.Control.WICDateTimePicker()
        Me.pnlMedicalDoc = New TALMEBEX.Infrastructure.Control.WICTransparentPanel()
        Me.pnlReligiousReason = New TALMEBEX.Infrastructure.Control.WICTransparentPanel()
        Me.hlpHelp = New System.Windows.Forms.HelpProvider()
        Me.btnImport = New System.Windows.Forms.Button()
        CType(Me.bsDocumentation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bsParticipantRx, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlMedicalDoc.SuspendLayout()
        Me.pnlReligiousReason.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblModifiedUser
        '
        Me.lblModifiedUser.Location = New System.Drawing.Point(47, 344)
        Me.extPopupBase.SetNeverResize(Me.lblModifiedUser, false)
        Me.extPopupBase.SetRequired(Me.lblModifiedUser, false)
        Me.lblModifiedUser.Size = New System.Drawing.Size(447, 14)
        Me.lblModifiedUser.UseMnemonic = false
        '
        'lblModifiedDate
        '
        Me.lblModifiedDate.Location = New System.Drawing.Point(516, 344)
        Me.extPopupBase.SetNeverResize(Me.lblModifiedDate, false)
        Me.extPopupBase.SetRequired(Me.lblModifiedDate, false)
        Me.lblModifiedDate.UseMnemonic = false
        '
        'bsDocumentation
        '
        Me.bsDocumentation.DataSource = Me.bsParticipantRx
        '
        'txtFocus
        '
        Me.extPopupBase.SetCanBeNegative(Me.txtFocus, false)
        Me.extPopupBase.SetIntegerLength(Me.txtFocus, CType(0, Byte))
        Me.txtFocus.Location = New System.Drawing.Point(-10, -10)
        Me.txtFocus.Name = "txtFocus"
        Me.txtFocus.Size = New System.Drawing.Size(8, 20)
        Me.txtFocus.TabIndex = 404
        Me.txtFocus.TabStop = false
        Me.extPopupBase.SetValueType(Me.txtFocus, TALMEBEX.Infrastructure.Control.AcceptedType.Text)
        '
        'txtAuthority
        '
        Me.extPopupBase.SetCanBeNegative(Me.txtAuthority, false)
        Me.extPopupBase.SetIntegerLength(Me.txtAuthority, CType(0, Byte))
        Me.txtAuthority.Location = New System.Drawing.Point(153, 224)
        Me.txtAuthority.MaxLength = 50
        Me.txtAuthority.Name = "txtAuthority"
        Me.txtAuthority.Size = New System.Drawing.Size(400, 20)
        Me.txtAuthority.TabIndex = 5
        Me.extPopupBase.SetValueType(Me.txtAuthority, TALMEBEX.Infrastructure.Control.AcceptedType.Text)
        '
        'lblAuthority
        '
        Me.lblAuthority.Location = New System.Drawing.Point(48, 225)
        Me.lblAuthority.Name = "lblAuthority"
        Me.extPopupBase.SetNeverResize(Me.lblAuthority, false)
        Me.extPopupBase.SetRequired(Me.lblAuthority, false)
        Me.lblAuthority.Size = New System.Drawing.Size(102, 20)
        Me.lblAuthority.TabIndex = 415
        Me.lblAuthority.Text = "Authority"
        Me.lblAuthority.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblAuthority.UseMnemonic = false
        '
        'lblApprovedBy
        '
        Me.lblApprovedBy.Location = New System.Drawing.Point(48, 192)
        Me.lblApprovedBy.Name = "lblApprovedBy"
        Me.extPopupBase.SetNeverResize(Me.lblApprovedBy, false)
        Me.extPopupBase.SetRequired(Me.lblApprovedBy, false)
        Me.lblApprovedBy.Size = New System.Drawing.Size(102, 20)
        Me.lblApprovedBy.TabIndex = 413
        Me.lblApprovedBy.Text = "Approved By"
        Me.lblApprovedBy.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblApprovedBy.UseMnemonic = false
        '
        'txtAdditionalDetails
        '
        Me.extPopupBase.SetCanBeNegative(Me.txtAdditionalDetails, false)
        Me.extPopupBase.SetIntegerLength(Me.txtAdditionalDetails, CType(0, Byte))
        Me.txtAdditionalDetails.Location = New System.Drawing.Point(155, 155)
        Me.txtAdditionalDetails.MaxLength = 30
        Me.txtAdditionalDetails.Name = "txtAdditionalDetails"
        Me.txtAdditionalDetails.Size = New System.Drawing.Size(400, 20)
        Me.txtAdditionalDetails.TabIndex = 3
        Me.extPopupBase.SetValueType(Me.txtAdditionalDetails, TALMEBEX.Infrastructure.Control.AcceptedType.Text)
        '
        'lblAdditionalDetails
        '
        Me.lblAdditionalDetails.Location = New System.Drawing.Point(48, 155)
        Me.lblAdditionalDetails.Name = "lblAdditionalDetails"
        Me.extPopupBase.SetNeverResize(Me.lblAdditionalDetails, false)
        Me.extPopupBase.SetRequired(Me.lblAdditionalDetails, false)
        Me.lblAdditionalDetails.Size = New System.Drawing.Size(102, 20)
        Me.lblAdditionalDetails.TabIndex = 411
        Me.lblAdditionalDetails.Text = "Additional Details"
        Me.lblAdditionalDetails.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblAdditionalDetails.UseMnemonic = false
        '
        'lblMedicalDiagnosis
        '
        Me.lblMedicalDiagnosis.Location = New System.Drawing.Point(49, 121)
        Me.lblMedicalDiagnosis.Name = "lblMedicalDiagnosis"
        Me.extPopupBase.SetNeverResize(Me.lblMedicalDiagnosis, false)
        Me.extPopupBase.SetRequired(Me.lblMedicalDiagnosis, false)
        Me.lblMedicalDiagnosis.Size = New System.Drawing.Size(101, 20)
        Me.lblMedicalDiagnosis.TabIndex = 409
        Me.lblMedicalDiagnosis.Text = "Medical Diagnosis"
        Me.lblMedicalDiagnosis.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblMedicalDiagnosis.UseMnemonic = false
        '
        'lblRenewalDate
        '
        Me.lblRenewalDate.Location = New System.Drawing.Point(12, 87)
        Me.lblRenewalDate.Name = "lblRenewalDate"
        Me.extPopupBase.SetNeverResize(Me.lblRenewalDate, false)
        Me.extPopupBase.SetRequired(Me.lblRenewalDate, false)
        Me.lblRenewalDate.Size = New System.Drawing.Size(138, 20)
        Me.lblRenewalDate.TabIndex = 406
        Me.lblRenewalDate.Text = "Rx Expiration Date"
        Me.lblRenewalDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblRenewalDate.UseMnemonic = false
        '
        'txtApprovedBy
        '
        Me.extPopupBase.SetCanBeNegative(Me.txtApprovedBy, false)
        Me.extPopupBase.SetIntegerLength(Me.txtApprovedBy, CType(0, Byte))
        Me.txtApprovedBy.Location = New System.Drawing.Point(153, 194)
        Me.txtApprovedBy.MaxLength = 50
        Me.txtApprovedBy.Name = "txtApprovedBy"
        Me.txtApprovedBy.Size = New System.Drawing.Size(400, 20)
        Me.txtApprovedBy.TabIndex = 4
        Me.extPopupBase.SetValueType(Me.txtApprovedBy, TALMEBEX.Infrastructure.Control.AcceptedType.Text)
        '
        'lblDocID
        '
        Me.lblDocID.Location = New System.Drawing.Point(48, 259)
        Me.lblDocID.Name = "lblDocID"
        Me.extPopupBase.SetNeverResize(Me.lblDocID, false)
        Me.extPopupBase.SetRequired(Me.lblDocID, false)
        Me.lblDocID.Size = New System.Drawing.Size(102, 20)
        Me.lblDocID.TabIndex = 419
        Me.lblDocID.Text = "Doc ID"
        Me.lblDocID.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblDocID.UseMnemonic = false
        '
        'txtDocID
        '
        Me.extPopupBase.SetCanBeNegative(Me.txtDocID, false)
        Me.extPopupBase.SetIntegerLength(Me.txtDocID, CType(0, Byte))
        Me.txtDocID.Location = New System.Drawing.Point(153, 260)
        Me.txtDocID.MaxLength = 1
        Me.txtDocID.Name = "txtDocID"
        Me.txtDocID.Size = New System.Drawing.Size(29, 20)
        Me.txtDocID.TabIndex = 6
        Me.extPopupBase.SetValueType(Me.txtDocID, TALMEBEX.Infrastructure.Control.AcceptedType.Int32)
        '
        'rdoMedicalDoc
        '
        Me.rdoMedicalDoc.AutoSize = true
        Me.rdoMedicalDoc.CanBeNull = false
        Me.rdoMedicalDoc.ChildControl = Nothing
        Me.rdoMedicalDoc.ControlName = Nothing
        Me.rdoMedicalDoc.Location = New System.Drawing.Point(13, 3)
        Me.rdoMedicalDoc.Name = "rdoMedicalDoc"
        Me.rdoMedicalDoc.ReadOnly = false
        Me.rdoMedicalDoc.Size = New System.Drawing.Size(135, 17)
        Me.rdoMedicalDoc.StillToggling = false
        Me.rdoMedicalDoc.TabIndex = 8
        Me.rdoMedicalDoc.TabStop = true
        Me.rdoMedicalDoc.Text = "Medical Documentation"
        Me.extPopupBase.SetToggle(Me.rdoMedicalDoc, true)
        Me.rdoMedicalDoc.Toggling = false
        Me.rdoMedicalDoc.UseVisualStyleBackColor = true
        '
        'rdoReligiousReason
        '
        Me.rdoReligiousReason.AutoSize = true
        Me.rdoReligiousReason.CanBeNull = false
        Me.rdoReligiousReason.ChildControl = Nothing
        Me.rdoReligiousReason.ControlName = Nothing
        Me.rdoReligiousReason.Location = New System.Drawing.Point(14, 3)
        Me.rdoReligiousReason.Name = "rdoReligiousReason"
        Me.rdoReligiousReason.ReadOnly = false
        Me.rdoReligiousReason.Size = New System.Drawing.Size(106, 17)
        Me.rdoReligiousReason.StillToggling = false
        Me.rdoReligiousReason.TabIndex = 9
        Me.rdoReligiousReason.TabStop = true
        Me.rdoReligiousReason.Text = "Religious Reason"
        Me.extPopupBase.SetToggle(Me.rdoReligiousReason, true)
        Me.rdoReligiousReason.Toggling = false
        Me.rdoReligiousReason.UseVisualStyleBackColor = true
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(274, 298)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 7
        Me.btnClose.Text = "&Close"
        Me.btnClose.UseVisualStyleBackColor = true
        '
        'FoodPackageDocNavigator
        '
        Me.FoodPackageDocNavigator.AnyError = false
        Me.FoodPackageDocNavigator.BindingSource = Nothing
        Me.FoodPackageDocNavigator.CurrentlyAdding = false
        Me.FoodPackageDocNavigator.CurrentlyEditing = false
        Me.FoodPackageDocNavigator.DateValue = New Date(CType(0,Long))
        Me.FoodPackageDocNavigator.DisplayMember = ""
        Me.FoodPackageDocNavigator.Location = New System.Drawing.Point(0, 0)
        Me.FoodPackageDocNavigator.MychildNavigator = Nothing
        Me.FoodPackageDocNavigator.MyParentNavigator = Nothing
        Me.FoodPackageDocNavigator.Name = "FoodPackageDocNavigator"
        Me.FoodPackageDocNavigator.NavigatorAddIsEnabled = true
        Me.FoodPackageDocNavigator.NavigatorAddIsUsed = true
        Me.FoodPackageDocNavigator.NavigatorDeleteIsEnabled = false
        Me.FoodPackageDocNavigator.NavigatorDeleteIsUsed = false
        Me.FoodPackageDocNavigator.NavigatorEditIsEnabled = true
        Me.FoodPackageDocNavigator.NavigatorEditIsUsed = true
        Me.FoodPackageDocNavigator.NavigatorLabelText = "Effective Date"
        Me.FoodPackageDocNavigator.PenEnabled = false
        Me.FoodPackageDocNavigator.PenVisible = false
        Me.FoodPackageDocNavigator.Size = New System.Drawing.Size(626, 25)
        Me.FoodPackageDocNavigator.TabIndex = 10
        Me.FoodPackageDocNavigator.UseDateTimeOffset = false
        Me.FoodPackageDocNavigator.ValueMember = ""
        '
        'cboMedicalDiagnosis
        '
        Me.cboMedicalDiagnosis.AllowNull = false
        Me.cboMedicalDiagnosis.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMedicalDiagnosis.FormattingEnabled = true
        Me.cboMedicalDiagnosis.Location = New System.Drawing.Point(155, 120)
        Me.cboMedicalDiagnosis.MyActiveList = Nothing
        Me.cboMedicalDiagnosis.MyList = Nothing
        Me.cboMedicalDiagnosis.Name = "cboMedicalDiagnosis"
        Me.cboMedicalDiagnosis.ReadOnly = false
        Me.cboMedicalDiagnosis.Size = New System.Drawing.Size(400, 21)
        Me.cboMedicalDiagnosis.TabIndex = 2
        Me.cboMedicalDiagnosis.Type = TALMEBEX.Infrastructure.Control.AcceptedType.Text
        '
        'dtmRenewalDate
        '
        Me.dtmRenewalDate.BindType = TALMEBEX.Infrastructure.Control.WICDateTimePicker.BindTypes.DateOnly
        Me.dtmRenewalDate.CalendarForeColor = System.Drawing.Color.Empty
        Me.dtmRenewalDate.CalendarMonthBackground = System.Drawing.Color.Empty
        Me.dtmRenewalDate.CanBeNull = true
        Me.dtmRenewalDate.CustomFormat = "MM/dd/yyyy"
        Me.dtmRenewalDate.DateAsSaved = New System.DateTimeOffset(1, 1, 1, 0, 0, 0, 0, System.TimeSpan.Parse("00:00:00"))
        Me.dtmRenewalDate.DateOnly = New Date(CType(0,Long))
        Me.dtmRenewalDate.DateType = TALMEBEX.Infrastructure.Control.WICDateTimePicker.DateTypes.DateOnly
        Me.dtmRenewalDate.IncompleteDate = false
        Me.dtmRenewalDate.Location = New System.Drawing.Point(155, 86)
        Me.dtmRenewalDate.MaxDate = New Date(2079, 6, 6, 23, 59, 59, 0)
        Me.dtmRenewalDate.MinDate = New Date(1900, 1, 1, 0, 0, 0, 0)
        Me.dtmRenewalDate.Name = "dtmRenewalDate"
        Me.dtmRenewalDate.NullableDateAsSaved = New System.DateTimeOffset(1, 1, 1, 0, 0, 0, 0, System.TimeSpan.Parse("00:00:00"))
        Me.dtmRenewalDate.Offset = New System.DateTimeOffset(1, 1, 1, 0, 0, 0, 0, System.TimeSpan.Parse("-05:00:00"))
        Me.dtmRenewalDate.ReadOnly = false
        Me.dtmRenewalDate.Size = New System.Drawing.Size(100, 20)
        Me.dtmRenewalDate.SuppressValidation = false
        Me.dtmRenewalDate.TabIndex = 1
        Me.dtmRenewalDate.UseTime = false
        Me.dtmRenewalDate.UseUTC = false
        Me.dtmRenewalDate.UsingShortDate = false
        Me.dtmRenewalDate.Value = New Date(CType(0,Long))
        '
        'pnlMedicalDoc
        '
        Me.pnlMedicalDoc.Controls.Add(Me.rdoMedicalDoc)
        Me.pnlMedicalDoc.Location = New System.Drawing.Point(153, 41)
        Me.pnlMedicalDoc.Name = "pnlMedicalDoc"
        Me.pnlMedicalDoc.Size = New System.Drawing.Size(151, 27)
        Me.pnlMedicalDoc.TabIndex = 420
        '
        'pnlReligiousReason
        '
        Me.pnlReligiousReason.Controls.Add(Me.rdoReligiousReason)
        Me.pnlReligiousReason.Location = New System.Drawing.Point(337, 41)
        Me.pnlReligiousReason.Name = "pnlReligiousReason"
        Me.pnlReligiousReason.Size = New System.Drawing.Size(151, 28)
        Me.pnlReligiousReason.TabIndex = 421
        '
        'hlpHelp
        '
        Me.hlpHelp.HelpNamespace = "TALMEBEX_Help.chm"
        '
        'btnImport
        '
        Me.btnImport.Font = New System.Drawing.Font("Tahoma", 8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnImport.Location = New System.Drawing.Point(513, 0)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(113, 23)
        Me.btnImport.TabIndex = 422
        Me.btnImport.Text = "Import From HIE"
        Me.btnImport.UseVisualStyleBackColor = true
        '
        'FPDocumentationPopup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(631, 397)
        Me.ControlBox = false
        Me.Controls.Add(Me.btnImport)
        Me.Controls.Add(Me.pnlReligiousReason)
        Me.Controls.Add(Me.pnlMedicalDoc)
        Me.Controls.Add(Me.txtDocID)
        Me.Controls.Add(Me.lblDocID)
        Me.Controls.Add(Me.txtApprovedBy)
        Me.Controls.Add(Me.txtAuthority)
        Me.Controls.Add(Me.lblAuthority)
        Me.Controls.Add(Me.lblApprovedBy)
        Me.Controls.Add(Me.txtAdditionalDetails)
        Me.Controls.Add(Me.lblAdditionalDetails)
        Me.Controls.Add(Me.cboMedicalDiagnosis)
        Me.Controls.Add(Me.lblMedicalDiagnosis)
        Me.Controls.Add(Me.dtmRenewalDate)
        Me.Controls.Add(Me.lblRenewalDate)
        Me.Controls.Add(Me.FoodPackageDocNavigator)
        Me.Controls.Add(Me.txtFocus)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.hlpHelp.SetHelpKeyword(Me, "/Clinic_Services_Panels/Clinic_Services_Foods_Panels/Food_Package_Documentation"& _ 
        "_Pop-up_Window.htm")
        Me.hlpHelp.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.Name = "FPDocumentationPopup"
        Me.hlpHelp.SetShowHelp(Me, true)
        Me.Controls.SetChildIndex(Me.lblModifiedDate, 0)
        Me.Controls.SetChildIndex(Me.lblModifiedUser, 0)
        Me.Controls.SetChildIndex(Me.btnClose, 0)
        Me.Controls.SetChildIndex(Me.txtFocus, 0)
        Me.Controls.SetChildIndex(Me.FoodPackageDocNavigator, 0)
        Me.Controls.SetChildIndex(Me.lblRenewalDate, 0)
        Me.Controls.SetChildIndex(Me.dtmRenewalDate, 0)
        Me.Controls.SetChildIndex(Me.lblMedicalDiagnosis, 0)
        Me.Controls.SetChildIndex(Me.cboMedicalDiagnosis, 0)
        Me.Controls.SetChildIndex(Me.lblAdditionalDetails, 0)
        Me.Controls.SetChildIndex(Me.txtAdditionalDetails, 0)
        Me.Controls.SetChildIndex(Me.lblApprovedBy, 0)
        Me.Controls.SetChildIndex(Me.lblAuthority, 0)
        Me.Controls.SetChildIndex(Me.txtAuthority, 0)
        Me.Controls.SetChildIndex(Me.txtApprovedBy, 0)
        Me.Controls.SetChildIndex(Me.lblDocID, 0)
        Me.Controls.SetChildIndex(Me.txtDocID, 0)
        Me.Controls.SetChildIndex(Me.pnlMedicalDoc, 0)
        Me.Controls.SetChildIndex(Me.pnlReligiousReason, 0)
        Me.Controls.SetChildIndex(Me.btnImport, 0)
        CType(Me.bsDocumentation, System.ComponentModel.ISupportInitialize).EndInit
        CType(Me.bsParticipantRx, System.ComponentModel.ISupportInitialize).EndInit
        Me.pnlMedicalDoc.ResumeLayout(false)
        Me.pnlMedicalDoc.PerformLayout
        Me.pnlReligiousReason.ResumeLayout(false)
        Me.pnlReligiousReason.PerformLayout
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents bsDocumentation As System.Windows.Forms.BindingSource
    Friend WithEvents extPopupBase As TALMEBEX.Infrastructure.Control.WICExtender
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents txtFocus As System.Windows.Forms.TextBox
    Friend WithEvents FoodPackageDocNavigator As TALMEBEX.Infrastructure.Control.NavigatorUserControl
    Friend WithEvents txtAuthority As System.Windows.Forms.TextBox
    Friend WithEvents lblAuthority As System.Windows.Forms.Label
    Friend WithEvents lblApprovedBy As System.Windows.Forms.Label
    Friend WithEvents txtAdditionalDetails As System.Windows.Forms.TextBox
    Friend WithEvents lblAdditionalDetails As System.Windows.Forms.Label
    Friend WithEvents cboMedicalDiagnosis As TALMEBEX.Infrastructure.Control.WICComboBox
    Friend WithEvents lblMedicalDiagnosis As System.Windows.Forms.Label
    Friend WithEvents dtmRenewalDate As TALMEBEX.Infrastructure.Control.WICDateTimePicker
    Friend WithEvents lblRenewalDate As System.Windows.Forms.Label
    Friend WithEvents txtApprovedBy As System.Windows.Forms.TextBox
    Friend WithEvents lblDocID As System.Windows.Forms.Label
    Friend WithEvents txtDocID As System.Windows.Forms.TextBox
    Friend WithEvents rdoMedicalDoc As TALMEBEX.Infrastructure.Control.ToggleRadioButton
    Friend WithEvents rdoReligiousReason As TALMEBEX.Infrastructure.Control.ToggleRadioButton
    Friend WithEvents bsParticipantRx As System.Windows.Forms.BindingSource
    Friend WithEvents pnlMedicalDoc As TALMEBEX.Infrastructure.Control.WICTransparentPanel
    Friend WithEvents pnlReligiousReason As TALMEBEX.Infrastructure.Control.WICTransparentPanel
    Friend WithEvents hlpHelp As System.Windows.Forms.HelpProvider
    Friend WithEvents btnImport As System.Windows.Forms.Button
End Class
