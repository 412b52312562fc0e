Imports System.IO
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.Infrastructure.Interface.Constants
Imports TALMEBEX.Food.FoodPackage

''' <summary>
''' Starts the shell: Shell.exe [data folder]; the folder defaults to Data beside the program.
''' </summary>
Public Module ShellApplication

    Public Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Dim dataFolder As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"))
        Dim form As New ShellForm
        CreateRootWorkItem(dataFolder, form)
        Application.Run(form)
    End Sub

    ''' <summary>
    ''' Creates the root work item with the program's services over the data folder and the shell's
    ''' workspaces, and loads the Food Package module.
    ''' </summary>
    Public Function CreateRootWorkItem(ByVal dataFolder As String, ByVal form As ShellForm) As WorkItem
        Dim root As New WorkItem
        With root.Services
        End With
        root.Workspaces.Add(form.MainWorkspace, WorkspaceNames.MainWorkspace)
        root.Workspaces.Add(New TALMEBEX.Infrastructure.Library.UI.WindowWorkspace(form), WorkspaceNames.ModalWindows)
        root.Items.Add(form, "Shell")
        form.RootWorkItem = root
        root.Items.AddNew(Of ModuleInitializer)().Load()
        Return root
    End Function

End Module
