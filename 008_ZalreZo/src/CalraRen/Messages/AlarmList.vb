' Json.NET message shapes for alarms. AlarmList, with its nested AlarmFilter, states which alarms
' are wanted and over what history window. AlarmData carries the same id, history and date fields
' together with a list of AlarmValue records, and AlarmUpdate names one alarm plus an action for
' it. Every member uses NullValueHandling.Ignore, so reference members left Nothing are left out
' of the written JSON, while Boolean, Integer, Double and Long members are always written.
' Required.Always appears only on AlarmValue members and on the id and action of AlarmUpdate;
' anywhere else, an absent JSON property just leaves the field at its initial value.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class AlarmList
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public id As String
        ''' <summary>
        ''' When the filter is left Nothing, the whole filter property is omitted. When it is
        ''' present, any property it lacks keeps the AlarmFilter field defaults.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public filter As AlarmFilter
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public history As Boolean = False

        ''' <summary>
        ''' Both history dates are Long, so they are written even when unset, as 0, and a message
        ''' without them deserializes to 0 as well.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
        Public starthistorydate As Long

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
        Public endhistorydate As Long
    End Class

    ''' <summary>
    ''' The defaults select everything: all five include flags are True, the priority band is 0 to
    ''' 10000, and there are no node, group or type lists. For example, deserializing
    ''' {"minpriority":500} gives a filter with every include flag still True, minpriority 500 and
    ''' maxpriority 10000, because Json.NET only overwrites the fields named in the JSON.
    ''' </summary>
    Public Class AlarmFilter
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public includeactive As Boolean = True
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public includeactiveacked As Boolean = True
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public includenotactive As Boolean = True
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public includenotactiveacked As Boolean = True
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public includenotactivenotacked As Boolean = True
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public minpriority As Integer = 0
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public maxpriority As Integer = 10000
        ''' <summary>
        ''' The three lists stay Nothing unless supplied, and while Nothing they are dropped from
        ''' written JSON; an empty list is written as [] instead.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public networknodes As List(Of String) = Nothing
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public alarmgroups As List(Of String) = Nothing
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public alarmtypes As List(Of String) = Nothing
    End Class

    Public Class AlarmData
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public id As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public history As Boolean
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public starthistorydate As Long
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public endhistorydate As Long
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public data As List(Of AlarmValue)
    End Class

    ''' <summary>
    ''' Every field is Required.Always, so deserializing an alarm object that lacks any one of these
    ''' property names throws a JsonSerializationException. The initializers, such as networknode =
    ''' "localhost", therefore matter mainly for instances built in code.
    ''' </summary>
    Public Class AlarmValue
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public networknode As String = "localhost"
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public id As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public type As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public group As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public priority As Double = 0
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public text As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public active As Boolean = True
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public acked As Boolean = False
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public timedelay As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public value As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public limit As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public clearedvalue As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public alarmdate As Long
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public cleareddate As Long
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public ackeddate As Long
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public ackeduser As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public units As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public document As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public comment As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public oktodelete As Boolean = False
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public oktocomment As Boolean = False
    End Class

    ''' <summary>
    ''' id and action must appear in the JSON. networknode and comment are optional and are omitted
    ''' when Nothing.
    ''' </summary>
    Public Class AlarmUpdate
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public id As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public action As String

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public networknode As String

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public comment As String
    End Class
End Namespace
