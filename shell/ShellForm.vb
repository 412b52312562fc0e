Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.WinForms
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.Constants

''' <summary>
''' The shell's main window: the menu nodes, Save, Close and Refresh, the main workspace, the
''' message and alert area, and the status strip.
''' </summary>
Public Class ShellForm
    Inherits Form

#Region " Controls "

    Public ReadOnly MainWorkspace As New DeckWorkspace With {.Dock = DockStyle.Fill}
    Public ReadOnly Messages As New ListBox With {.Dock = DockStyle.Bottom, .Height = 80, .ForeColor = Color.DarkRed}
    Public ReadOnly Alerts As New ListBox With {.Dock = DockStyle.Bottom, .Height = 60, .ForeColor = Color.DarkBlue}
    Public ReadOnly StatusLabel As New ToolStripStatusLabel("Ready")

#End Region

    ''' <summary>
    ''' Set through RootWorkItem. Fire reads it on every menu and toolbar click, so it has to be
    ''' assigned before the form takes input.
    ''' </summary>
    Private _rootWorkItem As WorkItem

    Public Sub New()
        Text = "Clinic Services"
        Size = New Size(1200, 860)
        Dim menu As New MenuStrip
        Dim foods As New ToolStripMenuItem("&Foods")
        foods.DropDownItems.Add("&Paper-Only Food Package", Nothing, Sub() Open(EventTopicNames.PaperOnlyFoodPackage))
        foods.DropDownItems.Add("&EBT-Only Food Package", Nothing, Sub() Open(EventTopicNames.EBTOnlyFoodPackage))
        menu.Items.Add(foods)
        Dim tools As New ToolStrip
        ' Each button's text is its command name, and that same name is the topic it fires.
        tools.Items.Add(CommandNames.Save, Nothing, Sub() Fire(CommandNames.Save))
        tools.Items.Add(CommandNames.Close, Nothing, Sub() Fire(CommandNames.Close))
        tools.Items.Add(CommandNames.Refresh, Nothing, Sub() Fire(CommandNames.Refresh))
        Dim status As New StatusStrip
        status.Items.Add(StatusLabel)
        ' Docking is laid out from the last control added to the first. The menu is topmost with
        ' the toolbar under it, the status strip is lowest with Messages and then Alerts above it,
        ' and the workspace fills what remains.
        Controls.Add(MainWorkspace)
        Controls.Add(Alerts)
        Controls.Add(Messages)
        Controls.Add(status)
        Controls.Add(tools)
        Controls.Add(menu)
        MainMenuStrip = menu
    End Sub

    Public WriteOnly Property RootWorkItem() As WorkItem
        Set(ByVal value As WorkItem)
            _rootWorkItem = value
        End Set
    End Property

    ''' <summary>
    ''' Fires a menu node's or command's topic.
    ''' </summary>
    Public Sub Fire(ByVal topic As String)
        ' Fired with global scope from the root work item, with the form as sender and empty
        ' arguments, so subscribers in any work item receive it.
        _rootWorkItem.EventTopics(topic).Fire(Me, System.EventArgs.Empty, _rootWorkItem, PublicationScope.Global)
    End Sub

    ''' <summary>
    ''' Opens a menu node's screen; the main workspace shows one screen at a time, so the screen
    ''' shown is closed first through the Close command.
    ''' </summary>
    Public Sub Open(ByVal topic As String)
        ' When no screen is shown there is nothing to close, so only the screen's own topic fires.
        If MainWorkspace.ActiveSmartPart IsNot Nothing Then Fire(CommandNames.Close)
        Fire(topic)
    End Sub

    ''' <summary>
    ''' UserInterface delivery lets publishers on background threads raise these topics while the
    ''' handlers still update controls on the UI thread.
    ''' </summary>
    <EventSubscription(EventTopicNames.StatusUpdate, Thread:=ThreadOption.UserInterface)> _
    Public Sub OnStatusUpdate(ByVal sender As Object, ByVal e As EventArgs(Of String))
        StatusLabel.Text = e.Data
    End Sub

    <EventSubscription(EventTopicNames.SystemMessages, Thread:=ThreadOption.UserInterface)> _
    Public Sub OnSystemMessages(ByVal sender As Object, ByVal e As EventArgs(Of String()))
        ' Each publish replaces the whole list instead of adding to it. The Alerts handler below
        ' works the same way.
        Messages.Items.Clear()
        Messages.Items.AddRange(e.Data)
    End Sub

    <EventSubscription(EventTopicNames.FoodBenefitsAlerts, Thread:=ThreadOption.UserInterface)> _
    Public Sub OnFoodBenefitsAlerts(ByVal sender As Object, ByVal e As EventArgs(Of String()))
        Alerts.Items.Clear()
        Alerts.Items.AddRange(e.Data)
    End Sub

End Class
