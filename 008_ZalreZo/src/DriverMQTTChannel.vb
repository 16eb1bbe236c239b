' Publishes MQTT messages through the client's queue and tears down and rebuilds the broker
' connection, along with per-connection classes for client credentials and cached read
' permissions. Publish hands each message to m_client and optionally logs its payload.
' ReconnectToMQTTBroker disposes the current client, clears the queues and Sparkplug tracking
' collections, resets the session flags and then calls Connect, so the new session starts from
' empty state.
Imports MQTTnet
Imports MQTTnet.Client
Imports System.Collections.Concurrent
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports AutomatedSolutions.ASCommStd
Imports Newtonsoft.Json
Imports BrateRa
Imports NormeTra.UaBase

Partial Public Class ClassMQTTChannel_45
    Implements IDriverChannel

#Region "MQTT Publish & Reconnect"

    Private Async Function Publish(message As MqttApplicationMessage) As Task

        ' An MQTT driver still enqueues while disconnected; only other driver types drop the
        ' message when no connection is up.
        If m_ClientConnected = False AndAlso m_Driver <> DriverTypes.MQTT Then Exit Function

        If m_Driver = DriverTypes.MQTT Then
            ' The retain setting is applied only for the MQTT driver type; other types keep the
            ' message's own Retain value.
            message.Retain = m_RetainMessages
        End If

        Await m_client.EnqueueAsync(message)

        ' The log is written once the message is queued, not once the broker confirms delivery.
        If FENREVELLogs.m_LogTransactionsMQTT Then
            FENREVELLogs.LogCustomString("Driver-" & m_Name, "Published payload: " & vbCrLf & message.ConvertPayloadToString())
        End If

    End Function

    ''' <summary>
    ''' Callers cannot await this Async Sub, so they return before the new connection is made.
    ''' </summary>
    Private Async Sub ReconnectToMQTTBroker()

        If m_client IsNot Nothing Then
            'will need to recreate all topics and have it generate new births for sparkplug
            Try
                Await m_client.StopAsync(False)
                m_client.Dispose()
            Catch ex As Exception
                If FENREVELLogs.m_LogTransactionsMQTT Then FENREVELLogs.LogCustomString("Driver-" & m_Name, "ReconnectToMQTTBroker - Dispose Exception: " & ex.Message)
            End Try

            ' Cleared even when stopping or disposing throws, so no later code reuses the old
            ' client.
            m_client = Nothing
        End If

        m_ClientConnected = False ''need to stop connecting to incoming write requests stacking

        m_OnlineTimestampSet = False

        'clear out variables that need to be reestablished
        SyncLock m_WriteValuesQueue
            ' Pending writes are dropped by swapping in a new queue rather than draining the old
            ' one.
            m_WriteValuesQueue = New ConcurrentQueue(Of Object)
        End SyncLock
        SyncLock m_SpBNTopicsRecieved
            m_SpBNTopicsRecieved.Clear()
        End SyncLock
        m_DataQueue = New ConcurrentQueue(Of Object)
        SyncLock m_SpBNodeSeqs
            m_SpBNodeSeqs.Clear()
        End SyncLock
        SyncLock m_SpBTopicsPostedAsGood
            m_SpBTopicsPostedAsGood.Clear()
        End SyncLock
        SyncLock m_TagsAndAddressesThatHaveBeenAddedBefore
            m_TagsAndAddressesThatHaveBeenAddedBefore.Clear()
        End SyncLock
        SyncLock m_LastTopicUpdateTime
            m_LastTopicUpdateTime.Clear()
        End SyncLock

        ' Birth required, no death pending and sequence zero must all be set before Connect runs.
        NeedsSpBBirth = True
        NeedsSpBDeath = False
        SpBHostOnline = False
        SpBWillSeq = 0
        m_Ready = False
        m_SpBNodeSeqReorderActivate = False
        m_CheckBufferedState = True

        Await Connect()

    End Sub

#End Region

End Class

'' Per-connection Information
Friend Class ClassMQTTClientInfo
    Friend ClientId As String
    Friend UserName As String
    Friend Password As String
    Friend EncryptedPassword As String
    Friend SparkplugAllowed As Boolean = True
    Friend ReadOnly ReadLock As New Object ' I can lock this but not the overall client in case of multiple threads

    Friend ReadGroup As ClassMQTTReadGroup
    Friend ReadDeniedLogged As HashSet(Of String)
    Friend ReadDeniedLogFull As Boolean

    Friend Sub New(NewClientId As String, NewUserName As String, NewPassword As String, NewEncryptedPassword As String)
        ClientId = NewClientId
        UserName = NewUserName
        Password = NewPassword
        EncryptedPassword = NewEncryptedPassword
    End Sub
End Class

'' Per-flow Permission Cache
Friend NotInheritable Class ClassMQTTReadGroup
    ''' <summary>
    ''' Both fields are set once in the constructor; the two dictionaries use ordinal keys, so
    ''' differently cased names are cached as separate entries.
    ''' </summary>
    Friend ReadOnly Epoch As Object
    Friend ReadOnly Security As ClassSecurity
    Friend ReadOnly Answers As New ConcurrentDictionary(Of String, Boolean)(StringComparer.Ordinal)
    Friend ReadOnly TagAnswers As New ConcurrentDictionary(Of String, Boolean)(StringComparer.Ordinal)

    Friend Sub New(NewEpoch As Object, NewSecurity As ClassSecurity)
        Epoch = NewEpoch
        Security = NewSecurity
    End Sub
End Class
