' Plain message shapes for exchanges about tag data, trends, alarms, tokens and tag properties;
' every class here holds only public fields and no behaviour. DataMessage nests TagData, which
' nests TagPropData, so one message carries tags that each list named property values with a
' quality flag and a type text. Trend, alarm and tags-and-properties requests carry a token, and
' each response class pairs a status and message with its payload. AlarmDataRequest embeds an
' AlarmFilter to narrow the alarms asked for.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Namespace CalraRen
Public Class DataMessage
    Public token As String
    Public status As String
    Public message As String
    ''' <summary>
    ''' Starts as an empty list, so code building a message can Add tags without creating the list
    ''' first.
    ''' </summary>
    Public tags As List(Of TagData) = New List(Of TagData)

End Class

Public Class TagData 
    Public name As String
    ''' <summary>
    ''' Also starts empty, so properties can be appended to a new TagData straight away.
    ''' </summary>
    Public props As List(Of TagPropData) = New List(Of TagPropData) 
End Class

Public Class TagPropData
    Public name As String
    Public val As String
    ''' <summary>
    ''' Carried as a Boolean flag beside the value text rather than as a status code.
    ''' </summary>
    Public quality As Boolean
    Public datatype As String
End Class
    
Public Class DataResponse
    Public status As String
    Public message As String
End Class

Public Class GetTokenMessage
    Public un As String
    Public pw As String
    Public networkNode As String
End Class

Public Class TrendDataRequest
    Public token As String
    Public requesttype As String
    Public starthistorydate As Double
    Public endhistorydate As Double
    Public chartinstanceguid As String
    Public samplerate As Double
    Public timeframe As Double
    ''' <summary>
    ''' Unlike the lists in DataMessage and TagData, these three lists have no initializer and stay
    ''' Nothing until a caller assigns them.
    ''' </summary>
    Public tagnames As List(Of String)
    Public historytagnames As List(Of String)
    Public historystatprocessing As List(Of String)
    Public returnalldatawithtimes As Boolean

End Class

Public Class TrendDataResponse
    Public chartinstanceguid As String
    Public status As String
    Public message As String
    Public matchingindex As Integer
    Public numberofvalues As Integer
    Public firsttime As Double
    Public lasttime As Double
    ''' <summary>
    ''' Values arrive as nested string lists, so callers must parse each entry to its numeric or
    ''' text type themselves.
    ''' </summary>
    Public penvalues As List(Of List(Of String))
    Public timesforreturnalldata As List(Of List(Of Double))
End Class


Public Class AlarmDataRequest

    ''' <summary>
    ''' Plain array, not a list; it stays Nothing unless assigned.
    ''' </summary>
    Public networknodes As String()
    Public alarmindex As String
    Public alarmfilter As AlarmFilter

    Public token As String
    Public requesttype As String
    Public starthistorydate As Double
    Public endhistorydate As Double
    Public alarminstanceguid As String

End Class

Public Class AlarmDataResponse
    Public alarminstanceguid As String
    Public status As String
    Public message As String
    Public matchingindex As Integer
    Public alarmvalues As List(Of List(Of String))

End Class

Public Class AlarmUpdateRequest
    Public networknode As String
    Public token As String
    Public requesttype As String
    Public alarmid As String
    Public comment As String
End Class


Public Class AlarmFilter
    Public alarmgroups As String()
    Public alarmtypes As String()
    ''' <summary>
    ''' The request carries the two priority bounds as separate integers.
    ''' </summary>
    Public minpriority As Integer
    Public maxpriority As Integer
    ''' <summary>
    ''' Each alarm state has its own include flag, and a Boolean left unset is False.
    ''' </summary>
    Public includealarmactive As Boolean
    Public includealarmactiveacked As Boolean
    Public includealarmnotactive As Boolean
    Public includealarmnotactivenotacked As Boolean
    Public includealarmnotactiveacked As Boolean

End Class

' GET "/Pens/TagsAndProperties" used in api/DataController.vb
' Not a bulk request type like the post apis, and most likely never will be (maybe in V3)

' EXAMPLE URL http://{networkNode}:{port}/Pens/TagsAndProperties?networknode={networknode}&??startinggroup={startinggroup}&token={token}

' the end result of this query will allow us to map:
' networknode:
'            tag:                [property names]

Public Class TagsAndPropertiesRequestMessage

    Public token As String
    Public username As String
    Public password As String
    Public networknode As String
    Public livedatacloudnode As String
    Public startinggroup As String
    Public version As Integer
End Class

Public Class TagsAndPropertiesResponseMessage
    Public token As String
    Public status As String
    Public message As String
    ''' <summary>
    ''' Nested string lists, in the same style as the trend and alarm payloads.
    ''' </summary>
    Public data As List(Of List(Of String))

End Class


End Namespace
