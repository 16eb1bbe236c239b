Imports System.Collections.Concurrent
Imports System.Linq
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Tracks event handler registrations to detect AutoDisconnect event handler leaks
''' and provides mechanisms to clean up dead event handlers
''' </summary>
Public Class EventHandlerTracker
    Implements IDisposable

    'Tracked event subscriptions
    Private ReadOnly _eventSubscriptions As New ConcurrentDictionary(Of String, EventSubscriptionInfo)()
    
    'Statistics
    Private _totalHandlersTracked As Integer = 0
    ''' <summary>
    ''' Only RemoveDeadHandlers adds to this; StopTracking does not reset either counter.
    ''' </summary>
    Private _totalHandlersRemoved As Integer = 0
    
    'Throttling for cleanup operations
    Private _lastCleanupTime As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' A call within 60 seconds of the last run returns 0 without touching any handlers.
    ''' </summary>
    Private ReadOnly _cleanupThrottleSeconds As Integer = 60
    
    'State
    Private _isTracking As Boolean = False
    
    'Integration with other systems
    Private _pollingGroupManager As PollingGroupManager

    ''' <summary>
    ''' Start tracking event handlers and register with PollingGroupManager
    ''' </summary>
    Public Sub StartTracking(pollingGroupManager As PollingGroupManager)
        ' A null manager leaves tracking off, so TrackHandler ignores every call.
        If pollingGroupManager Is Nothing Then Return

        _isTracking = True
        _pollingGroupManager = pollingGroupManager

        'Scan existing event handlers on key objects
        ScanAndCountEventHandlers()
    End Sub

    ''' <summary>
    ''' Scan for event handlers on key objects and register them
    ''' </summary>
    Private Sub ScanAndCountEventHandlers()
        ''' Count handlers on PollingGroupManager
        If _pollingGroupManager IsNot Nothing Then
            Try
                CountHandlersOnObject(_pollingGroupManager, "PollingGroupManager")

                ''' Count handlers on each PollingGroup
                For Each kvp In _pollingGroupManager.PollingGroups
                    Dim groupId = kvp.Key
                    Dim pollingGroup = kvp.Value
                    If pollingGroup IsNot Nothing Then
                        ' Keys take the form name.event; a group with key 3 and an event named
                        ' Changed gives PollingGroup_3.Changed, which TrackHandler callers must
                        ' match to update the same entry.
                        CountHandlersOnObject(pollingGroup, $"PollingGroup_{groupId}")
                    End If
                Next

            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Count event handlers on a specific object
    ''' </summary>
    Private Function CountHandlersOnObject(obj As Object, objectName As String) As Integer
        If obj Is Nothing Then Return 0

        Dim totalHandlers As Integer = 0

        Try
            Dim objType = obj.GetType()

            '' Count handlers for all public events
            Dim allEvents = objType.GetEvents(BindingFlags.Public Or BindingFlags.Instance)

            For Each eventInfo In allEvents
                Try
                    ' Events with no field of exactly the event's name are skipped and not
                    ' counted.
                    Dim backingField = objType.GetField(eventInfo.Name,
                                                       BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)

                    If backingField IsNot Nothing Then
                        Dim eventDelegate = TryCast(backingField.GetValue(obj), [Delegate])
                        If eventDelegate IsNot Nothing Then
                            ' Each subscription is one invocation list entry, so a handler added
                            ' twice counts as 2.
                            Dim handlerCount As Integer = eventDelegate.GetInvocationList().Length

                            If handlerCount > 0 Then
                                Dim key = $"{objectName}.{eventInfo.Name}"

                                '' Update or add event subscription info
                                _eventSubscriptions(key) = New EventSubscriptionInfo() With {
                                    .ObjectName = objectName,
                                    .EventName = eventInfo.Name,
                                    .HandlerCount = handlerCount,
                                    .LastSeen = DateTime.UtcNow
                                }

                                totalHandlers += handlerCount
                                ' The lifetime total grows on every scan, so scanning the same
                                ' handlers twice counts them twice.
                                Interlocked.Add(_totalHandlersTracked, handlerCount)
                            End If
                        End If
                    End If

                Catch ex As Exception
                    '' Ignore individual event counting errors
                End Try
            Next

        Catch ex As Exception
        End Try

        Return totalHandlers
    End Function

    ''' <summary>
    ''' Track a specific event subscription
    ''' </summary>
    Public Sub TrackHandler(sourceName As String, eventName As String)
        If Not _isTracking Then Return

        Try
            Dim key = $"{sourceName}.{eventName}"

            ' Both factories build a new object instead of changing the existing one, so readers
            ' never see a half-updated entry; under contention a factory may run more than once.
            _eventSubscriptions.AddOrUpdate(key, Function(k) New EventSubscriptionInfo() With {
                                                    .ObjectName = sourceName,
                                                    .EventName = eventName,
                                                    .HandlerCount = 1,
                                                    .LastSeen = DateTime.UtcNow
                                                },
                                            Function(k, existing) New EventSubscriptionInfo() With {
                                                    .ObjectName = sourceName,
                                                    .EventName = eventName,
                                                    .HandlerCount = existing.HandlerCount + 1,
                                                    .LastSeen = DateTime.UtcNow
                                                })

            ' Counted once per call, whether the key was new or existing.
            Interlocked.Increment(_totalHandlersTracked)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stop tracking and clear data
    ''' </summary>
    Public Sub StopTracking()
        _isTracking = False
        ' Statistics counters survive this clear.
        _eventSubscriptions.Clear()
        _pollingGroupManager = Nothing
    End Sub

    ''' <summary>
    ''' Get total active handlers count
    ''' </summary>
    Public Function GetActiveHandlerCount() As Integer
        ' Sums the last recorded counts, not a live read of the delegates; RemoveDeadHandlers does
        ' not lower these entries.
        Return _eventSubscriptions.Values.Sum(Function(info) info.HandlerCount)
    End Function

    ''' <summary>
    ''' Get count of potentially leaked handlers
    ''' </summary>
    Public Function GetLeakedHandlerCount() As Integer
        Dim currentTime = DateTime.UtcNow
        ' Entries not refreshed for over 30 minutes count in full: one last seen 31 minutes ago
        ' with 4 handlers adds 4. Only a StartTracking scan or TrackHandler refreshes LastSeen.
        Dim stalenessThresholdMinutes As Integer = 30

        Return _eventSubscriptions.Values.
            Where(Function(info) (currentTime - info.LastSeen).TotalMinutes > stalenessThresholdMinutes).
            Sum(Function(info) info.HandlerCount)
    End Function

    ''' <summary>
    ''' Clean up dead event handlers
    ''' </summary>
    Public Function RemoveDeadHandlers() As Integer
        ''' Throttle cleanup operations
        If (DateTime.UtcNow - _lastCleanupTime).TotalSeconds < _cleanupThrottleSeconds Then
            Return 0
        End If

        ' Stamped before any work, so an early return or a failure still starts the 60-second
        ' wait.
        _lastCleanupTime = DateTime.UtcNow
        Dim totalRemoved As Integer = 0

        Try
            ''' Clean handlers from PollingGroupManager
            If _pollingGroupManager Is Nothing Then
                Return 0
            End If
            totalRemoved += RemoveDeadHandlersFromObject(_pollingGroupManager)

            ''' Clean handlers from PollingGroups
            For Each kvp In _pollingGroupManager.PollingGroups
                Dim pollingGroup = kvp.Value
                If pollingGroup IsNot Nothing Then
                    totalRemoved += RemoveDeadHandlersFromObject(pollingGroup)
                End If
            Next

        Catch ex As Exception
        End Try

        ' Handlers removed before an exception are still added to the total.
        Interlocked.Add(_totalHandlersRemoved, totalRemoved)

        Return totalRemoved
    End Function

    ''' <summary>
    ''' Remove dead event handlers from a specific object
    ''' </summary>
    Private Function RemoveDeadHandlersFromObject(obj As Object) As Integer
        If obj Is Nothing Then Return 0

        Dim removedCount As Integer = 0

        Try
            Dim objType = obj.GetType()

            ''' Find and clean handlers in ALL public events on this object
            Dim allEvents = objType.GetEvents(BindingFlags.Public Or BindingFlags.Instance)

            For Each eventInfo In allEvents
                Try
                    Dim backingField = objType.GetField(eventInfo.Name,
                                                       BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)

                    If backingField IsNot Nothing Then
                        Dim eventDelegate = TryCast(backingField.GetValue(obj), [Delegate])
                        If eventDelegate IsNot Nothing Then
                            Dim invocationList = eventDelegate.GetInvocationList()
                            Dim validHandlers As New List(Of [Delegate])()
                            Dim deadHandlers As New List(Of [Delegate])()

                            For Each handler In invocationList
                                ' Shared method handlers have no Target and are always kept.
                                If handler.Target Is Nothing Then
                                    validHandlers.Add(handler)
                                ElseIf Not IsObjectDead(handler.Target) Then
                                    validHandlers.Add(handler)
                                Else
                                    deadHandlers.Add(handler)
                                    removedCount += 1
                                End If
                            Next

                            ''' Update the delegate if we removed any handlers
                            If deadHandlers.Count > 0 Then
                                ' Each dead handler is removed through the event's remove
                                ' accessor, so handlers added meanwhile by other threads are kept.
                                For Each deadHandler In deadHandlers
                                    eventInfo.RemoveEventHandler(obj, deadHandler)
                                Next
                            End If
                        End If
                    End If

                Catch ex As Exception
                    '' Ignore individual event cleanup errors
                End Try
            Next

        Catch ex As Exception
        End Try

        Return removedCount
    End Function

    ''' <summary>
    ''' Check if an object is dead (disposed)
    ''' </summary>
    Private Function IsObjectDead(obj As Object) As Boolean
        If obj Is Nothing Then Return True

        Try
            ''' Check if it's IDisposable and if it's disposed using reflection
            If TypeOf obj Is IDisposable Then
                ' As in DisposableObjectTracker, a private _disposed declared on a base class is
                ' not found by this lookup, so such targets are kept.
                Dim disposedField = obj.GetType().GetField("_disposed",
                                                          BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)

                If disposedField IsNot Nothing AndAlso disposedField.FieldType Is GetType(Boolean) Then
                    Return CBool(disposedField.GetValue(obj))
                End If
            End If

        Catch ex As Exception
        End Try

        ' Non-disposable targets and those whose flag cannot be read count as live.
        Return False
    End Function

    ''' <summary>
    ''' Get comprehensive tracking statistics
    ''' </summary>
    Public Function GetStatistics() As EventHandlerTrackerStatistics
        Return New EventHandlerTrackerStatistics() With {
            .TotalHandlersTracked = _totalHandlersTracked,
            .TotalHandlersRemoved = _totalHandlersRemoved,
            .CurrentActiveHandlers = GetActiveHandlerCount(),
            .EstimatedLeakedHandlers = GetLeakedHandlerCount(),
            .TrackedEventCount = _eventSubscriptions.Keys.Count
        }
    End Function

    ''' <summary>
    ''' Dispose the tracker and cleanup resources
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        StopTracking()

    End Sub
End Class

''' <summary>
''' Information about an event subscription
''' </summary>
Public Class EventSubscriptionInfo
    ''' <summary>
    ''' Name of the source object
    ''' </summary>
    Public Property ObjectName As String

    ''' <summary>
    ''' Name of the event
    ''' </summary>
    Public Property EventName As String

    ''' <summary>
    ''' Number of active handlers for this event
    ''' </summary>
    Public Property HandlerCount As Integer

    ''' <summary>
    ''' When this subscription was last seen as active
    ''' </summary>
    Public Property LastSeen As DateTime
End Class

''' <summary>
''' Statistics for the event handler tracker
''' </summary>
Public Class EventHandlerTrackerStatistics
    ''' <summary>
    ''' Total number of handlers tracked since start
    ''' </summary>
    Public Property TotalHandlersTracked As Integer

    ''' <summary>
    ''' Total number of handlers removed due to leaks
    ''' </summary>
    Public Property TotalHandlersRemoved As Integer

    ''' <summary>
    ''' Current number of active handlers
    ''' </summary>
    Public Property CurrentActiveHandlers As Integer

    ''' <summary>
    ''' Estimated number of leaked handlers
    ''' </summary>
    Public Property EstimatedLeakedHandlers As Integer

    ''' <summary>
    ''' Number of different events being tracked
    ''' </summary>
    Public Property TrackedEventCount As Integer
End Class
