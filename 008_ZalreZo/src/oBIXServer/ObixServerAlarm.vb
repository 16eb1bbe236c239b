Option Strict On
Option Explicit On

Namespace oBIXServer

    ''' <summary>
    '''   One record of an alarm log, as the application gives it to the <see cref="ObixServer"/>.
    '''   <see cref="ObixServerAlarmLogs.RecordOf"/> builds one from a row of a log.
    ''' </summary>
    ''' <seealso cref="ObixServerAlarmLogs"/>
    ''' <seealso cref="ObixServerAlarmFilter"/>
    Friend NotInheritable Class ObixServerAlarm

        ''' <summary>The ID of the alarm.</summary>
        Friend Property Id() As String = ""
        ''' <summary>The type of the alarm.</summary>
        Friend Property Type() As String = ""
        ''' <summary>The group of the alarm.</summary>
        Friend Property Group() As String = ""
        ''' <summary>The priority of the alarm.</summary>
        Friend Property Priority() As Integer
        ''' <summary>The text of the alarm.</summary>
        Friend Property Text() As String = ""
        ''' <summary>Whether the alarm is active.</summary>
        Friend Property Active() As Boolean
        ''' <summary>Whether the alarm is acknowledged.</summary>
        Friend Property Acked() As Boolean
        ''' <summary>The value at the alarm.</summary>
        Friend Property Value() As Double
        ''' <summary>The limit of the alarm.</summary>
        Friend Property Limit() As Double
        ''' <summary>The value when the alarm cleared.</summary>
        Friend Property ClearedValue() As Double
        ''' <summary>The comment on the alarm.</summary>
        Friend Property Comment() As String = ""
        ''' <summary>The user who acknowledged the alarm.</summary>
        Friend Property AckedUser() As String = ""
        ''' <summary>The time the alarm occurred.</summary>
        Friend Property AlarmTime() As DateTimeOffset?
        ''' <summary>The time the alarm cleared.</summary>
        Friend Property ClearedTime() As DateTimeOffset?
        ''' <summary>The time the alarm was acknowledged.</summary>
        Friend Property AckedTime() As DateTimeOffset?
        ''' <summary>The name of the tag the alarm belongs to.</summary>
        Friend Property SourceTag() As String = ""

        ''' <summary>A shallow copy of the record.</summary>
        Friend Function Copy() As ObixServerAlarm
            ' Every member is a string, an Integer, a Double, a Boolean or a nullable
            ' DateTimeOffset, so the shallow copy shares nothing that can change: setting a member
            ' of the copy leaves the original as it was. Text members start as "", and RecordOf
            ' always sets them from TextOf, but a caller may still set Nothing. From RecordOf,
            ' Value, Limit and ClearedValue are NaN for a missing column; on a new record they are
            ' 0.
            Return DirectCast(MemberwiseClone(), ObixServerAlarm)
        End Function

    End Class

End Namespace
