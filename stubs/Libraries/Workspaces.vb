' Stand-in for the outside Composite UI Application Block (CAB) smart parts and WinForms workspaces,
' written from the module's callers: a deck workspace (smart parts stacked in a panel) and a window
' workspace (each smart part in its own window, modal when asked).

Imports System.Collections.ObjectModel
Imports Microsoft.Practices.CompositeUI.SmartParts

Namespace Microsoft.Practices.CompositeUI.SmartParts

    ''' <summary>
    ''' A place that shows smart parts (views).
    ''' </summary>
    Public Interface IWorkspace
        Sub Show(smartPart As Object)
        Sub Show(smartPart As Object, smartPartInfo As ISmartPartInfo)
        Sub Close(smartPart As Object)
        Sub Activate(smartPart As Object)
        ReadOnly Property ActiveSmartPart As Object
        ReadOnly Property SmartParts As ICollection(Of Object)
    End Interface

    Public Interface ISmartPartInfo
        Property Title As String
        Property Description As String
    End Interface

    ''' <summary>
    ''' How a workspace shows a smart part.
    ''' </summary>
    Public Class SmartPartInfo
        Implements ISmartPartInfo

        Public Property Title As String Implements ISmartPartInfo.Title
        Public Property Description As String Implements ISmartPartInfo.Description

    End Class

    ''' <summary>
    ''' Marks a view class as a smart part.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class SmartPartAttribute
        Inherits Attribute
    End Class

End Namespace

Namespace Microsoft.Practices.CompositeUI.WinForms

    ''' <summary>
    ''' Window options: title and whether the window is modal.
    ''' </summary>
    Public Class WindowSmartPartInfo
        Inherits SmartPartInfo

        Public Property Modal As Boolean

    End Class

#Region " DeckWorkspace "

    ''' <summary>
    ''' A panel showing its smart parts stacked, filling it, the last shown or activated in front.
    ''' </summary>
    Public Class DeckWorkspace
        Inherits Panel
        Implements IWorkspace

        ' In stacking order: the last one is in front.
        Private ReadOnly _smartParts As New List(Of Object)

        Public Overloads Sub Show(smartPart As Object) Implements IWorkspace.Show
            Show(smartPart, Nothing)
        End Sub

        ''' <summary>
        ''' Adds the smart part (a Form becomes a borderless child) and brings it to front.
        ''' </summary>
        Public Overloads Sub Show(smartPart As Object, smartPartInfo As ISmartPartInfo) Implements IWorkspace.Show
            If Not _smartParts.Contains(smartPart) Then
                Dim control = CType(smartPart, Control)
                Dim form = TryCast(control, Form)
                If form IsNot Nothing Then
                    form.TopLevel = False
                    form.FormBorderStyle = FormBorderStyle.None
                End If
                control.Dock = DockStyle.Fill
                Controls.Add(control)
                _smartParts.Add(smartPart)
            End If
            Activate(smartPart)
        End Sub

        Public Sub Activate(smartPart As Object) Implements IWorkspace.Activate
            If Not _smartParts.Remove(smartPart) Then Return
            _smartParts.Add(smartPart)
            Dim control = CType(smartPart, Control)
            control.Visible = True
            control.BringToFront()
        End Sub

        ''' <summary>
        ''' Removes and disposes the smart part; the previous one comes to front.
        ''' </summary>
        Public Sub Close(smartPart As Object) Implements IWorkspace.Close
            If Not _smartParts.Remove(smartPart) Then Return
            Dim control = CType(smartPart, Control)
            Controls.Remove(control)
            control.Dispose()
            If _smartParts.Count > 0 Then Activate(_smartParts.Last())
        End Sub

        Public ReadOnly Property ActiveSmartPart As Object Implements IWorkspace.ActiveSmartPart
            Get
                Return _smartParts.LastOrDefault()
            End Get
        End Property

        Public ReadOnly Property SmartParts As ICollection(Of Object) Implements IWorkspace.SmartParts
            Get
                Return New ReadOnlyCollection(Of Object)(_smartParts.ToList())
            End Get
        End Property

    End Class

