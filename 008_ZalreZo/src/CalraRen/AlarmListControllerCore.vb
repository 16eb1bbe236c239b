' Manages alarm lists held in a web session and converts record objects into column/value rows.
' MADBRecordDto.ToRow turns its nullable properties into a dictionary that holds only the fields
' that were set. The controller methods register, replace or remove lists in the session's
' registry and return Response objects. GetAlarmData is the single route to OASWebComm for reading
' alarms: it turns the list's filter and history window into call arguments and sends the enum
' member name as the action. A list must be registered by CreateAlarmList before GetAlarmList,
' UpdateAlarmList or DeleteAlarmList can find it by id.
Imports OASWeb
Imports OASWeb.Classes.OASEnum
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
''' <summary>
''' A property left as Nothing means "not supplied", and ToRow leaves that column out of the row.
''' </summary>
Public Class MADBRecordDto
  Public Property tag As String
  Public Property limitType As String
  Public Property status As String
  Public Property justified As Boolean?
  Public Property rationale As String
  Public Property cause As String
  Public Property consequenceCategory As String
  Public Property action As String
  Public Property responseTimeBand As String
  Public Property priority As Integer?
  Public Property priorityLabel As String
  Public Property setpoint As String
  Public Property deadband As String
  Public Property onDelay As String
  Public Property alarmClass As String
  Public Property rationalizedBy As String
  Public Property rationalizedRoles As String
  Public Property rationalizedDate As String
  Public Property philosophyVersion As Integer?
  Public Property notes As String

  ''' <summary>
  ''' AlarmId is the only key that is always present. Every other key is added only when its
  ''' property is not Nothing, so an empty string is still written. For example, justified = False
  ''' gives Justified = 0, and justified = Nothing gives no Justified key.
  ''' </summary>
  Public Function ToRow(alarmId As String) As Dictionary(Of String, Object)
    Dim row As New Dictionary(Of String, Object) From {{"AlarmId", alarmId}}
    If tag IsNot Nothing Then row("Tag") = tag
    If limitType IsNot Nothing Then row("LimitType") = limitType
    If status IsNot Nothing Then row("Status") = status
    If justified IsNot Nothing Then row("Justified") = If(CBool(justified), 1, 0)
    If rationale IsNot Nothing Then row("Rationale") = rationale
    If cause IsNot Nothing Then row("Cause") = cause
    If consequenceCategory IsNot Nothing Then row("ConsequenceCategory") = consequenceCategory
    If action IsNot Nothing Then row("Action") = action
    If responseTimeBand IsNot Nothing Then row("ResponseTimeBand") = responseTimeBand
    If priority IsNot Nothing Then row("Priority") = CInt(priority)
    If priorityLabel IsNot Nothing Then row("PriorityLabel") = priorityLabel
    If setpoint IsNot Nothing Then row("Setpoint") = setpoint
    If deadband IsNot Nothing Then row("Deadband") = deadband
    If onDelay IsNot Nothing Then row("OnDelay") = onDelay
    If alarmClass IsNot Nothing Then row("AlarmClass") = alarmClass
    If rationalizedBy IsNot Nothing Then row("RationalizedBy") = rationalizedBy
    If rationalizedRoles IsNot Nothing Then row("RationalizedRoles") = rationalizedRoles
    If rationalizedDate IsNot Nothing Then row("RationalizedDate") = rationalizedDate
    If philosophyVersion IsNot Nothing Then row("PhilosophyVersion") = CInt(philosophyVersion)
    If notes IsNot Nothing Then row("Notes") = notes
    Return row
  End Function
End Class

