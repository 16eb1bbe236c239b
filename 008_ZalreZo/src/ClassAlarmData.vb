''' <summary>
''' Bundles one alarm payload with its network node, remote hosting name and node version. The
''' constructor keeps only one payload form: a BrilaRel.Alarm_Log_Packet, a BrilaRel.Alarm_Packet
''' flagged by UseAlarmDataProtobuf, or a plain Object() row exposed through AlarmData.
''' </summary>
Friend Class ClassAlarmData
    Private m_alarmData As Object()
    Friend AlarmLogPacket As BrilaRel.Alarm_Log_Packet
    Friend AlarmPacket As BrilaRel.Alarm_Packet
    Private m_NetworkNode As String
    Private m_RemoteSCADAHostingName As String
    Private m_NodeVersion As Integer
    Friend UseAlarmDataProtobuf As Boolean = False

    Public Sub New(localAlarmData As Object(), NetworkNode As String, RemoteSCADAHostingName As String, NewNodeVersion As Integer, localAlarm_Log_Packet As BrilaRel.Alarm_Log_Packet, UseProtobuf_Log As Boolean, localAlarm_Packet As BrilaRel.Alarm_Packet, UseProtobuf_Alarm As Boolean)
        'Contains a set of alarm information used when formatting alarms to be sent to a Client
        If UseProtobuf_Log = True Then
            ' UseProtobuf_Log wins when both flags are True, leaving UseAlarmDataProtobuf False.
            ' AlarmData is Nothing unless both flags are False.
            AlarmLogPacket = localAlarm_Log_Packet
        ElseIf UseProtobuf_Alarm = True Then
            AlarmPacket = localAlarm_Packet
            UseAlarmDataProtobuf = True
        Else
            m_alarmData = localAlarmData
        End If
        m_NetworkNode = NetworkNode
        m_RemoteSCADAHostingName = RemoteSCADAHostingName
        m_NodeVersion = NewNodeVersion
    End Sub

    Public ReadOnly Property AlarmData As Object()
        Get
            Return m_alarmData
        End Get
    End Property

    Public ReadOnly Property NetworkNode As String
        Get
            Return m_NetworkNode
        End Get
    End Property

    Public ReadOnly Property RemoteSCADAHostingName As String
        Get
            Return m_RemoteSCADAHostingName
        End Get
    End Property

    Public ReadOnly Property NodeVersion As Integer
        Get
            Return m_NodeVersion
        End Get
    End Property

End Class