#End Region

#Region " WindowWorkspace "

    ''' <summary>
    ''' Shows each smart part in its own window (the smart part itself when it is a top-level Form),
    ''' modal (blocking until closed) when its WindowSmartPartInfo says so.
    ''' </summary>
    Public Class WindowWorkspace
        Implements IWorkspace

        Private ReadOnly _owner As IWin32Window
        Private ReadOnly _windows As New Dictionary(Of Object, Form)
        Private _activeSmartPart As Object

        Public Sub New()
        End Sub

        Public Sub New(owner As IWin32Window)
            _owner = owner
        End Sub

        ''' <summary>
        ''' The open window of each smart part.
        ''' </summary>
        Protected ReadOnly Property Windows As Dictionary(Of Object, Form)
            Get
                Return _windows
            End Get
        End Property

        Public Sub Show(smartPart As Object) Implements IWorkspace.Show
            Show(smartPart, Nothing)
        End Sub

        Public Sub Show(smartPart As Object, smartPartInfo As ISmartPartInfo) Implements IWorkspace.Show
            If _windows.ContainsKey(smartPart) Then
                Activate(smartPart)
                Return
            End If
            Dim control = CType(smartPart, Control)
            Dim window = TryCast(control, Form)
            If window Is Nothing OrElse Not window.TopLevel Then
                window = New Form With {.ClientSize = control.Size, .StartPosition = FormStartPosition.CenterParent}
                If TypeOf control Is Form Then CType(control, Form).FormBorderStyle = FormBorderStyle.None
                control.Dock = DockStyle.Fill
                window.Controls.Add(control)
                ' Shown once the window exists, so a hosted Form loads before it is shown (Mono).
                AddHandler window.Load, Sub(sender, e) control.Visible = True
            End If
            If smartPartInfo IsNot Nothing Then window.Text = smartPartInfo.Title
            AddHandler window.FormClosing, Sub(sender, e) OnWindowClosing(smartPart, e)
            AddHandler window.FormClosed, Sub(sender, e) WindowClosed(smartPart)
            AddHandler window.Activated, Sub(sender, e) _activeSmartPart = smartPart
            _windows.Add(smartPart, window)
            _activeSmartPart = smartPart
            If TryCast(smartPartInfo, WindowSmartPartInfo)?.Modal Then
                If _owner Is Nothing Then window.ShowDialog() Else window.ShowDialog(_owner)
                window.Dispose()
            ElseIf _owner Is Nothing Then
                window.Show()
            Else
                window.Show(_owner)
            End If
        End Sub

        ''' <summary>
        ''' Closes the smart part's window (the FormClosing hook may cancel it).
        ''' </summary>
        Public Sub Close(smartPart As Object) Implements IWorkspace.Close
            Dim window As Form = Nothing
            If _windows.TryGetValue(smartPart, window) Then window.Close()
        End Sub

        Public Sub Activate(smartPart As Object) Implements IWorkspace.Activate
            Dim window As Form = Nothing
            If Not _windows.TryGetValue(smartPart, window) Then Return
            _activeSmartPart = smartPart
            window.Activate()
        End Sub

        Public ReadOnly Property ActiveSmartPart As Object Implements IWorkspace.ActiveSmartPart
            Get
                Return _activeSmartPart
            End Get
        End Property

        Public ReadOnly Property SmartParts As ICollection(Of Object) Implements IWorkspace.SmartParts
            Get
                Return New ReadOnlyCollection(Of Object)(_windows.Keys.ToList())
            End Get
        End Property

        ''' <summary>
        ''' Called when a smart part's window is about to close; set e.Cancel to keep it open.
        ''' </summary>
        Protected Overridable Sub OnWindowClosing(smartPart As Object, e As FormClosingEventArgs)
        End Sub

        Private Sub WindowClosed(smartPart As Object)
            _windows.Remove(smartPart)
            If _activeSmartPart Is smartPart Then _activeSmartPart = Nothing
        End Sub

    End Class

#End Region

End Namespace
