Imports System.IO
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.Infrastructure.Interface.Constants
Imports TALMEBEX
Imports TALMEBEX.Food.FoodPackage
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.CodeController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.SecurityController.Interface.Services
Imports TALMEBEX.UserController.Interface.Services
Imports TALMEBEX.CacheConfigController.Interface.Services
Imports TALMEBEX.ProfileFallbackController.Interface.Services
Imports TALMEBEX.LoginController.Interface.Services

''' <summary>
''' Starts the shell: Shell.exe [data folder]; the folder defaults to Data beside the program.
''' </summary>
Public Module ShellApplication

    Public Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        ' Only the first argument is used, as the data folder; any further arguments are ignored.
        Dim dataFolder As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"))
        Dim form As New ShellForm
        ' The root work item is built before Application.Run, so services, workspaces and the
        ' module are in place before the form shows.
        CreateRootWorkItem(dataFolder, form)
        Application.Run(form)
    End Sub

    ''' <summary>
    ''' Creates the root work item with the program's services over the data folder and the shell's
    ''' workspaces, and loads the Food Package module.
    ''' </summary>
    Public Function CreateRootWorkItem(ByVal dataFolder As String, ByVal form As ShellForm) As WorkItem
        Dim root As New WorkItem
        ' These services are kept in locals because the same instances are both registered and
        ' passed to the data module service. The services whose code is shown read their files in
        ' their constructors, so a missing Staff.json or SystemParameters.json fails here, at
        ' startup.
        Dim foodRules As New FoodRuleController.FoodRuleService(dataFolder)
        Dim codes As New CodeController.CodeService(dataFolder)
        Dim systemParameters As New SystemParameterController.SystemParameterService(dataFolder)
        Dim login As New LoginController.LoginService(dataFolder)
        Dim users As New UserController.UserService(dataFolder)
        With root.Services
            .Add(Of ISystemParameterService)(systemParameters)
            .Add(Of ICodeService)(codes)
            .Add(Of IErrorMessageService)(New ErrorMessageController.ErrorMessageService(dataFolder))
            .Add(Of IFoodRuleService)(foodRules)
            .Add(Of IClinicServicesDataModuleService)(New ClinicServicesDataModule.ClinicServicesDataModuleService(dataFolder, foodRules, codes, systemParameters, login, users))
            .Add(Of ISecurityService)(New SecurityController.SecurityService(dataFolder))
            .Add(Of IUserService)(users)
            .Add(Of ICacheConfigService)(New CacheConfigController.CacheConfigService(dataFolder))
            .Add(Of IProfileFallbackService)(New ProfileFallbackController.ProfileFallbackService(dataFolder))
            .Add(Of IEntityTranslatorService)(New EntityTranslatorService())
            .Add(Of ILoginService)(login)
            .Add(Of HIEController.Interface.Services.IHIEService)(New HIEController.HIEService(dataFolder))
        End With
        ' MainWorkspace comes from the form. ModalWindows is a WindowWorkspace owned by the form,
        ' whose windows close freely until CanClose is set to False.
        root.Workspaces.Add(form.MainWorkspace, WorkspaceNames.MainWorkspace)
        root.Workspaces.Add(New TALMEBEX.Infrastructure.Library.UI.WindowWorkspace(form), WorkspaceNames.ModalWindows)
        root.Items.Add(form, "Shell")
        ' The card reader is a named item rather than a service, so it is looked up by the name
        ' "CardReader".
        root.Items.Add(New CardReaderController.CardReaderService(dataFolder), "CardReader")
        form.RootWorkItem = root
        root.Items.AddNew(Of CSViewModule.HIEDataPicker)()
        ' The module is loaded last, after every service, workspace and item above has been
        ' registered.
        root.Items.AddNew(Of ModuleInitializer)().Load()
        Return root
    End Function

End Module
