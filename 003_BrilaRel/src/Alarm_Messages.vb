Imports ProtoBuf

' Alarm and alarm log messages: the packets the engine queues for alarm and alarm log clients, the
' requests those clients send, and the web alarm calls.

''' <summary>
''' One alarm as an alarm client receives it. The Included flags tell whether the cleared value and
''' the acknowledge time are set.
''' </summary>
<Serializable, ProtoContract>
Friend Class Alarm_Data
    <ProtoMember(1)> Friend Property AlarmID As String
    <ProtoMember(2)> Friend Property AlarmType As String
    <ProtoMember(3)> Friend Property Group As String
    <ProtoMember(4)> Friend Property Priority As Integer
    <ProtoMember(5)> Friend Property Text As String
    <ProtoMember(6)> Friend Property Active As Boolean
    <ProtoMember(7)> Friend Property Acked As Boolean
    <ProtoMember(8)> Friend Property TimeDelay As Integer
    <ProtoMember(9)> Friend Property AlarmValue As Double
    <ProtoMember(10)> Friend Property AlarmLimit As Double
    <ProtoMember(11)> Friend Property ClearedValueIncluded As Boolean
    <ProtoMember(12)> Friend Property ClearedValue As Double
    <ProtoMember(13)> Friend Property AlarmDateTime As Date
    <ProtoMember(14)> Friend Property ClearedDateTime As Date
    <ProtoMember(15)> Friend Property AckedDateIncluded As Boolean
    <ProtoMember(16)> Friend Property AckedDateTime As Date
    <ProtoMember(17)> Friend Property AckedUser As String
    <ProtoMember(18)> Friend Property Units As String
    <ProtoMember(19)> Friend Property Document As String
    <ProtoMember(20)> Friend Property Comment As String
    <ProtoMember(21)> Friend Property TimeOffset As Integer
    <ProtoMember(22)> Friend Property OKToDeleteAlarms As Boolean
    <ProtoMember(23)> Friend Property OKToComment As Boolean
End Class

''' <summary>
''' One queued alarm update for a client. PacketType 3 carries InstanceGUID.
''' </summary>
<Serializable, ProtoContract>
Friend Class Alarm_Packet
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property MatchingIndex As String
    <ProtoMember(3)> Friend Property PacketType As Integer
    <ProtoMember(4)> Friend Property InstanceGUID As String
    <ProtoMember(5)> Friend Property LicenseMode As Integer
    <ProtoMember(6)> Friend Property Alarms As Alarm_Data()
End Class

''' <summary>
''' All alarm updates queued for one client since its last poll.
''' </summary>
<Serializable, ProtoContract>
Friend Class Alarm_Master_Packet
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property Alarm_Packets As Alarm_Packet()
End Class

''' <summary>
''' One alarm with every field, in the column order of ClassAlarm.GetHeader.
''' </summary>
<Serializable, ProtoContract>
Friend Class Alarm_Data_Raw
    <ProtoMember(1)> Friend Property AlarmID As String
    <ProtoMember(2)> Friend Property AlarmType As String
    <ProtoMember(3)> Friend Property Group As String
    <ProtoMember(4)> Friend Property Priority As Integer
    <ProtoMember(5)> Friend Property Text As String
    <ProtoMember(6)> Friend Property Active As Boolean
    <ProtoMember(7)> Friend Property Acked As Boolean
    <ProtoMember(8)> Friend Property AlarmLimit As Double
    <ProtoMember(9)> Friend Property AlarmValue As Double
    <ProtoMember(10)> Friend Property ClearedValue As Double
    <ProtoMember(11)> Friend Property AlarmDateTime As Date
    <ProtoMember(12)> Friend Property ClearedDateTime As Date
    <ProtoMember(13)> Friend Property AckedDateTime As Date
    <ProtoMember(14)> Friend Property AckedUser As String
    <ProtoMember(15)> Friend Property TimeDelay As Integer
    <ProtoMember(16)> Friend Property TimeOffset As Integer
    <ProtoMember(17)> Friend Property Units As String
    <ProtoMember(18)> Friend Property Document As String
    <ProtoMember(19)> Friend Property Comment As String
    <ProtoMember(20)> Friend Property LastUserForComment As String
    <ProtoMember(21)> Friend Property TagName As String
    <ProtoMember(22)> Friend Property TagReference As String
    <ProtoMember(23)> Friend Property TagParameter As String
End Class

''' <summary>
''' Reply to a request for all current alarms: the column names and one Alarm_Data_Raw per alarm.
''' </summary>
<Serializable, ProtoContract>
Friend Class Get_All_Alarms_Response
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property HeaderColumns As String()
    <ProtoMember(4)> Friend Property Alarms As Alarm_Data_Raw()
End Class

