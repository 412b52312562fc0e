' Presents the food package medical documentation popup: it validates documentation records on the
' current participant Rx, guards their deletion, maps diagnosis descriptions to codes and passes
' HIE data back to the food package screen. Services arrive through ServiceDependency setters, and
' the current Rx and participant are read from the clinic services data module on every access
' rather than copied. OnViewReady must run before Validate, because it captures the modal
' workspace whose CanClose flag Validate sets. GetParticipantHIEData returns the raw HIE response
' to its caller, and DisplayHIEData stores the chosen results in root WorkItem items before
' raising the global ShowHIEData event.
Imports TALMEBEX.HIEController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface
Imports System.Windows.Forms
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.CodeController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.UserController.Interface.BusinessEntities
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.EnterpriseLibrary.Validation
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.CodeController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.UserController.Interface.Services

''' <summary>
''' Operations the presenter calls on its popup view; SetStatusBarError is given Nothing to clear an
''' error shown earlier.
''' </summary>
Public Interface IFPDocumentationPopup
    Sub BindData()
    Sub SetFocus()
    Sub MakeReadOnly(ByVal value As Boolean)
    Sub SetStatusBarError(ByVal errorMessage As cErrorMessage)
    Sub PrepareToClose()
End Interface

''' <summary>
''' Holds no copy of the Rx, so each check reflects the data module's state at the moment it runs.
''' </summary>
Public Class FPDocumentationPopupPresenter

Inherits Presenter(Of IFPDocumentationPopup)

'== Private
Private _codeService As ICodeService
Private _userService As IUserService
Private _datamodule As IClinicServicesDataModuleService
Private _errorMsgService As IErrorMessageService
Private _staff As ClientList(Of cStaffPerson)
Private _medicalDiagnosis As ClientList(Of cCode)
Private _medicalDiagnosisActive As ClientList(Of cCode)
Private _originalRenewDt As Date
Private _permission As Boolean
''' <summary>
''' Captured in OnViewReady; Validate writes its CanClose flag, so the modal window cannot close
''' while the record is invalid.
''' </summary>
Private _myWorkSpace As Infrastructure.Library.UI.WindowWorkspace
Private _hieService As IHIEService
'== Events
<EventPublication("Show HIE Data", PublicationScope.Global)> _
Public Event ShowHIEData As EventHandler(Of EventArgs)

''' <summary>
''' Backs CurrentError; OnCloseView refuses to close while it holds any text.
''' </summary>
Dim _errMessage As String = String.Empty
#Region "Properties"
'== Public
<ServiceDependency()> _
Public WriteOnly Property HIEService() As IHIEService
    Set(ByVal value As IHIEService)
        _hieService = value
    End Set
End Property
<ServiceDependency()> _
Public WriteOnly Property CodeService() As ICodeService
    Set(ByVal value As ICodeService)
        _codeService = value
    End Set
End Property

<ServiceDependency()> _
Public WriteOnly Property UserService() As IUserService
    Set(ByVal value As IUserService)
        _userService = value
    End Set
End Property

<ServiceDependency()> _
Public WriteOnly Property errMsgService() As IErrorMessageService
    Set(ByVal value As IErrorMessageService)
        _errorMsgService = value
    End Set
End Property

<ServiceDependency()> _
Public WriteOnly Property ClinicServiceDataModule() As IClinicServicesDataModuleService
    Set(ByVal value As IClinicServicesDataModuleService)
        _datamodule = value
    End Set
End Property

Public ReadOnly Property ParticipantRX() As cParticipantRX
    Get
        Return _datamodule.CurrentParticipantRx
    End Get
End Property
Public ReadOnly Property Participant() As cParticipant
    Get
        Return _datamodule.CurrentParticipant
    End Get
End Property

Public ReadOnly Property MedicalDiagnosisList() As ClientList(Of cCode)
    Get
        ' Loaded on first access and cached for the presenter's lifetime, so later changes to the
        ' code table are not seen by this presenter.
        If _medicalDiagnosis Is Nothing Then
            'Medical Diagnosis
            _medicalDiagnosis = _codeService.GetCodeList(87, True, False).cCodeList
        End If
        Return _medicalDiagnosis
    End Get
