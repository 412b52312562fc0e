' Stand-in for the outside Composite UI Application Block (CAB) core, written from the module's
' callers: work items with their services, items, smart parts, child work items, workspaces, state
' and event topics, and the builder that does the real injection when objects are added.

Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.SmartParts
Imports Microsoft.Practices.ObjectBuilder

Namespace Microsoft.Practices.CompositeUI

#Region " Attributes and module base "

    ''' <summary>
    ''' Marks a property or constructor parameter to be set from the services of the work item
    ''' chain; <see cref="Type"/> names the service type when it differs from the declared one.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Parameter)>
    Public NotInheritable Class ServiceDependencyAttribute
        Inherits Attribute

        Public Property Type As System.Type

    End Class

    ''' <summary>
    ''' Base of a module's initializer; the host builds it and calls Load.
    ''' </summary>
    Public Class ModuleInit

        ''' <summary>
        ''' Loads the module. The base has nothing of its own to load.
        ''' </summary>
        Public Overridable Sub Load()
        End Sub

    End Class

#End Region

#Region " WorkItem "

    ''' <summary>
    ''' A container of services, objects, smart parts, workspaces and child work items; look-ups
    ''' walk up the parent chain to the root. Event topics live on the root.
    ''' </summary>
    Public Class WorkItem

        Private _parent As WorkItem
        Private _initialized As Boolean
        Private _eventTopics As ManagedObjectCollection(Of EventTopic)
        Private ReadOnly _services As ServiceCollection
        Private ReadOnly _items As ManagedObjectCollection(Of Object)
        Private ReadOnly _smartParts As ManagedObjectCollection(Of Object)
        Private ReadOnly _workItems As ManagedObjectCollection(Of WorkItem)
        Private ReadOnly _workspaces As ManagedObjectCollection(Of IWorkspace)
        Private ReadOnly _state As New State()

        Public Sub New()
            _services = New ServiceCollection(Me)
            _items = New ManagedObjectCollection(Of Object)(Me, Function(w) w.Items)
            _smartParts = New ManagedObjectCollection(Of Object)(Me, Function(w) w.SmartParts)
            _workItems = New ManagedObjectCollection(Of WorkItem)(Me, Function(w) w.WorkItems)
            _workspaces = New ManagedObjectCollection(Of IWorkspace)(Me, Function(w) w.Workspaces)
        End Sub

        Public ReadOnly Property Parent As WorkItem
            Get
                Return _parent
            End Get
        End Property

        Public ReadOnly Property RootWorkItem As WorkItem
            Get
                Dim root As WorkItem = Me
                Do While root._parent IsNot Nothing
                    root = root._parent
                Loop
                Return root
            End Get
        End Property

        Public ReadOnly Property Services As ServiceCollection
            Get
                Return _services
            End Get
        End Property

        Public ReadOnly Property Items As ManagedObjectCollection(Of Object)
            Get
                Return _items
            End Get
        End Property

        Public ReadOnly Property SmartParts As ManagedObjectCollection(Of Object)
            Get
                Return _smartParts
            End Get
        End Property

        Public ReadOnly Property WorkItems As ManagedObjectCollection(Of WorkItem)
            Get
                Return _workItems
            End Get
        End Property

        Public ReadOnly Property Workspaces As ManagedObjectCollection(Of IWorkspace)
            Get
                Return _workspaces
            End Get
        End Property

        ''' <summary>
        ''' The root work item's topics (shared by the whole tree); a topic is created on first
        ''' access by name.
        ''' </summary>
        Public ReadOnly Property EventTopics As ManagedObjectCollection(Of EventTopic)
            Get
                Dim root = RootWorkItem
                If root._eventTopics Is Nothing Then
                    root._eventTopics = New ManagedObjectCollection(Of EventTopic)(root, Nothing, Function(name) New EventTopic(name))
                End If
                Return root._eventTopics
            End Get
        End Property

        Public ReadOnly Property State As State
            Get
                Return _state
            End Get
        End Property

        ''' <summary>
        ''' Called once when the work item has been built into its parent's WorkItems.
        ''' </summary>
        Protected Overridable Sub OnInitialized()
        End Sub

        Friend Sub Attach(parent As WorkItem)
            _parent = parent
        End Sub

        ''' <summary>
        ''' Runs OnInitialized the first time only.
        ''' </summary>
        Friend Sub Initialize()
            If _initialized Then Return
            _initialized = True
            OnInitialized()
        End Sub

    End Class

    ''' <summary>
    ''' Keyed values of a work item; Nothing for an absent key.
    ''' </summary>
    Public Class State

        Private ReadOnly _values As New Dictionary(Of String, Object)

        Default Public Property Item(key As String) As Object
            Get
                Dim value As Object = Nothing
                _values.TryGetValue(key, value)
                Return value
            End Get
            Set(value As Object)
                _values(key) = value
            End Set
        End Property

    End Class

#End Region

