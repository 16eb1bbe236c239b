' Lists the kinds of target the oBIX server distinguishes: lobby, about, batch, watches and their
' members, tags and their parts, alarms and acknowledgement, alarm logs and history.
Namespace oBIXServer

    Friend Enum ObixServerTargetKind
        Lobby
        About
        Batch
        WatchService
        WatchMake
        Watch
        WatchMember
        Group
        Tag
        TagRange
        TagWritePoint
        TagAlarmLimit
        AlarmSubject
        AlarmSubjectMember
        Alarm
        AlarmAck
        AlarmLogList
        AlarmLog
        AlarmLogQuery
        HistoryList
        HistoryLog
        History
        HistoryMember
        HistoryDownload
    End Enum

End Namespace
