Namespace Helpers
''' <summary>
''' Lightweight, thread-safe event aggregator for decoupled message passing
''' between ViewModels. Uses a publish-subscribe pattern where subscribers
''' register handlers in a type-keyed dictionary and the aggregator invokes
''' them on notification.
''' </summary>
Public Class EventAggregator
    ''' <summary>
    ''' Keyed by the compile-time TEvent; a handler for a base type receives only events published
    ''' with that exact type argument.
    ''' </summary>
    Private ReadOnly _subscribers As New Dictionary(Of Type, List(Of [Delegate]))()

    ''' <summary>
    ''' Gets the singleton instance of the event aggregator.
    ''' </summary>
    Public Shared ReadOnly Property Instance As EventAggregator
        Get
            ' Lazy's default mode creates the single instance once even with concurrent first
            ' access.
            Return _instance.Value
        End Get
    End Property

    Private Shared ReadOnly _instance As New [Lazy](Of EventAggregator)(
        Function() New EventAggregator())

    ''' <summary>
    ''' Subscribes a handler to be invoked when an event of the specified type is published.
    ''' </summary>
    ''' <typeparam name="TEvent">The type of event to subscribe to.</typeparam>
    ''' <param name="handler">The action to invoke when an event of this type is published.</param>
    Public Sub Subscribe(Of TEvent)(handler As Action(Of TEvent))
        Dim eventType As Type = GetType(TEvent)
        ' The dictionary itself is the lock object, guarding both the map and every list in it.
        SyncLock _subscribers
            If Not _subscribers.ContainsKey(eventType) Then
                _subscribers(eventType) = New List(Of [Delegate])()
            End If
            ' Duplicates are allowed, so a handler subscribed twice runs twice; the list also
            ' holds the handler's target alive until it unsubscribes.
            _subscribers(eventType).Add(handler)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unsubscribes a previously registered handler. Safe to call even if the
    ''' handler was never subscribed.
    ''' </summary>
    ''' <typeparam name="TEvent">The type of event to unsubscribe from.</typeparam>
    ''' <param name="handler">The action to remove from the subscriber list.</param>
    Public Sub Unsubscribe(Of TEvent)(handler As Action(Of TEvent))
        Dim eventType As Type = GetType(TEvent)
        SyncLock _subscribers
            If _subscribers.ContainsKey(eventType) Then
                ' Removes one matching delegate, same method and target; a newly created lambda
                ' never matches an earlier one, and emptied lists stay in the map.
                _subscribers(eventType).Remove(handler)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Publishes an event to all registered subscribers of the specified type.
    ''' The subscriber list is snapshot before invocation to avoid collection-modified
    ''' exceptions if a handler subscribes or unsubscribes during the publish.
    ''' </summary>
    ''' <typeparam name="TEvent">The type of event to publish.</typeparam>
    ''' <param name="eventData">The event data to send to subscribers.</param>
    Public Sub Publish(Of TEvent)(eventData As TEvent)
        Dim eventType As Type = GetType(TEvent)
        Dim handlers As List(Of [Delegate]) = Nothing

        SyncLock _subscribers
            If _subscribers.ContainsKey(eventType) Then
                ' Copying under the lock lets handlers run outside it.
                handlers = _subscribers(eventType).ToList()
            End If
        End SyncLock

        If handlers IsNot Nothing Then
            ' Handlers run synchronously on the publishing thread; one that throws stops the rest
            ' and the exception reaches the publisher. A handler removed during publish still gets
            ' this event.
            For Each handler In handlers
                ' The cast holds because only Subscribe(Of TEvent) adds under this key.
                CType(handler, Action(Of TEvent)).Invoke(eventData)
            Next
        End If
    End Sub
End Class
End Namespace
