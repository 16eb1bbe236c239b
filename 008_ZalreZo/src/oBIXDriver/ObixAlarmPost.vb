Namespace oBIXDriver

''' <summary>One alarm as read from an oBIX alarm subject.</summary>
Friend NotInheritable Class ObixAlarmPost

    ''' <summary>
    ''' The string fields start empty rather than Nothing, so the ordinal comparisons in SameAlarm
    ''' see empty text for unset fields.
    ''' </summary>
    Public Property AlarmID As String = ""
    Public Property AlarmType As String = ""
    Public Property Group As String = ""
    Public Property Priority As Integer
    Public Property Text As String = ""
    Public Property Value As Double
    ''' <summary>The Active flag.</summary>
    ''' <remarks>Default: False</remarks>
    Public Property Active As Boolean
    ''' <summary>The Acked flag.</summary>
    ''' <remarks>Default: False</remarks>
    Public Property Acked As Boolean
    Public Property ForceNew As Boolean

    Public Property AlarmTime As DateTimeOffset
    Public Property ChangeTime As DateTimeOffset
    Public Property Document As String = ""
    Public Property TagName As String = ""

    ''' <summary>
    ''' Every field is a string or a value type, so this shallow copy shares nothing mutable with
    ''' the original.
    ''' </summary>
    Friend Function Copy() As ObixAlarmPost
        Return DirectCast(MemberwiseClone(), ObixAlarmPost)
    End Function

    ''' <summary>Tells whether the other post carries the same alarm state.</summary>
    Friend Function SameAlarm(other As ObixAlarmPost) As Boolean
        ' AlarmID, AlarmType, ChangeTime, Document, TagName and ForceNew are ignored; AlarmTime
        ' compares instants, so the same moment at different offsets counts as equal.
        Return Active = other.Active AndAlso Acked = other.Acked AndAlso
               Priority = other.Priority AndAlso Value = other.Value AndAlso
               AlarmTime = other.AlarmTime AndAlso String.Equals(Group, other.Group, StringComparison.Ordinal) AndAlso
               String.Equals(Text, other.Text, StringComparison.Ordinal)
    End Function
End Class
End Namespace