''' <summary>
''' An alarm a remote node or client raises or clears, as ClassAlarmToProcess takes it.
''' </summary>
<Serializable, ProtoContract>
Friend Class Alarm_To_Send
    <ProtoMember(1)> Friend Property AlarmID As String
    <ProtoMember(2)> Friend Property AlarmType As String
    <ProtoMember(3)> Friend Property Group As String
    <ProtoMember(4)> Friend Property Priority As Integer
    <ProtoMember(5)> Friend Property Text As String
    <ProtoMember(6)> Friend Property Units As String
    <ProtoMember(7)> Friend Property Active As Boolean
    <ProtoMember(8)> Friend Property Value As Double
    <ProtoMember(9)> Friend Property GetDateTime As Date
    <ProtoMember(10)> Friend Property TimeDelay As Integer
    <ProtoMember(11)> Friend Property AckDirectly As Boolean
    <ProtoMember(12)> Friend Property ForceNewAlarm As Boolean
    <ProtoMember(13)> Friend Property AdditionalAlarmLogDataInteger01 As Integer
    <ProtoMember(14)> Friend Property AdditionalAlarmLogDataInteger02 As Integer
    <ProtoMember(15)> Friend Property AdditionalAlarmLogDataInteger03 As Integer
    <ProtoMember(16)> Friend Property AdditionalAlarmLogDataInteger04 As Integer
    <ProtoMember(17)> Friend Property AdditionalAlarmLogDataInteger05 As Integer
    <ProtoMember(18)> Friend Property AdditionalAlarmLogDataInteger06 As Integer
    <ProtoMember(19)> Friend Property AdditionalAlarmLogDataInteger07 As Integer
    <ProtoMember(20)> Friend Property AdditionalAlarmLogDataInteger08 As Integer
    <ProtoMember(21)> Friend Property TagName As String
    <ProtoMember(22)> Friend Property TagReference As String
    <ProtoMember(23)> Friend Property TagParameter As String
    <ProtoMember(24)> Friend Property TimeStampOffsetHours As Integer
    <ProtoMember(25)> Friend Property AlarmLimit As Double
    <ProtoMember(26)> Friend Property Document As String
    <ProtoMember(27)> Friend Property Comment As String
    <ProtoMember(28)> Friend Property ForceAlarmDateTime As Boolean
    <ProtoMember(29)> Friend Property GetAlarmDateTime As Date
End Class

''' <summary>
''' One alarm for the alarm logger, with the eight additional log integers.
''' </summary>
<Serializable, ProtoContract>
Friend Class Alarm_Log_Data
    <ProtoMember(1)> Friend Property AlarmID As String
    <ProtoMember(2)> Friend Property AlarmType As String
    <ProtoMember(3)> Friend Property Group As String
    <ProtoMember(4)> Friend Property Priority As Integer
    <ProtoMember(5)> Friend Property Text As String
    <ProtoMember(6)> Friend Property Active As Boolean
    <ProtoMember(7)> Friend Property Acked As Boolean
    <ProtoMember(8)> Friend Property TimeDelay As Integer
    <ProtoMember(9)> Friend Property AlarmValue As Double
    <ProtoMember(10)> Friend Property AlarmLimit As Double
    <ProtoMember(11)> Friend Property ClearedValueIncluded As Boolean
    <ProtoMember(12)> Friend Property ClearedValue As Double
    <ProtoMember(13)> Friend Property AlarmDateTime As Date
    <ProtoMember(14)> Friend Property ClearedDateTime As Date
    <ProtoMember(15)> Friend Property AckedDateIncluded As Boolean
    <ProtoMember(16)> Friend Property AckedDateTime As Date
    <ProtoMember(17)> Friend Property AckedUser As String
    <ProtoMember(18)> Friend Property Units As String
    <ProtoMember(19)> Friend Property Document As String
    <ProtoMember(20)> Friend Property Comment As String
    <ProtoMember(21)> Friend Property AdditionalAlarmLogDataInteger01 As Integer
    <ProtoMember(22)> Friend Property AdditionalAlarmLogDataInteger02 As Integer
    <ProtoMember(23)> Friend Property AdditionalAlarmLogDataInteger03 As Integer
    <ProtoMember(24)> Friend Property AdditionalAlarmLogDataInteger04 As Integer
    <ProtoMember(25)> Friend Property AdditionalAlarmLogDataInteger05 As Integer
    <ProtoMember(26)> Friend Property AdditionalAlarmLogDataInteger06 As Integer
    <ProtoMember(27)> Friend Property AdditionalAlarmLogDataInteger07 As Integer
    <ProtoMember(28)> Friend Property AdditionalAlarmLogDataInteger08 As Integer
End Class

