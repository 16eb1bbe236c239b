' Stands in for MQTTnet v4's ManagedMqttClient (MQTTnet.Extensions.ManagedClient), handing the MQTT
' work on to an MQTTnet 5 IMqttClient: it keeps the connection up (a new attempt after
' AutoReconnectDelay), publishes the queued messages in order while connected and subscribes
' again after each reconnect.
' Visual Basic cannot declare an event whose delegate returns a value, so the events are Action
' events and the tasks their handlers return are not awaited. Once StopAsync is called no event is
' raised any more. StopAsync(False) leaves the connection open until Dispose drops it without a
' DISCONNECT packet, so the broker then publishes the will.
Imports System.Threading
Imports MQTTnet
Imports MQTTnet.Exceptions
Imports MQTTnet.Protocol
Imports MQTTnet.Server

Namespace MQTTnet.Extensions.ManagedClient

    ''' <summary>
    ''' MQTTnet's IManagedMqttClient also has members such as IsStarted, IsConnected, Options and
    ''' UnsubscribeAsync; this stub has only the ones below.
    ''' </summary>
    Public Interface IManagedMqttClient
        Inherits IDisposable
        ReadOnly Property PendingApplicationMessagesCount As Integer
        Event ConnectedAsync As Action(Of MqttClientConnectedEventArgs)
        Event DisconnectedAsync As Action(Of MqttClientDisconnectedEventArgs)
        Event ConnectingFailedAsync As Action(Of ConnectingFailedEventArgs)
        Event ApplicationMessageReceivedAsync As Action(Of MqttApplicationMessageReceivedEventArgs)
        Event ApplicationMessageProcessedAsync As Action(Of ApplicationMessageProcessedEventArgs)
        Event SynchronizingSubscriptionsFailedAsync As Action(Of ManagedProcessFailedEventArgs)
        Function StartAsync(options As ManagedMqttClientOptions) As Task
        Function StopAsync(Optional cleanDisconnect As Boolean = True) As Task
        Function EnqueueAsync(applicationMessage As MqttApplicationMessage) As Task
        Function SubscribeAsync(topic As String, Optional qualityOfServiceLevel As MqttQualityOfServiceLevel = MqttQualityOfServiceLevel.AtMostOnce) As Task
    End Interface

    Public Module MqttClientFactoryExtensions
        <Runtime.CompilerServices.Extension>
        Public Function CreateManagedMqttClient(factory As MqttClientFactory) As IManagedMqttClient
            Return New ManagedMqttClient(factory.CreateMqttClient())
        End Function
    End Module

    Public Class ManagedMqttClient
        Implements IManagedMqttClient

        ReadOnly m_Client As IMqttClient
        ReadOnly m_Queue As New LinkedList(Of MqttApplicationMessage)
        ReadOnly m_Subscriptions As New Dictionary(Of String, MqttQualityOfServiceLevel)
        ReadOnly m_PendingSubscriptions As New Dictionary(Of String, MqttQualityOfServiceLevel)
        ReadOnly m_Signal As New SemaphoreSlim(0)
        Dim m_Options As ManagedMqttClientOptions
        Dim m_Cancel As CancellationTokenSource
        Dim m_Loop As Task
        Dim m_Stopped As Boolean

        Public Event ConnectedAsync As Action(Of MqttClientConnectedEventArgs) Implements IManagedMqttClient.ConnectedAsync
        Public Event DisconnectedAsync As Action(Of MqttClientDisconnectedEventArgs) Implements IManagedMqttClient.DisconnectedAsync
        Public Event ConnectingFailedAsync As Action(Of ConnectingFailedEventArgs) Implements IManagedMqttClient.ConnectingFailedAsync
        Public Event ApplicationMessageReceivedAsync As Action(Of MqttApplicationMessageReceivedEventArgs) Implements IManagedMqttClient.ApplicationMessageReceivedAsync
        Public Event ApplicationMessageProcessedAsync As Action(Of ApplicationMessageProcessedEventArgs) Implements IManagedMqttClient.ApplicationMessageProcessedAsync
        Public Event SynchronizingSubscriptionsFailedAsync As Action(Of ManagedProcessFailedEventArgs) Implements IManagedMqttClient.SynchronizingSubscriptionsFailedAsync

        Public Sub New(client As IMqttClient)
            m_Client = client
            AddHandler m_Client.ConnectedAsync, AddressOf OnConnected
            AddHandler m_Client.DisconnectedAsync, AddressOf OnDisconnected
            AddHandler m_Client.ApplicationMessageReceivedAsync, AddressOf OnMessageReceived
        End Sub

        Public ReadOnly Property PendingApplicationMessagesCount As Integer Implements IManagedMqttClient.PendingApplicationMessagesCount
            Get
                SyncLock m_Queue
                    Return m_Queue.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' The options are taken unchecked, where MQTTnet throws ArgumentNullException for null
        ''' options or null ClientOptions.
        ''' </summary>
        Public Function StartAsync(options As ManagedMqttClientOptions) As Task Implements IManagedMqttClient.StartAsync
            If m_Loop IsNot Nothing Then Throw New InvalidOperationException("The managed MQTT client is already started.")
            m_Options = options
            m_Stopped = False
            m_Cancel = New CancellationTokenSource
            Dim token = m_Cancel.Token
            m_Loop = Task.Run(Function() MaintainConnectionAsync(token))
            Return Task.CompletedTask
        End Function

        Public Async Function StopAsync(Optional cleanDisconnect As Boolean = True) As Task Implements IManagedMqttClient.StopAsync
            m_Stopped = True
            SyncLock m_Queue
                m_Queue.Clear()
            End SyncLock
            If m_Loop IsNot Nothing Then
                m_Cancel.Cancel()
                Await Task.WhenAny(m_Loop)
                m_Loop = Nothing
            End If
            If cleanDisconnect AndAlso m_Client.IsConnected Then
                Try
                    Await m_Client.DisconnectAsync(New MqttClientDisconnectOptions, CancellationToken.None)
                Catch
                End Try
            End If
        End Function

        Public Function EnqueueAsync(applicationMessage As MqttApplicationMessage) As Task Implements IManagedMqttClient.EnqueueAsync
            If applicationMessage Is Nothing Then Throw New ArgumentNullException(NameOf(applicationMessage))
            ' Before StartAsync there is no limit and the message is queued, and the topic is not
            ' checked, where MQTTnet throws InvalidOperationException when no options are set yet
            ' and validates the topic.
            Dim max As Integer = If(m_Options Is Nothing, Integer.MaxValue, m_Options.MaxPendingMessages)
            SyncLock m_Queue
                ' The dropped message, the new one or the oldest queued, raises no event here,
                ' where MQTTnet raises ApplicationMessageSkippedAsync for it.
                If m_Queue.Count >= max Then
                    If m_Options.PendingMessagesOverflowStrategy = MqttPendingMessagesOverflowStrategy.DropNewMessage Then Return Task.CompletedTask
                    m_Queue.RemoveFirst()
                End If
                m_Queue.AddLast(applicationMessage)
            End SyncLock
            m_Signal.Release()
            Return Task.CompletedTask
        End Function

        Public Function SubscribeAsync(topic As String, Optional qualityOfServiceLevel As MqttQualityOfServiceLevel = MqttQualityOfServiceLevel.AtMostOnce) As Task Implements IManagedMqttClient.SubscribeAsync
            SyncLock m_Subscriptions
                m_Subscriptions(topic) = qualityOfServiceLevel
                m_PendingSubscriptions(topic) = qualityOfServiceLevel
            End SyncLock
            m_Signal.Release()
            Return Task.CompletedTask
        End Function

        Private Async Function MaintainConnectionAsync(token As CancellationToken) As Task
            Try
                Do While Not token.IsCancellationRequested
                    If Not m_Client.IsConnected Then
                        Dim failure As ConnectingFailedEventArgs = Nothing
                        Try
                            Dim result = Await m_Client.ConnectAsync(m_Options.ClientOptions, token)
                            If result.ResultCode <> MqttClientConnectResultCode.Success Then failure = New ConnectingFailedEventArgs(result, Nothing)
                        Catch ex As Exception When Not token.IsCancellationRequested
                            failure = New ConnectingFailedEventArgs(Nothing, ex)
                        End Try
                        If failure IsNot Nothing Then
                            If Not m_Stopped Then RaiseEvent ConnectingFailedAsync(failure)
                            Await Task.Delay(m_Options.AutoReconnectDelay, token)
                            Continue Do
                        End If
                    End If
                    Await SynchronizeSubscriptionsAsync(token)
                    Await PublishQueuedMessagesAsync(token)
                    ' Waits at most one second whatever the options say, where MQTTnet takes this
                    ' interval from ConnectionCheckInterval.
                    Await m_Signal.WaitAsync(TimeSpan.FromSeconds(1), token)
                Loop
            Catch ex As OperationCanceledException
            End Try
        End Function

        Private Async Function SynchronizeSubscriptionsAsync(token As CancellationToken) As Task
            Dim builder As New MqttClientSubscribeOptionsBuilder
            SyncLock m_Subscriptions
                If m_PendingSubscriptions.Count = 0 Then Return
                For Each item In m_PendingSubscriptions
                    builder.WithTopicFilter(item.Key, item.Value)
                Next
                m_PendingSubscriptions.Clear()
            End SyncLock
            Try
                Await m_Client.SubscribeAsync(builder.Build(), token)
            Catch ex As Exception When Not token.IsCancellationRequested
                If Not m_Stopped Then RaiseEvent SynchronizingSubscriptionsFailedAsync(New ManagedProcessFailedEventArgs(ex))
            End Try
        End Function

        Private Async Function PublishQueuedMessagesAsync(token As CancellationToken) As Task
            Do While m_Client.IsConnected
                Dim message As MqttApplicationMessage
                SyncLock m_Queue
                    If m_Queue.Count = 0 Then Return
                    message = m_Queue.First.Value
                End SyncLock
                Dim failure As Exception = Nothing
                Try
                    Await m_Client.PublishAsync(message, token)
                Catch ex As Exception When Not token.IsCancellationRequested
                    failure = ex
                End Try
                ' A sent message leaves the queue. One that failed stays for the next connection,
                ' unless it is QoS 0 or could never be sent.
                If failure Is Nothing OrElse message.QualityOfServiceLevel = MqttQualityOfServiceLevel.AtMostOnce OrElse Not TypeOf failure Is MqttCommunicationException Then
                    SyncLock m_Queue
                        m_Queue.Remove(message)
                    End SyncLock
                End If
                If Not m_Stopped Then RaiseEvent ApplicationMessageProcessedAsync(New ApplicationMessageProcessedEventArgs(message, failure))
                If failure IsNot Nothing Then Return
            Loop
        End Function

        Private Function OnConnected(e As MqttClientConnectedEventArgs) As Task
            SyncLock m_Subscriptions
                For Each item In m_Subscriptions
                    m_PendingSubscriptions(item.Key) = item.Value
                Next
            End SyncLock
            If Not m_Stopped Then RaiseEvent ConnectedAsync(e)
            Return Task.CompletedTask
        End Function

        Private Function OnDisconnected(e As MqttClientDisconnectedEventArgs) As Task
            If Not m_Stopped Then RaiseEvent DisconnectedAsync(e)
            m_Signal.Release()
            Return Task.CompletedTask
        End Function

        Private Function OnMessageReceived(e As MqttApplicationMessageReceivedEventArgs) As Task
            If Not m_Stopped Then RaiseEvent ApplicationMessageReceivedAsync(e)
            Return Task.CompletedTask
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Stopped = True
            m_Cancel?.Cancel()
            m_Client.Dispose()
        End Sub

    End Class

End Namespace
