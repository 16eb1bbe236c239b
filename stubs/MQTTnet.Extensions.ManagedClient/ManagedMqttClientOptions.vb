' Stands in for MQTTnet v4's MQTTnet.Extensions.ManagedClient options: ManagedMqttClientOptions and
' its builder (the queue's overflow strategy is MQTTnet.Server's, as in v4), and the event arguments.
Imports MQTTnet
Imports MQTTnet.Server

Namespace MQTTnet.Extensions.ManagedClient

    Public Class ManagedMqttClientOptions
        Public Property ClientOptions As MqttClientOptions
        Public Property AutoReconnectDelay As TimeSpan = TimeSpan.FromSeconds(5)
        Public Property MaxPendingMessages As Integer = Integer.MaxValue
        Public Property PendingMessagesOverflowStrategy As MqttPendingMessagesOverflowStrategy = MqttPendingMessagesOverflowStrategy.DropNewMessage
    End Class

    Public Class ManagedMqttClientOptionsBuilder
        ReadOnly m_Options As New ManagedMqttClientOptions

        Public Function WithAutoReconnectDelay(value As TimeSpan) As ManagedMqttClientOptionsBuilder
            m_Options.AutoReconnectDelay = value
            Return Me
        End Function

        Public Function WithMaxPendingMessages(value As Integer) As ManagedMqttClientOptionsBuilder
            m_Options.MaxPendingMessages = value
            Return Me
        End Function

        Public Function WithPendingMessagesOverflowStrategy(value As MqttPendingMessagesOverflowStrategy) As ManagedMqttClientOptionsBuilder
            m_Options.PendingMessagesOverflowStrategy = value
            Return Me
        End Function

        Public Function WithClientOptions(value As MqttClientOptions) As ManagedMqttClientOptionsBuilder
            m_Options.ClientOptions = value
            Return Me
        End Function

        Public Function Build() As ManagedMqttClientOptions
            If m_Options.ClientOptions Is Nothing Then Throw New InvalidOperationException("The client options are not set.")
            Return m_Options
        End Function
    End Class

    Public Class ConnectingFailedEventArgs
        Inherits EventArgs
        Public Sub New(connectResult As MqttClientConnectResult, exception As Exception)
            Me.ConnectResult = connectResult
            Me.Exception = exception
        End Sub
        Public ReadOnly Property ConnectResult As MqttClientConnectResult
        Public ReadOnly Property Exception As Exception
    End Class

    Public Class ApplicationMessageProcessedEventArgs
        Inherits EventArgs
        Public Sub New(applicationMessage As MqttApplicationMessage, exception As Exception)
            Me.ApplicationMessage = applicationMessage
            Me.Exception = exception
        End Sub
        ''' <summary>
        ''' ApplicationMessage is the plain MqttApplicationMessage in this stub, whereas in
        ''' MQTTnet's managed client it is a ManagedMqttApplicationMessage, which wraps the
        ''' application message together with an id.
        ''' </summary>
        Public ReadOnly Property ApplicationMessage As MqttApplicationMessage
        Public ReadOnly Property Exception As Exception
    End Class

    Public Class ManagedProcessFailedEventArgs
        Inherits EventArgs
        Public Sub New(exception As Exception)
            Me.Exception = exception
        End Sub
        Public ReadOnly Property Exception As Exception
    End Class

End Namespace
