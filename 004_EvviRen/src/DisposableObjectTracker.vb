Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading
Imports System.Collections.Concurrent

''' <summary>
''' Tracks disposable objects and monitors for AutoDisconnect leaks
''' Provides factory methods and lifecycle tracking for resource cleanup
''' </summary>
Public Class DisposableObjectTracker
    Implements IDisposable

    'Tracked disposable objects
    Private ReadOnly _trackedDisposables As New ConcurrentBag(Of WeakReference(Of IDisposable))
    
    'Statistics
    Private _totalTracked As Integer = 0
    Private _totalDisposed As Integer = 0
    Private _totalForceCleaned As Integer = 0
    
    'State
    Private _isTracking As Boolean = False
    ''' <summary>
    ''' Starts at construction time, so ForceCleanup returns 0 for the first 30 seconds after the
    ''' tracker is created, not only after an earlier run.
    ''' </summary>
    Private _lastCleanupTime As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' Measured in seconds; a call 29 seconds after a run returns 0 and disposes nothing.
    ''' </summary>
    Private ReadOnly _cleanupThrottleSeconds As Integer = 30
    
    'Integration with other systems
    Private _pollingGroupManager As PollingGroupManager

    ''' <summary>
    ''' Start tracking disposable objects and register with PollingGroupManager
    ''' </summary>
    Public Sub StartTracking(pollingGroupManager As PollingGroupManager)
        ' A null manager leaves tracking off, so every later TrackDisposable call is ignored.
        If pollingGroupManager Is Nothing Then Return

        _isTracking = True
        _pollingGroupManager = pollingGroupManager
        
        'Start tracking existing disposables
        ScanAndRegisterExistingDisposables()
    End Sub

    ''' <summary>
    ''' Scan for and register existing disposable objects
    ''' </summary>
    Private Sub ScanAndRegisterExistingDisposables()
        If _pollingGroupManager Is Nothing Then Return
        
        'This method is called when we start tracking to catch existing disposables
        'Note: We don't have access to the internal disposables, so this is a best-effort approach
        'The real tracking will happen when objects are created through TrackDisposable calls
    End Sub

    ''' <summary>
    ''' Track a disposable object or subscribe directly to an already-tracked object
    ''' </summary>
    Public Sub TrackDisposable(disposable As IDisposable)
        ' Objects passed before StartTracking or after StopTracking are neither stored nor
        ' counted.
        If disposable Is Nothing OrElse Not _isTracking Then Return
        
        'Don't track PollingGroups themselves - they manage their own lifecycle 
        If TypeOf disposable Is PollingGroup Then Return

        Try
            ' A weak reference lets the object be collected while tracked; collected entries stay
            ' in the bag until StopTracking clears it.
            Dim weakRef = New WeakReference(Of IDisposable)(disposable)
            _trackedDisposables.Add(weakRef)
            Interlocked.Increment(_totalTracked)

        Catch ex As Exception
            'Ignore errors during tracking setup
        End Try
    End Sub

    ''' <summary>
    ''' Called when an object disposes normally - no action needed since _disposed flag handles it
    ''' </summary>
    Public Sub MarkDisposed(disposable As IDisposable)
        If disposable Is Nothing Then Return
        
        ' Counts calls, not distinct objects: the argument is not matched against tracked entries,
        ' and a repeat call for one object counts twice.
        Interlocked.Increment(_totalDisposed)
    End Sub

    ''' <summary>
    ''' Stop tracking and clear all references
    ''' </summary>
    Public Sub StopTracking()
        _isTracking = False
        ' Counters are not reset, so totals carry over into a later StartTracking.
        _trackedDisposables.Clear()
        _pollingGroupManager = Nothing
    End Sub

    ''' <summary>
    ''' Get count of currently tracked objects that are still alive
    ''' </summary>
    Public Function GetTrackedObjectCount() As Integer
        Dim count As Integer = 0

        ' Alive means not yet collected, not undisposed: 5 tracked entries with 2 collected gives
        ' 3, even if those 3 were already disposed.
        For Each weakRef In _trackedDisposables
            Dim target As IDisposable = Nothing
            If weakRef.TryGetTarget(target) Then
                count += 1
            End If
        Next

        Return count
    End Function

    ''' <summary>
    ''' Get count of potentially leaked objects (tracked but not properly disposed)
    ''' </summary>
    Public Function GetLeakedObjectCount() As Integer
        'This is an estimate based on objects that are still alive but not disposed
        Dim aliveObjects = GetTrackedObjectCount()
        Dim reportedDisposed = _totalTracked - aliveObjects

        'Alive objects count as potential leaks, less the reported disposals not yet collected
        Return Math.Max(0, aliveObjects - Math.Max(0, _totalDisposed - reportedDisposed))
    End Function

    ''' <summary>
    ''' Force cleanup of all tracked objects (emergency cleanup)
    ''' </summary>
    Public Function ForceCleanup() As Integer
        'Throttle cleanup to prevent excessive cleanup calls
        If (DateTime.UtcNow - _lastCleanupTime).TotalSeconds < _cleanupThrottleSeconds Then
            Return 0 'Cleanup throttled
        End If

        ' Stamped before any work, so a run that fails still blocks the next one for the full
        ' interval.
        _lastCleanupTime = DateTime.UtcNow
        Dim cleanedCount As Integer = 0
        Dim errorCount As Integer = 0

        Try
            ' Strong references held here keep every target from being collected between the
            ' disposed check and the Dispose call.
            Dim aliveObjects As New List(Of IDisposable)()

            'First, collect all alive objects
            For Each weakRef In _trackedDisposables.ToArray()
                Dim target As IDisposable = Nothing
                If weakRef.TryGetTarget(target) Then
                    aliveObjects.Add(target)
                End If
            Next

            'Try to dispose all alive objects
            For Each disposable In aliveObjects
                Try
                    'Check if already disposed using reflection if possible
                    If Not IsAlreadyDisposed(disposable) Then
                        disposable.Dispose()
                        ' cleanedCount covers this run only; the ObjectDisposedException path
                        ' below adds to it but not to _totalForceCleaned.
                        cleanedCount += 1
                        Interlocked.Increment(_totalForceCleaned)
                    End If

                Catch ex As ObjectDisposedException
                    'Already disposed - that's fine
                    cleanedCount += 1
                Catch ex As Exception
                    'Force cleanup failed - still counts as an error but doesn't stop cleanup
                    errorCount += 1
                End Try
            Next

        Catch ex As Exception
            'Force cleanup failed
        End Try

        Return cleanedCount
    End Function

    ''' <summary>
    ''' Check if an object is already disposed
    ''' </summary>
    Private Function IsAlreadyDisposed(obj As IDisposable) As Boolean
        If obj Is Nothing Then Return True

        Try
            'Use reflection to check _disposed field if it exists
            Dim disposedField = obj.GetType().GetField("_disposed",
                                                      Reflection.BindingFlags.Instance Or
                                                      Reflection.BindingFlags.Public Or
                                                      Reflection.BindingFlags.NonPublic)

            If disposedField IsNot Nothing AndAlso disposedField.FieldType Is GetType(Boolean) Then
                Return CBool(disposedField.GetValue(obj))
            End If

        Catch ex As Exception
            'Can't determine if disposed - assume not
        End Try

        ' Returning False means Dispose is called, so objects without the field get Dispose again
        ' on each run while they stay alive.
        Return False
    End Function

    ''' <summary>
    ''' Get tracking statistics
    ''' </summary>
    Public Function GetStatistics() As DisposableTrackerStatistics
        ' Alive and leaked come from two separate scans, so they can differ if a collection runs
        ' in between; EstimatedLeaked is CurrentlyAlive less reported disposals not yet collected.
        Return New DisposableTrackerStatistics() With {
            .TotalTracked = _totalTracked,
            .TotalDisposed = _totalDisposed,
            .TotalForceCleaned = _totalForceCleaned,
            .CurrentlyAlive = GetTrackedObjectCount(),
            .EstimatedLeaked = GetLeakedObjectCount()
        }
    End Function

    ''' <summary>
    ''' Dispose the tracker and cleanup resources
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        'Stop tracking and cleanup resources
        StopTracking()
    End Sub

End Class

''' <summary>
''' Statistics for the disposable object tracker
''' </summary>
Public Class DisposableTrackerStatistics
    ''' <summary>
    ''' Total number of objects tracked since start
    ''' </summary>
    Public Property TotalTracked As Integer
    
    ''' <summary>
    ''' Total number of objects reported as disposed
    ''' </summary>
    Public Property TotalDisposed As Integer
    
    ''' <summary>
    ''' Total number of objects force-cleaned during emergency cleanup
    ''' </summary>
    Public Property TotalForceCleaned As Integer
    
    ''' <summary>
    ''' Current number of tracked objects that are still alive
    ''' </summary>
    Public Property CurrentlyAlive As Integer
    
    ''' <summary>
    ''' Estimated number of leaked objects (alive but not properly disposed)
    ''' </summary>
    Public Property EstimatedLeaked As Integer
End Class