End Property
Public ReadOnly Property MedicalDiagnosisActiveList() As ClientList(Of cCode)
    Get
        ' Same code list request as MedicalDiagnosisList, differing only in the third argument;
        ' GetMedicalDiagnosisCode searches this list, not the full one.
        If _medicalDiagnosisActive Is Nothing Then
            'Medical Diagnosis
            _medicalDiagnosisActive = _codeService.GetCodeList(87, True, True).cCodeList
        End If
        Return _medicalDiagnosisActive
    End Get
End Property

Public Property OriginalRenewDt() As Date
    Get
        Return _originalRenewDt
    End Get
    Set(ByVal value As Date)
        _originalRenewDt = value
    End Set
End Property

Public Property Permission() As Boolean
    Get
        Return _permission
    End Get
    Set(ByVal value As Boolean)
        _permission = value
    End Set
End Property

ReadOnly Property CurrentError() As String
    Get
        Return _errMessage
    End Get
End Property

#End Region
Public Sub DisplayStatus(ByVal statusMessage As String)
    ' Publishes the text globally on the StatusUpdate topic; DoEvents then lets the status bar
    ' repaint before a blocking call, such as the HIE request, runs.
    WorkItem.EventTopics(Constants.EventTopicNames.StatusUpdate).Fire(Me, New EventArgs(Of String)(statusMessage), Nothing, PublicationScope.Global)
    Application.DoEvents()
End Sub

Public Function CreateMedicalDocumentation() As cMedicalDocumentation
    ' The new record is linked to the current Rx by its ID; if the data module has no current Rx,
    ' reading ID throws.
    Return New cMedicalDocumentation(True, ParticipantRX.ID)
End Function

