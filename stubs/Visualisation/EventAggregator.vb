' STUB: stand-in for the Prism event aggregator (Microsoft.Practices.Prism.Events).
Imports System.Collections.Generic

Namespace Microsoft.Practices.Prism.Events

    ''' <summary>
    ''' Hands out one instance of each event type, so publishers and subscribers meet.
    ''' </summary>
    Public Interface IEventAggregator
        Function GetEvent(Of TEventType As {EventBase, New})() As TEventType
    End Interface

    ''' <summary>
    ''' Base of all events the aggregator hands out.
    ''' </summary>
    Public MustInherit Class EventBase
    End Class

    ''' <summary>
    ''' An event carrying a payload: Publish calls every subscriber, on the publisher's thread.
    ''' </summary>
    Public Class CompositePresentationEvent(Of TPayload)
        Inherits EventBase

        Private ReadOnly m_Subscribers As New List(Of Action(Of TPayload))

        Public Sub Subscribe(action As Action(Of TPayload))
            SyncLock m_Subscribers
                m_Subscribers.Add(action)
            End SyncLock
        End Sub

        Public Sub Publish(payload As TPayload)
            Dim subscribers As Action(Of TPayload)()
            SyncLock m_Subscribers
                subscribers = m_Subscribers.ToArray()
            End SyncLock
            For Each subscriber In subscribers
                subscriber(payload)
            Next
        End Sub

    End Class

    ''' <summary>
    ''' The aggregator of a shell window.
    ''' </summary>
    Public Class EventAggregator
        Implements IEventAggregator

        Private ReadOnly m_Events As New Dictionary(Of Type, EventBase)

        Public Function GetEvent(Of TEventType As {EventBase, New})() As TEventType Implements IEventAggregator.GetEvent
            SyncLock m_Events
                Dim found As EventBase = Nothing
                If Not m_Events.TryGetValue(GetType(TEventType), found) Then
                    found = New TEventType()
                    m_Events.Add(GetType(TEventType), found)
                End If
                Return DirectCast(found, TEventType)
            End SyncLock
        End Function

    End Class

End Namespace
