' Stand-in for the outside Composite UI Application Block (CAB) event broker, written from the
' module's callers. Every publication scope is treated as Global: a topic reaches all of its
' subscribers in the whole work item tree.

Imports System.Reflection
Imports System.Threading
Imports Microsoft.Practices.CompositeUI

Namespace Microsoft.Practices.CompositeUI.EventBroker

#Region " Attributes and enums "

    Public Enum PublicationScope
        [Global]
    End Enum

    Public Enum ThreadOption
        UserInterface
    End Enum

    ''' <summary>
    ''' Marks an event whose raising fires the topic.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Event)>
    Public NotInheritable Class EventPublicationAttribute
        Inherits Attribute

        Private ReadOnly _topic As String
        Private ReadOnly _scope As PublicationScope

        Public Sub New(topic As String, scope As PublicationScope)
            _topic = topic
            _scope = scope
        End Sub

        Public ReadOnly Property Topic As String
            Get
                Return _topic
            End Get
        End Property

        Public ReadOnly Property Scope As PublicationScope
            Get
                Return _scope
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Marks a method <c>(sender, e)</c> called when the topic fires, on the thread chosen by
    ''' <see cref="Thread"/>.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class EventSubscriptionAttribute
        Inherits Attribute

        Private ReadOnly _topic As String

        Public Sub New(topic As String)
            _topic = topic
        End Sub

        Public ReadOnly Property Topic As String
            Get
                Return _topic
            End Get
        End Property

        Public Property Thread As ThreadOption

    End Class

    ''' <summary>
    ''' Thrown to the firer when subscribers failed; InnerException is the first failure.
    ''' </summary>
    Public Class EventTopicException
        Inherits Exception

        Public Sub New(topicName As String, exceptions As List(Of Exception))
            MyBase.New(String.Format("{0} subscriber(s) of topic '{1}' failed: {2}", exceptions.Count, topicName, exceptions(0).Message), exceptions(0))
        End Sub

    End Class

#End Region

#Region " EventTopic "

    ''' <summary>
    ''' A named topic: publications (events that fire it) and subscriptions (methods it calls).
    ''' </summary>
    Public Class EventTopic

        Private ReadOnly _name As String
        Private ReadOnly _subscriptions As New List(Of Subscription)
        Private ReadOnly _publications As New List(Of Publication)

        Public Sub New(name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' Calls every subscriber in subscription order; failures are rethrown afterwards as an
        ''' EventTopicException.
        ''' The work item and scope are not used: every scope is global.
        ''' </summary>
        Public Sub Fire(sender As Object, e As System.EventArgs, workItem As WorkItem, scope As PublicationScope)
            Dim failures As New List(Of Exception)
            For Each subscription In _subscriptions.ToArray()
                Try
                    subscription.Invoke(sender, e)
                Catch ex As Exception
                    failures.Add(ex)
                End Try
            Next
            If failures.Count > 0 Then Throw New EventTopicException(_name, failures)
        End Sub

        ''' <summary>
        ''' Subscribes a method of the target; UserInterface subscriptions remember the subscribing
        ''' thread's SynchronizationContext.
        ''' </summary>
        Public Sub Subscribe(target As Object, method As MethodInfo, thread As ThreadOption)
            _subscriptions.Add(New Subscription(target, method, thread))
        End Sub

        ''' <summary>
        ''' Removes every subscription of the target.
        ''' </summary>
        Public Sub Unsubscribe(target As Object)
            _subscriptions.RemoveAll(Function(s) s.Target Is target)
        End Sub

        ''' <summary>
        ''' Attaches a handler to the publisher's event that fires this topic.
        ''' </summary>
        Friend Sub AddPublication(publisher As Object, ev As EventInfo, scope As PublicationScope)
            _publications.Add(New Publication(Me, publisher, ev, scope))
        End Sub

        Friend Sub RemovePublications(publisher As Object)
            For Each publication In _publications.Where(Function(p) p.Publisher Is publisher).ToArray()
                publication.Detach()
                _publications.Remove(publication)
            Next
        End Sub

#Region " Subscription and publication "

        Private Class Subscription

            Public ReadOnly Target As Object
            Private ReadOnly _method As MethodInfo
            Private ReadOnly _thread As ThreadOption
            Private ReadOnly _context As SynchronizationContext
            Private ReadOnly _threadId As Integer

            Public Sub New(target As Object, method As MethodInfo, thread As ThreadOption)
                Me.Target = target
                _method = method
                _thread = thread
                _context = SynchronizationContext.Current
                _threadId = System.Threading.Thread.CurrentThread.ManagedThreadId
            End Sub

            Public Sub Invoke(sender As Object, e As System.EventArgs)
                Dim args = New Object() {sender, e}
                If _thread = ThreadOption.UserInterface AndAlso _context IsNot Nothing AndAlso System.Threading.Thread.CurrentThread.ManagedThreadId <> _threadId Then
                    _context.Send(Sub(state) Builder.Unwrap(Function() _method.Invoke(Target, args)), Nothing)
                Else
                    Builder.Unwrap(Function() _method.Invoke(Target, args))
                End If
            End Sub

        End Class

        Private Class Publication

            Public ReadOnly Publisher As Object
            Private ReadOnly _topic As EventTopic
            Private ReadOnly _event As EventInfo
            Private ReadOnly _scope As PublicationScope
            Private ReadOnly _handler As [Delegate]

            Public Sub New(topic As EventTopic, publisher As Object, ev As EventInfo, scope As PublicationScope)
                _topic = topic
                Me.Publisher = publisher
                _event = ev
                _scope = scope
                _handler = [Delegate].CreateDelegate(ev.EventHandlerType, Me, GetType(Publication).GetMethod("OnEvent"))
                ev.AddEventHandler(publisher, _handler)
            End Sub

            Public Sub OnEvent(sender As Object, e As System.EventArgs)
                _topic.Fire(sender, e, Nothing, _scope)
            End Sub

            Public Sub Detach()
                _event.RemoveEventHandler(Publisher, _handler)
            End Sub

        End Class

#End Region

    End Class

#End Region

End Namespace
