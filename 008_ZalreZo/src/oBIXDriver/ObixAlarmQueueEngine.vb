Imports System.Collections.Concurrent

Namespace oBIXDriver
''' <summary>
''' The part of the engine that an in-process set of oBIX alarms talks to.
''' </summary>
''' <remarks>
''' <para>It subscribes to the engine's alarm broadcasts under a guid, drains and ends them, acks
''' alarms, and tells how the engine holds its times.</para>
'''
''' <para>The members are <c>Friend Overridable</c> so that they can be replaced in tests.</para>
''' </remarks>
Friend Class ObixAlarmQueueEngine

    ''' <summary>
    ''' The names of all the engine's alarm types, used as the type filter of a subscription.
    ''' </summary>
    Private Shared ReadOnly Types As String() = System.Enum.GetNames(GetType(ClassOASProperties.AEAlarmTypes))

    ''' <summary>
    ''' Subscribes <paramref name="guid"/> to the engine's alarm broadcasts.
    ''' </summary>
    Friend Overridable Sub Subscribe(guid As String)
        ' Subscribes with the service user's credentials, filtered to every alarm type in Types.
        Call OASAlarms.SecureSyncRefreshAlarmDataWithUserAndFilter(ServiceUserName, EncryptedServicePassword, guid, Array.Empty(Of String), Integer.MinValue, Integer.MaxValue, Types, True, True, True, True, 6, False, True, False)
    End Sub

    Friend Overridable Function Subscribed(guid As String) As Boolean
        SyncLock OASAlarms.m_colAlarmThreadInstanceGUIDs
            Return OASAlarms.m_colAlarmThreadInstanceGUIDs.ContainsKey(guid)
        End SyncLock
    End Function

    Friend Overridable Function Drain(guid As String) As Object()
        ' TryCast returns Nothing when the engine's data is not an Object array, so callers must
        ' handle Nothing.
        Return TryCast(OASAlarms.SyncGetAlarmData(guid, False), Object())
    End Function

    Friend Overridable Sub Unsubscribe(guid As String)
        OASAlarms.RemoveAlarmBroadcasts("", guid)
    End Sub

    ''' <summary>
    ''' Whether the engine retains all realtime alarms.
    ''' </summary>
    Friend Overridable ReadOnly Property IdsCarryTime As Boolean
        Get
            Return RetainAllRealtimeAlarms
        End Get
    End Property

    Friend Overridable Sub Ack(rowId As String)
        OASAlarms.AlarmIdToAcknowledge(rowId)
    End Sub

    ''' <summary>
    ''' Whether the engine holds its times in UTC.
    ''' </summary>
    Friend Overridable ReadOnly Property UtcTimes As Boolean
        Get
            Return TimeStampIsUTC
        End Get
    End Property

    ''' <summary>
    ''' The local time zone.
    ''' </summary>
    Friend Overridable ReadOnly Property Zone As TimeZoneInfo
        Get
            ' Overridable so that tests can use a fixed zone instead of the machine's.
            Return TimeZoneInfo.Local
        End Get
    End Property

    ''' <summary>
    ''' The current tick count, in milliseconds.
    ''' </summary>
    Friend Overridable ReadOnly Property Ticks As Long
        Get
            ' The 64-bit count does not wrap; the 32-bit Environment.TickCount wraps after about
            ' 24.9 days.
            Return Environment.TickCount64
        End Get
    End Property

End Class
End Namespace
