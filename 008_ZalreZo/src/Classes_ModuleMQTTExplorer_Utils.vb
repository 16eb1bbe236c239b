''' <summary>
''' PublishTag carries a value, timestamp and quality; ClassMQTTValue_45 adds the topic it belongs
''' to; OASMQTT forwards tag names to one shared server object.
''' </summary>
Public Class PublishTag
    Public Value As Object
    Public TimeStamp As Date
    Public Quality As Boolean
End Class
Public Class ClassMQTTValue_45
    Friend Topic As String
    Friend Value As Object
    Friend Timestamp As Date
    Friend Quality As Boolean
    Public Sub New(ByVal NewTopic As String, ByVal NewValue As Object, ByVal NewTimestamp As Date, ByVal NewQuality As Boolean)
        Topic = NewTopic
        Value = NewValue
        Timestamp = NewTimestamp
        Quality = NewQuality
    End Sub
End Class

Friend Class OASMQTT
    Friend Shared m_Server As ClassMQTTServer ' MQTT Server object for this driver interface
    ''' <summary>
    ''' Tag names are silently dropped while m_Server has not been assigned.
    ''' </summary>
    Friend Shared Sub AddMQTTBrokerTags(ByVal tagnames() As String)
        If m_Server IsNot Nothing Then
            m_Server.AddTags(tagnames)
        End If

    End Sub

End Class
