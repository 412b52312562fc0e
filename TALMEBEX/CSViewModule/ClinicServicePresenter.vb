Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.EnterpriseLibrary.Validation
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Constants
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.CSViewModule.Enumerations
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.SecurityController.Interface.Services

Namespace TALMEBEX.CSViewModule

    ''' <summary>
    ''' Base of the clinic services screens' presenters: status and messages on the shell, food
    ''' benefit alerts, access rights, and the shell's save, close and refresh commands for the
    ''' screen shown in front.
    ''' </summary>
    Public Class ClinicServicePresenter(Of TView)
        Inherits Presenter(Of TView)

#Region " Events "

        <EventPublication(EventTopicNames.SystemMessages, PublicationScope.Global)> _
        Public Event SystemMessagesChanged As EventHandler(Of EventArgs(Of String()))

        <EventPublication(EventTopicNames.FoodBenefitsAlerts, PublicationScope.Global)> _
        Public Event FoodBenefitsAlertsChanged As EventHandler(Of EventArgs(Of String()))

#End Region

#Region " Member Variables "

        Private _alerts As New ClientList(Of Alert)

#End Region

#Region " Status and Messages "

        Public Sub DisplayStatus(ByVal statusMessage As String)
            WorkItem.EventTopics(EventTopicNames.StatusUpdate).Fire(Me, New EventArgs(Of String)(statusMessage), WorkItem, PublicationScope.Global)
        End Sub

        ''' <summary>
        ''' Shows the text of each WICValidationResult's error message, its placeholders filled.
        ''' </summary>
        Public Sub DisplayErrorMessages(ByVal results As ValidationResults)
            Dim messages As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
            Dim lines As New List(Of String)
            For Each result As ValidationResult In results
                Dim text As String = result.Message
                If TypeOf result Is WICValidationResult Then
                    text = String.Format(messages.GetErrorMessage(CInt(result.Message)).PublicErrorDc, CType(result, WICValidationResult).Parameters)
                End If
                If Not lines.Contains(text) Then lines.Add(text)
            Next
            RaiseEvent SystemMessagesChanged(Me, New EventArgs(Of String())(lines.ToArray()))
        End Sub

        Public Sub ClearSystemMessages()
            RaiseEvent SystemMessagesChanged(Me, New EventArgs(Of String())(New String() {}))
        End Sub

        ''' <summary>
        ''' Shows the alerts in the shell's alert area, filling the text of those made without it
        ''' from their message and parameters.
        ''' </summary>
        Public Sub ShowFoodBenefitsAlerts(ByVal alerts As ClientList(Of Alert))
            Dim messages As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
            For Each alert As Alert In alerts.Where(Function(a) a.Alert Is Nothing)
                alert.Alert = String.Format(messages.GetErrorMessage(CInt(alert.Number)).PublicErrorDc, If(alert.Parameters, New String() {}))
            Next
            _alerts = New ClientList(Of Alert)(alerts)
            AddFoodBenefitsAlerts()
        End Sub

        ''' <summary>
        ''' Puts the screen's food benefit alerts in the shell's alert area.
        ''' </summary>
        Public Sub AddFoodBenefitsAlerts()
            Dim lines As String() = _alerts.Select(Function(a) String.Format("{0} {1}: {2}", a.Title, a.Number, a.Alert)).ToArray()
            RaiseEvent FoodBenefitsAlertsChanged(Me, New EventArgs(Of String())(lines))
        End Sub

        Public Sub ClearFoodBenefitsAlerts()
            _alerts.Clear()
            AddFoodBenefitsAlerts()
        End Sub

        ''' <summary>
        ''' Refreshes the family's alerts in the shell's alert area; the screen's food benefit
        ''' alerts are the only family alerts kept here, so only Food refreshes anything.
        ''' </summary>
        Public Sub UpdateFamilyAlerts(ByVal what As FamilyAlertUpdateData)
            If what.HasFlag(FamilyAlertUpdateData.Food) Then AddFoodBenefitsAlerts()
        End Sub

        Public Sub DisplayPackageSwitchingChanges(ByVal changes As Dictionary(Of String, Dictionary(Of Date, Boolean)))
            Dim text As New System.Text.StringBuilder("Food packages were switched:")
            For Each participant As KeyValuePair(Of String, Dictionary(Of Date, Boolean)) In changes
                For Each change As KeyValuePair(Of Date, Boolean) In participant.Value
                    text.AppendLine().AppendFormat("{0}: {1:d}{2}", participant.Key, change.Key, If(change.Value, "", " (not switched)"))
                Next
            Next
            MessageBox.Show(text.ToString(), "Food Package")
        End Sub

        ''' <summary>
        ''' Asks to delete the record (message 9040); True when the answer is Yes.
        ''' </summary>
        Public Function ConfirmDeletion(ByVal displayValue As String) As Boolean
            Dim message As String = String.Format(WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(9040).PublicErrorDc, displayValue)
            Return MessageBox.Show(message, "Delete Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
        End Function

#End Region

#Region " Access "

        Public Function GetAccess(ByVal unitName As String) As IUnitAccess
            Return New UnitAccess(WorkItem.Services.Get(Of ISecurityService)(True).GetUpdatePermissionLevel(unitName))
        End Function

        ''' <summary>
        ''' Access to a record entered at asOf; the rights of a unit do not change with time here.
        ''' </summary>
        Public Function GetAccess(ByVal unitName As String, ByVal asOf As Date) As IUnitAccess
            Return GetAccess(unitName)
        End Function

        ''' <summary>
        ''' Adding is possible while the family has a current participant.
        ''' </summary>
        Public Function AddEnabledForParticipantHeader() As Boolean
            Return WorkItem.Services.Get(Of IClinicServicesDataModuleService)(True).CurrentParticipant IsNot Nothing
        End Function

        Private Class UnitAccess
            Implements IUnitAccess

            Private ReadOnly _level As Level

            Public Sub New(ByVal level As Level)
                _level = level
            End Sub

            Public ReadOnly Property CanAdd() As Boolean Implements IUnitAccess.CanAdd
                Get
                    Return _level >= Level.Update
                End Get
            End Property

            Public ReadOnly Property CanEdit() As Boolean Implements IUnitAccess.CanEdit
                Get
                    Return _level >= Level.Update
                End Get
            End Property

            Public ReadOnly Property CanDelete() As Boolean Implements IUnitAccess.CanDelete
                Get
                    Return _level >= Level.Update
                End Get
            End Property
        End Class

#End Region

#Region " Save, Close and Refresh "

        ''' <summary>
        ''' True when this presenter's view is the screen in front of the main workspace.
        ''' </summary>
        Private ReadOnly Property IsActive() As Boolean
            Get
                Return WorkItem.Workspaces(WorkspaceNames.MainWorkspace).ActiveSmartPart Is CObj(View)
            End Get
        End Property

        <EventSubscription(CommandNames.Save, Thread:=ThreadOption.UserInterface)> _
        Public Sub OnSave(ByVal sender As Object, ByVal e As EventArgs)
            If Not IsActive Then Return
            UpdateViewData()
            PrepareToSave()
            EndSave(Save())
        End Sub

        <EventSubscription(CommandNames.Close, Thread:=ThreadOption.UserInterface)> _
        Public Sub OnClose(ByVal sender As Object, ByVal e As EventArgs)
            If IsActive Then OnCloseView()
        End Sub

        ''' <summary>
        ''' Reads the family again; a participant-header screen shows the new participants first.
        ''' </summary>
        <EventSubscription(CommandNames.Refresh, Thread:=ThreadOption.UserInterface)> _
        Public Sub OnRefresh(ByVal sender As Object, ByVal e As EventArgs)
            If Not IsActive Then Return
            WorkItem.Services.Get(Of IClinicServicesDataModuleService)(True).RefreshFamily()
            TryCast(CObj(View), ClinicServicesDataModule.BaseClass_ParticipantHeader_Navigator_Form)?.BindParticipantData()
            OnRefreshFamily()
        End Sub

        Protected Overridable Sub UpdateViewData()
        End Sub

        Protected Overridable Sub PrepareToSave()
            DisplayStatus("Saving ....")
        End Sub

        Protected Overridable Function Save() As Boolean
            Return SaveBenefitFamily()
        End Function

        ''' <summary>
        ''' Writes the benefit family to the data store.
        ''' </summary>
        Public Function SaveBenefitFamily() As Boolean
            Return WorkItem.Services.Get(Of IClinicServicesDataModuleService)(True).SaveBenefitFamily()
        End Function

        Protected Overridable Sub EndSave(ByVal isDone As Boolean)
            DisplayStatus(If(isDone, "Saved", "Not saved"))
        End Sub

        Public Overridable Sub OnCloseView()
            CloseView()
        End Sub

        Protected Overridable Sub OnRefreshFamily()
        End Sub

#End Region

    End Class

End Namespace

Namespace TALMEBEX.CSViewModule.Enumerations

    ''' <summary>
    ''' Which of the family's alerts to update.
    ''' </summary>
    <Flags()> _
    Public Enum FamilyAlertUpdateData
        Basic = 1
        EligibilityStartDate = 2
        Food = 4
        UpdateMedicalDocumentation = 8
        Warnings = 16
    End Enum

End Namespace