''' <summary>
''' One queued alarm log update for a logging client.
''' </summary>
<Serializable, ProtoContract>
Friend Class Alarm_Log_Packet
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property MatchingIndex As Integer
    <ProtoMember(3)> Friend Property PacketType As Integer
    <ProtoMember(4)> Friend Property InstanceGUID As String
    <ProtoMember(5)> Friend Property Alarms As Alarm_Log_Data()
End Class

''' <summary>
''' All alarm log updates queued for one logging client since its last poll.
''' </summary>
<Serializable, ProtoContract>
Friend Class Alarm_Log_Master_Packet
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property Alarm_Packets As Alarm_Log_Packet()
End Class

''' <summary>
''' An alarm logging client registers (or refreshes) its instance with a node.
''' </summary>
<Serializable, ProtoContract>
Friend Class Refresh_Alarm_Log_With_User
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property InstanceGUID As String
    <ProtoMember(4)> Friend Property LoggingGroup As String
End Class

''' <summary>
''' An alarm logging client polls its queued alarm log packets.
''' </summary>
<Serializable, ProtoContract>
Friend Class Get_Alarm_Log_Data
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property InstanceGUID As String
    <ProtoMember(3)> Friend Property LoggingGroup As String
End Class

''' <summary>
''' An alarm logging client ends its registration.
''' </summary>
<Serializable, ProtoContract>
Friend Class Remove_Alarm_Log_Broadcasts
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property InstanceGUID As String
    <ProtoMember(3)> Friend Property CallRefresh As Boolean
End Class

''' <summary>
''' An alarm client registers with a node, with the alarms it wants.
''' </summary>
<Serializable, ProtoContract>
Friend Class Refresh_Alarm_Log_With_User_And_Filter
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property InstanceGUID As String
    <ProtoMember(4)> Friend Property Groups As String()
    <ProtoMember(5)> Friend Property MinPriority As Integer
    <ProtoMember(6)> Friend Property MaxPriority As Integer
    <ProtoMember(7)> Friend Property AlarmTypes As String()
    <ProtoMember(8)> Friend Property IncludeActive As Boolean
    <ProtoMember(9)> Friend Property IncludeActiveAcked As Boolean
    <ProtoMember(10)> Friend Property IncludeNotActive As Boolean
    <ProtoMember(11)> Friend Property IncludeNotActiveAcked As Boolean
    <ProtoMember(12)> Friend Property VersionForAlarmData As Integer
End Class

''' <summary>
''' An alarm client ends its registration.
''' </summary>
<Serializable, ProtoContract>
Friend Class Remove_Alarm_Broadcasts
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property NetworkNodeInstanceGUID As String
    <ProtoMember(3)> Friend Property AlarmInstanceGUID As String
End Class

''' <summary>
''' A web alarm request forwarded to a node.
''' </summary>
<Serializable, ProtoContract>
Friend Class Get_Web_Alarm_Data
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property RequestType As String
    <ProtoMember(4)> Friend Property InstanceGUID As String
    <ProtoMember(5)> Friend Property Groups As String()
    <ProtoMember(6)> Friend Property MinPriority As Integer
    <ProtoMember(7)> Friend Property MaxPriority As Integer
    <ProtoMember(8)> Friend Property AlarmTypes As String()
    <ProtoMember(9)> Friend Property IncludeActive As Boolean
    <ProtoMember(10)> Friend Property IncludeActiveAcked As Boolean
    <ProtoMember(11)> Friend Property IncludeNotActive As Boolean
    <ProtoMember(12)> Friend Property IncludeNotActiveAcked As Boolean
    <ProtoMember(13)> Friend Property HistoryStartDate As Date
    <ProtoMember(14)> Friend Property HistoryEndDate As Date
End Class

''' <summary>
''' A web acknowledge, delete or comment for one alarm.
''' </summary>
<Serializable, ProtoContract>
Friend Class Update_Web_Alarm_Data
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property NetworkNode As String
    <ProtoMember(4)> Friend Property RequestType As String
    <ProtoMember(5)> Friend Property AlarmID As String
    <ProtoMember(6)> Friend Property Comment As String
End Class

''' <summary>
''' A list of strings; one latch reset is the tag path and the latch type.
''' </summary>
<Serializable, ProtoContract>
Friend Class Strings_Array
    <ProtoMember(1)> Friend Property theStrings As String()
End Class

''' <summary>
''' A request with a list of strings, a string and a flag (acknowledge alarms with user: the alarm
''' IDs, the user and whether it is resent from a remote service).
''' </summary>
<Serializable, ProtoContract>
Friend Class Ver_User_Pass_String_Strings_Bool
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property StringValues As String()
    <ProtoMember(4)> Friend Property StringValue As String
    <ProtoMember(5)> Friend Property BoolValue As Boolean
End Class
