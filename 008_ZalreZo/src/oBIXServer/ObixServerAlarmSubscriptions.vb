Option Explicit On
Option Strict On
Imports System.Globalization

Namespace oBIXServer

  '===============================================================================================================
  '===============================================================================================================
  '
  '    CLASS: ObixServerAlarmSubscriptions
  '
  ' The oBIX server's established alarm subscriptions, one per user (name and crypt
  ' password).  A subscription is established beneath the engine on the user's first
  ' read and kept until it is idle, because the first packets after subscribing are the
  ' only time the engine sends every live alarm together.
  '
  ' Each subscription holds a mirror of its own, of the whole set, which is what lets an
  ' Acknowledge and a history watch resolve an alarm to its polling tag.
  '
  ' PUBLIC methods:
  ' Alarms           - The user's live alarms, mirror and subscription established.
  ' AnyAlarm         - Whether the user's live alarms satisfy a predicate.
  ' Count            - The number of established subscriptions.
  ' Sweep            - Closes the idle subscriptions, by the clock passed.
  ' CloseAll         - Closes every subscription.
  ' IdleLimit        - The idleness after which a subscription is closed.
  ' GuidPrefix       - The prefix of the GUID passed to the engine.
  '
  '===============================================================================================================
  '===============================================================================================================
  Friend NotInheritable Class ObixServerAlarmSubscriptions
    '
    '===============================================================================================================
    '  DECLARATIONS
    '===============================================================================================================
    '
    ' The common prefix of the GUID passed to the engine.
    '
    Friend Const GuidPrefix As String = "oBIX-"
    '
    ' How long a subscription is left unused before it is closed.
    '
    Friend Shared ReadOnly IdleLimit As TimeSpan = TimeSpan.FromMinutes(5)
    '
    ' The interval paused on, between drains, while the first full packet is awaited.
    '
    Private Shared ReadOnly PrimePoll As TimeSpan = TimeSpan.FromMilliseconds(20)
    '
    '===============================================================================================================
    '  DECLARATIONS - Private
    '===============================================================================================================
    '
    ' The lock of the user to subscription dictionary, shared by every session; each
    ' subscription has a lock of its own.
    '
    Private ReadOnly m_Lock As New Object()
    '
    ' The established subscriptions, held by key (name and crypt password of the user).
    '
    Private ReadOnly m_ByUser As Dictionary(Of String, Subscription)
    '
    '===============================================================================================================
    '===================================== START OF METHODS ========================================================
    '===============================================================================================================
    '
    '===============================================================================================================
    '    SUB-PROCEDURE: ObixServerAlarmSubscriptions (Constructor)
    '===============================================================================================================
    '
    Public Sub New()
      '
      '~~~ Begin with no subscriptions.
      '
      m_ByUser = New Dictionary(Of String, Subscription)(StringComparer.Ordinal)
    End Sub
    '
    '===============================================================================================================
    '    PUBLIC PROPERTY: Count (Read Only)
    '
    '       Description: Returns the number of established subscriptions.
    '===============================================================================================================
    '
    Friend ReadOnly Property Count As Integer
      Get
        '
        '~~~ This section of the code returns the number of established subscriptions.
        '
        SyncLock m_Lock
          Return m_ByUser.Count
        End SyncLock
      End Get
    End Property
    '
    '===============================================================================================================
    '    FUNCTION: Alarms
    '===============================================================================================================
    '
    ' Returns the user's live alarms, establishing a subscription beneath the engine if
    ' not already, and its mirror primed, as copies the caller may read while the mirror
    ' is replayed to again.  Empty is returned while the engine does not hold the
    ' subscription.
    '
    Friend Function Alarms(engine As ObixServerEngine, user As ObixServerUser) As IReadOnlyList(Of ObixServerAlarm)
      '
      '~~~ Read the mirror.
      '
      Return Read(engine, user, Function(mirror) mirror.Alarms(), Array.Empty(Of ObixServerAlarm)())
    End Function
    '
    '===============================================================================================================
    '    FUNCTION: AnyAlarm
    '===============================================================================================================
    '
    ' Returns whether the user's live alarms satisfy the predicate, without copying the
    ' set out of the mirror; false is returned while the engine does not hold the
    ' subscription.
    '
    Friend Function AnyAlarm(engine As ObixServerEngine, user As ObixServerUser,
                           match As Func(Of ObixServerAlarm, Boolean)) As Boolean
      '
      '~~~ Read the mirror.
      '
      ArgumentNullException.ThrowIfNull(match, NameOf(match))
      ' The predicate is checked before the lookup, so a null never creates or subscribes
      ' anything.
      Return Read(engine, user, Function(mirror) mirror.Any(match), False)
    End Function
    '
    '===============================================================================================================
    '    FUNCTION: Read
    '===============================================================================================================
    '
    ' Ensures the user's subscription beneath the engine, primes its mirror, and applies
    ' reader to the mirror; none is returned where the engine does not hold the
    ' subscription after subscribing.  An exception is thrown where no full packet
    ' arrives within the engine's prime wait.
    '
    Private Function Read(Of T)(engine As ObixServerEngine, user As ObixServerUser,
                                reader As Func(Of ObixServerAlarmMirror, T), none As T) As T
      '
      '~~~ Validate engine and user; then look the user's subscription up, establishing
      '    one if none stands.
      '
      ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
      ArgumentNullException.ThrowIfNull(user, NameOf(user))
      '
      Dim Key As String = user.Name & vbNullChar & user.CryptPassword
      Dim Subscription As Subscription = Nothing

      ' The key joins name and crypt password with a NUL, so a name's end cannot be confused with
      ' the password's start.
      SyncLock m_Lock
        If Not m_ByUser.TryGetValue(Key, Subscription) Then
          Subscription = New Subscription()
          ' The entry starts with no GUID; subscribing happens below under the subscription's own
          ' lock, so a slow engine never holds the dictionary lock.
          m_ByUser.Add(Key, Subscription)
        End If

        ' LastUsed is stamped before any prime wait, and Sweep measures idleness from it.
        Subscription.LastUsed = engine.LeaseClock
      End SyncLock
      '
      '~~~ The subscription is used under its own lock; it is (re)subscribed where it has
      '    no GUID yet, the engine no longer holds it, or the form of the Ids changed.
      '
      SyncLock Subscription.Gate
        ' Read once, so the comparison and the stored value agree even if the engine's setting
        ' changes meanwhile.
        Dim Stamped As Boolean = engine.AlarmIdsCarryTime

        If Subscription.Guid.Length = 0 OrElse Not engine.AlarmSubscribed(Subscription.Guid) _
            OrElse Subscription.IdsCarryTime <> Stamped Then
          ' An existing GUID is reused on resubscription; only a subscription with none is given a
          ' new one.
          If Subscription.Guid.Length = 0 Then Subscription.Guid = GuidPrefix & System.Guid.NewGuid().ToString()
          Subscription.IdsCarryTime = Stamped
          ' Resetting drops the old feed's alarms and unprimes the mirror, so the read below waits
          ' for a fresh full packet.
          Subscription.Mirror.Reset()
          engine.AlarmSubscribe(user, Subscription.Guid)
          ' Leaving here keeps the mirror reset and unprimed, and the next read tries to subscribe
          ' again. The return also releases the lock.
          If Not engine.AlarmSubscribed(Subscription.Guid) Then Return none
        End If
      '
      '~~~ Pass each drained packet on in order, into the mirror.
      '
      Dim Utc As Boolean = ModuleCommon.TimeStampIsUTC
      Dim Zone As TimeZoneInfo = engine.TimeZone
      Dim SourceOf As Func(Of String, String) = AddressOf engine.AlarmSourceOf

      ' The first drain happens without a pause; if it already holds a full packet, there is no
      ' wait.
      Subscription.Mirror.Apply(engine.AlarmDrain(Subscription.Guid), Utc, Zone, SourceOf)
      '
      '~~~ Until a full packet has been applied, pause and drain again, giving up after
      '    the engine's prime wait.
      '
      If Not Subscription.Mirror.Primed Then
        Dim Started As New Stopwatch()

        Started.Start()
        '
        Do Until Subscription.Mirror.Primed
          ' Elapsed time is checked before each pause. With a one-second prime wait, that allows
          ' about 50 pauses of 20 ms, each followed by a drain.
          If Started.Elapsed >= engine.AlarmPrimeWait Then
            ' The subscription stays in the dictionary, unprimed, so a later read drains it again
            ' instead of subscribing afresh.
            Throw New ObixServerEngineException("The alarm list could not be read: the engine sent no " &
                      "alarms in " & engine.AlarmPrimeWait.TotalSeconds.ToString(CultureInfo.InvariantCulture) &
                      " seconds.")
          Else
            ' The pause goes through the engine rather than sleeping directly.
            engine.AlarmPause(PrimePoll)
          End If
          '
          Subscription.Mirror.Apply(engine.AlarmDrain(Subscription.Guid), Utc, Zone, SourceOf)
        Loop

      End If
      '
      '~~~ The mirror is read under the subscription's lock.
      '
      Return reader(Subscription.Mirror)
      End SyncLock
    End Function
    '
    '===============================================================================================================
    '    FUNCTION: Sweep
    '===============================================================================================================
    '
    ' Closes any subscription unused for the idle limit, measured against the engine's
    ' LeaseClock registered at each read, and returns the count of closed subscriptions.
    '
    Friend Function Sweep(now As TimeSpan, engine As ObixServerEngine) As Integer
      '
      '~~~ Remove the idle subscriptions from the dictionary under its lock; unsubscribe
      '    them afterwards.
      '
      ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
      Dim Idle As New List(Of Subscription)()
      SyncLock m_Lock
        ' The loop works on a snapshot, because entries are removed from the dictionary inside it.
        For Each Pair As KeyValuePair(Of String, Subscription) In m_ByUser.ToList
          ' The limit is inclusive: a subscription last used at lease time 10:00 is closed by a
          ' sweep at 10:05.
          If now - Pair.Value.LastUsed >= IdleLimit Then
            '
            '~~~ Remove the subscription with its dictionary entry.
            '
            Idle.Add(Pair.Value)
            ' Once removed, the user's next read creates and subscribes a new subscription instead
            ' of reusing this one.
            m_ByUser.Remove(Pair.Key)
          End If
        Next Pair
      End SyncLock

      '
      '~~~ Unsubscribe the idle subscriptions, their dictionary entries removed.
      '
      For Each IdleSubscription As Subscription In Idle
        ' Engine calls run outside the dictionary lock. Unsubscribe waits on the subscription's
        ' own lock, so a read in progress finishes first.
        Unsubscribe(IdleSubscription, engine)
      Next IdleSubscription
      '
      Return Idle.Count
    End Function
    '
    '===============================================================================================================
    '    SUB-PROCEDURE: CloseAll
    '===============================================================================================================
    '
    ' Closes every established subscription and clears the dictionary.
    '
    Friend Sub CloseAll(engine As ObixServerEngine)
      '
      '~~~ Remove all the subscriptions with their dictionary entries; unsubscribe them.
      '
      ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
      Dim All As List(Of Subscription)
      SyncLock m_Lock
        All = m_ByUser.Values.ToList()
        ' Cleared under the lock, so a read that follows creates a new subscription rather than
        ' finding a closing one.
        m_ByUser.Clear()
      End SyncLock
      For Each Subscription As Subscription In All
        Unsubscribe(Subscription, engine)
      Next Subscription
    End Sub
    '
    '===============================================================================================================
    '    SUB_PROCEDURE: Unsubscribe
    '
    '     Description: Removes the subscription's alarm subscription from the engine.
    '===============================================================================================================
    '
    Private Shared Sub Unsubscribe(held As Subscription, engine As ObixServerEngine)
      '
      '~~~ Under the subscription's lock, unsubscribe it from the engine (an error is
      '    logged), clear its GUID and reset its mirror.
      '
      SyncLock held.Gate
        ' An empty GUID means nothing is subscribed, so the engine is not called.
        If held.Guid.Length = 0 Then Exit Sub
        Try
          engine.AlarmUnsubscribe(held.Guid)
        Catch exception As Exception
          ' A failure is logged rather than thrown, so Sweep and CloseAll still close the
          ' remaining subscriptions.
          engine.LogError("error removing an alarm subscription - " & exception.Message)
        End Try

        ' Cleared even when the engine call failed, so the subscription is never unsubscribed
        ' twice.
        held.Guid = ""
        held.Mirror.Reset()
      End SyncLock
    End Sub
    '
    '===============================================================================================================
    '  CLASS: Subscription
    '===============================================================================================================
    '
    Private NotInheritable Class Subscription
      '
      '~~~ A subscription beneath the engine, and the mirror of the user's live alarms it
      '    feeds: Guid is the subscription's identifier at the engine, empty where none
      '    stands; LastUsed is the engine's LeaseClock at the last read.
      '
      Friend ReadOnly Gate As New Object()
      ''' <summary>
      ''' Each subscription owns its mirror, and the mirror is touched only under Gate.
      ''' </summary>
      Friend ReadOnly Mirror As New ObixServerAlarmMirror()
      Friend Guid As String = ""
      ''' <summary>
      ''' Compared by Sweep with the clock it is passed, which must be the same LeaseClock.
      ''' </summary>
      Friend LastUsed As TimeSpan
      '
      ' Whether the engine's alarm Ids carried a time when the subscription was made; a
      ' change resubscribes.
      '
      Friend IdsCarryTime As Boolean
    End Class
  End Class

End Namespace
