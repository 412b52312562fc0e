Imports TALMEBEX
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Food.FoodPackage.Constants
Imports Microsoft.Practices.CompositeUI.WinForms


Public Class ModuleController
    Inherits WorkItemController

    ''' <summary>
    ''' Runs the login service setup before any menu, toolbar or view registration.
    ''' </summary>
    Public Overrides Sub Run()
        RegisterEntityTranslators()

        AddServices()
        ExtendMenu()
        ExtendToolStrip()
        AddViews()
    End Sub

    Private Sub AddServices()

    End Sub


    Private Sub ExtendMenu()

    End Sub

    Private Sub ExtendToolStrip()

    End Sub

    Private Sub AddViews()

    End Sub

#Region "View Level"

    <EventSubscription(EventTopicNames.PaperOnlyFoodPackage, Thread:=ThreadOption.UserInterface)>
    Public Sub OnShowPaperOnlyFoodPackage(sender As Object, e As EventArgs)
        ' Create a New Window to show in.
        Try
            ' A failure opening the view is written to the console and passed on to the event
            ' publisher.
            Dim view As Object = ShowViewInWorkspace(Of FoodPackageView)(WorkspaceNames.MainWorkspace)
            ' Removing the view from SmartParts means this work item no longer holds it once
            ' shown.
            WorkItem.SmartParts.Remove(view)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Opens the same view type as the paper-only handler, without its console line; exceptions
    ''' reach the event broker.
    ''' </summary>
    <EventSubscription(EventTopicNames.EBTOnlyFoodPackage, Thread:=ThreadOption.UserInterface)>
    Public Sub OnShowEBTOnlyFoodPackage(sender As Object, e As EventArgs)
        ' Create a New Window to show in.
        Dim view As Object = ShowViewInWorkspace(Of FoodPackageView)(WorkspaceNames.MainWorkspace)
        WorkItem.SmartParts.Remove(view)
    End Sub

    <EventSubscription("FPDocumentationPopup", Thread:=ThreadOption.UserInterface)>
    Public Sub onFPDocumentationPopup(sender As Object, e As TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean))
        ' Create a New Window to show in.
        Dim winoptions As WindowSmartPartInfo = New Infrastructure.Library.UI.DialogSmartPartInfo
        With (winoptions)
            .Title = "Food Package Documentation"
            .Modal = True

        End With
        ' Set before the popup is shown so the state holds this event's flag.
        WorkItem.State(WorkItemStateNames.ViewLevel) = e.Data
        Dim view As Object = ShowViewInWorkspace(Of FPDocumentationPopup)(winoptions, WorkspaceNames.ModalWindows)
        WorkItem.SmartParts.Remove(view)
    End Sub

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Register entity translators that handle translations from
    ''' ED value to BO object, and menu text value to ED value.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RegisterEntityTranslators()
        ' Get the Login Service (it is not currently injected).
        ' We do this to cause the Login Control to be initialized
        ' (since it won't usually be instantiated normally, which
        ' causes the userNameTranslator to be added.
        Dim loginService = WorkItem.Services.Get(Of LoginController.Interface.Services.ILoginService)(True)
        ' Results are discarded; these calls are made only to force the service into use.
        loginService.GetStfpID()
        loginService.GetSessionID()
        ' Get the Entity Translator Service.
        Dim translator = WorkItem.Services.Get(Of Infrastructure.Interface.Services.IEntityTranslatorService)(True)

    End Sub

#End Region


End Class
