' Holds the settings of one MQTT topic bound to a tag and turns each new value into a record
' queued for its driver interface. The constructor fills a four-slot template with interface name,
' topic and QoS. UpdateValue copies that template, adds the value, and enqueues tag path, copy,
' timestamp and quality. The queue is a per-interface ConcurrentQueue kept in the shared
' MQTTValuesHashtable_45 and created on first use.
Imports System.Collections.Concurrent

Public Class ClassDriverInterfaceMQTTRuntimeTopicUpdate_45
    Private m_FullTagPath As String = ""
    Private m_DriverInterfaceName As String = ""
    Friend m_Topic As String = ""
    Friend m_QoS As Integer
    Friend m_ReadOnly As Boolean = False
    Friend m_WriteOnly As Boolean = False
    Friend m_TopicTimeout As Double = 0
    Friend m_IncludeTimeStamp As Boolean = False
    Friend m_IncludeQuality As Boolean = False
    Friend m_SpBMetric As String = ""
    ''' <summary>
    ''' Template record with slot 0 interface name, slot 1 topic, slot 2 QoS and slot 3 the latest
    ''' value.
    ''' </summary>
    Private m_ValueUpdateArray(3) As Object

    Public Sub New(ByVal NewFullTagPath As String, ByVal NewDriverInterfaceName As String, ByVal NewTopic As String, ByVal NewQoS As Integer, ByVal NewReadOnly As Boolean, ByVal NewTopicTimeout As Double, ByVal NewIncludeTimeStamp As Boolean, ByVal NewIncludeQuality As Boolean, ByVal NewWriteOnly As Boolean, ByVal NewSpBMetric As String)
        m_FullTagPath = NewFullTagPath
        m_DriverInterfaceName = NewDriverInterfaceName
        m_Topic = NewTopic
        m_QoS = NewQoS
        m_ReadOnly = NewReadOnly
        m_WriteOnly = NewWriteOnly
        m_TopicTimeout = NewTopicTimeout
        m_IncludeTimeStamp = NewIncludeTimeStamp
        m_IncludeQuality = NewIncludeQuality
        m_SpBMetric = NewSpBMetric
        m_ValueUpdateArray(0) = m_DriverInterfaceName
        m_ValueUpdateArray(1) = m_Topic
        m_ValueUpdateArray(2) = m_QoS
    End Sub

    Friend Sub UpdateValue(ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean)
        Dim args(3) As Object
        m_ValueUpdateArray(3) = Value
        ' Cloning gives each queued record its own array, so later calls that write slot 3 do not
        ' change records still waiting in the queue.
        Dim ValueUpdate As Object() = CType(m_ValueUpdateArray.Clone(), Object())
        ValueUpdate(3) = Value

        args(0) = m_FullTagPath
        args(1) = ValueUpdate
        args(2) = TimeStamp
        args(3) = Quality

        ' The lock makes the check-then-add atomic, so two callers for one interface name cannot
        ' create two separate queues.
        SyncLock MQTTValuesHashtable_45
            Dim ConcurrentQueue As System.Collections.Concurrent.ConcurrentQueue(Of Object)
            If MQTTValuesHashtable_45.ContainsKey(m_DriverInterfaceName) Then
                ConcurrentQueue = CType(MQTTValuesHashtable_45.Item(m_DriverInterfaceName), System.Collections.Concurrent.ConcurrentQueue(Of Object))
            Else
                ConcurrentQueue = New System.Collections.Concurrent.ConcurrentQueue(Of Object)
                MQTTValuesHashtable_45.Add(m_DriverInterfaceName, ConcurrentQueue)
            End If
            ConcurrentQueue.Enqueue(args)
        End SyncLock
    End Sub

End Class
