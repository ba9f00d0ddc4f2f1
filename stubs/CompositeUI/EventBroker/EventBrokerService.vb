' Stand-in for the Composite UI Application Block (Microsoft.Practices.CompositeUI): the event
' broker. Every event marked EventPublication(topic) of a registered object (or of its class, for
' Shared events) fires every method marked EventSubscription(topic) registered so far or later.
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Threading

Namespace EventBroker

    Friend Class EventBrokerService

        Private ReadOnly _topics As New Dictionary(Of String, EventTopic)(StringComparer.Ordinal)

        Private Function GetTopic(ByVal name As String) As EventTopic
            SyncLock _topics
                Dim topic As EventTopic = Nothing
                If Not _topics.TryGetValue(name, topic) Then
                    topic = New EventTopic
                    _topics.Add(name, topic)
                End If
                Return topic
            End SyncLock
        End Function

        Public Sub Register(ByVal item As Object)
            Const flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
            Dim itemType As Type = item.GetType()

            For Each ev As EventInfo In itemType.GetEvents(flags)
                Dim target As Object = If(ev.GetAddMethod(True).IsStatic, Nothing, item)
                ' The publication scope is never read here, so an event scoped to a WorkItem
                ' reaches subscribers in every WorkItem. The Composite UI Application Block
                ' instead limits such an event to its own WorkItem.
                For Each publication As EventPublicationAttribute In ev.GetCustomAttributes(GetType(EventPublicationAttribute), True)
                    Dim topic As EventTopic = GetTopic(publication.Topic)
                    Dim handler As [Delegate] = [Delegate].CreateDelegate(ev.EventHandlerType, topic, GetType(EventTopic).GetMethod("Fire"))
                    ev.GetAddMethod(True).Invoke(target, New Object() {handler})
                Next
            Next

            For Each method As MethodInfo In itemType.GetMethods(flags)
                For Each subscription As EventSubscriptionAttribute In method.GetCustomAttributes(GetType(EventSubscriptionAttribute), True)
                    Dim context As SynchronizationContext = Nothing
                    If subscription.Thread = ThreadOption.UserInterface Then
                        context = SynchronizationContext.Current
                    End If
                    GetTopic(subscription.Topic).Subscribe(If(method.IsStatic, Nothing, item), method, context)
                Next
            Next
        End Sub

    End Class

    Friend Class EventTopic

        Private Class Subscriber
            Public Target As Object
            Public Method As MethodInfo
            Public Context As SynchronizationContext
        End Class

        Private ReadOnly _subscribers As New List(Of Subscriber)

        Public Sub Subscribe(ByVal target As Object, ByVal method As MethodInfo, ByVal context As SynchronizationContext)
            SyncLock _subscribers
                _subscribers.Add(New Subscriber With {.Target = target, .Method = method, .Context = context})
            End SyncLock
        End Sub

        ''' <summary>
        ''' Calls the subscribers in the order they registered. A UserInterface subscriber runs on
        ''' the thread whose context it was registered under, and the publisher waits for it.
        ''' </summary>
        Public Sub Fire(ByVal sender As Object, ByVal e As EventArgs)
            Dim subscribers As Subscriber()
            SyncLock _subscribers
                subscribers = _subscribers.ToArray()
            End SyncLock
            For Each s As Subscriber In subscribers
                Dim args As Object() = {sender, e}
                If s.Context Is Nothing OrElse s.Context Is SynchronizationContext.Current Then
                    Invoke(s, args)
                Else
                    Dim current As Subscriber = s
                    s.Context.Send(Sub(state) Invoke(current, args), Nothing)
                End If
            Next
        End Sub

        Private Shared Sub Invoke(ByVal s As Subscriber, ByVal args As Object())
            Try
                s.Method.Invoke(s.Target, args)
            Catch ex As TargetInvocationException
                ' The first subscriber that fails ends the firing, and its exception propagates as
                ' it is. The Composite UI Application Block instead calls the remaining
                ' subscribers and then throws an EventTopicException that gathers the failures.
                Throw ex.InnerException
            End Try
        End Sub

    End Class

End Namespace
