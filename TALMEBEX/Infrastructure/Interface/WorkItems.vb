Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.SmartParts

Namespace TALMEBEX.Infrastructure.Interface

    ''' <summary>
    ''' Base of a module's controller: runs in its own work item and shows views in the shell's
    ''' workspaces.
    ''' </summary>
    Public Class WorkItemController

        Private _workItem As WorkItem

        <ServiceDependency()> _
        Public Property WorkItem() As WorkItem
            Get
                Return _workItem
            End Get
            Set(ByVal value As WorkItem)
                _workItem = value
            End Set
        End Property

        Public Overridable Sub Run()
        End Sub

        ''' <summary>
        ''' Builds a new view in this work item and shows it in the named workspace.
        ''' </summary>
        Public Function ShowViewInWorkspace(Of TView)(ByVal workspaceName As String) As TView
            Return ShowViewInWorkspace(Of TView)(Nothing, workspaceName)
        End Function

        Public Function ShowViewInWorkspace(Of TView)(ByVal smartPartInfo As ISmartPartInfo, ByVal workspaceName As String) As TView
            Dim view As TView = WorkItem.SmartParts.AddNew(Of TView)()
            WorkItem.Workspaces(workspaceName).Show(view, smartPartInfo)
            Return view
        End Function

    End Class

    ''' <summary>
    ''' A work item that creates its controller when it is built.
    ''' </summary>
    Public Class ControlledWorkItem(Of TController)
        Inherits WorkItem

        Private _controller As TController

        Public ReadOnly Property Controller() As TController
            Get
                Return _controller
            End Get
        End Property

        Protected Overrides Sub OnInitialized()
            MyBase.OnInitialized()
            _controller = Items.AddNew(Of TController)()
        End Sub

    End Class

    ''' <summary>
    ''' Base of the presenters: holds the view and the work item, and closes the view.
    ''' </summary>
    Public Class Presenter(Of TView)

        Private _view As TView
        Private _workItem As WorkItem

        Public Property View() As TView
            Get
                Return _view
            End Get
            Set(ByVal value As TView)
                _view = value
            End Set
        End Property

        <ServiceDependency()> _
        Public Property WorkItem() As WorkItem
            Get
                Return _workItem
            End Get
            Set(ByVal value As WorkItem)
                _workItem = value
            End Set
        End Property

        ''' <summary>
        ''' Called by the view once it is loaded.
        ''' </summary>
        Public Overridable Sub OnViewReady()
        End Sub

        ''' <summary>
        ''' Closes the view in the workspace that shows it and lets go of this presenter's events.
        ''' </summary>
        Public Sub CloseView()
            PrepareToClose()
            For Each workspace As IWorkspace In WorkItem.RootWorkItem.Workspaces
                If workspace.SmartParts.Contains(View) Then workspace.Close(View)
            Next
            If WorkItem.Items.Contains(Me) Then WorkItem.Items.Remove(Me)
        End Sub

        Protected Overridable Sub PrepareToClose()
        End Sub

        Protected Sub LockMouse()
            Cursor.Current = Cursors.WaitCursor
        End Sub

        Protected Sub UnLockMouse()
            Cursor.Current = Cursors.Default
        End Sub

    End Class

End Namespace
