Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services

Namespace TALMEBEX.ClinicServicesDataModule

    ''' <summary>
    ''' Base of the clinic services screens that work on one participant at a time. The header
    ''' shows the family's participants (bsParticipant, moved by the navigator bngPrimary) with
    ''' the current one's details, and a switch to include over-age and deceased participants.
    ''' Below it, baseNavigatorUserControl navigates the screen's own records; its add, edit,
    ''' delete and date entry reach the overridable hooks. The screen's controls go below that.
    ''' </summary>
    Public Class BaseClass_ParticipantHeader_Navigator_Form
        Inherits Form

#Region " Controls "

        Protected WithEvents bsParticipant As BindingSource
        Protected WithEvents baseNavigatorUserControl As NavigatorUserControl
        Protected bngPrimary As NavigatorUserControl
        Protected pnlHeader As Panel
        Protected txtFocus As TextBox
        Protected ttpLabels As ToolTip
        Protected lblmodifiedDate As Label
        Protected lblModifiedUser As Label

        Protected lblCategory, lblCategoryData, lblDOB, lblDOBData, lblAgeData, lblWICStatus, lblWICStatusData,
                  lblCertEnd, lblCertEndData, lblEDD, lblEDDData, lblGAA, lblGAAData, lblWeeksGest, lblWeeksGestData,
                  lblLastFB, lblLastFBData, lblBFDescriptionData As Label
        Protected lblFMInd, lblFosterInd, lblHighRiskInd, lblSpecialNeedsInd, lblInterpreterInd, lblBreastPumpInd,
                  lblBloodWorkInd, lblMiscarriageInd As Label

        Private lblHeaderTitle As Label
        Private WithEvents chkShowOverAgeDeceased As CheckBox

#End Region

#Region " Member Variables "

        Protected _canAdd As Boolean
        Protected _canEdit As Boolean
        Protected _canDelete As Boolean
        ''' <summary>
        ''' The screen validates its changes only while this is set (an add or edit is going on).
        ''' </summary>
        Protected _enableValidate As Boolean

        Private _components As System.ComponentModel.IContainer
        Private _dataModuleService As IClinicServicesDataModuleService
        Private _workItem As WorkItem
        ''' <summary>
        ''' True while the over-age switch is set from the data module, not by the user.
        ''' </summary>
        Private _settingToggle As Boolean

#End Region

        Public Sub New()
            _components = New System.ComponentModel.Container()
            SuspendLayout()
            bsParticipant = New BindingSource(_components) With {.DataSource = New ClientList(Of cParticipant)}
            ttpLabels = New ToolTip(_components)
            pnlHeader = New Panel() With {.Name = "pnlHeader", .Dock = DockStyle.Top, .Height = 99, .BorderStyle = BorderStyle.FixedSingle}
            pnlHeader.SuspendLayout()

            bngPrimary = New NavigatorUserControl() With {.Name = "bngPrimary", .Dock = DockStyle.Top, .Height = 27, .NavigatorLabelText = "Participant",
                                                         .NavigatorAddIsUsed = False, .NavigatorEditIsUsed = False, .NavigatorDeleteIsUsed = False,
                                                         .DisplayMember = "FullNameFirstNameFirst", .ValueMember = "ID"}
            bngPrimary.cboNavigator.Width = 220
            bngPrimary.BindingSource = bsParticipant
            pnlHeader.Controls.Add(bngPrimary)
            lblHeaderTitle = New Label() With {.Name = "lblHeaderTitle", .Location = New Point(480, 3), .Size = New Size(312, 20), .TextAlign = ContentAlignment.MiddleRight,
                                               .Font = New Font(Font.FontFamily, 10, FontStyle.Bold), .UseMnemonic = False}
            pnlHeader.Controls.Add(lblHeaderTitle)
            lblHeaderTitle.BringToFront()

            ' Three rows of caption/value pairs in four columns.
            lblCategory = Caption("lblCategory", "Category:", 0, 0)
            lblCategoryData = Data("lblCategoryData", "CategoryDescription", 0, 0, 140)
            lblDOB = Caption("lblDOB", "DOB:", 1, 0)
            lblDOBData = Data("lblDOBData", "BirthDtDisplay", 1, 0, 80)
            lblAgeData = Data("lblAgeData", "AgeDisplay", 1, 0, 95, 82)
            lblWICStatus = Caption("lblWICStatus", "WIC Status:", 2, 0)
            lblWICStatusData = Data("lblWICStatusData", "WICStatusDescription", 2, 0, 82)
            lblCertEnd = Caption("lblCertEnd", "Cert End:", 3, 0)
            lblCertEndData = Data("lblCertEndData", "CertEndDisplay", 3, 0, 80)
            lblEDD = Caption("lblEDD", "EDD:", 0, 1)
            lblEDDData = Data("lblEDDData", "EDDDisplay", 0, 1, 140)
            lblGAA = Caption("lblGAA", "Gest. Age:", 1, 1)
            lblGAAData = Data("lblGAAData", "GestationalAgeDisplay", 1, 1, 177)
            lblWeeksGest = Caption("lblWeeksGest", "Weeks Gest.:", 2, 1)
            lblWeeksGestData = Data("lblWeeksGestData", "WeeksGestationDisplay", 2, 1, 82)
            lblLastFB = Caption("lblLastFB", "Last FB:", 3, 1)
            lblLastFBData = Data("lblLastFBData", "LastFBDisplay", 3, 1, 80)
            Caption("lblBFDescription", "BF Status:", 0, 2)
            lblBFDescriptionData = Data("lblBFDescriptionData", "BreastfeedingDescription", 0, 2, 140)

            ' Indicator badges. Only the foster flag has data here; the others stay hidden.
            lblFMInd = Indicator("lblFMInd", "FM", 0)
            lblFosterInd = Indicator("lblFosterInd", "FC", 1)
            lblHighRiskInd = Indicator("lblHighRiskInd", "HR", 2)
            lblSpecialNeedsInd = Indicator("lblSpecialNeedsInd", "SN", 3)
            lblInterpreterInd = Indicator("lblInterpreterInd", "INT", 4)
            lblBreastPumpInd = Indicator("lblBreastPumpInd", "BP", 5)
            lblBloodWorkInd = Indicator("lblBloodWorkInd", "BW", 6)
            lblMiscarriageInd = Indicator("lblMiscarriageInd", "MC", 7)
            lblFosterInd.Visible = True
            lblFosterInd.DataBindings.Add(New WicBinding("Visible", bsParticipant, "IsFosterChild", True, DataSourceUpdateMode.Never))

            chkShowOverAgeDeceased = New CheckBox() With {.Name = "chkShowOverAgeDeceased", .Text = "Show over-age/deceased", .Location = New Point(_columnX(2) + 20, 74),
                                                          .Size = New Size(200, 20), .UseVisualStyleBackColor = True}
            pnlHeader.Controls.Add(chkShowOverAgeDeceased)

            baseNavigatorUserControl = New NavigatorUserControl() With {.Name = "baseNavigatorUserControl", .Location = New Point(0, 101), .Size = New Size(800, 25)}
            txtFocus = New TextBox() With {.Name = "txtFocus", .Location = New Point(-10, -10), .Size = New Size(8, 20), .TabStop = False}
            lblModifiedUser = New Label() With {.Name = "lblModifiedUser", .Location = New Point(0, 486), .Size = New Size(370, 14), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
            lblmodifiedDate = New Label() With {.Name = "lblmodifiedDate", .Location = New Point(600, 486), .Size = New Size(200, 14),
                                                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .TextAlign = ContentAlignment.TopRight}
            ClientSize = New Size(800, 500)
            Controls.AddRange(New Control() {baseNavigatorUserControl, txtFocus, lblModifiedUser, lblmodifiedDate, pnlHeader})
            pnlHeader.ResumeLayout(False)
            ResumeLayout(False)
            ' Set here so the header's bindings attach now: Mono gives a form hosted in a workspace
            ' (not top level) a binding context without telling the controls nested in its panels.
            BindingContext = New BindingContext()
        End Sub

#Region " Header Layout "

        Private Shared ReadOnly _columnX As Integer() = {2, 222, 478, 640}

        Private Function Caption(ByVal name As String, ByVal text As String, ByVal column As Integer, ByVal row As Integer) As Label
            Dim lbl As New Label() With {.Name = name, .Text = text, .Location = New Point(_columnX(column), 30 + row * 22), .Size = New Size(75, 20),
                                         .TextAlign = ContentAlignment.MiddleRight, .UseMnemonic = False}
            pnlHeader.Controls.Add(lbl)
            Return lbl
        End Function

        ''' <summary>
        ''' A value label bound to a display property of the current participant; a missing
        ''' value shows blank.
        ''' </summary>
        Private Function Data(ByVal name As String, ByVal member As String, ByVal column As Integer, ByVal row As Integer, ByVal width As Integer, Optional ByVal offset As Integer = 0) As Label
            Dim lbl As New Label() With {.Name = name, .Location = New Point(_columnX(column) + 77 + offset, 30 + row * 22), .Size = New Size(width, 20),
                                         .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font(Font, FontStyle.Bold), .UseMnemonic = False, .AutoEllipsis = True}
            lbl.DataBindings.Add(New WicBinding("Text", bsParticipant, member, True))
            pnlHeader.Controls.Add(lbl)
            Return lbl
        End Function

        Private Function Indicator(ByVal name As String, ByVal text As String, ByVal index As Integer) As Label
            Dim lbl As New Label() With {.Name = name, .Text = text, .Location = New Point(_columnX(1) + 4 + index * 30, 76), .Size = New Size(28, 16),
                                         .TextAlign = ContentAlignment.MiddleCenter, .BorderStyle = BorderStyle.FixedSingle, .ForeColor = Color.DarkBlue,
                                         .Visible = False, .UseMnemonic = False}
            pnlHeader.Controls.Add(lbl)
            Return lbl
        End Function

#End Region

#Region " Properties "

        ''' <summary>
        ''' The data module, injected by the work item; it supplies the participants and keeps
        ''' the current participant and the over-age switch.
        ''' </summary>
        <ServiceDependency()>
        Public WriteOnly Property DataModuleService() As IClinicServicesDataModuleService
            Set(ByVal value As IClinicServicesDataModuleService)
                _dataModuleService = value
            End Set
        End Property

        ''' <summary>
        ''' The screen's work item, injected; the over-age switch fires its topic there.
        ''' </summary>
        <ServiceDependency()>
        Public WriteOnly Property WorkItem() As WorkItem
            Set(ByVal value As WorkItem)
                _workItem = value
            End Set
        End Property

        Protected ReadOnly Property CurrentParticipant() As cParticipant
            Get
                Return TryCast(bsParticipant.Current, cParticipant)
            End Get
        End Property

        Protected ReadOnly Property NavigatorControl() As NavigatorUserControl
            Get
                Return baseNavigatorUserControl
            End Get
        End Property

        ''' <summary>
        ''' The screen's title, shown at the top right of the header.
        ''' </summary>
        Protected Property HeaderText() As String
            Get
                Return lblHeaderTitle.Text
            End Get
            Set(ByVal value As String)
                lblHeaderTitle.Text = value
                Text = value
            End Set
        End Property

        Public Property PenVisible() As Boolean
            Get
                Return NavigatorControl.PenVisible
            End Get
            Set(ByVal value As Boolean)
                NavigatorControl.PenVisible = value
            End Set
        End Property

#End Region

#Region " Participant Header "

        ''' <summary>
        ''' Binds the header to the family's current participants (the data module leaves out
        ''' over-age and deceased ones unless they are switched on). The data module's current
        ''' participant stays current when it is in the list. The list is refilled item by item:
        ''' Mono's BindingSource, given a whole new list while empty, reports position -1 with
        ''' items present, and handlers reading Current then fail.
        ''' </summary>
        Protected Friend Sub BindParticipantData()
            If _dataModuleService Is Nothing OrElse _dataModuleService.BenefitFamily Is Nothing Then Return
            Dim current As cParticipant = _dataModuleService.CurrentParticipant
            _settingToggle = True
            chkShowOverAgeDeceased.Checked = _dataModuleService.ShowingOverAgeAndDeceased
            _settingToggle = False
            bsParticipant.Clear()
            For Each participant As cParticipant In _dataModuleService.BenefitFamily.CurrentParticipants
                bsParticipant.Add(participant)
            Next
            bsParticipant.ResetBindings(False)
            Dim index As Integer = If(current Is Nothing, -1, bsParticipant.IndexOf(current))
            If index > 0 Then bsParticipant.Position = index
            bngPrimary.ResetCurrent()
        End Sub

        ''' <summary>
        ''' The participant shown is the data module's current participant. The screen's records
        ''' go back to the first one first (this runs before they follow the participant): Mono
        ''' keeps their old position in the new participant's list and fails when that is shorter.
        ''' </summary>
        Private Sub bsParticipant_CurrentChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bsParticipant.CurrentChanged, bsParticipant.PositionChanged
            If NavigatorControl.BindingSource IsNot Nothing AndAlso NavigatorControl.BindingSource.Position > 0 Then NavigatorControl.BindingSource.Position = 0
            If _dataModuleService IsNot Nothing AndAlso CurrentParticipant IsNot Nothing Then _dataModuleService.CurrentParticipant = CurrentParticipant
        End Sub

        ''' <summary>
        ''' The switch goes to the data module, then the "ShowOverAgeAndDeceased" topic tells the
        ''' screen's presenter to bind the header again. The topic is fired through the work item,
        ''' not by an event publication: the module takes its views out of SmartParts once shown,
        ''' which unwires their publications.
        ''' </summary>
        Private Sub chkShowOverAgeDeceased_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkShowOverAgeDeceased.CheckedChanged
            If _settingToggle OrElse _dataModuleService Is Nothing Then Return
            _dataModuleService.ShowingOverAgeAndDeceased = chkShowOverAgeDeceased.Checked
            If _workItem IsNot Nothing Then _workItem.EventTopics("ShowOverAgeAndDeceased").Fire(Me, System.EventArgs.Empty, _workItem, PublicationScope.Global)
        End Sub

#End Region

#Region " Loading "

        ''' <summary>
        ''' The participants are bound first, so the screen's own loading finds them.
        ''' </summary>
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            BindParticipantData()
            MyBase.OnLoad(e)
        End Sub

        ''' <summary>
        ''' The base form's part of loading that follows the screen's data binding: both
        ''' navigators are synchronised with their sources.
        ''' </summary>
        Protected Sub CallBaseOnLoad(ByVal e As EventArgs)
            bngPrimary.ResetCurrent()
            NavigatorControl.ResetCurrent()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso _components IsNot Nothing Then _components.Dispose()
            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region " Overridable Hooks "

        ''' <summary>
        ''' Only the navigator's date pen follows the read-only state here.
        ''' </summary>
        Protected Overridable Sub MakeReadOnly(ByVal value As Boolean)
            NavigatorControl.PenEnabled = Not value
        End Sub

        ''' <summary>
        ''' Applies the _canAdd, _canEdit and _canDelete flags to the navigator.
        ''' </summary>
        Protected Overridable Sub SetSecurity()
            NavigatorControl.SetSecurity(_canAdd, _canEdit, _canDelete)
        End Sub

        ''' <summary>
        ''' Starts an add: the screen becomes editable and validating, and the date entry opens
        ''' (the navigator then adds the record through its BindingSource).
        ''' </summary>
        Protected Overridable Sub OnAddNewItemClick()
            NavigatorControl.CurrentlyAdding = True
            _enableValidate = True
            MakeReadOnly(False)
            NavigatorControl.ShowDateEntry()
        End Sub

        Protected Overridable Sub OnEditItemClick()
            NavigatorControl.CurrentlyEditing = True
            _enableValidate = True
            MakeReadOnly(False)
        End Sub

        ''' <summary>
        ''' Removes the navigator's current record; True when one was removed.
        ''' </summary>
        Protected Overridable Function DeleteItem() As Boolean
            Dim source As BindingSource = NavigatorControl.BindingSource
            If source Is Nothing OrElse source.Current Is Nothing Then Return False
            source.RemoveCurrent()
            Return True
        End Function

        ''' <summary>
        ''' The date is already written to the record by the navigator; the entry closes.
        ''' </summary>
        Protected Overridable Sub OnDateEntered(ByVal value As Date)
            NavigatorControl.EndDateEntry()
        End Sub

        Private Sub baseNavigatorUserControl_AddNewItemClick(ByVal sender As Object, ByVal e As EventArgs) Handles baseNavigatorUserControl.AddNewItemClick
            OnAddNewItemClick()
        End Sub

        Private Sub baseNavigatorUserControl_EditItemClick(ByVal sender As Object, ByVal e As EventArgs) Handles baseNavigatorUserControl.EditItemClick
            OnEditItemClick()
        End Sub

        Private Sub baseNavigatorUserControl_DeleteItemClick(ByVal sender As Object, ByVal e As EventArgs) Handles baseNavigatorUserControl.DeleteItemClick
            DeleteItem()
        End Sub

        Private Sub baseNavigatorUserControl_DateEntered(ByVal sender As Object, ByVal e As Infrastructure.Interface.EventArgs(Of Date)) Handles baseNavigatorUserControl.DateEntered
            OnDateEntered(e.Data)
        End Sub

#End Region

    End Class

End Namespace
