Public Class ClassAlarmLogData
    Friend NetworkNode As String
    Friend RemoteSCADAHostingName As String
    Friend AlarmID As String
    Friend AlarmType As String
    Friend Group As String
    Friend Priority As Integer
    Friend Active As Boolean
    Friend Acked As Boolean
    Friend AllValuesToLog() As Object

    Public Sub New(ByVal NewNetworkNode As String, ByVal NewRemoteSCADAHostingName As String, ByVal NewAlarmID As String, _
        ByVal NewAlarmType As String, ByVal NewGroup As String, ByVal NewPriority As Integer, ByVal NewActive As Boolean, _
        ByVal NewAcked As Boolean, ByVal NewAllValuesToLog As List(Of Object))

        'We want to break the link between the alarm object and this alarm log object to keep duplicates from showing up. 
        'So when we pass an Alarm object to use, it is breaking that link with the alarm that is holding it
        NetworkNode = NewNetworkNode
        RemoteSCADAHostingName = NewRemoteSCADAHostingName
        AlarmID = NewAlarmID
        AlarmType = NewAlarmType
        Group = NewGroup
        Priority = NewPriority
        Active = NewActive
        Acked = NewAcked

        ReDim AllValuesToLog(0 To NewAllValuesToLog.Count - 1)
        NewAllValuesToLog.CopyTo(AllValuesToLog, 0)

    End Sub

End Class
