' Holds one alarm or event record as public fields filled by the constructor, and compares two
' records field by field.
#Region "Definitions"

Friend Class ClassAE_Event

    Friend AlarmID As String
    Friend AlarmType As String
    Friend SourceName As String
    Friend ConditionName As String
    ''' <summary>
    ''' Unsigned 16-bit, so severity ranges from 0 to 65535.
    ''' </summary>
    Friend Severity As UInt16
    Friend Message As String
    Friend Comment As String
    Friend Active As Boolean
    Friend Acked As Boolean
    Friend Units As String
    Friend EventTime As DateTime

    Friend Sub New(NewAlarmID As String, NewAlarmType As String, NewSourceName As String, NewConditionName As String, NewSeverity As UShort, NewMessage As String, NewComment As String, NewActive As Boolean, NewAcked As Boolean, NewUnits As String, NewEventTime As DateTime)
        AlarmID = NewAlarmID
        AlarmType = NewAlarmType
        SourceName = NewSourceName
        ConditionName = NewConditionName
        Severity = NewSeverity
        Message = NewMessage
        Comment = NewComment
        Active = NewActive
        Acked = NewAcked
        Units = NewUnits
        EventTime = NewEventTime
    End Sub

    ''' <summary>
    ''' Returns True only when all eleven fields match. VB string = treats Nothing and "" as equal
    ''' and follows Option Compare. DateTime equality compares ticks only, ignoring Kind. Passing
    ''' Nothing throws a NullReferenceException on the first field access.
    ''' </summary>
    Friend Function IsEqual(OtherEvent As ClassAE_Event) As Boolean

        If AlarmID = OtherEvent.AlarmID AndAlso
            AlarmType = OtherEvent.AlarmType AndAlso
            SourceName = OtherEvent.SourceName AndAlso
            ConditionName = OtherEvent.ConditionName AndAlso
            Severity = OtherEvent.Severity AndAlso
            Message = OtherEvent.Message AndAlso
            Comment = OtherEvent.Comment AndAlso
            Active = OtherEvent.Active AndAlso
            Acked = OtherEvent.Acked AndAlso
            Units = OtherEvent.Units AndAlso
            EventTime = OtherEvent.EventTime Then
            Return True
        Else
            Return False
        End If

    End Function

End Class

#End Region
