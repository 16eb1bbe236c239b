' Turns each value update for one tag into a four-element message and queues it in the shared
' KafkaValuesHashtable_45, with one queue per driver interface name. The constructor fixes the tag
' path, driver interface name and topic. Each UpdateValue call then enqueues one message: the
' path, a [name, topic, value] array, the timestamp and the quality.
Imports ZalreZo.ModuleOPCSystems_45
Imports System.Collections.Concurrent
Public Class ClassDriverInterfaceKafkaRuntimeTopicUpdate_45

    Private m_FullTagPath As String
    Private m_DriverInterfaceName As String
    Private m_Topic As String
    Friend m_ReadOnly As Boolean = False
    Friend m_WriteOnly As Boolean = False
    ''' <summary>
    ''' Elements 0 and 1 are set once in the constructor. Element 2 is set on a copy for every update.
    ''' </summary>
    Private m_ValueUpdateArray(2) As Object
    Public Sub New(ByVal NewFullTagPath As String, ByVal NewDriverInterfaceName As String, ByVal NewTopic As String, ByVal NewReadOnly As Boolean, ByVal NewWriteOnly As Boolean)
        m_FullTagPath = NewFullTagPath
        m_DriverInterfaceName = NewDriverInterfaceName
        m_Topic = NewTopic
        m_ReadOnly = NewReadOnly
        m_WriteOnly = NewWriteOnly
        m_ValueUpdateArray(0) = m_DriverInterfaceName
        m_ValueUpdateArray(1) = m_Topic
    End Sub

    Friend Sub UpdateValue(ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean)

        ' The clone gives each queued message its own array, so setting element 2 leaves earlier
        ' enqueued messages unchanged.
        Dim ValueUpdateArray() As Object = CType(m_ValueUpdateArray.Clone(), Object())
        ValueUpdateArray(2) = Value
        Dim KafkaMessage(3) As Object
        KafkaMessage(0) = m_FullTagPath
        KafkaMessage(1) = ValueUpdateArray
        KafkaMessage(2) = TimeStamp
        KafkaMessage(3) = Quality

        ' The lock makes the check and the Add one step, so two first updates for a name can't
        ' both add a queue.
        SyncLock KafkaValuesHashtable_45
            Dim LocalHashtableQueue As ConcurrentQueue(Of Object)

            If KafkaValuesHashtable_45.ContainsKey(m_DriverInterfaceName) Then
                LocalHashtableQueue = KafkaValuesHashtable_45.Item(m_DriverInterfaceName)
            Else
                LocalHashtableQueue = New ConcurrentQueue(Of Object)
                KafkaValuesHashtable_45.Add(m_DriverInterfaceName, LocalHashtableQueue)
            End If
            LocalHashtableQueue.Enqueue(KafkaMessage)

        End SyncLock

    End Sub

End Class
