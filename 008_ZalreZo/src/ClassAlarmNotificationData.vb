''' <summary>
''' Holds one alarm notification as plain Friend fields, set in one step by the constructor, which
''' copies each argument into the field of the same name with no checks or conversion, so null
''' strings pass through unchanged.
''' </summary>
Public Class ClassAlarmNotificationData
    Friend NetworkNode As String
    Friend RemoteSCADAHostingName As String

    Friend AlarmID As String
    Friend AlarmType As String
    Friend Group As String
    Friend Priority As Integer
    Friend AlarmText As String
    ''' <summary>
    ''' Active and Acked are stored independently; nothing here ties either flag to whether
    ''' ClearedDateTime or AckedDateTime holds a meaningful time.
    ''' </summary>
    Friend Active As Boolean
    Friend Acked As Boolean
    Friend DelayTime As Integer

    Friend AlarmValue As Double
    Friend ClearedValue As Double
    ''' <summary>
    ''' These DateTime fields are value types and cannot hold Nothing, so a caller with no cleared
    ''' or acked time must still pass some DateTime.
    ''' </summary>
    Friend AlarmDateTime As DateTime
    Friend ClearedDateTime As DateTime
    Friend AckedDateTime As DateTime
    Friend AlarmLimit As Double
    Friend Document As String
    Friend Comment As String

    ''' <summary>
    ''' Parameters are positional and many share a type, such as the three DateTimes and three
    ''' Doubles, so swapping two at a call site compiles and silently stores values in the wrong
    ''' fields.
    ''' </summary>
    Public Sub New(NewNetworkNode As String, NewRemoteSCADAHostingName As String,
                   NewAlarmID As String, NewAlarmType As String, NewGroup As String, NewPriority As Integer, NewAlarmText As String,
                   NewActive As Boolean, NewAcked As Boolean, NewDelayTime As Integer,
                   NewAlarmValue As Double, NewClearedValue As Double, NewAlarmDateTime As DateTime, NewClearedDateTime As DateTime, NewAckedDateTime As DateTime,
                   NewAlarmLimit As Double, NewDocument As String, NewComment As String)
        NetworkNode = NewNetworkNode
        RemoteSCADAHostingName = NewRemoteSCADAHostingName

        AlarmID = NewAlarmID
        AlarmType = NewAlarmType
        Group = NewGroup
        Priority = NewPriority
        AlarmText = NewAlarmText
        Active = NewActive
        Acked = NewAcked
        DelayTime = NewDelayTime

        AlarmValue = NewAlarmValue
        ClearedValue = NewClearedValue
        AlarmDateTime = NewAlarmDateTime
        ClearedDateTime = NewClearedDateTime
        AckedDateTime = NewAckedDateTime
        AlarmLimit = NewAlarmLimit
        Document = NewDocument
        Comment = NewComment
    End Sub
End Class