Public Class AlarmListControllerCore
  ''' <summary>
  ''' The member names, not their numbers, reach the backend through [Enum].GetName, so renaming a
  ''' member changes the action string that is sent.
  ''' </summary>
  Private Enum AlarmAction
    RefreshAllData
    HistoryRequest
    NewData
    HistoryData
  End Enum

  ''' <summary>
  ''' Both dates start as Date.Now. They change only for history lists whose millisecond value is
  ''' above zero, measured as an offset from OASTime.dt1970. For example, 86400000 gives one day
  ''' after that base.
  ''' </summary>
  Private Shared Function GetAlarmData(session As WebRESTSession, alarmlist As AlarmList, action As AlarmAction) As Object()
    Dim startdate As Date = Date.Now
    Dim enddate As Date = Date.Now
    If alarmlist.history Then 'if history is true, convert dates
      If alarmlist.starthistorydate > 0 Then
        startdate = OASTime.dt1970.AddMilliseconds(alarmlist.starthistorydate)
        ' The date is converted to local time only when timestamps are not UTC and the value is
        ' not already Local, so a Local value is never shifted twice.
        If TimeStampIsUTC = False AndAlso startdate.Kind <> DateTimeKind.Local Then startdate = startdate.ToLocalTime
      End If
      If alarmlist.endhistorydate > 0 Then
        enddate = OASTime.dt1970.AddMilliseconds(alarmlist.endhistorydate)
        If TimeStampIsUTC = False AndAlso enddate.Kind <> DateTimeKind.Local Then enddate = enddate.ToLocalTime
      End If
    End If
    Dim nodes, groups, types As String()
    ' The default filter is written back onto the alarm list itself, so every later call for this
    ' list reuses it. Its priority range is 0 to 10000.
    If alarmlist.filter Is Nothing Then
      alarmlist.filter = New Messages.AlarmFilter With {.alarmgroups = New List(Of String), .alarmtypes = New List(Of String), .maxpriority = 10000, .minpriority = 0}
    End If
    With alarmlist.filter
      ' Empty or missing selection lists are passed as Nothing rather than as empty arrays.
      nodes = If(.networknodes Is Nothing OrElse .networknodes.Count = 0, Nothing, .networknodes.ToArray())
      groups = If(.alarmgroups Is Nothing OrElse .alarmgroups.Count = 0, Nothing, .alarmgroups.ToArray())
      types = If(.alarmtypes Is Nothing OrElse .alarmtypes.Count = 0, Nothing, .alarmtypes.ToArray())
      ' A maxpriority of 0 is read as "no upper limit" and stored as 10000, which also changes the
      ' filter kept in the session.
      If .maxpriority = 0 Then .maxpriority = 10000
    End With

    Dim actionName As String = [Enum].GetName(GetType(AlarmAction), action)
    Dim data() As Object = OASWebComm.GetWebAlarmData(session.Username, session.CryptPWforLocal, actionName, alarmlist.id, nodes, groups, alarmlist.filter.minpriority, alarmlist.filter.maxpriority, types,
                                                      alarmlist.filter.includeactive, alarmlist.filter.includeactiveacked, alarmlist.filter.includenotactivenotacked, alarmlist.filter.includenotactive,
                                                      startdate, enddate, True, True)
    Return data
  End Function

  ''' <summary>
  ''' Any id the caller sent is replaced with a new GUID. The list is registered before the first
  ''' fetch, and the new id is returned in CRUDData for use in later calls.
  ''' </summary>
  Public Shared Function CreateAlarmList(session As WebRESTSession, alarmlist As AlarmList) As Response
    With alarmlist
      .id = Guid.NewGuid.ToString
    End With
    session.AddAlarmList(alarmlist.id, alarmlist)

    ' A new history list asks for HistoryRequest and a live list asks for RefreshAllData.
    ' GetAlarmList later uses HistoryData or NewData for the same list.
    Dim action As AlarmAction = CType(If(alarmlist.history, AlarmAction.HistoryRequest, AlarmAction.RefreshAllData), AlarmAction)
    Dim data() As Object = GetAlarmData(session, alarmlist, action)
    Dim response As Response = New Response With {.status = "OK",
        .data = New CRUDData With {.id = alarmlist.id.ToString},
        .messages = New List(Of String) From {"CREATE COMPLETE"}}
    Return response
  End Function

  ''' <summary>
  ''' Returns Nothing when no list with that id is registered, and no response is built in that
  ''' case.
  ''' </summary>
  Public Shared Function DeleteAlarmList(session As WebRESTSession, id As String) As Response
    Dim alarmList As AlarmList = session.GetAlarmList(id)
    If alarmList Is Nothing Then Return Nothing

    session.RemoveAlarmList(alarmList.id)
    'create WebAlarm response 
    Dim response As Response = New Response With {.status = "OK",
        .data = New CRUDData With {.id = id},
        .messages = New List(Of String) From {"DELETE COMPLETE"}}
    Return response
  End Function

  ''' <summary>
  ''' Returns Nothing for an unknown id. The history window is echoed back only for history lists.
  ''' </summary>
  Public Shared Function GetAlarmList(session As WebRESTSession, id As String) As AlarmData
    Dim alarmlist As AlarmList = session.GetAlarmList(id)
    If alarmlist Is Nothing Then Return Nothing

    Dim action As AlarmAction = CType(If(alarmlist.history, AlarmAction.HistoryData, AlarmAction.NewData), AlarmAction)
    Dim data() As Object = GetAlarmData(session, alarmlist, action)
    Dim alarmdata As AlarmData = New AlarmData With {.id = alarmlist.id}
    If alarmlist.history Then
      alarmdata.history = alarmlist.history
      alarmdata.starthistorydate = alarmlist.starthistorydate
      alarmdata.endhistorydate = alarmlist.endhistorydate
    End If
    'verify code = Success or History data not yet available.
    Dim code As String = CType(data(3), String)
    ' data(3) holds a status string. "History data not yet available." is accepted alongside
    ' "Success" and can produce an empty or partial list. Any other text is thrown as an
    ' ApplicationException with that text as its message.
    If code <> "Success" AndAlso code <> "History data not yet available." Then
      Throw New ApplicationException(code)
    End If
    'convert alarm array data to AlarmData object (as list)
    alarmdata.data = New List(Of AlarmValue)
    ' Each row is a list of strings read by position, indexes 0 to 20. Double.Parse and
    ' Boolean.Parse throw on malformed fields, which aborts the whole call.
    If data IsNot Nothing AndAlso data(2) IsNot Nothing Then
      For Each avalue As List(Of String) In CType(data(2), List(Of List(Of String)))
        Dim stringdata As String() = avalue.ToArray()
        Dim nextvalue As AlarmValue = New AlarmValue With {
            .networknode = stringdata(0),
            .id = stringdata(1),
            .type = stringdata(2),
            .group = stringdata(3),
            .priority = Double.Parse(stringdata(4)),
            .text = stringdata(5),
            .active = Boolean.Parse(stringdata(6)),
            .acked = Boolean.Parse(stringdata(7)),
            .timedelay = stringdata(8),
            .value = stringdata(9),
            .limit = stringdata(10),
            .clearedvalue = stringdata(11),
            .alarmdate = 0,
            .cleareddate = 0,
            .ackeddate = 0,
            .ackeduser = stringdata(15),
            .units = stringdata(16),
            .document = stringdata(17),
            .comment = stringdata(18),
            .oktodelete = Boolean.Parse(stringdata(19)),
            .oktocomment = Boolean.Parse(stringdata(20))
            }
        ' Date fields 12 to 14 stay 0 when empty. Otherwise Convert.ToInt64 rounds the parsed
        ' double, so "1500.6" becomes 1501.
        If stringdata(12) <> "" Then nextvalue.alarmdate = Convert.ToInt64(Double.Parse(stringdata(12)))
        If stringdata(13) <> "" Then nextvalue.cleareddate = Convert.ToInt64(Double.Parse(stringdata(13)))
        If stringdata(14) <> "" Then nextvalue.ackeddate = Convert.ToInt64(Double.Parse(stringdata(14)))
        alarmdata.data.Add(nextvalue)
      Next
    End If
    Return alarmdata
  End Function

    ''' <summary>
    ''' Returns Nothing if the id is not already registered. The list is removed and then re-added
    ''' under the same id, so the session holds the caller's new object.
    ''' </summary>
    Public Shared Function UpdateAlarmList(session As WebRESTSession, alarmlist As AlarmList) As Response
    'determine if there is an existing alarmlist and delete it ( because there are different consequences with dual alarmlists)
    If session.GetAlarmList(alarmlist.id) Is Nothing Then Return Nothing

    session.RemoveAlarmList(alarmlist.id)
    session.AddAlarmList(alarmlist.id, alarmlist)

    Dim action As AlarmAction = CType(If(alarmlist.history, AlarmAction.HistoryRequest, AlarmAction.RefreshAllData), AlarmAction)
    Dim data() As Object = GetAlarmData(session, alarmlist, action)
    Dim response As Response = New Response With {.status = "OK",
        .data = New CRUDData With {.id = alarmlist.id.ToString},
        .messages = New List(Of String) From {"UPDATE COMPLETE"}}
    Return response
  End Function

  ''' <summary>
  ''' Each update is sent on its own. A failure sets the status to ERROR, adds a message naming that
  ''' alarm id and moves on to the next update. The completion message is always added last, so an
  ''' empty update list still returns OK.
  ''' </summary>
  Public Shared Function SetAlarmList(session As WebRESTSession, updates As List(Of AlarmUpdate)) As Response
    Dim response As New Response With {.status = "OK", .messages = New List(Of String)}
    For Each update As AlarmUpdate In updates
      Try
        OASWebComm.UpdateWebAlarmData(session.Username, session.CryptPWforLocal, update.action, update.networknode, update.id, update.comment, True)
      Catch
        response.status = "ERROR"
        response.messages.Add($"Failed to set alarm:{update.id}")
      End Try
    Next
    response.messages.Add("SET OPERATION COMPLETE")
    Return response
  End Function

End Class
End Namespace
