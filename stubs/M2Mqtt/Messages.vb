' Stands in for M2Mqtt's uPLibrary.Networking.M2Mqtt.Messages: the QoS level constants and the
' event arguments of a received message and of an unsubscribe acknowledgement.
Namespace uPLibrary.Networking.M2Mqtt.Messages

    Public MustInherit Class MqttMsgBase
        Public Const QOS_LEVEL_AT_MOST_ONCE As Byte = &H0
        Public Const QOS_LEVEL_AT_LEAST_ONCE As Byte = &H1
        ''' <summary>
        ''' M2Mqtt's MqttMsgBase also has a constant for a subscription the broker refused; this
        ''' stub keeps only the three QoS levels.
        ''' </summary>
        Public Const QOS_LEVEL_EXACTLY_ONCE As Byte = &H2
    End Class

    Public Class MqttMsgPublishEventArgs
        Inherits EventArgs
        Public Sub New(topic As String, message As Byte(), dupFlag As Boolean, qosLevel As Byte, retain As Boolean)
            Me.Topic = topic
            Me.Message = message
            Me.DupFlag = dupFlag
            Me.QosLevel = qosLevel
            Me.Retain = retain
        End Sub
        Public ReadOnly Property Topic As String
        Public ReadOnly Property Message As Byte()
        Public ReadOnly Property DupFlag As Boolean
        Public ReadOnly Property QosLevel As Byte
        Public ReadOnly Property Retain As Boolean
    End Class

    Public Class MqttMsgUnsubscribedEventArgs
        Inherits EventArgs
        Public Sub New(messageId As UShort)
            Me.MessageId = messageId
        End Sub
        Public ReadOnly Property MessageId As UShort
    End Class

End Namespace
