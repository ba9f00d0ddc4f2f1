' Stand-in for the Composite UI Application Block (Microsoft.Practices.CompositeUI): the root
' WorkItem with its services and items. Items added here are wired up by the event broker.
Imports System.Collections.Generic
Imports Microsoft.Practices.CompositeUI.EventBroker

Public Class WorkItem

    Private ReadOnly _services As New ServiceCollection
    Private ReadOnly _items As New ItemCollection(New EventBrokerService)

    Public ReadOnly Property Services() As ServiceCollection
        Get
            Return _services
        End Get
    End Property

    Public ReadOnly Property Items() As ItemCollection
        Get
            Return _items
        End Get
    End Property

End Class

''' <summary>
''' Services registered by type. Get with ensureExists True throws for a missing service.
''' </summary>
Public Class ServiceCollection
    Implements IEnumerable(Of Object)

    Private ReadOnly _services As New Dictionary(Of Type, Object)

    Public Sub Add(Of TService)(ByVal service As TService)
        SyncLock _services
            _services(GetType(TService)) = service
        End SyncLock
    End Sub

    Public Function [Get](Of TService)(ByVal ensureExists As Boolean) As TService
        SyncLock _services
            Dim service As Object = Nothing
            If _services.TryGetValue(GetType(TService), service) Then
                Return CType(service, TService)
            End If
        End SyncLock
        If ensureExists Then
            Throw New InvalidOperationException("The service " & GetType(TService).FullName & " is not registered.")
        End If
        Return Nothing
    End Function

    Public Function GetEnumerator() As IEnumerator(Of Object) Implements IEnumerable(Of Object).GetEnumerator
        SyncLock _services
            Return New List(Of Object)(_services.Values).GetEnumerator()
        End SyncLock
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class

''' <summary>
''' The objects of a WorkItem. Each one added is handed to the event broker.
''' </summary>
Public Class ItemCollection

    Private ReadOnly _broker As EventBrokerService
    Private ReadOnly _items As New List(Of Object)

    Friend Sub New(ByVal broker As EventBrokerService)
        _broker = broker
    End Sub

    Public Sub Add(ByVal item As Object)
        SyncLock _items
            _items.Add(item)
        End SyncLock
        _broker.Register(item)
    End Sub

End Class