''' <summary>
''' Returns True when the record passes and stores the same result in the workspace's CanClose.
''' Enterprise Library rules run first, then a check that depends on DocumentationIDNr: a positive
''' number must not appear on more than one record of the Rx, and with a zero or negative number the
''' record must not be referenced by any package container. Only the first collected result is shown
''' in the status bar; a Nothing record yields True.
''' </summary>
Public Function Validate(ByVal medDoc As cMedicalDocumentation) As Boolean
    Dim valid As Boolean = True
    Dim errMsgService As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)


    ' If the property Is nothing then we run all of them
    Dim valResults As ValidationResults = Validation.Validate(medDoc)
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Dim errCount As Byte = 0
    If medDoc IsNot Nothing Then

        ' Check for duplicate Doc ID on the RX
        If medDoc.DocumentationIDNr > 0 Then
            ' The record being validated is counted too if it is in the list, so one match is
            ' expected; for example Doc IDs 5, 5 and 7 on the Rx give a count of 2 for 5 and raise
            ' error 9511.
            Dim duplicateCount As Integer = 0
            For Each item As cMedicalDocumentation In ParticipantRX.cMedicalDocumentationList

                If item.DocumentationIDNr = medDoc.DocumentationIDNr Then
                    duplicateCount += 1
                End If
            Next
            If duplicateCount > 1 Then
                Dim placeholders As New List(Of String)
                placeholders.Add("The Doc ID")
                placeholders.Add("the Food Package")
                valResults.AddResult(New WICValidationResult(placeholders, "9511", Me, "Doc ID", Nothing, Nothing))
            End If
        Else
            ' The first container whose MedDoc_ID equals medDoc.ID adds error 9012 and ends the
            ' scan, so at most one such result is added.
            If ParticipantRX.cParticipantRxProdContainerList IsNot Nothing Then
                '******************* NEW CODE TO CHECK medDoc.ID or medDoc.DocumebtationID
                For Each pkgContainer As cParticipantRXProdContainer In ParticipantRX.cParticipantRxProdContainerList
                    If pkgContainer.MedDoc_ID IsNot Nothing Then
                        If pkgContainer.MedDoc_ID.Value = medDoc.ID Then
                            Dim placeholders As New List(Of String)
                            placeholders.Add("The Doc ID")
                            placeholders.Add("this record")
                            placeholders.Add("a food on the package")
                            valResults.AddResult(New WICValidationResult(placeholders, "9012", Me, "Doc ID", Nothing, Nothing))
                            Exit For
                        End If

                    End If
                Next
                '**********************************
            End If
        End If
        '/// Validate using Enterprise Library Framework ===================================================================================================================
        For Each result As WICValidationResult In valResults
            ' Each result's Message holds a numeric error code; the stored message text is a
            ' format string whose placeholders are filled, in order, from the result's Parameters.
            Dim errMsg As cErrorMessage = errMsgService.GetErrorMessage(Convert.ToInt32(result.Message))
            errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, result.Parameters)
            view.SetStatusBarError(errMsg)
            errCount += 1
            ' Exit For stops after the first result, so errCount never exceeds one and only one
            ' error is shown at a time.
            Exit For
        Next
        '==============================================================================================================================================================
    End If
    ' Clears any error left in the status bar by an earlier failed validation.
    If errCount = 0 Then view.SetStatusBarError(Nothing)
    valid = errCount = 0
    _myWorkSpace.CanClose = valid

    Return valid
End Function

Public Overrides Sub OnViewReady()
    MyBase.OnViewReady()
    ' The modal workspace is cast to WindowWorkspace so its CanClose flag can be controlled; it
    ' starts as True so a popup that is never validated can still close.
    _myWorkSpace = CType(WorkItem.Workspaces(Constants.WorkspaceNames.ModalWindows), Infrastructure.Library.UI.WindowWorkspace)
    _myWorkSpace.CanClose = True

    ' Permission is overwritten only when the ViewLevel state entry exists; otherwise it keeps its
    ' current value, False by default.
    If WorkItem.State(Constants.WorkItemStateNames.ViewLevel) IsNot Nothing Then
        Permission = CBool(WorkItem.State(Constants.WorkItemStateNames.ViewLevel))
    End If

    view.BindData()
End Sub


Public Sub OnCloseView()

    view.SetFocus()
    ' The popup closes only when CurrentError is empty; otherwise the message is shown and the
    ' view stays open.
    If String.IsNullOrEmpty(CurrentError) Then
        CloseView()
    Else
        MessageBox.Show(CurrentError, "Food Package documentation", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return
    End If
End Sub
''' <summary>
''' The base presenter's preparation runs before the view's own cleanup.
''' </summary>
Protected Overrides Sub PrepareToClose()
    MyBase.PrepareToClose()
    view.PrepareToClose()