#Region " ServiceCollection "

    ''' <summary>
    ''' The services of a work item, by type. Look-ups walk up to the root; a type the work item
    ''' itself is (e.g. WorkItem) gives the work item.
    ''' </summary>
    Public Class ServiceCollection

        Private ReadOnly _workItem As WorkItem
        Private ReadOnly _services As New Dictionary(Of Type, Object)

        Friend Sub New(workItem As WorkItem)
            _workItem = workItem
        End Sub

        Public Sub Add(Of TService)(service As TService)
            Add(GetType(TService), service)
        End Sub

        ''' <summary>
        ''' Registers the service and wires its event publications and subscriptions.
        ''' </summary>
        Public Sub Add(serviceType As Type, service As Object)
            _services.Add(serviceType, service)
            Builder.WireEvents(service, _workItem)
        End Sub

        Public Function [Get](Of TService)() As TService
            Return CType([Get](GetType(TService), False), TService)
        End Function

        Public Function [Get](Of TService)(ensureExists As Boolean) As TService
            Return CType([Get](GetType(TService), ensureExists), TService)
        End Function

        ''' <summary>
        ''' The service of the type from this work item or the nearest ancestor; Nothing when absent,
        ''' or an InvalidOperationException naming the type when ensureExists.
        ''' </summary>
        Public Function [Get](serviceType As Type, ensureExists As Boolean) As Object
            Dim workItem = _workItem
            Do While workItem IsNot Nothing
                Dim service As Object = Nothing
                If workItem.Services._services.TryGetValue(serviceType, service) Then Return service
                If serviceType.IsInstanceOfType(workItem) Then Return workItem
                workItem = workItem.Parent
            Loop
            If ensureExists Then Throw New InvalidOperationException("Service " & serviceType.FullName & " is not available in the work item chain.")
            Return Nothing
        End Function

    End Class

#End Region

#Region " ManagedObjectCollection "

    ''' <summary>
    ''' Objects of a work item by id. Adding builds the object in the work item (injection and
    ''' event wiring); look-up by id walks up the parents' same collection.
    ''' </summary>
    Public Class ManagedObjectCollection(Of TItem)
        Implements IEnumerable(Of TItem)

        Private ReadOnly _workItem As WorkItem
        Private ReadOnly _inParent As Func(Of WorkItem, ManagedObjectCollection(Of TItem))
        Private ReadOnly _createMissing As Func(Of String, TItem)
        Private ReadOnly _items As New Dictionary(Of String, TItem)

        ''' <param name="inParent">Gives the same collection of a parent work item.</param>
        ''' <param name="createMissing">When given, an absent id creates (and adds) the item.</param>
        Friend Sub New(workItem As WorkItem, inParent As Func(Of WorkItem, ManagedObjectCollection(Of TItem)), Optional createMissing As Func(Of String, TItem) = Nothing)
            _workItem = workItem
            _inParent = inParent
            _createMissing = createMissing
        End Sub

        Public Sub Add(item As TItem)
            Add(item, Nothing)
        End Sub

        Public Sub Add(item As TItem, id As String)
            _items.Add(If(id, Guid.NewGuid().ToString()), item)
            Dim child = TryCast(item, WorkItem)
            If child IsNot Nothing AndAlso Me Is _workItem.WorkItems Then child.Attach(_workItem)
            Builder.BuildUp(item, _workItem)
            If child IsNot Nothing AndAlso Me Is _workItem.WorkItems Then child.Initialize()
        End Sub

        Public Function AddNew(Of T As TItem)() As T
            Return AddNew(Of T)(Nothing)
        End Function

        Public Function AddNew(Of T As TItem)(id As String) As T
            Return DirectCast(AddNew(GetType(T), id), T)
        End Function

        ''' <summary>
        ''' Constructs an object of the type in the work item and adds it.
        ''' </summary>
        Friend Function AddNew(type As Type, id As String) As Object
            Dim item = Builder.Construct(type, _workItem)
            Add(CType(item, TItem), id)
            Return item
        End Function

        Default Public ReadOnly Property Item(id As String) As TItem
            Get
                Dim found As TItem = Nothing
                If _items.TryGetValue(id, found) Then Return found
                If _inParent IsNot Nothing AndAlso _workItem.Parent IsNot Nothing Then Return _inParent(_workItem.Parent)(id)
                If _createMissing Is Nothing Then Return Nothing
                found = _createMissing(id)
                _items.Add(id, found)
                Return found
            End Get
        End Property

        ''' <summary>
        ''' Removes the item and unwires its own event publications and subscriptions.
        ''' </summary>
        Public Sub Remove(item As TItem)
            Dim entry = _items.FirstOrDefault(Function(pair) Object.Equals(pair.Value, item))
            If entry.Key Is Nothing Then Return
            _items.Remove(entry.Key)
            Builder.UnwireEvents(item, _workItem)
        End Sub

        Public Function Contains(item As TItem) As Boolean
            Return _items.ContainsValue(item)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of TItem) Implements IEnumerable(Of TItem).GetEnumerator
            Return _items.Values.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.Values.GetEnumerator()
        End Function

    End Class

#End Region

#Region " Builder "

    ''' <summary>
    ''' Builds objects in a work item: injection constructor, &lt;ServiceDependency&gt; and
    ''' &lt;CreateNew&gt; properties, &lt;EventPublication&gt; events and &lt;EventSubscription&gt;
    ''' methods (public instance members, inherited ones included).
    ''' </summary>
    Friend NotInheritable Class Builder

        Private Const cMembers As BindingFlags = BindingFlags.Public Or BindingFlags.Instance

        ''' <summary>
        ''' Calls the &lt;InjectionConstructor&gt; (else the parameterless one) with its parameters
        ''' resolved as services.
        ''' </summary>
        Friend Shared Function Construct(type As Type, workItem As WorkItem) As Object
            Dim ctor = type.GetConstructors().FirstOrDefault(Function(c) Attribute.IsDefined(c, GetType(InjectionConstructorAttribute)))
            If ctor Is Nothing Then ctor = type.GetConstructor(Type.EmptyTypes)
            If ctor Is Nothing Then Throw New InvalidOperationException(type.FullName & " has neither an <InjectionConstructor> nor a public parameterless constructor.")
            Dim args = ctor.GetParameters().Select(Function(p) Resolve(p.ParameterType, Attribute.GetCustomAttribute(p, GetType(ServiceDependencyAttribute)), workItem, type.FullName & " constructor parameter " & p.Name)).ToArray()
            Return Unwrap(Function() ctor.Invoke(args))
        End Function

        ''' <summary>
        ''' Sets the injected properties of an existing object and wires its events.
        ''' </summary>
        Friend Shared Sub BuildUp(item As Object, workItem As WorkItem)
            If item Is Nothing Then Return
            For Each prop In item.GetType().GetProperties(cMembers)
                If Not prop.CanWrite OrElse prop.GetIndexParameters().Length > 0 Then Continue For
                Dim dependency = Attribute.GetCustomAttribute(prop, GetType(ServiceDependencyAttribute), True)
                If dependency IsNot Nothing Then
                    Dim service = Resolve(prop.PropertyType, dependency, workItem, item.GetType().FullName & "." & prop.Name)
                    Unwrap(Function() SetValue(prop, item, service))
                ElseIf Attribute.IsDefined(prop, GetType(CreateNewAttribute), True) Then
                    Dim created = workItem.Items.AddNew(prop.PropertyType, Nothing)
                    Unwrap(Function() SetValue(prop, item, created))
                End If
            Next
            WireEvents(item, workItem)
        End Sub

        ''' <summary>
        ''' Attaches &lt;EventPublication&gt; events to their topics and subscribes
        ''' &lt;EventSubscription&gt; methods.
        ''' </summary>
        Friend Shared Sub WireEvents(item As Object, workItem As WorkItem)
            If item Is Nothing Then Return
            For Each ev In item.GetType().GetEvents(cMembers)
                Dim publication = CType(Attribute.GetCustomAttribute(ev, GetType(EventPublicationAttribute), True), EventPublicationAttribute)
                If publication IsNot Nothing Then workItem.EventTopics(publication.Topic).AddPublication(item, ev, publication.Scope)
            Next
            For Each method In item.GetType().GetMethods(cMembers)
                Dim subscription = CType(Attribute.GetCustomAttribute(method, GetType(EventSubscriptionAttribute), True), EventSubscriptionAttribute)
                If subscription IsNot Nothing Then workItem.EventTopics(subscription.Topic).Subscribe(item, method, subscription.Thread)
            Next
        End Sub

        ''' <summary>
        ''' Detaches the object's own publications and subscriptions from every topic.
        ''' </summary>
        Friend Shared Sub UnwireEvents(item As Object, workItem As WorkItem)
            If item Is Nothing Then Return
            For Each topic In workItem.EventTopics
                topic.RemovePublications(item)
                topic.Unsubscribe(item)
            Next
        End Sub

        Private Shared Function Resolve(type As Type, dependency As Attribute, workItem As WorkItem, target As String) As Object
            Dim serviceType = If(CType(dependency, ServiceDependencyAttribute)?.Type, type)
            Dim service = workItem.Services.Get(serviceType, False)
            If service Is Nothing Then Throw New InvalidOperationException("Service " & serviceType.FullName & " needed by " & target & " is not available in the work item chain.")
            Return service
        End Function

        Private Shared Function SetValue(prop As PropertyInfo, item As Object, value As Object) As Object
            prop.SetValue(item, value, Nothing)
            Return Nothing
        End Function

        ''' <summary>
        ''' Runs a reflection call and rethrows the callee's own exception.
        ''' </summary>
        Friend Shared Function Unwrap(reflectionCall As Func(Of Object)) As Object
            Try
                Return reflectionCall()
            Catch ex As TargetInvocationException
                ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Return Nothing
            End Try
        End Function

    End Class

#End Region

End Namespace