End Sub
''' <summary>
''' Returns True only when the user answers Yes. If any package container references medDoc.ID,
''' error 9012 is shown and False is returned without asking; otherwise message 9040, formatted with
''' displayValue, is shown as a Yes/No question.
''' </summary>
Public Function ConfirmDeletion(ByVal displayValue As String, ByVal medDoc As cMedicalDocumentation) As Boolean
    Dim promptUser As Boolean = True
    Dim errMsgService As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)()
    '=============================================================================================================================================
    ' First test to see if the Doc ID is being used (not by this record of course)
    ' alert the user and exit out
    '=============================================================================================================================================
    If ParticipantRX.cParticipantRxProdContainerList IsNot Nothing Then
        For Each pkgContainer As cParticipantRXProdContainer In ParticipantRX.cParticipantRxProdContainerList
            If pkgContainer.MedDoc_ID IsNot Nothing Then
                If pkgContainer.MedDoc_ID.Value = medDoc.ID Then
                    Dim errMsg As cErrorMessage = errMsgService.GetErrorMessage(9012)
                    Dim placeholders As New List(Of String)
                    placeholders.Add("This record's Doc ID")
                    placeholders.Add("the record")
                    placeholders.Add("a food on the package. Deletion may not occur until no package foods reference it")
                    ' placeholders.ToArray supplies the three strings as successive format
                    ' arguments for the stored message text.
                    errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, placeholders.ToArray)
                    MessageBox.Show(errMsg.PublicErrorDc, "Delete Medical Documentation", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    promptUser = False

                    Exit For
                End If

            End If
        Next
    End If
    '=============================================================================================================================================
    ''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Change the confirm message to somthing more specific
    ''''''''''''''''''''''''''''''''''''''''''''''''''''
    If promptUser Then
        Dim errorMessage As cErrorMessage = errMsgService.GetErrorMessage(9040)
        errorMessage.PublicErrorDc = String.Format(errorMessage.PublicErrorDc, displayValue)
        Return MessageBox.Show(errorMessage.PublicErrorDc, "Delete Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question).Equals(DialogResult.Yes)
    Else
        Return False
    End If

End Function
Public Function GetMedicalDiagnosisCode(ByVal value As String) As String
    Dim rtn As String = String.Empty
    ' Searches only the active list by LongDc and returns the AssignedCd of the first match, or an
    ' empty string when no description matches.
    Dim code As cCode = MedicalDiagnosisActiveList.Find(Function(item As cCode) item.LongDc.IsEqual(value))
    If code IsNot Nothing Then
        rtn = code.AssignedCd
    End If
    Return rtn
End Function
''' <summary>
''' Returns the raw HIE response, or an empty string when the data module produces blank
''' demographics XML, in which case the HIE service is not called.
''' </summary>
Public Function GetParticipantHIEData() As String
    Dim hieResponse As String = String.Empty
    ' The Finally block unlocks the mouse even when preparing demographics or the HIE call throws,
    ' so the UI is not left locked.
    Try
        LockMouse()
        DisplayStatus("Calling HIE Services ....")

        Dim DataModuleService As IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        Dim participantDemographicsXml As String = DataModuleService.PrepareParticipantDemograhicsForHIE()

        If Not String.IsNullOrWhiteSpace(participantDemographicsXml) Then
            Dim zipCode As String = String.Empty
            Dim args As New EventArgs(Of Integer, String, String)(DataModuleService.BenefitFamily.FFFamilyID, participantDemographicsXml, zipCode)
            hieResponse = _hieService.GetParticipantData(participantDemographicsXml)
        End If
    Finally
        UnLockMouse()
    End Try
    Return hieResponse
End Function
''' <summary>
''' Hands the chosen HIE data to another screen through the root WorkItem's Items rather than direct
''' calls. Each key is removed before it is added again, so it holds only the latest value, and
''' ShowHIEData is raised last so subscribers find all four items already in place.
''' </summary>
Public Sub DisplayHIEData(ByVal type As Byte, ByVal data As DataTable, ByVal doc As cMedicalDocumentation)
    Dim DataModuleService As IClinicServicesDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
    ' Built from DateTime.MinValue, so HIEDate always holds that minimum date rather than a date
    ' taken from the data.
    Dim dt As New DateTimeOffset(DateTime.MinValue)
    '===========
    If WorkItem.RootWorkItem.Items("HIEType") IsNot Nothing Then WorkItem.RootWorkItem.Items.Remove(WorkItem.RootWorkItem.Items("HIEType"))
    WorkItem.RootWorkItem.Items.Add(type, "HIEType")

    If WorkItem.RootWorkItem.Items("HIEData") IsNot Nothing Then WorkItem.RootWorkItem.Items.Remove(WorkItem.RootWorkItem.Items("HIEData"))
    WorkItem.RootWorkItem.Items.Add(data, "HIEData")

    '=====
    If WorkItem.RootWorkItem.Items("HIEDate") IsNot Nothing Then WorkItem.RootWorkItem.Items.Remove(WorkItem.RootWorkItem.Items("HIEDate"))
    WorkItem.RootWorkItem.Items.Add(dt.Date, "HIEDate")

    '===========
    If WorkItem.RootWorkItem.Items("RxForMedDoc") IsNot Nothing Then WorkItem.RootWorkItem.Items.Remove(WorkItem.RootWorkItem.Items("RxForMedDoc"))
    WorkItem.RootWorkItem.Items.Add(doc, "RxForMedDoc")

    'Fire the event to view the HIE data on the Food Package screen and allow the user to make changes
    RaiseEvent ShowHIEData(Me, New EventArgs)
End Sub
End Class
